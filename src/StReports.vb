Imports POSMySQL
Imports POSMySQL.POSControl
''' <summary>
''' Builds sales, department, top-seller, member-sharing and service-charge reports over the ODBC
''' connection. Each method stages the filtered rows in Dummy* work tables, then aggregates them
''' with MySQL queries. Every public method drops and recreates each work table it fills, so
''' leftovers from an earlier call on the same connection are discarded rather than mixed in.
''' </summary>
Public Class StReports
    ''' <summary>
    ''' Runs every statement in this class: sqlExecute for the DROP, CREATE, ALTER and INSERT ...
    ''' SELECT staging steps, and List for queries whose rows come back as a DataTable.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Supplies the CurrentDateTime stamps that SaleReports appends to its dump1 string between
    ''' stages.
    ''' </summary>
    Dim DateTimeUtil As New GlobalFunctions.MyDateTime
    Dim FormatDocNumber As New GlobalFunctions.FormatText
    ''' <summary>
    ''' Supplies the pay-type list (GetSalePayType) and the report builders SaleReportByProduct and
    ''' SaleReportByProductByTime, which receive the query results assembled here.
    ''' </summary>
    Dim getReport As New GenReports()
    ''' <summary>
    ''' Used only by ServiceChargeSummary, to read the product-level list when no shop is given.
    ''' </summary>
    Dim getInfo As New CCategory()

    ''' <summary>
    ''' Stages the order lines that match the shop, date and transaction filters into tables named
    ''' with a clock-based suffix. It then builds the per-product sales query and the payment totals
    ''' for those transactions, and passes both, with the credit-money totals, to
    ''' getReport.SaleReportByProduct. outputString, grandTotal and VATTotal are handed to that
    ''' call, and the method returns whatever outputString holds afterwards. PayTypeList is filled
    ''' from getReport.GetSalePayType.
    ''' </summary>
    Public Function SaleReports(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, _
    ByVal ShowSummary As Boolean, _
    ByVal GrayBGColor As String, _
    ByVal AdminBGColor As String, _
    ByVal LangID As Integer, _
    ByVal ViewOption As Integer, _
    ByVal ReportByBill As Boolean, _
    ByVal ReportByProduct As Boolean, _
    ByVal ReportByTime As Boolean, _
    ByVal GroupByParam As Integer, _
    ByVal StartDate As String, _
    ByVal EndDate As String, _
    ByVal ShopID As Integer, _
    ByVal TransactionID As Integer, _
    ByVal ComputerID As Integer, _
    ByVal DisplaySummary As Boolean, _
    ByVal ExpandReceipt As Boolean, _
    ByVal DisplayGraph As Boolean, _
    ByVal ProductNameLang As Integer, ByVal objCnn As Odbc.OdbcConnection) As String

        Dim WhereCriteria As String = ""
        Dim ShopCode As String = ""
        Dim ZeroShopID As String = ""
        Dim i As Integer
        Dim SqlStr As String
        Dim PayByCreditMoney As DataTable
        Dim AllItemCriteria As String
        Dim ListPayType As String
        Dim objPref As CPreferences = New CPreferences
        Dim dtPref As DataTable
        Dim CheckOtherReceipt As Boolean
        Dim CreditMoneySumStr As String

        Dim TempTableExt As String
        Dim sqlCmd As String
        Dim objCategory As CCategory
        Dim LevelList As DataTable
        Dim ProductNameStr As String
        Dim dump1 As String

        ' Preferences option 1 must return at least one row, since Rows(0) is read directly for
        ' ImportDataToCopyTable and EnableNotInRevenue.
        dtPref = objPref.PropertyInfo(OptionID:=1, objCnn:=objCnn)
        If (dtPref.Rows(0)("ImportDataToCopyTable") = 1) Then
            ' When ImportDataToCopyTable is 1, ShopCode becomes the shop ID left-padded with zeros
            ' to four digits and is appended to table names. ShopID 7 gives "0007", so the query
            ' reads paybycreditmoney0007. An ID of four or more digits gets no padding, because
            ' the loop range 1 To 0 or lower is empty.
            For i = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            ShopCode = ShopCode & ShopID.ToString
        Else
            ShopCode = ""
        End If

        CheckOtherReceipt = False
        ' EnableNotInRevenue may be missing or not convertible to Boolean; any exception leaves
        ' CheckOtherReceipt False.
        Try
            CheckOtherReceipt = dtPref.Rows(0).Item("EnableNotInRevenue")
        Catch Ex As Exception
            CheckOtherReceipt = False
        End Try

        ' With no shop, ZeroShopID lists "0" plus every product level ID returned for -999: levels
        ' 3 and 5 give "0,3,5". An empty level list leaves it empty. With a shop it is just that
        ' shop's ID.
        If (ShopID = 0) Then
            objCategory = New CCategory
            LevelList = objCategory.GetProductLevel(-999, objCnn)
            For i = 0 To LevelList.Rows.Count - 1
                ZeroShopID = ZeroShopID & "," & LevelList.Rows(i)("ProductLevelID").ToString
            Next
            If (ZeroShopID <> "") Then
                ZeroShopID = "0" & ZeroShopID
            End If
        Else
            ZeroShopID = ShopID.ToString
        End If
        ' A positive TransactionID and ComputerID pair restricts the report to that single
        ' transaction. Otherwise every document with DocType 8 is included.
        If (TransactionID > 0) And (ComputerID > 0) Then
            WhereCriteria = WhereCriteria & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            WhereCriteria = WhereCriteria & " AND a.DocType=8"
        End If

        ' This block runs only for a positive ShopID, and in that case ZeroShopID equals ShopID.
        ' The same shop condition goes into the order filter, the credit-money filter (unaliased
        ' ShopID) and the all-item filter.
        If (ShopID > 0) Then
            WhereCriteria = WhereCriteria & " AND a.ShopID IN (" & ZeroShopID & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND ShopID IN (" & ZeroShopID & ")"
            AllItemCriteria = AllItemCriteria & " AND a.ShopID IN (" & ZeroShopID & ")"
        End If

        ' StartDate and EndDate are spliced into the SQL as given, so callers pass them already
        ' formatted as SQL date expressions. The range includes the start and excludes the end, so
        ' a one-day report passes the following day as EndDate. Both must be non-empty for any
        ' date filter to apply.
        If (StartDate <> "") And (EndDate <> "") Then
            WhereCriteria = WhereCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            AllItemCriteria = AllItemCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        ' If neither a shop nor a date range was given, CreditMoneySumStr is still empty.
        ' Concatenating onto an uninitialised String yields text, and Trim of Nothing gives "".
        ' Both filters then become " AND 0=1", which matches no rows, so the credit-money totals
        ' come back empty instead of covering all dates.
        If (Trim(CreditMoneySumStr) = "") Then
            CreditMoneySumStr = " AND 0=1"
            AllItemCriteria = " AND 0=1"
        End If
        ListPayType = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        dump1 = DateTimeUtil.CurrentDateTime

        ' The suffix joins year, month, day, hour, minute, second and millisecond without padding.
        ' Each call therefore uses its own set of Dummy* table names, separate from calls made at
        ' other instants.
        TempTableExt = Now.Year.ToString & Now.Month.ToString & Now.Day.ToString & Now.Hour.ToString & Now.Minute.ToString & Now.Second.ToString & Now.Millisecond.ToString

        'For Credit Money
        SqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & _
            ShopCode & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & _
            CreditMoneySumStr & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        ' Totals credit-money payments with CreditMoneyStatusID 2 per pay type. The left join
        ' keeps pay types that are missing from paytype, with a NULL PayTypeName.
        PayByCreditMoney = objDB.List(SqlStr, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        ' Dropping first clears any table left with the same suffix before it is recreated.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleOrder_" & TempTableExt, objCnn)

        ' A regular table, not TEMPORARY, holding one row per order line. Its columns follow the
        ' exact order of the SELECT below, because INSERT ... SELECT fills columns by position,
        ' not by name.
        objDB.sqlExecute("create table DummySaleOrder_" & TempTableExt & " (OrderDetailID int, TransactionID int, ComputerID int, NoCustomer int, VATType tinyint, ProductID int ,TransactionStatusID int, OtherFoodName varchar(200), OrderStatusID int, ProductSetType int, TotalRetailPrice decimal(18,4), SalePrice decimal(18,4), Amount decimal(18,4), TotalPrice decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), OtherAmountDiscount decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4), ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), ReceiptID int, DocType int, OtherProductGroupID int )", objCnn)
        ' The (TransactionID, ComputerID) index serves the grouping and joins on the transaction
        ' key in the later staging queries.
        objDB.sqlExecute("ALTER TABLE DummySaleOrder_" & TempTableExt & " ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)
        ' Joins the transaction header a, the order detail b and the per-line price and discount
        ' row c on transaction, computer and order-detail IDs. No status or receipt condition is
        ' applied here, so lines of every TransactionStatusID are staged; later steps filter the
        ' status themselves.
        sqlCmd = "select b.OrderDetailID,a.TransactionID,a.ComputerID,a.NoCustomer,b.VATType,b.ProductID,a.TransactionStatusID,b.OtherFoodName,OrderStatusID,b.ProductSetType," & _
                 "c.TotalRetailPrice,c.SalePrice," & _
                 "b.Amount,c.TotalPrice," & _
                 "a.TransactionVAT,a.TransactionExcludeVAT,a.OtherAmountDiscount," & _
                 "c.MemberDiscount,c.StaffDiscount,c.CouponDiscount,c.VoucherDiscount,c.OtherPercentDiscount," & _
                 "c.EachProductOtherDiscount,c.PricePromotionDiscount," & _
                 "a.ServiceCharge,a.ServiceChargeVAT,a.ReceiptID,a.DocType,b.OtherProductGroupID " & _
                 "FROM OrderTransaction a, OrderDetail b, OrderDiscountDetail c " & _
                 "WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID " & WhereCriteria
        objDB.sqlExecute("insert into DummySaleOrder_" & TempTableExt & " " & sqlCmd, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        sqlCmd = "select * from BankName where 0=1"
        ' The pay-type list depends only on shop and date, not on the transaction or DocType
        ' filter.
        PayTypeList = getReport.GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        'For Insert Receipt Number
        Dim ReceiptID As String = ""
        Dim PTDiscount As String = "" 'OtherAmountDiscount


        ' One row per transaction, VAT type and customer count, carrying the total SalePrice of
        ' its staged lines.
        sqlCmd = "select TransactionID,ComputerID,VATType,NoCustomer,SUM(SalePrice) AS TotalExcludePrice FROM DummySaleOrder_" & TempTableExt & " GROUP BY TransactionID,ComputerID,VATType,NoCustomer"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport_" & TempTableExt, objCnn)

        objDB.sqlExecute("create table DummySaleReport_" & TempTableExt & " (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleReport_" & TempTableExt & " ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)
        ' The TotalExcludePrice alias is irrelevant here: by position it lands in the
        ' TotalProductSale column, and NoCustomer lands in the fourth column.
        objDB.sqlExecute("insert into DummySaleReport_" & TempTableExt & " " & sqlCmd, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        ' Maps each staged order line to the product ID it is reported under; both indexes serve
        ' the later joins on the line key and on NewProductID.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_" & TempTableExt, objCnn)
        objDB.sqlExecute("create table DummyProducts_" & TempTableExt & " (OrderDetailID int, TransactionID int, ComputerID int, NewProductID int)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts_" & TempTableExt & " ADD INDEX KeyIndex (OrderDetailID,TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts_" & TempTableExt & " ADD INDEX ProductKeyIndex (NewProductID)", objCnn)

        ' A product whose TakeAway value is above 1 is reported under the product with that ID.
        ' Product 120 with TakeAway 45 is counted as product 45, while TakeAway 0 or 1 keeps 120.
        ' Staged lines without a matching products row are not inserted.
        sqlCmd = "select OrderDetailID,TransactionID,ComputerID,IF(p.TakeAway>1,p.TakeAway,p.ProductID) As NewProductID from DummySaleOrder_" & TempTableExt & " a,products p where a.productid=p.productid "
        objDB.sqlExecute("insert into DummyProducts_" & TempTableExt & " " & sqlCmd, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        ProductNameStr = "p.ProductName"
        ' ProductNameLang 2 selects the alternate name column, aliased back to ProductName so the
        ' report builder reads the same column name either way.
        If (ProductNameLang = 2) Then
            ProductNameStr = "p.ProductName1 As ProductName"
        End If

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & TempTableExt, objCnn)
        ' AUTO_INCREMENT numbers each distinct product group code in code order (codes "A", "B",
        ' "C" get 1, 2, 3). The main query joins on the code to sort groups by this number.
        objDB.sqlExecute("create table DummyGroupOrdering_" & TempTableExt & " (GroupOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductGroupCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyGroupOrdering_" & TempTableExt & " (ProductGroupCode) select distinct(ProductGroupCode) from ProductGroup order by ProductGroupCode", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & TempTableExt, objCnn)
        ' Same numbering for department codes, giving the secondary sort key DeptOrdering.
        objDB.sqlExecute("create table DummyDeptOrdering_" & TempTableExt & " (DeptOrdering int NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductDeptCode varchar(100))", objCnn)
        objDB.sqlExecute("insert into DummyDeptOrdering_" & TempTableExt & " (ProductDeptCode) select distinct(ProductDeptCode) from ProductDept order by ProductDeptCode", objCnn)

        ' Per-product sales of completed receipts (ReceiptID above 0, TransactionStatusID 2,
        ' ProductSetType not -1 or -3). TotalRetailPrice counts the retail price for set types 0
        ' and up, SalePrice for type -4, and nothing for other negative types. Products,
        ' departments and groups are left-joined through DummyProducts, so lines with no product
        ' mapping still appear with NULL names.
        sqlCmd = "SELECT a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & ProductNameStr & _
        ", pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode,g1.GroupOrdering,d1.DeptOrdering,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(IF(b.ProductSetType>=0,c.TotalRetailPrice,IF(b.ProductSetType=-4,c.SalePrice,0))) AS TotalRetailPrice,SUM(SalePrice) AS SalePrice, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
        " FROM (ordertransaction" & ShopCode & " a, orderdetail" & ShopCode & " b , orderdiscountdetail" & ShopCode & " c)" & _
        " left outer join DummyProducts_" & TempTableExt & " dp ON c.OrderDetailID=dp.OrderDetailID AND c.TransactionID=dp.TransactionID AND a.ComputerID=dp.ComputerID" & _
        " left outer join Products p ON dp.NewProductID=p.ProductID" & _
        " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
        " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
        " left outer join DummyGroupOrdering_" & TempTableExt & " g1 on pg.ProductGroupCode=g1.ProductGroupCode" & _
        " left outer join DummyDeptOrdering_" & TempTableExt & " d1 ON pd.ProductDeptCode=d1.ProductDeptCode" & _
        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                     " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & WhereCriteria & " " & _
                     " GROUP BY a.TransactionStatusID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName" & _
                     ", pd.ProductDeptName,pg.ProductGroupName,pg.ProductGroupCode,pd.ProductDeptCode ORDER BY g1.GroupOrdering,d1.DeptOrdering,p.ProductName"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment_" & TempTableExt, objCnn)
        ' One row per staged transaction with TransactionStatusID 2, with Total as its line count.
        ' Collapsing to one row per transaction keeps the paydetail join below from repeating each
        ' payment once per order line. A three-line bill paid once would otherwise count that
        ' payment three times.
        objDB.sqlExecute("create table DummyPayment_" & TempTableExt & " (Total int, TransactionID int, ComputerID int)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyPayment_" & TempTableExt & " ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyPayment_" & TempTableExt & " select count(*),TransactionID,ComputerID from DummySaleOrder_" & TempTableExt & _
                         " where TransactionStatusID=2 group by TransactionID,ComputerID ", objCnn)

        ' Sums paydetail per pay type and per IsSale/IsVAT/IsOtherReceipt combination, for the
        ' staged completed transactions only. TotalPayDiscount rounds each row's prepaid discount
        ' to 2 places before summing: 250 at 3% adds 7.50. IsSale DESC lists the IsSale rows of a
        ' pay type first.
        SqlStr = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
                 " from DummyPayment_" & TempTableExt & " a, paydetail" & ShopCode & " b, paytype c" & _
                 " where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID" & _
                 " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

        ' Runs the per-product query built above; it must run before the work tables are dropped
        ' below.
        Dim dtPopulateData As DataTable = objDB.List(sqlCmd, objCnn)

        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime
        ' Reset before the builder is called so the result does not carry text or totals from the
        ' caller's earlier values.
        outputString = ""
        grandTotal = 0
        ' The payment query is executed inline as an argument, so it too reads DummyPayment while
        ' that table still exists.
        getReport.SaleReportByProduct(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtPopulateData, objDB.List(SqlStr, objCnn), PayByCreditMoney, objCnn)
        dump1 = dump1 & "<br>" & DateTimeUtil.CurrentDateTime

        ' These were created as ordinary tables, not TEMPORARY, so they remain in the database
        ' until these drops remove them.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts_" & TempTableExt, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleOrder_" & TempTableExt, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport_" & TempTableExt, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPayment_" & TempTableExt, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyGroupOrdering_" & TempTableExt, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDeptOrdering_" & TempTableExt, objCnn)

        SaleReports = outputString
    End Function

    ''' <summary>
    ''' Returns sales per department, or per product group when ShowGroup is set, for completed
    ''' receipts, with service charge and VAT spread over the lines. PaymentResult receives payment
    ''' totals per pay type and PayByCreditMoney the credit-money totals, both through ByRef.
    ''' outputString and grandTotal are reset to empty and zero at the end.
    ''' </summary>
    Public Function SaleReportByDept(ByVal ShowGroup As Boolean, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, ByRef PaymentResult As DataTable, ByRef PayByCreditMoney As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        Dim WhereCriteria As String = ""
        Dim ShopCode As String
        Dim i As Integer
        Dim SqlStr As String
        Dim CreditMoneySumStr As String
        Dim AllItemCriteriaByPayDetail As String
        Dim objPref As CPreferences = New CPreferences
        Dim dtPref As DataTable
        Dim ListPayType As String
        Dim ListProduceType As String = ""

        Dim sqlCmd As String

        ' Same option-1 lookup and four-digit ShopCode padding as in SaleReports; Rows(0) requires
        ' at least one preferences row.
        dtPref = objPref.PropertyInfo(OptionID:=1, objCnn:=objCnn)
        If (dtPref.Rows(0)("ImportDataToCopyTable") = 1) Then
            For i = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            ShopCode = ShopCode & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' A positive TransactionID and ComputerID pair restricts the report to that transaction;
        ' otherwise only DocType 8 documents are included.
        If (TransactionID > 0) And (ComputerID > 0) Then
            WhereCriteria = WhereCriteria & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        Else
            WhereCriteria = WhereCriteria & " AND a.DocType=8"
        End If

        ' The shop filter here uses ShopID itself; there is no product-level list for ShopID 0,
        ' which simply adds no shop condition.
        If (ShopID > 0) Then
            WhereCriteria = WhereCriteria & " AND a.ShopID IN (" & ShopID.ToString & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND ShopID IN (" & ShopID.ToString & ")"
            AllItemCriteriaByPayDetail = AllItemCriteriaByPayDetail & " AND a.ShopID IN (" & ShopID.ToString & ")"

        End If

        ' Dates are spliced into the SQL as given, start inclusive and end exclusive.
        If (StartDate <> "") And (EndDate <> "") Then
            WhereCriteria = WhereCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            AllItemCriteriaByPayDetail = AllItemCriteriaByPayDetail & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"

        End If
        ' With neither shop nor dates, both credit money and the line filter become " AND 0=1".
        ' DummySaleBeforeVAT is then empty, and because the department query inner-joins it, the
        ' department result is empty as well.
        If (Trim(CreditMoneySumStr) = "") Then
            CreditMoneySumStr = " AND 0=1"
            AllItemCriteriaByPayDetail = " AND 0=1"
        End If

        ListPayType = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        '================= For Credit Money ===============
        SqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & _
        ShopCode & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & _
        CreditMoneySumStr & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"
        ' Credit-money payments with status 2, totalled per pay type; returned to the caller
        ' through the ByRef parameter.
        PayByCreditMoney = objDB.List(SqlStr, objCnn)

        ' Per transaction and VAT type, the total SalePrice of lines whose ProductSetType is not
        ' -1, -3 or -6 and whose OrderStatusID is 1 or 5. This is the same line filter the
        ' department query uses, so c.SalePrice divided by this total is each line's share of the
        ' transaction-level amounts.
        sqlCmd = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & ShopCode & " a, OrderDetail" & ShopCode & " b, OrderDiscountDetail" & ShopCode & " c" & _
                 " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                 " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) " & WhereCriteria & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)

        ' A TEMPORARY table is visible only to this connection, which is why fixed names work
        ' here, unlike the suffixed tables of SaleReports. By position, the summed SalePrice fills
        ' TotalProductSale.
        objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummySaleReport ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummySaleReport " & sqlCmd, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        ' Per order line: TotalRetailPrice when OrderStatusID is 1 and zero for status 5, along
        ' with its HasServiceCharge flag. It uses AllItemCriteriaByPayDetail, which carries only
        ' the shop and date conditions, not the transaction or DocType condition.
        sqlCmd = "select a.transactionid,a.computerid,b.OrderDetailID,b.HasServiceCharge,IF(b.OrderStatusID = 1,c.TotalRetailPrice,0) AS SalePriceBeforeVAT " & _
        " FROM ordertransaction" & ShopCode & " a, orderdetail" & ShopCode & " b , orderdiscountdetail" & ShopCode & " c" & _
        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
        " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & AllItemCriteriaByPayDetail
        objDB.sqlExecute("create temporary table DummySaleBeforeVAT (TransactionID int, ComputerID int, OrderDetailID int, HasServiceCharge int, SaleBeforeVAT decimal(18,6))", objCnn)
        ' The primary key allows each order line only once, and the department query joins this
        ' table on the same three columns.
        objDB.sqlExecute("ALTER TABLE DummySaleBeforeVAT ADD PRIMARY KEY (TransactionID,ComputerID,OrderDetailID)", objCnn)
        objDB.sqlExecute("insert into DummySaleBeforeVAT " & sqlCmd, objCnn)

        ' Per transaction, the total pre-VAT value of the lines that carry service charge. It is
        ' the denominator when the transaction's service charge is spread over those lines.
        sqlCmd = "select transactionid,computerid,sum(SaleBeforeVAT) as TotalSaleBeforeVAT from DummySaleBeforeVAT WHERE HasServiceCharge=1 GROUP BY TransactionID,ComputerID"
        objDB.sqlExecute("create temporary table DummyServiceCharge (TransactionID int, ComputerID int, TotalSaleBeforeVAT decimal(18,6))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceCharge ADD PRIMARY KEY (TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("insert into DummyServiceCharge " & sqlCmd, objCnn)

        ' Maps order lines to their reporting product ID (TakeAway above 1 replaces the product
        ' ID). This query reads the unsuffixed base tables.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("create temporary table DummyProducts (OrderDetailID int, TransactionID int, ComputerID int, NewProductID int)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX KeyIndex (OrderDetailID,TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX ProductKeyIndex (NewProductID)", objCnn)

        sqlCmd = "select b.OrderDetailID,a.TransactionID,a.ComputerID,IF(p.TakeAway>1,p.TakeAway,p.ProductID) As NewProductID " & _
        "from ordertransaction a" & _
        ", orderdetail b" & _
        ", orderdiscountdetail c" & _
        ",products p" & _
        " where a.transactionid=b.transactionid" & _
        " and a.computerid=b.computerid" & _
        " and b.transactionid=c.transactionid" & _
        " and b.computerid=c.computerid" & _
        " and b.orderdetailid=c.orderdetailid" & _
        " and b.productid=p.productid " & WhereCriteria

        objDB.sqlExecute("insert into DummyProducts " & sqlCmd, objCnn)

        ' Per-department branch. A line whose OtherProductGroupID matches a product group is
        ' reported under that group, with department code "-" and name "Other". Service charge
        ' goes only to lines with HasServiceCharge, in proportion to SaleBeforeVAT: a charge of 30
        ' over lines worth 200 and 100 gives them 20 and 10.
        If Not (ShowGroup) Then
            ' f.TotalProductSale is per transaction and VAT type, so
            ' c.SalePrice/f.TotalProductSale is the line's share. For VATType 1 with nonzero
            ' TransactionVAT, the line loses its share of (TransactionVAT − TransactionExcludeVAT
            ' − ServiceChargeVAT) and of OtherAmountDiscount. Example: SalePrice 60 of 100, VAT
            ' 21, exclude 0, service-charge VAT 1, discount 10 gives ProductVAT 12,
            ' CompensateOtherDiscount 6 and SalePriceBeforeVAT 42. For VATType 2 with zero
            ' TransactionVAT, the excluded-VAT share is added instead; otherwise only the discount
            ' share is removed.
            sqlCmd = "SELECT IF(pg2.ProductGroupID is not NULL,'-',pd.ProductDeptCode) As ProductDeptCode,IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupCode,pg.ProductGroupCode) As ProductGroupCode" & _
                    ", IF(pg2.ProductGroupID is not NULL,'Other',pd.ProductDeptName) As ProductDeptName,IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupName,pg.ProductGroupName) As ProductGroupName" & _
                    ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge" & _
                    ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT" & _
                    ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT" & _
                    ",SUM(b.Amount) AS Amount" & _
                    ",SUM(c.TotalPrice) AS TotalPrice" & _
                    ",SUM(c.TotalRetailPrice) AS TotalRetailPrice" & _
                    ",SUM(f.TotalProductSale) AS TotalProductSale" & _
                    ", SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT" & _
                    ",  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT" & _
                    ", SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT" & _
                    ", SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount" & _
                    ", SUM(c.MemberDiscount) AS MemberDiscount" & _
                    ", SUM(c.StaffDiscount) AS StaffDiscount" & _
                    ", SUM(c.CouponDiscount) AS CouponDiscount" & _
                    ", SUM(c.VoucherDiscount) AS VoucherDiscount" & _
                    ", SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                    ", SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                    ", SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                    ", SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
                    " FROM (ordertransaction" & ShopCode & " a, orderdetail" & ShopCode & " b , orderdiscountdetail" & ShopCode & " c , DummySaleReport f, DummySaleBeforeVAT aa)" & _
                    " left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID" & _
                    " left outer join DummyProducts dp ON b.OrderDetailID=dp.OrderDetailID AND b.TransactionID=dp.TransactionID AND b.ComputerID=dp.ComputerID" & _
                    " left outer join Products p ON dp.NewProductID=p.ProductID" & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
                    " left outer join ProductGroup pg2 ON b.OtherProductGroupID=pg2.ProductGroupID" & _
                    " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                    " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                    " AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" & _
                    " AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID" & _
                    " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & WhereCriteria & _
                    "  GROUP BY  pd.ProductDeptName,pg.ProductGroupName,pd.ProductDeptCode,pg.ProductGroupCode,pg2.ProductGroupCode,pg2.ProductGroupName" & _
                    " ORDER BY ProductGroupCode,ProductDeptCode"
        Else
            ' The columns follow the order of the group SELECT below, since INSERT ... SELECT
            ' fills them by position.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyReportByGroup", objCnn)
            objDB.sqlExecute("create temporary table DummyReportByGroup (ProductGroupCode varchar(100),ProductGroupName varchar(200),ProductDeptCode varchar(100),ProductDeptName varchar(200),ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), Amount decimal(18,4), TotalPrice decimal(18,4), TotalRetailPrice decimal(18,4), TotalProductSale decimal(18,4), TransactionIncludeVAT decimal(18,4), SalePriceBeforeVAT decimal(18,4), ProductVAT decimal(18,4), CompensateOtherDiscount decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4), CouponDiscount decimal(18,4), VoucherDiscount decimal(18,4), OtherPercentDiscount decimal(18,4), EachProductOtherDiscount decimal(18,4), PricePromotionDiscount decimal(18,4), ProductExcludeVAT decimal(18,4))", objCnn)
            ' Group summary. Every row gets ProductGroupCode "000" and the caption "Summary for
            ' Product Group", while the department columns carry the group's code and name. Lines
            ' assigned to another group through OtherProductGroupID take that group's code and
            ' name. The allocation and VAT expressions match the per-department branch.
            sqlCmd = "SELECT '000' AS ProductGroupCode, 'Summary for Product Group' AS ProductGroupName,IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupCode,pg.ProductGroupCode) AS ProductDeptCode,IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupName,pg.ProductGroupName) AS ProductDeptName" & _
                    ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceCharge/bb.TotalSaleBeforeVAT)) AS ServiceCharge" & _
                    ",SUM(IF(b.HasServiceCharge=0,0,aa.SaleBeforeVAT*a.ServiceChargeVAT/bb.TotalSaleBeforeVAT)) AS ServiceChargeVAT" & _
                    ",SUM(b.Amount) AS Amount" & _
                    ",SUM(c.TotalPrice) AS TotalPrice" & _
                    ",SUM(c.TotalRetailPrice) AS TotalRetailPrice" & _
                    ",SUM(f.TotalProductSale) AS TotalProductSale" & _
                    ", SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT" & _
                    ",  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT" & _
                    ", SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT" & _
                    ", SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount" & _
                    ", SUM(c.MemberDiscount) AS MemberDiscount" & _
                    ", SUM(c.StaffDiscount) AS StaffDiscount" & _
                    ", SUM(c.CouponDiscount) AS CouponDiscount" & _
                    ", SUM(c.VoucherDiscount) AS VoucherDiscount" & _
                    ", SUM(c.OtherPercentDiscount) AS OtherPercentDiscount" & _
                    ", SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount" & _
                    ", SUM(c.PricePromotionDiscount) AS PricePromotionDiscount" & _
                    ", SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
                    " FROM (ordertransaction" & ShopCode & " a, orderdetail" & ShopCode & " b , orderdiscountdetail" & ShopCode & " c , DummySaleReport f, DummySaleBeforeVAT aa)" & _
                    " left outer join dummyservicecharge bb ON a.TransactionID=bb.TransactionID AND a.ComputerID=bb.ComputerID" & _
                    " left outer join DummyProducts dp ON b.OrderDetailID=dp.OrderDetailID AND b.TransactionID=dp.TransactionID AND b.ComputerID=dp.ComputerID" & _
                    " left outer join Products p ON dp.NewProductID=p.ProductID" & _
                    " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                    " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
                    " left outer join ProductGroup pg2 ON b.OtherProductGroupID=pg2.ProductGroupID" & _
                    " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                    " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                    " AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" & _
                    " AND a.TransactionID=aa.TransactionID AND a.ComputerID=aa.ComputerID AND b.OrderDetailID=aa.OrderDetailID" & _
                    " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3,-6) AND b.OrderStatusID IN (1,5) AND a.TransactionStatusID=2 " & WhereCriteria & _
                    "  GROUP BY  pg.ProductGroupName,pg.ProductGroupCode" & _
                    " ORDER BY ProductDeptCode"
            ' The rows are first staged because the override above can give separately grouped
            ' rows the same displayed code and name.
            objDB.sqlExecute("insert into DummyReportByGroup " & sqlCmd, objCnn)
            ' Re-sums the staged rows by their four label columns, so rows that display the same
            ' group collapse into one. The result is ordered by group code, which is held in
            ' ProductDeptCode.
            sqlCmd = "select ProductGroupCode,ProductGroupName,ProductDeptCode,ProductDeptName,SUM(ServiceCharge) As ServiceCharge, SUM(ServiceChargeVAT) As ServiceChargeVAT, SUM(Amount) As Amount, SUM(TotalPrice) As TotalPrice, SUM(TotalRetailPrice) As TotalRetailPrice, SUM(TotalProductSale) As TotalProductSale, SUM(TransactionIncludeVAT) As TransactionIncludeVAT, SUM(SalePriceBeforeVAT) As SalePriceBeforeVAT, SUM(ProductVAT) As ProductVAT, SUM(CompensateOtherDiscount) As CompensateOtherDiscount, SUM(MemberDiscount) As MemberDiscount, SUM(StaffDiscount) As StaffDiscount, SUM(CouponDiscount) As CouponDiscount, SUM(VoucherDiscount) As VoucherDiscount, SUM(OtherPercentDiscount) As OtherPercentDiscount, SUM(EachProductOtherDiscount) As EachProductOtherDiscount, SUM(PricePromotionDiscount) As PricePromotionDiscount, SUM(ProductExcludeVAT) As ProductExcludeVAT from DummyReportByGroup group by ProductGroupCode,ProductGroupName,ProductDeptCode,ProductDeptName Order By ProductDeptCode"
        End If

        ' Payment totals per pay type for completed transactions under the same filters. Each
        ' ordertransaction row appears once, so each paydetail row is counted once.
        SqlStr = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
                " from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c" & _
                " where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & WhereCriteria & _
                " group by b.PayTypeID,c.PayType,IsSale, IsVAT order by b.PayTypeID,c.PayType,IsSale DESC"
        PaymentResult = objDB.List(SqlStr, objCnn)

        ' The department or group table built above becomes the return value; all work tables must
        ' still exist when it runs.
        SaleReportByDept = objDB.List(sqlCmd, objCnn)

        ' The work tables are dropped after both result queries have run.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceCharge", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleBeforeVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyNoVAT", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyReportByGroup", objCnn)
        outputString = ""
        grandTotal = 0
    End Function
    ''' <summary>
    ''' Same per-product report as SaleReports, but it also restricts the transactions by the hour
    ''' and minute of OpenTime. It reads the base tables directly into connection-temporary work
    ''' tables. The product query and the call to getReport.SaleReportByProductByTime run only when
    ''' ReportByProduct is set.
    ''' </summary>
    Public Function SaleReportsByTime(ByRef PayTypeList As DataTable, ByRef outputString As String, ByRef grandTotal As Double, ByRef VATTotal As Double, ByRef GraphData As DataSet, _
    ByVal ShowSummary As Boolean, _
    ByVal GrayBGColor As String, _
    ByVal AdminBGColor As String, _
    ByVal LangID As Integer, _
    ByVal ViewOption As Integer, _
    ByVal ReportByBill As Boolean, _
    ByVal ReportByProduct As Boolean, _
    ByVal ReportByTime As Boolean, _
    ByVal GroupByParam As Integer, _
    ByVal StartDate As String, _
    ByVal EndDate As String, _
    ByVal StartTimeHour As String, _
    ByVal StartTimeMinute As String, _
    ByVal EndTimeHour As String, _
    ByVal EndTimeMinute As String, _
    ByVal ShopID As Integer, _
    ByVal TransactionID As Integer, _
    ByVal ComputerID As Integer, _
    ByVal DisplaySummary As Boolean, _
    ByVal ExpandReceipt As Boolean, _
    ByVal DisplayGraph As Boolean, _
    ByVal ProductNameLang As Integer, ByVal objCnn As Odbc.OdbcConnection) As String
        Dim WhereCriteria As String = ""
        Dim ShopCode As String = ""
        Dim ZeroShopID As String = ""
        Dim i As Integer
        Dim SqlStr As String
        Dim PayByCreditMoney As DataTable
        Dim AllItemCriteria As String
        Dim ListPayType As String
        Dim objPref As CPreferences = New CPreferences
        Dim dtPref As DataTable
        Dim CheckOtherReceipt As Boolean
        Dim CreditMoneySumStr As String

        Dim TempTableExt As String
        Dim sqlCmd As String
        Dim objCategory As CCategory
        Dim LevelList As DataTable
        Dim ProductNameStr As String

        ' Same preference lookup, shop padding and product-level list as in SaleReports.
        dtPref = objPref.PropertyInfo(OptionID:=1, objCnn:=objCnn)
        If (dtPref.Rows(0)("ImportDataToCopyTable") = 1) Then
            For i = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            ShopCode = ShopCode & ShopID.ToString
        Else
            ShopCode = ""
        End If

        CheckOtherReceipt = False
        Try
            CheckOtherReceipt = dtPref.Rows(0).Item("EnableNotInRevenue")
        Catch Ex As Exception
            CheckOtherReceipt = False
        End Try

        If (ShopID = 0) Then
            objCategory = New CCategory
            LevelList = objCategory.GetProductLevel(-999, objCnn)
            For i = 0 To LevelList.Rows.Count - 1
                ZeroShopID = ZeroShopID & "," & LevelList.Rows(i)("ProductLevelID").ToString
            Next
            If (ZeroShopID <> "") Then
                ZeroShopID = "0" & ZeroShopID
            End If
        Else
            ZeroShopID = ShopID.ToString
        End If
        ' Unlike SaleReports, there is no DocType 8 restriction here: without a specific
        ' transaction, every DocType within the other filters is included.
        If (TransactionID > 0) And (ComputerID > 0) Then
            WhereCriteria = WhereCriteria & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If

        ' Reached only for a positive ShopID, where ZeroShopID is that shop's ID.
        If (ShopID > 0) Then
            WhereCriteria = WhereCriteria & " AND a.ShopID IN (" & ZeroShopID & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND ShopID IN (" & ZeroShopID & ")"
            AllItemCriteria = AllItemCriteria & " AND a.ShopID IN (" & ZeroShopID & ")"
        End If

        If (StartDate <> "") And (EndDate <> "") Then
            WhereCriteria = WhereCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
            CreditMoneySumStr = CreditMoneySumStr & " AND (PayDate >= " & StartDate & " AND PayDate < " & EndDate & ")"
            AllItemCriteria = AllItemCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim StartTime As String
        Dim EndTime As String

        StartTime = ""
        EndTime = ""

        ' The hour and minute are joined without padding and compared as seconds of the day,
        ' inclusive: 9 and 5 give "9:5:0", which TIME_TO_SEC turns into 32700. Each bound is added
        ' only when both of its parts are numeric. A start later than the end matches nothing,
        ' because the window does not wrap past midnight.
        If (IsNumeric(StartTimeHour) And IsNumeric(StartTimeMinute)) Then
            StartTime = StartTimeHour & ":" & StartTimeMinute & ":0"
            WhereCriteria = WhereCriteria & " AND ( TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & StartTime & "') )"
        End If

        If (IsNumeric(EndTimeHour) And IsNumeric(EndTimeMinute)) Then
            EndTime = EndTimeHour & ":" & EndTimeMinute & ":0"
            WhereCriteria = WhereCriteria & " AND ( TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & EndTime & "') )"
        End If

        ' The time window was added only to WhereCriteria, so the credit-money totals stay
        ' filtered by shop and date alone. With neither of those, they become " AND 0=1".
        If (Trim(CreditMoneySumStr) = "") Then
            CreditMoneySumStr = " AND 0=1"
            AllItemCriteria = " AND 0=1"
        End If
        ListPayType = " a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,b.OrderDetailID,d.PayTypeID"

        'For Credit Money
        SqlStr = "select sum(payamount) AS TotalPay, sum(PaymentVAT) AS TotalVAT, a.PayTypeID,b.PayType AS PayTypeName from paybycreditmoney" & _
            ShopCode & " a left outer join paytype b ON a.PayTypeID=b.TypeID where a.CreditMoneyStatusID=2 " & _
            CreditMoneySumStr & " group by a.PayTypeID,b.PayType order by a.PayTypeID,b.PayType"

        ' Credit-money payments with status 2 per pay type, which are later passed to the report
        ' builder.
        PayByCreditMoney = objDB.List(SqlStr, objCnn)

        'For Check Bank Name
        SqlStr = "select * from BankName where 0=1"
        ' The pay-type list is filtered by shop and date only, not by the time window.
        PayTypeList = getReport.GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        TempTableExt = ""
        ProductNameStr = ""

        ' The work tables are built when ReportByProduct is set, or when ViewOption 0 is combined
        ' with ExpandReceipt.
        If (ReportByProduct) Or (Not ReportByProduct And ViewOption = 0 And ExpandReceipt = True) Then
            ' Per transaction and VAT type, the SalePrice total of lines whose ProductSetType is
            ' not -1 or -3. Unlike the department report, no OrderStatusID filter applies. This
            ' total is the denominator for each line's share of VAT and discount.
            sqlCmd = "select a.TransactionID,a.ComputerID,b.VATType,NoCustomer,SUM(c.SalePrice) AS TotalExcludePrice FROM OrderTransaction" & ShopCode & " a, OrderDetail" & ShopCode & " b, OrderDiscountDetail" & ShopCode & " c" & _
                     " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.OrderDetailID=c.OrderDetailID AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID" & _
                     " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) " & WhereCriteria & " GROUP BY a.TransactionID,a.ComputerID,b.VATType,NoCustomer"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleReport", objCnn)
            objDB.sqlExecute("create temporary table DummySaleReport (TransactionID int, ComputerID int, VATType tinyint, NoCustomer int ,TotalProductSale decimal(18,4))", objCnn)
            objDB.sqlExecute("ALTER TABLE DummySaleReport ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)

            objDB.sqlExecute("insert into DummySaleReport " & sqlCmd, objCnn)

            objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
            objDB.sqlExecute("create temporary table DummyProducts (OrderDetailID int, TransactionID int, ComputerID int, NewProductID int)", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX KeyIndex (OrderDetailID,TransactionID,ComputerID)", objCnn)
            objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX ProductKeyIndex (NewProductID)", objCnn)

            ' Maps each line matching the filters to its reporting product (TakeAway above 1
            ' replaces the ID). WhereCriteria already includes the time window.
            sqlCmd = "select b.OrderDetailID,a.TransactionID,a.ComputerID,IF(p.TakeAway>1,p.TakeAway,p.ProductID) As NewProductID " & _
            "from ordertransaction a" & _
            ", orderdetail b" & _
            ", orderdiscountdetail c" & _
            ",products p" & _
            " where a.transactionid=b.transactionid" & _
            " and a.computerid=b.computerid" & _
            " and b.transactionid=c.transactionid" & _
            " and b.computerid=c.computerid" & _
            " and b.orderdetailid=c.orderdetailid" & _
            " and b.productid=p.productid " & WhereCriteria

            objDB.sqlExecute("insert into DummyProducts " & sqlCmd, objCnn)

            ' Only this path queries and builds the report from the staged tables.
            If (ReportByProduct) Then
                ProductNameStr = "p.ProductName"
                If (ProductNameLang = 2) Then
                    ProductNameStr = "p.ProductName1 As ProductName"
                End If

                ' Per reporting product, with VAT and the other-amount discount split by each
                ' line's SalePrice share, using the same formulas as the department report. Lines
                ' assigned through OtherProductGroupID get department ID 0, name "Other" and that
                ' group. Rows are ordered by group ID, then department ID, then product name.
                sqlCmd = "SELECT a.TransactionStatusID,dp.NewProductID As ProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode," & _
                ProductNameStr & _
                ", IF(pg2.ProductGroupID is not NULL,0,p.ProductDeptID) As ProductDeptID,IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupID,pd.ProductGroupID) As ProductGroupID, IF(pg2.ProductGroupID is not NULL,'Other',pd.ProductDeptName) As ProductDeptName,IF(pg2.ProductGroupID is not NULL, pg2.ProductGroupName,pg.ProductGroupName) As ProductGroupName,SUM(b.Amount) AS Amount,SUM(c.TotalPrice) AS TotalPrice,SUM(c.TotalRetailPrice) AS TotalRetailPrice,SUM(f.TotalProductSale) AS TotalProductSale, SUM(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)) AS TransactionIncludeVAT" & _
                ",  SUM(IF(b.VATType=1 , IF(a.TransactionVAT = 0, c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),(c.SalePrice-(Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)), IF(b.VATType=2 and a.TransactionVAT=0,c.SalePrice+(Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale)-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale),c.SalePrice-(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale)))) AS SalePriceBeforeVAT" & _
                ", SUM(IF(b.VATType=1, IF(a.TransactionVAT = 0, 0, (Round(a.TransactionVAT,2)-Round(a.TransactionExcludeVAT,2)-Round(ServiceChargeVAT,2))*c.SalePrice/f.TotalProductSale), IF(b.VATType=2,IF(a.TransactionVAT = 0, 0, Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale),0))) AS ProductVAT" & _
                ", SUM(c.SalePrice*a.OtherAmountDiscount/f.TotalProductSale) AS CompensateOtherDiscount, SUM(c.MemberDiscount) AS MemberDiscount, SUM(c.StaffDiscount) AS StaffDiscount, SUM(c.CouponDiscount) AS CouponDiscount, SUM(c.VoucherDiscount) AS VoucherDiscount, SUM(c.OtherPercentDiscount) AS OtherPercentDiscount, SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount, SUM(c.PricePromotionDiscount) AS PricePromotionDiscount, SUM(IF(b.VATType=2,Round(a.TransactionExcludeVAT,2)*c.SalePrice/f.TotalProductSale,0)) AS ProductExcludeVAT" & _
                " FROM (ordertransaction" & ShopCode & " a, orderdetail" & ShopCode & " b , orderdiscountdetail" & ShopCode & " c , DummySaleReport f)" & _
                " left outer join DummyProducts dp ON b.OrderDetailID=dp.OrderDetailID AND b.TransactionID=dp.TransactionID AND b.ComputerID=dp.ComputerID" & _
                " left outer join Products p ON dp.NewProductID=p.ProductID" & _
                " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
                " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
                " left outer join ProductGroup pg2 ON b.OtherProductGroupID=pg2.ProductGroupID" & _
                " WHERE" & _
                " a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
                " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
                " AND a.TransactionID=f.TransactionID AND a.ComputerID=f.ComputerID AND b.VATType=f.VATType" & _
                " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & WhereCriteria & _
                "  GROUP BY a.TransactionStatusID,dp.NewProductID,b.OtherFoodName,b.OrderStatusID,b.ProductSetType,b.VATType, p.ProductCode,p.ProductName" & _
                    ", p.ProductDeptID,pd.ProductGroupID, pd.ProductDeptName,pg.ProductGroupName,pg2.ProductGroupID" & _
                    " ORDER BY ProductGroupID,ProductDeptID,p.ProductName"


                ' Payment totals per pay type and per sale/VAT/other-receipt flags for completed
                ' transactions in the same filters, including the time window.
                SqlStr = "select b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT, IsOtherReceipt" & _
                        " from ordertransaction" & ShopCode & " a, paydetail" & ShopCode & " b, paytype c" & _
                        " where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID and a.TransactionStatusID=2 " & WhereCriteria & _
                        " group by b.PayTypeID,c.PayType,IsSale, IsVAT, IsOtherReceipt order by b.PayTypeID,c.PayType,IsSale DESC"

                ' Must run while DummySaleReport and DummyProducts still exist, because the
                ' product query joins both.
                Dim dtPopulateData As DataTable = objDB.List(sqlCmd, objCnn)

                outputString = ""
                grandTotal = 0
                ' The payment query runs inline while the work tables exist; outputString,
                ' grandTotal and VATTotal were reset or passed just before.
                getReport.SaleReportByProductByTime(outputString, grandTotal, VATTotal, ShowSummary, GrayBGColor, AdminBGColor, ShopID, ViewOption, StartDate, EndDate, dtPopulateData, objDB.List(SqlStr, objCnn), PayByCreditMoney, objCnn)

                objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)

                ' The return value is set only on this path.
                SaleReportsByTime = outputString
            Else
            End If

        Else

        End If

    End Function

    ''' <summary>
    ''' Ranks sales for the shop, date and member-discount filters, choosing the level from the
    ''' arguments: by product group when GroupID is 0, by department within a group, or by product
    ''' within a department. GroupingByReport stages the grouped rows into DummyOutput. This method
    ''' re-sums them into returnData by name, code and ID in descending TotalSale order, and sets
    ''' grandTotal to the sum of those totals.
    ''' </summary>
    Public Function SharingSaleReports(ByRef returnData As DataTable, ByRef grandTotal As Double, ByRef GraphData As DataSet, _
    ByVal StartDate As String, _
    ByVal EndDate As String, _
    ByVal ShopID As Integer, _
    ByVal GroupID As Integer, ByVal DeptID As Integer, _
    ByVal DisplayGraph As Boolean, _
    ByVal LangID As Integer, ByVal MemberIDList As String, ByVal objCnn As Odbc.OdbcConnection) As String

        Dim WhereCriteria As String = ""
        Dim ShopCode As String
        Dim ExtraCondition As String = ""
        Dim i As Integer
        Dim ProductDeptID, ProductGroupID As String
        Dim ProductNameStr As String
        Dim NewPID, NewProductID As String
        Dim NewPName As String
        Dim NewPCode As String
        Dim dt As DataTable
        Dim NewTotalSale, TotalSale As Double
        Dim NewCode, NewName As String
        Dim NewPID2 As String
        Dim iRec As Integer
        Dim KeyString As String
        Dim ExtraGroupString As String = ""

        Dim objPref As CPreferences = New CPreferences
        Dim dtPref As DataTable

        dtPref = objPref.PropertyInfo(OptionID:=1, objCnn:=objCnn)
        If (dtPref.Rows(0)("ImportDataToCopyTable") = 1) Then
            For i = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            ShopCode = ShopCode & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' Shop and member filters go into WhereCriteria, which GroupingByReport applies both when
        ' staging product mappings and in the main query.
        If (ShopID > 0) Then
            WhereCriteria = WhereCriteria & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' Only digits and commas survive cleaning, so " 12, 7;x" becomes "12,7" before it enters
        ' the IN list.
        If (Trim(MemberIDList) <> "") Then
            WhereCriteria = WhereCriteria & " AND a.MemberDiscountID IN (" & CleanIDList(MemberIDList) & ")"
        End If

        ' A positive GroupID matches lines whose product belongs to the group, or whose
        ' OtherProductGroupID names it. This condition references the joined tables, so it is
        ' passed as ExtraQuery.
        If (GroupID > 0) Then
            ExtraCondition = ExtraCondition & " AND (pg.ProductGroupID IN (" & GroupID.ToString & ") Or pg2.ProductGroupID IN (" & GroupID.ToString & "))"
        End If
        ' The department filter uses the product's department only, so lines assigned through
        ' OtherProductGroupID, whose department is shown as "Other", are excluded when DeptID is
        ' set.
        If (DeptID > 0) Then
            ExtraCondition = ExtraCondition & " AND pd.ProductDeptID IN (" & DeptID.ToString & ")"
        End If

        ' Dates are spliced as given, with the start included and the end excluded; both must be
        ' present for the range to apply.
        If (StartDate <> "") And (EndDate <> "") Then
            WhereCriteria = WhereCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        Dim GroupOrdering As String
        GroupOrdering = " SalePriceBeforeVAT desc, totalAmount desc "

        '======================== Grouping Report =================================
        Dim gSelect, gGroupBy, gOrderBy As String
        ' Group level: a line with a matching OtherProductGroupID is labelled with that group's
        ' name, code and ID, otherwise with its product's group. Grouping is still on the
        ' product's group.
        If (GroupID = 0) Then
            gSelect = "IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupName,pg.ProductGroupName) As PName" & _
            ",IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupCode,pg.ProductGroupCode) As PCode" & _
            ",IF(pg2.ProductGroupID is not NULL,pg2.ProductGroupID,pg.ProductGroupID) AS PID"
            gGroupBy = "pg.ProductGroupID,pg.ProductGroupName,pg.ProductGroupCode"
            gOrderBy = " Order By pg.ProductGroupName"
        Else
            ' Department level within the chosen group: lines assigned through OtherProductGroupID
            ' show as "Other" with code "-" and ID 0. pg2.ProductGroupID in the GROUP BY keeps
            ' them apart from the product's own department.
            If (DeptID = 0) Then
                gSelect = "IF(pg2.ProductGroupID is not NULL,'Other',pd.ProductDeptName) As PName,IF(pg2.ProductGroupID is not NULL,'-',pd.ProductDeptCode) As PCode," & _
                "IF(pg2.ProductGroupID is not NULL,0,pd.ProductDeptID) AS PID"
                gGroupBy = "pd.ProductDeptID,pd.ProductDeptName,pd.ProductDeptCode,pg2.ProductGroupID"
                gOrderBy = " Order By pd.ProductDeptName"
            Else
                ' Product level: products are keyed by NewProductID, so a product whose TakeAway
                ' redirects it is counted under the target product.
                gSelect = "p.ProductName As PName,p.ProductCode As PCode,dp.NewProductID AS PID"
                gGroupBy = "dp.NewProductID,p.ProductName,p.ProductCode"
                gOrderBy = " Order By p.ProductName"
            End If
        End If

        ' Fills the temporary DummyOutput table; the returned DataTable is not used.
        GroupingByReport(WhereCriteria, ExtraCondition, gSelect, gGroupBy, gOrderBy, objCnn)
        '==========================================================================

        grandTotal = 0
        TotalSale = 0
        ' Re-grouping by the displayed name, code and ID merges rows that the GROUP BY kept apart
        ' but that show the same labels. For example, two underlying product groups both shown
        ' under one other-group label end up in a single row.
        returnData = objDB.List("select PName,PCode,PID,SUM(TotalSale) As TotalSale from DummyOutput group by PName,PCode,PID order by TotalSale Desc", objCnn)
        ' grandTotal adds each returned TotalSale, so it equals the total across all rows of
        ' returnData.
        For iRec = 0 To returnData.Rows.Count - 1
            grandTotal = grandTotal + returnData.Rows(iRec)("TotalSale")
        Next

        ' Both work tables are temporary, but they are dropped so a later call on the same
        ' connection starts clean.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
    End Function

    ''' <summary>
    ''' Stages product mappings and writes grouped quantity and sales totals into the temporary
    ''' table DummyOutput, which the caller reads and drops. AdditionalQuery must reference only a
    ''' (the transaction header), because it is also used in the staging query where only a, b, c
    ''' and p exist. SelectString must yield exactly three columns: name, code, then ID.
    ''' </summary>
    Public Function GroupingByReport(ByVal AdditionalQuery As String, ByVal ExtraQuery As String, ByVal SelectString As String, ByVal GroupByString As String, ByVal OrderByString As String, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        '===================== Populate prepare data ===============================
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
        ' Temporary, so it is private to this connection; the indexes serve the join on the line
        ' key and the join to Products.
        objDB.sqlExecute("create temporary table DummyProducts (OrderDetailID int, TransactionID int, ComputerID int, NewProductID int)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX KeyIndex (OrderDetailID,TransactionID,ComputerID)", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyProducts ADD INDEX ProductKeyIndex (NewProductID)", objCnn)

        Dim sqlCmd As String
        ' Maps every order line passing AdditionalQuery to its reporting product, using TakeAway
        ' when it is above 1 and the product ID otherwise.
        sqlCmd = "select b.OrderDetailID,a.TransactionID,a.ComputerID,IF(p.TakeAway>1,p.TakeAway,p.ProductID) As NewProductID " & _
        "from ordertransaction a" & _
        ", orderdetail b" & _
        ", orderdiscountdetail c" & _
        ",products p" & _
        " where a.transactionid=b.transactionid" & _
        " and a.computerid=b.computerid" & _
        " and b.transactionid=c.transactionid" & _
        " and b.computerid=c.computerid" & _
        " and b.orderdetailid=c.orderdetailid" & _
        " and b.productid=p.productid " & AdditionalQuery

        objDB.sqlExecute("insert into DummyProducts " & sqlCmd, objCnn)

        ' Adds quantity and sales totals to the caller's label columns for completed receipts with
        ' ProductSetType not -1 or -3. ExtraQuery is applied only here, because it may reference
        ' pd, pg and pg2, which exist only in this join. The base tables are read without any
        ' ShopCode suffix.
        sqlCmd = "SELECT " & SelectString & ",SUM(b.Amount) As TotalQty,SUM(SalePrice) As TotalSale FROM (ordertransaction a, orderdetail b" & _
        " , orderdiscountdetail c)" & _
        " left outer join DummyProducts dp ON b.OrderDetailID=dp.OrderDetailID AND b.TransactionID=dp.TransactionID AND b.ComputerID=dp.ComputerID" & _
        " left outer join Products p ON dp.NewProductID=p.ProductID" & _
        " left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID" & _
        " left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID" & _
        " left outer join ProductGroup pg2 ON b.OtherProductGroupID=pg2.ProductGroupID" & _
        " WHERE a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID" & _
        " AND b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID" & _
        " AND a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) AND a.TransactionStatusID=2 " & AdditionalQuery & ExtraQuery & _
        "  GROUP BY " & GroupByString & _
        OrderByString

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
        ' TotalQty is kept to 2 decimals and TotalSale to 6; PName and PCode hold up to 100
        ' characters.
        objDB.sqlExecute("create temporary table DummyOutput (PName varchar(100), PCode varchar(100), PID int, TotalQty decimal(18,2), TotalSale decimal(18,6))", objCnn)
        ' The insert fills columns by position, so the SELECT order label, code, ID, TotalQty,
        ' TotalSale must match the table.
        objDB.sqlExecute("insert into DummyOutput " & sqlCmd, objCnn)
    End Function

    ''' <summary>
    ''' Lists the best or worst sellers by product, at most NumDisplay rows, for the shop, member,
    ''' group, department, date and time filters. grandTotal and grandTotalQty are summed over every
    ''' product that matches, not only the rows returned.
    ''' </summary>
    Public Function TopSaleReports(ByRef returnData As DataTable, ByRef grandTotalQty As Double, ByRef grandTotal As Double, ByRef GraphData As DataSet, _
    ByVal GroupByParam As Integer, _
    ByVal StartDate As String, _
    ByVal EndDate As String, _
    ByVal StartTime As String, _
    ByVal EndTime As String, _
    ByVal ShopID As Integer, _
    ByVal GroupID As Integer, ByVal DeptID As Integer, ByVal NumDisplay As Integer, _
    ByVal DisplayGraph As Boolean, _
    ByVal LangID As Integer, ByVal MemberIDList As String, ByVal ProductNameLang As Integer, ByVal objCnn As Odbc.OdbcConnection) As String

        Dim WhereCriteria As String = ""
        Dim ShopCode As String
        Dim ExtraCondition As String = ""
        Dim i As Integer
        Dim ProductDeptID, ProductGroupID As String
        Dim sql As String
        Dim ProductNameStr As String
        Dim NewPID, NewProductID As String
        Dim NewPName As String
        Dim NewPCode As String
        Dim dt As DataTable
        Dim NewTotalSale, TotalSale As Double
        Dim NewQty, TotalQty As Double
        Dim NewCode, NewName As String
        Dim NewPID2 As String
        Dim iRec As Integer

        Dim objPref As CPreferences = New CPreferences
        Dim dtPref As DataTable

        dtPref = objPref.PropertyInfo(OptionID:=1, objCnn:=objCnn)
        If (dtPref.Rows(0)("ImportDataToCopyTable") = 1) Then
            For i = 1 To 4 - Len(ShopID.ToString)
                ShopCode = ShopCode & "0"
            Next
            ShopCode = ShopCode & ShopID.ToString
        Else
            ShopCode = ""
        End If

        ' Filters on a (the transaction header) go into WhereCriteria so that GroupingByReport can
        ' use them in both of its queries.
        If (ShopID > 0) Then
            WhereCriteria = WhereCriteria & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The member list is reduced to digits and commas before it is placed in the IN list.
        If (Trim(MemberIDList) <> "") Then
            WhereCriteria = WhereCriteria & " AND a.MemberDiscountID IN (" & CleanIDList(MemberIDList) & ")"
        End If

        ' Unlike SharingSaleReports, the group filter checks only the product's department group,
        ' so lines assigned through OtherProductGroupID are not matched by GroupID here.
        If (GroupID > 0) Then
            ExtraCondition = ExtraCondition & " AND pd.ProductGroupID IN (" & GroupID.ToString & ")"
        End If

        ' The department filter is applied through ExtraQuery, because p exists only in the main
        ' grouping query.
        If (DeptID > 0) Then
            ExtraCondition = ExtraCondition & " AND p.ProductDeptID IN (" & DeptID.ToString & ")"
        End If

        If (StartDate <> "") And (EndDate <> "") Then
            WhereCriteria = WhereCriteria & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        ' The time window applies only when both bounds are given. They are escaped and compared
        ' as seconds of the day, inclusive, on OpenTime.
        If (StartTime <> "") And (EndTime <> "") Then
            WhereCriteria = WhereCriteria & " AND (TIME_TO_SEC(a.OpenTime) >= TIME_TO_SEC('" & EscapeSQLText(StartTime) & "') AND TIME_TO_SEC(a.OpenTime) <= TIME_TO_SEC('" & EscapeSQLText(EndTime) & "') )"
        End If

        Dim GroupOrdering As String
        GroupOrdering = " TotalSale desc, TotalQty desc "
        ' GroupByParam 2 ranks by quantity descending, 3 by sales ascending, 4 by quantity
        ' ascending; any other value ranks by sales descending. The second column breaks ties.
        If (GroupByParam = 2) Then
            GroupOrdering = " TotalQty desc, TotalSale desc "
        ElseIf (GroupByParam = 3) Then
            GroupOrdering = " TotalSale asc, TotalQty asc "
        ElseIf (GroupByParam = 4) Then
            GroupOrdering = " TotalQty asc, TotalSale asc "
        End If

        Dim gSelect, gGroupBy, gOrderBy As String
        ' The name falls back to OtherFoodName when the line has no matching product row; the
        ' selected columns follow DummyOutput's name, code, ID order.
        gSelect = "IF(p.ProductName is NULL, b.OtherFoodName, p.ProductName) AS ProductName, p.ProductCode,dp.NewProductID As ProductID"
        gGroupBy = "dp.NewProductID,b.OtherFoodName, p.ProductCode,p.ProductName"
        gOrderBy = ""

        ' ProductNameLang 2 uses the alternate name column for both the label and the grouping.
        If (ProductNameLang = 2) Then
            gSelect = "IF(p.ProductName1 is NULL, b.OtherFoodName, p.ProductName1) AS ProductName, p.ProductCode,dp.NewProductID As ProductID"
            gGroupBy = "dp.NewProductID,b.OtherFoodName, p.ProductCode,p.ProductName1"
        End If

        ' No ORDER BY is applied while staging, because ordering and limiting are done when
        ' DummyOutput is read back.
        GroupingByReport(WhereCriteria, ExtraCondition, gSelect, gGroupBy, gOrderBy, objCnn)

        grandTotal = 0
        TotalSale = 0
        grandTotalQty = 0
        ' This first read covers every staged product, so the totals below include rows that the
        ' LIMIT later leaves out.
        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput ", objCnn)
        For iRec = 0 To returnData.Rows.Count - 1
            grandTotal = grandTotal + returnData.Rows(iRec)("TotalSale")
            grandTotalQty = grandTotalQty + returnData.Rows(iRec)("TotalQty")
        Next

        '=================== Return Data ====================
        returnData = objDB.List("select PID As ProductID, PCode As ProductCode, PName As ProductName, TotalQty, TotalSale from DummyOutput order by " & GroupOrdering & " LIMIT 0," & NumDisplay.ToString, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyOutput", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyProducts", objCnn)
    End Function


    ''' <summary>
    ''' Builds an HTML table of the service charge, VAT included, attributed to each payment type
    ''' for completed DocType 8 receipts in the shop and date range. Each transaction's charge is
    ''' split over its payments in proportion to their amounts, and each pay type's share of the
    ''' total is shown as a percentage.
    ''' </summary>
    Public Function ServiceChargeSummary(ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As Odbc.OdbcConnection) As String
        Dim crit As String = ""
        Dim CheckVoid As Boolean
        Dim rsSC As DataTable
        Dim i As Integer
        Dim ZeroShopID As String = ""
        Dim LevelList As DataTable
        Dim sqlCmd As String = ""

        ' Shop 0 expands to "0" plus every product level ID for -999 (levels 3 and 5 give
        ' "0,3,5"). With no levels the list stays empty and no shop filter is applied.
        If (ShopID = 0) Then

            LevelList = getInfo.GetProductLevel(-999, objCnn)

            For i = 0 To LevelList.Rows.Count - 1
                ZeroShopID = ZeroShopID & "," & LevelList.Rows(i)("ProductLevelID").ToString
            Next
            If (ZeroShopID <> "") Then
                ZeroShopID = "0" & ZeroShopID
            End If
        Else
            ZeroShopID = ShopID.ToString
        End If


        ' Dates are spliced as given, with the start included and the end excluded.
        If (StartDate <> "") And (EndDate <> "") Then
            crit = crit & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        If (ZeroShopID <> "") Then
            crit = crit & " AND a.ShopID IN (" & ZeroShopID & ")"
        End If

        ' The fixed conditions keep only DocType 8, TransactionStatusID 2 and receipts with an ID
        ' above 0. The same crit is used in both queries, so the denominators cover exactly the
        ' rows being split.
        crit = crit & " AND a.DocType=8 AND a.TransactionStatusID=2 AND a.ReceiptID>0"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceChargeReport", objCnn)
        ' Temporary, so it is private to this connection; it holds each transaction's total paid
        ' amount.
        objDB.sqlExecute("create temporary table DummyServiceChargeReport (TransactionID int, ComputerID int, PayAmount decimal(18,4))", objCnn)
        objDB.sqlExecute("ALTER TABLE DummyServiceChargeReport ADD INDEX KeyIndex (TransactionID,ComputerID)", objCnn)

        ' Sums every payment of each matching transaction; this total is the denominator used in
        ' the split below.
        sqlCmd = "select a.TransactionID,a.ComputerID,SUM(b.Amount) As PayAmount From OrderTransaction a, PayDetail b" & _
        " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID " & crit & _
        " group by a.TransactionID,a.ComputerID"

        objDB.sqlExecute("insert into DummyServiceChargeReport " & sqlCmd, objCnn)

        ' Each payment takes its proportion of the transaction's ServiceCharge plus
        ' ServiceChargeVAT. A bill paid 300 in cash and 200 by card with a charge of 50 gives cash
        ' 30 and card 20, and the totals are then summed per pay type.
        sqlCmd = "select b.PayTypeID,c.PayType As PayTypeName,SUM(b.Amount*(a.ServiceCharge+a.ServiceChargeVAT)/d.PayAmount) As ServiceChargePay from OrderTransaction a, PayDetail b" & _
        ", PayType c, DummyServiceChargeReport d" & _
        " where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID" & _
        " AND a.TransactionID=d.TransactionID AND a.ComputerID=d.ComputerID " & crit & _
        " group by b.PayTypeID,c.PayType" & _
        " order by b.PayTypeID"


        Dim strHTML As String = ""
        ' The colours arrive as CSS values and are written straight into bgColor attributes.
        strHTML = strHTML & "<br><table border=""1"" cellpadding=""4"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        strHTML = strHTML & "<tr bgColor=""" & AdminBGColor & """>"
        strHTML = strHTML & "<td colspan=""3"" align=""center"" class=""tdHeader"">Service Charge Summary</td>"
        strHTML = strHTML & "</tr>"
        strHTML = strHTML & "<tr bgColor=""" & AdminBGColor & """>"
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Payment Type</td>"
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">Service Charge</td>"
        strHTML = strHTML & "<td align=""center"" class=""tdHeader"">%</td>"
        strHTML = strHTML & "</tr>"

        ' The allocation query runs after DummyServiceChargeReport is filled, because the query
        ' joins it.
        rsSC = objDB.List(sqlCmd, objCnn)

        Dim CssClass As String
        CssClass = "smallText"
        Dim dSumServiceCharge As Double
        dSumServiceCharge = 0
        ' The grand total is computed in a first pass because every row's percentage divides by
        ' it.
        For i = 0 To rsSC.Rows.Count - 1
            dSumServiceCharge = dSumServiceCharge + rsSC.Rows(i)("ServiceChargePay")
        Next

        ' One table row per pay type, in PayTypeID order, showing its amount and its percentage of
        ' the total.
        For i = 0 To rsSC.Rows.Count - 1
            strHTML = strHTML & "<tr>"
            strHTML = strHTML & "<td align=""right"" class=""" & CssClass & """>" & rsSC.Rows(i)("PayTypeName") & "</td>"
            strHTML = strHTML & "<td class=""" & CssClass & """ align=""right"">" & Format(rsSC.Rows(i)("ServiceChargePay"), "##,##0.00") & "</td>"
            ' The percentage is the pay type's amount times 100 divided by the total: 30 of 50
            ' shows 60.00%.
            strHTML = strHTML & "<td class=""" & CssClass & """ align=""right"">" & Format((rsSC.Rows(i)("ServiceChargePay") * 100) / dSumServiceCharge, "##,##0.00") & "%</td>"
            strHTML = strHTML & "</tr>"
        Next

        ' The total row always shows 100.00%. With no matching payments, the table contains only
        ' this row, showing 0.00.
        strHTML = strHTML & "<tr bgColor=""" & GrayBGColor & """>"
        strHTML = strHTML & "<td align=""right"" class=""" & CssClass & """>" & "Total" & "</td>"
        strHTML = strHTML & "<td class=""" & CssClass & """ align=""right"">" & Format(dSumServiceCharge, "##,##0.00") & "</td>"
        strHTML = strHTML & "<td class=""" & CssClass & """ align=""right"">" & Format(100, "##,##0.00") & "%</td>"
        strHTML = strHTML & "</tr>"

        strHTML = strHTML & "</table>"

        ' The work table is dropped before the HTML is returned.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyServiceChargeReport", objCnn)
        ServiceChargeSummary = strHTML

    End Function

    ''' <summary>
    ''' Keeps only digits and commas, so the result can be placed directly inside a SQL IN list.
    ''' Nothing returns an empty string.
    ''' </summary>
    Private Function CleanIDList(ByVal IDList As String) As String
        Dim Result As String = ""
        Dim ch As Char
        If (IDList Is Nothing) Then
            Return ""
        End If
        For Each ch In IDList
            ' Every other character, including spaces, signs and letters, is discarded: "1, 2x,3"
            ' becomes "1,2,3".
            If (Char.IsDigit(ch) Or ch = ","c) Then
                Result = Result & ch
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal; Nothing returns an empty string.
    ''' </summary>
    Private Function EscapeSQLText(ByVal Value As String) As String
        If (Value Is Nothing) Then
            Return ""
        End If
        ' Backslashes are doubled and single quotes doubled, so "a\b'c" becomes "a\\b''c" and
        ' stays one literal.
        Return Value.Replace("\", "\\").Replace("'", "''")
    End Function
End Class
