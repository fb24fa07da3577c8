'The shop, date, time and member filters that the reports rest on, through TopSaleReports
Public Class FilterTest
    Inherits ReportTest

    ''' <summary>
    ''' Runs TopSaleReports over two days, the third excluded, with the given filters and returns
    ''' only its grand total; empty strings leave a filter off.
    ''' </summary>
    Private Function TopTotal(ByVal ShopID As Integer, ByVal StartTime As String, ByVal EndTime As String, ByVal MemberIDList As String) As Double
        Dim returnData As DataTable = Nothing
        Dim grandTotal, grandTotalQty As Double
        Reports.TopSaleReports(returnData, grandTotalQty, grandTotal, Nothing, 1, "'2026-12-01'", "'2026-12-03'", StartTime, EndTime, ShopID, 0, 0, 10, False, 1, MemberIDList, 1, Cnn)
        Return grandTotal
    End Function

    <Fact>
    Public Sub KeepsToTheShopOrTakesEveryShop()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 100}})
        Sale(2, 2, "2026-12-01 12:00", {{FriedRice, 1, 20}}, {{Cash, 20}})
        Assert.Equal(20, TopTotal(2, "", "", ""))
        ' ShopID 0 takes both shops: 100 + 20.
        Assert.Equal(120, TopTotal(0, "", "", ""))
    End Sub

    <Fact>
    Public Sub TakesTheStartDateAndLeavesOutTheEndDate()
        Sale(1, 1, "2026-11-30 23:59", {{FriedRice, 1, 1}}, {{Cash, 1}})
        Sale(2, 1, "2026-12-01 00:00", {{FriedRice, 1, 10}}, {{Cash, 10}})
        Sale(3, 1, "2026-12-02 23:59", {{FriedRice, 1, 100}}, {{Cash, 100}})
        Sale(4, 1, "2026-12-03 00:00", {{FriedRice, 1, 1000}}, {{Cash, 1000}})
        ' Only the two receipts inside the range count, 10 + 100; the 1 before the range and the
        ' 1000 on the end date are left out.
        Assert.Equal(110, TopTotal(1, "", "", ""))
    End Sub

    <Fact>
    Public Sub TakesReceiptsOpenedInsideTheTimeWindow()
        Sale(1, 1, "2026-12-01 10:59", {{FriedRice, 1, 1}}, {{Cash, 1}})
        Sale(2, 1, "2026-12-01 11:00", {{FriedRice, 1, 10}}, {{Cash, 10}})
        Sale(3, 1, "2026-12-02 14:00", {{FriedRice, 1, 100}}, {{Cash, 100}})
        Sale(4, 1, "2026-12-02 14:01", {{FriedRice, 1, 1000}}, {{Cash, 1000}})
        ' The window applies on each day and both ends count: 11:00 and 14:00 are in, 10:59 and
        ' 14:01 are out, so 10 + 100.
        Assert.Equal(110, TopTotal(1, "11:00", "14:00", ""))
    End Sub

    <Fact>
    Public Sub TakesTheListedMembersOnly()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 1}}, {{Cash, 1}}, MemberID:=5)
        Sale(2, 1, "2026-12-01 12:00", {{FriedRice, 1, 10}}, {{Cash, 10}}, MemberID:=6)
        Sale(3, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 100}}, MemberID:=7)
        ' Members are given as a comma-separated list: members 5 and 7 give 1 + 100.
        Assert.Equal(101, TopTotal(1, "", "", "5, 7"))
    End Sub
End Class
