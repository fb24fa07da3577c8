''' <summary>
''' Tests SaleReportByDept on one receipt of 428 with 7% VAT inside the price, so before VAT each
''' 107 becomes 100 and 214 becomes 200. Departments come back together with the ordinary and
''' credit-money payments in separate tables, and True swaps the departments for product-group
''' summaries. A last test runs this report while another connection keeps running the report by
''' time, and both must keep their results.
''' </summary>
Public Class DeptReportTest
    Inherits ReportTest

    Private PaymentResult, PayByCreditMoney As DataTable

    Public Sub New()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 2, 214}, {PadThai, 1, 107}, {GreenTea, 1, 107}}, {{Cash, 300}, {Card, 128}})
        ' A same-day credit-money payment at shop 1, which must show only in PayByCreditMoney and
        ' not in PaymentResult.
        Exec("insert into PayByCreditMoney (ShopID,PayDate,PayTypeID,PayAmount) values (?,?,?,?)", 1, #12/1/2026#, Card, 50)
    End Sub

    <Fact>
    Public Sub ListsTheDepartmentsBeforeVATWithThePayments()
        ' The end date is the next day because the end is exclusive.
        Dim dt As DataTable = Reports.SaleReportByDept(False, "", 0, 0, Nothing, PaymentResult, PayByCreditMoney, "'2026-12-01'", "'2026-12-02'", 1, 0, 0, Cnn)

        Assert.Equal("Food Rice 2.00 200.00|Food Noodle 1.00 100.00|Drink Tea 1.00 100.00", Rows(dt, "ProductGroupName", "ProductDeptName", "Amount", "SalePriceBeforeVAT"))
        Assert.Equal("Cash 300.00|Card 128.00", Rows(PaymentResult, "PayTypeName", "TotalPay"))
        Assert.Equal("Card 50.00", Rows(PayByCreditMoney, "PayTypeName", "TotalPay"))
    End Sub

    <Fact>
    Public Sub SummarisesTheProductGroups()
        Dim dt As DataTable = Reports.SaleReportByDept(True, "", 0, 0, Nothing, PaymentResult, PayByCreditMoney, "'2026-12-01'", "'2026-12-02'", 1, 0, 0, Cnn)

        ' Food adds Rice and Noodle: 2 + 1 = 3 items and 200 + 100 = 300 before VAT.
        Assert.Equal("Summary for Product Group G1 Food 3.00 300.00|Summary for Product Group G2 Drink 1.00 100.00", Rows(dt, "ProductGroupName", "ProductDeptCode", "ProductDeptName", "Amount", "SalePriceBeforeVAT"))
    End Sub

    'A second user runs the report by time on a connection of its own meanwhile
    <Fact>
    Public Sub KeepsItsWorkTablesApartFromAReportRunAtTheSameTime()
        ' A second connection opens a separate database session, as a second user would have.
        Dim Other As New Odbc.OdbcConnection(CnnString)
        Dim OtherReports As New SaleReport3.StReports
        Other.Open()
        Dim ByTime As Task = Task.Run(Sub()
                                          Dim PayTypeList As DataTable = Nothing
                                          Dim grandTotal, VATTotal As Double
                                          For i As Integer = 1 To 20
                                              OtherReports.SaleReportsByTime(PayTypeList, "", grandTotal, VATTotal, Nothing, False, "", "", 1, 0, False, True, True, 0, "'2026-12-01'", "'2026-12-02'", "0", "0", "23", "59", 1, 0, 0, False, False, False, 1, Other)
                                              ' A failing assertion inside the task is raised only
                                              ' at Wait, wrapped in an AggregateException.
                                              Assert.Equal(428, grandTotal, 6)
                                          Next
                                      End Sub)
        For i As Integer = 1 To 20
            ListsTheDepartmentsBeforeVATWithThePayments()
        Next
        ByTime.Wait()
        Other.Close()
    End Sub
End Class
