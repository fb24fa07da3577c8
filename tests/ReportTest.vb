<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'Each test starts on a fresh database made from db/schema.sql, with two shops, two product groups
'(Food: departments Rice with Fried Rice and Noodle with Pad Thai; Drink: department Tea with Green Tea)
'and two pay types (Cash, Card).
Public MustInherit Class ReportTest
    Implements IDisposable

    Protected Const FriedRice As Integer = 100
    Protected Const PadThai As Integer = 110
    Protected Const GreenTea As Integer = 200
    Protected Const Cash As Integer = 1
    Protected Const Card As Integer = 2
    Protected Shared ReadOnly CnnString As String = If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=salereport3_test;Uid=pos;Pwd=pos")
    Protected ReadOnly Cnn As Odbc.OdbcConnection
    Protected ReadOnly Reports As New SaleReport3.StReports
    Private ReadOnly objDB As New CDBUtil

    Protected Sub New()
        Cnn = New Odbc.OdbcConnection(CnnString)
        Cnn.Open()
        Dim Name As String = Cnn.Database
        objDB.sqlExecute("DROP DATABASE " & Name, Cnn)
        objDB.sqlExecute("CREATE DATABASE " & Name, Cnn)
        objDB.sqlExecute("USE " & Name, Cnn)
        For Each Statement As String In IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")).Split(";")
            If Statement.Trim() <> "" Then objDB.sqlExecute(Statement, Cnn)
        Next
        Exec("insert into ProductLevel (ProductLevelID) values (?),(?)", 1, 2)
        Exec("insert into ProductGroup values (?,?,?),(?,?,?)", 1, "G1", "Food", 2, "G2", "Drink")
        Exec("insert into ProductDept values (?,?,?,?),(?,?,?,?),(?,?,?,?)", 10, 1, "D10", "Rice", 11, 1, "D11", "Noodle", 20, 2, "D20", "Tea")
        Exec("insert into Products (ProductID,ProductDeptID,ProductCode,ProductName) values (?,?,?,?),(?,?,?,?),(?,?,?,?)", _
             FriedRice, 10, "P100", "Fried Rice", PadThai, 11, "P110", "Pad Thai", GreenTea, 20, "P200", "Green Tea")
        Exec("insert into PayType (TypeID,PayType) values (?,?),(?,?)", Cash, "Cash", Card, "Card")
    End Sub

    Protected Sub Exec(ByVal sql As String, ByVal ParamArray Values() As Object)
        objDB.sqlExecute(sql, Cnn, Values)
    End Sub

    'A completed receipt opened at OpenTime: Lines are {ProductID, Amount, SalePrice}, Payments {PayTypeID, Amount};
    'its VAT is 7% inside the price.
    Protected Sub Sale(ByVal TransactionID As Integer, ByVal ShopID As Integer, ByVal OpenTime As String, ByVal Lines(,) As Double, ByVal Payments(,) As Double, Optional ByVal ServiceCharge As Double = 0, Optional ByVal MemberID As Integer = 0)
        Dim i As Integer
        Dim Total As Double = 0
        For i = 0 To Lines.GetLength(0) - 1
            Exec("insert into OrderDetail (OrderDetailID,TransactionID,ComputerID,ProductID,Amount,HasServiceCharge) values (?,?,?,?,?,?)", i + 1, TransactionID, 1, Lines(i, 0), Lines(i, 1), 1)
            Exec("insert into OrderDiscountDetail (OrderDetailID,TransactionID,ComputerID,TotalRetailPrice,TotalPrice,SalePrice) values (?,?,?,?,?,?)", i + 1, TransactionID, 1, Lines(i, 2), Lines(i, 2), Lines(i, 2))
            Total = Total + Lines(i, 2)
        Next
        Exec("insert into OrderTransaction (TransactionID,ComputerID,ShopID,ReceiptID,SaleDate,OpenTime,TransactionVAT,ServiceCharge,MemberDiscountID) values (?,?,?,?,?,?,?,?,?)", _
             TransactionID, 1, ShopID, TransactionID, CDate(OpenTime).Date, CDate(OpenTime), Math.Round(Total * 7 / 107, 2), ServiceCharge, MemberID)
        For i = 0 To Payments.GetLength(0) - 1
            Exec("insert into PayDetail (TransactionID,ComputerID,PayTypeID,Amount,PaymentVAT) values (?,?,?,?,?)", TransactionID, 1, Payments(i, 0), Payments(i, 1), Payments(i, 1) * 7 / 107)
        Next
    End Sub

    'The given columns of each row, numbers with two decimals: "Rice 2.00|Tea 1.00"
    Protected Shared Function Rows(ByVal dt As DataTable, ByVal ParamArray Columns() As String) As String
        Return String.Join("|", dt.Rows.Cast(Of DataRow).Select(Function(dr) String.Join(" ", Columns.Select(Function(c) If(TypeOf dr(c) Is String, dr(c), Format(dr(c), "0.00"))))))
    End Function

    'The text of an HTML report, a row between bars and its cells split by spaces: "|Cash 20.00|"
    Protected Shared Function Text(ByVal Html As String) As String
        Return Regex.Replace(Regex.Replace(Html, "</td><td[^>]*>", " "), "(<[^>]+>)+", "|")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Cnn.Close()
    End Sub
End Class
