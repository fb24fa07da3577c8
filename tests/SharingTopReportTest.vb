''' <summary>
''' Tests SharingSaleReports and TopSaleReports on two shop 1 receipts worth 500 over 6 items: Fried
''' Rice 1 for 300, Pad Thai 3 for 150 and Green Tea 2 for 50.
''' </summary>
Public Class SharingTopReportTest
    Inherits ReportTest

    Private returnData As DataTable
    Private grandTotal, grandTotalQty As Double

    Public Sub New()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 300}, {PadThai, 2, 100}}, {{Cash, 400}})
        Sale(2, 1, "2026-12-01 13:00", {{PadThai, 1, 50}, {GreenTea, 2, 50}}, {{Card, 100}})
    End Sub

    <Fact>
    Public Sub SharesTheSaleByGroupThenByDepartment()
        Reports.SharingSaleReports(returnData, grandTotal, Nothing, "'2026-12-01'", "'2026-12-02'", 1, 0, 0, False, 1, "", Cnn)
        Assert.Equal("Food 450.00|Drink 50.00", Rows(returnData, "PName", "TotalSale"))
        Assert.Equal(500, grandTotal)

        ' With the argument after ShopID set to 1, the shares are by department and only Food's
        ' come back, so the total falls to 450.
        Reports.SharingSaleReports(returnData, grandTotal, Nothing, "'2026-12-01'", "'2026-12-02'", 1, 1, 0, False, 1, "", Cnn)
        Assert.Equal("Rice 300.00|Noodle 150.00", Rows(returnData, "PName", "TotalSale"))
        Assert.Equal(450, grandTotal)
    End Sub

    <Fact>
    Public Sub OrdersTheTopProductsAsAskedAndTotalsThemAll()
        ' Index 0 is a placeholder; 1 and 2 rank by sale and by quantity descending, and 3 and 4
        ' rank by the same ascending.
        Dim Expected() As String = {"", "Fried Rice|Pad Thai", "Pad Thai|Green Tea", "Green Tea|Pad Thai", "Fried Rice|Green Tea"}
        For GroupByParam As Integer = 1 To 4
            ' Only 2 rows are listed, yet the totals still cover all three products.
            Reports.TopSaleReports(returnData, grandTotalQty, grandTotal, Nothing, GroupByParam, "'2026-12-01'", "'2026-12-02'", "", "", 1, 0, 0, 2, False, 1, "", 1, Cnn)
            Assert.Equal(Expected(GroupByParam), Rows(returnData, "ProductName"))
            Assert.Equal(500, grandTotal)
            Assert.Equal(6, grandTotalQty)
        Next
    End Sub
End Class
