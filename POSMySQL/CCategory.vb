''' <summary>
''' Reads product levels through CDBUtil; the ID is bound to both markers, so one query returns a
''' single level or, for -999, all of them in ID order.
''' </summary>
Public Class CCategory
    Dim objDB As New CDBUtil

    'ProductLevelID -999 lists every product level (shop)
    Public Function GetProductLevel(ByVal ProductLevelID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        GetProductLevel = objDB.List("select * from ProductLevel where (?=-999 OR ProductLevelID=?) order by ProductLevelID", objCnn, ProductLevelID, ProductLevelID)
    End Function
End Class
