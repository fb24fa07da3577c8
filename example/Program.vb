'Does a caller's part once: Example ShopID StartDate EndDate (yyyy-MM-dd, the end date exclusive)
Module Program
    Sub Main(ByVal args() As String)
        ' POS_ODBC, when set, replaces the built-in connection string.
        Dim objCnn As New Odbc.OdbcConnection(If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=salereport3;Uid=pos;Pwd=pos"))
        Dim ShopID As Integer = CInt(args(0))
        ' Dates are wrapped in single quotes here because the report methods take them as ready
        ' SQL literals.
        Dim StartDate As String = "'" & args(1) & "'"
        Dim EndDate As String = "'" & args(2) & "'"
        Dim Reports As New SaleReport3.StReports
        Dim PayTypeList, PaymentResult, PayByCreditMoney, Data As DataTable
        Dim Html As String = ""
        Dim grandTotal, VATTotal, grandTotalQty As Double
        Dim GraphData As DataSet = Nothing
        ' Every call below shares this one connection, so it is opened first and closed only after
        ' the last report.
        objCnn.Open()

        ' Hands back the pay types, the HTML and both totals through ByRef arguments, so the
        ' totals printed next are the ones this call set.
        Reports.SaleReports(PayTypeList, Html, grandTotal, VATTotal, GraphData, True, "#EEEEEE", "#CCCCFF", 1, 0, False, True, False, 0, StartDate, EndDate, ShopID, 0, 0, True, False, False, 1, objCnn)
        Console.WriteLine("== SaleReports: grand total " & grandTotal & ", VAT " & VATTotal)
        Show(PayTypeList)
        Console.WriteLine(Html)

        ' Returns the department rows and fills PaymentResult and PayByCreditMoney with the
        ' ordinary and credit-money payments.
        Data = Reports.SaleReportByDept(False, Html, grandTotal, VATTotal, GraphData, PaymentResult, PayByCreditMoney, StartDate, EndDate, ShopID, 0, 0, objCnn)
        Console.WriteLine("== SaleReportByDept")
        Show(Data)
        Show(PaymentResult)
        Show(PayByCreditMoney)
        Console.WriteLine("== SaleReportByDept, product groups")
        ' With True, the rows are product-group summaries instead of departments.
        Show(Reports.SaleReportByDept(True, Html, grandTotal, VATTotal, GraphData, PaymentResult, PayByCreditMoney, StartDate, EndDate, ShopID, 0, 0, objCnn))

        ' The time window is given as start hour, start minute, end hour and end minute strings;
        ' this call returns its HTML instead of filling Html.
        Html = Reports.SaleReportsByTime(PayTypeList, Html, grandTotal, VATTotal, GraphData, True, "#EEEEEE", "#CCCCFF", 1, 0, False, True, True, 0, StartDate, EndDate, "0", "0", "23", "59", ShopID, 0, 0, True, False, False, 1, objCnn)
        Console.WriteLine("== SaleReportsByTime 00:00-23:59: grand total " & grandTotal & ", VAT " & VATTotal)
        Console.WriteLine(Html)

        ' Data is replaced with the share rows and grandTotal with their sum.
        Reports.SharingSaleReports(Data, grandTotal, GraphData, StartDate, EndDate, ShopID, 0, 0, False, 1, "", objCnn)
        Console.WriteLine("== SharingSaleReports: grand total " & grandTotal)
        Show(Data)

        ' The 10 caps the rows listed; the tests show that grandTotal and grandTotalQty still
        ' cover all products.
        Reports.TopSaleReports(Data, grandTotalQty, grandTotal, GraphData, 1, StartDate, EndDate, "", "", ShopID, 0, 0, 10, False, 1, "", 1, objCnn)
        Console.WriteLine("== TopSaleReports: grand total " & grandTotal & ", quantity " & grandTotalQty)
        Show(Data)

        Console.WriteLine("== ServiceChargeSummary")
        Console.WriteLine(Reports.ServiceChargeSummary("#EEEEEE", "#CCCCFF", ShopID, StartDate, EndDate, objCnn))
        objCnn.Close()
    End Sub

    Sub Show(ByVal dt As DataTable)
        For Each dr As DataRow In dt.Rows
            ' ItemArray prints each row's values in column order.
            Console.WriteLine(String.Join(" | ", dr.ItemArray))
        Next
    End Sub
End Module
