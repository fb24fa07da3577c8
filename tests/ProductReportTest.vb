''' <summary>
''' Tests SaleReports and SaleReportsByTime on shop 1 by flattening their HTML with Text and
''' matching rows as bar-separated strings. The shared fields receive the pay types, HTML and totals
''' that each call hands back by reference, so every assertion reads what the last report call set.
''' The cases cover the product and payment tables, the shop filter on pay types, unnamed items, the
''' second product-name language and the time window.
''' </summary>
Public Class ProductReportTest
    Inherits ReportTest

    Private PayTypeList As DataTable
    Private Html As String
    Private grandTotal, VATTotal As Double

    ''' <summary>
    ''' ProductNameLang defaults to 1; 2 asks for the second language, read from ProductName1.
    ''' </summary>
    Private Function SaleReport(ByVal ShopID As Integer, Optional ByVal ProductNameLang As Integer = 1) As String
        Return Text(Reports.SaleReports(PayTypeList, Html, grandTotal, VATTotal, Nothing, True, "gray", "admin", 1, 0, False, True, False, 0, "'2026-12-01'", "'2026-12-02'", ShopID, 0, 0, True, False, False, ProductNameLang, Cnn))
    End Function

    <Fact>
    Public Sub ReportsTheProductsAndThePayments()
        ' Sales of 321 hold 21 of VAT at 7/107, and the payments add up to the same 321.
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 2, 214}, {GreenTea, 1, 107}}, {{Cash, 300}, {Card, 21}})
        Exec("insert into PayByCreditMoney (ShopID,PayDate,PayTypeID,PayAmount) values (?,?,?,?)", 1, #12/1/2026#, Card, 50)

        Dim Report As String = SaleReport(1)

        Assert.Contains("|Food Rice P100 Fried Rice 2.00 214.00 0.00 214.00|", Report)
        Assert.Contains("|Drink Tea P200 Green Tea 1.00 107.00 0.00 107.00|", Report)
        ' Four spaces follow Total because the three blank label cells become empty words.
        Assert.Contains("|Total    3.00 321.00 0.00 321.00|", Report)
        Assert.Equal("Cash|Card", Rows(PayTypeList, "PayTypeName"))
        Assert.Equal(321, grandTotal)
        ' Here the VAT comes from the payments: 300 and 21, each times 7/107, sum to 21.
        Assert.Equal(21, VATTotal, 6)
        ' The 50 of credit money is listed after the receipt's payments and raises the payment
        ' total to 371, while the sales total stays 321.
        Assert.Contains("|Cash 300.00|Card 21.00|Card 50.00|Total 371.00|", Report)
    End Sub

    <Fact>
    Public Sub ListsThePayTypesOfTheShopOrOfEveryShop()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 100}})
        Sale(2, 2, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Card, 100}})

        SaleReport(1)
        Assert.Equal("Cash", Rows(PayTypeList, "PayTypeName"))
        SaleReport(0)
        Assert.Equal("Cash|Card", Rows(PayTypeList, "PayTypeName"))
    End Sub

    <Fact>
    Public Sub NamesAnItemWithNoProductByItsOtherFoodName()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 100}})
        ' With no where clause, every detail line loses its product, so only OtherFoodName can
        ' name it.
        Exec("update OrderDetail set ProductID=?, OtherFoodName=?", 0, "Special")

        Assert.Contains(" Special 1.00 100.00 0.00 100.00|", SaleReport(1))
    End Sub

    <Fact>
    Public Sub NamesTheProductsInTheSecondLanguageWhenAsked()
        Sale(1, 1, "2026-12-01 12:00", {{FriedRice, 1, 100}}, {{Cash, 100}})
        Exec("update Products set ProductName1=? where ProductID=?", "Khao Phat", FriedRice)

        Assert.Contains(" P100 Khao Phat 1.00 ", SaleReport(1, 2))
    End Sub

    <Fact>
    Public Sub ReportsByTimeOnlyTheReceiptsOpenedInsideTheWindow()
        Sale(1, 1, "2026-12-01 10:59", {{FriedRice, 1, 1}}, {{Cash, 1}})
        Sale(2, 1, "2026-12-01 12:00", {{FriedRice, 1, 107}}, {{Cash, 107}})
        Sale(3, 1, "2026-12-01 14:01", {{GreenTea, 1, 1}}, {{Card, 1}})

        ' The window runs from 11:00 to 14:00, given as hour and minute strings, and only receipt
        ' 2 falls inside it.
        Dim Report As String = Text(Reports.SaleReportsByTime(PayTypeList, Html, grandTotal, VATTotal, Nothing, True, "gray", "admin", 1, 0, False, True, True, 0, "'2026-12-01'", "'2026-12-02'", "11", "0", "14", "0", 1, 0, 0, True, False, False, 1, Cnn))

        ' The by-time report uses the VAT layout: 107 splits into 100 before VAT and 7 of VAT.
        Assert.Contains("|Total    1.00 107.00 0.00 100.00 7.00 107.00|", Report)
        Assert.Equal(107, grandTotal, 6)
        Assert.Equal(7, VATTotal, 6)
        Assert.Contains("|Cash 107.00|Total 107.00|", Report)
    End Sub
End Class
