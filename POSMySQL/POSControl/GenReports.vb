Namespace POSControl
    ''' <summary>
    ''' Builds sale report HTML from tables handed in; only GetSalePayType queries the database
    ''' itself, on the caller's connection.
    ''' </summary>
    Public Class GenReports
        Dim objDB As New CDBUtil

        'Pay types paid on completed receipts; ShopID "0" is every shop
        Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As Odbc.OdbcConnection) As DataTable
            Dim crit As String = ""
            ' Both dates must arrive already quoted as SQL literals, as the example and tests pass
            ' them, because they are spliced into the text rather than bound; if either is empty
            ' the date filter is dropped, and the end date is exclusive.
            If (StartDate <> "") And (EndDate <> "") Then
                crit = crit & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            End If
            ' ShopID is bound to both markers, so '0' matches every shop; only status 2 receipts
            ' count, and grouping leaves one row per pay type however many payments used it.
            GetSalePayType = objDB.List("select b.PayTypeID,c.PayType AS PayTypeName from OrderTransaction a, PayDetail b, PayType c" & _
                " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND a.TransactionStatusID=2" & _
                " AND (?='0' OR a.ShopID=?)" & crit & " group by b.PayTypeID,c.PayType order by b.PayTypeID", objCnn, ShopID, ShopID)
        End Function

        ''' <summary>
        ''' Renders the plain-price layout, so ProductData rows must carry SalePrice; everything
        ''' shown comes from the three tables passed in.
        ''' </summary>
        Public Sub SaleReportByProduct(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ProductData As DataTable, ByVal PaymentData As DataTable, ByVal PayByCreditMoney As DataTable, ByVal objCnn As Odbc.OdbcConnection)
            ProductReport(outputString, grandTotal, VATTotal, False, ShowSummary, GrayBGColor, AdminBGColor, ProductData, PaymentData, PayByCreditMoney)
        End Sub

        ''' <summary>
        ''' Renders the same report in the VAT layout, so ProductData rows must carry
        ''' SalePriceBeforeVAT and ProductVAT.
        ''' </summary>
        Public Sub SaleReportByProductByTime(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ProductData As DataTable, ByVal PaymentData As DataTable, ByVal PayByCreditMoney As DataTable, ByVal objCnn As Odbc.OdbcConnection)
            ProductReport(outputString, grandTotal, VATTotal, True, ShowSummary, GrayBGColor, AdminBGColor, ProductData, PaymentData, PayByCreditMoney)
        End Sub

        'ByVAT: the rows carry SalePriceBeforeVAT and ProductVAT in place of SalePrice
        Private Sub ProductReport(ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByVal ByVAT As Boolean, ByVal ShowSummary As Boolean, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ProductData As DataTable, ByVal PaymentData As DataTable, ByVal PayByCreditMoney As DataTable)
            Dim Heads() As String = {"Product Group", "Department", "Code", "Product", "Qty", "Price", "Discount", "Sale"}
            If (ByVAT) Then
                Heads = {"Product Group", "Department", "Code", "Product", "Qty", "Price", "Discount", "Before VAT", "VAT", "Sale"}
            End If
            ' An upper bound of Heads.Length - 5 gives Heads.Length - 4 slots, one per numeric
            ' column: 4 in the plain layout (Qty, Price, Discount, Sale), 6 with VAT.
            Dim Totals(Heads.Length - 5) As Double
            Dim Values() As Double
            Dim Cells As List(Of String)
            Dim dr As DataRow
            Dim i, j As Integer
            Dim ProductName As Object
            Dim strHTML As String = ""

            strHTML = strHTML & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
            strHTML = strHTML & "<tr bgColor=""" & AdminBGColor & """><td colspan=""" & Heads.Length & """ align=""center"" class=""tdHeader"">Sale Report by Product</td></tr>"
            strHTML = strHTML & Row(AdminBGColor, "tdHeader", "center", Heads)
            For i = 0 To ProductData.Rows.Count - 1
                dr = ProductData.Rows(i)
                If (ByVAT) Then
                    ' The order must match Heads from Qty on, and Sale is rebuilt as before-VAT
                    ' plus VAT, e.g. 100 + 7 = 107.
                    Values = {dr("Amount"), dr("TotalRetailPrice"), Discount(dr), dr("SalePriceBeforeVAT"), dr("ProductVAT"), dr("SalePriceBeforeVAT") + dr("ProductVAT")}
                Else
                    Values = {dr("Amount"), dr("TotalRetailPrice"), Discount(dr), dr("SalePrice")}
                End If
                ProductName = dr("ProductName")
                ' Items with no product name, such as a free-text dish, fall back to
                ' OtherFoodName.
                If IsDBNull(ProductName) Then
                    ProductName = dr("OtherFoodName")
                End If
                ' Appending an empty string turns DBNull text into an empty cell.
                Cells = New List(Of String) From {dr("ProductGroupName") & "", dr("ProductDeptName") & "", dr("ProductCode") & "", ProductName & ""}
                For j = 0 To Values.Length - 1
                    Totals(j) = Totals(j) + Values(j)
                    Cells.Add(Format(Values(j), "##,##0.00"))
                Next
                strHTML = strHTML & Row("", "smallText", "right", Cells)
            Next
            ' Three blank cells after the label keep each total under its column, starting at Qty.
            Cells = New List(Of String) From {"Total", "", "", ""}
            For j = 0 To Totals.Length - 1
                Cells.Add(Format(Totals(j), "##,##0.00"))
            Next
            strHTML = strHTML & Row(GrayBGColor, "smallText", "right", Cells) & "</table>"
            ' The last column is Sale in both layouts, so grandTotal is total sales after VAT.
            grandTotal = Totals(Totals.Length - 1)

            VATTotal = 0
            If (ByVAT) Then
                ' Index 4 is the VAT column among the six numeric ones.
                VATTotal = Totals(4)
            Else
                ' Without a VAT column, the VAT comes from the payments: payments of 300 and 21
                ' carrying 7/107 each give 19.63 + 1.37 = 21.
                For i = 0 To PaymentData.Rows.Count - 1
                    VATTotal = VATTotal + PaymentData.Rows(i)("TotalVAT")
                Next
            End If

            If (ShowSummary) Then
                Dim TotalPay As Double = 0
                strHTML = strHTML & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
                strHTML = strHTML & Row(AdminBGColor, "tdHeader", "center", {"Payment Type", "Amount"})
                ' Credit-money rows are listed after the ordinary payments and count in the same
                ' total, e.g. 300 + 21 + 50 = 371.
                For Each Payments As DataTable In {PaymentData, PayByCreditMoney}
                    For i = 0 To Payments.Rows.Count - 1
                        TotalPay = TotalPay + Payments.Rows(i)("TotalPay")
                        strHTML = strHTML & Row("", "smallText", "right", {Payments.Rows(i)("PayTypeName") & "", Format(Payments.Rows(i)("TotalPay"), "##,##0.00")})
                    Next
                Next
                strHTML = strHTML & Row(GrayBGColor, "smallText", "right", {"Total", Format(TotalPay, "##,##0.00")}) & "</table>"
            End If
            outputString = strHTML
        End Sub

        Private Function Discount(ByVal dr As DataRow) As Double
            ' Sums the seven discount columns, so every product row must carry all of them.
            Discount = dr("MemberDiscount") + dr("StaffDiscount") + dr("CouponDiscount") + dr("VoucherDiscount") + dr("OtherPercentDiscount") + dr("EachProductOtherDiscount") + dr("PricePromotionDiscount")
        End Function

        ''' <summary>
        ''' Every cell in a row gets the same alignment and CSS class, and cell text is inserted as
        ''' given.
        ''' </summary>
        Private Function Row(ByVal BGColor As String, ByVal CssClass As String, ByVal Align As String, ByVal Cells As IEnumerable(Of String)) As String
            Dim Cell As String
            Row = "<tr bgColor=""" & BGColor & """>"
            For Each Cell In Cells
                Row = Row & "<td align=""" & Align & """ class=""" & CssClass & """>" & Cell & "</td>"
            Next
            Row = Row & "</tr>"
        End Function
    End Class
End Namespace
