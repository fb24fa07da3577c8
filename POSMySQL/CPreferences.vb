''' <summary>
''' Returns the Preferences rows for one OptionID, read through CDBUtil on the caller's connection.
''' </summary>
Public Class CPreferences
    Dim objDB As New CDBUtil

    Public Function PropertyInfo(ByVal OptionID As Integer, ByVal objCnn As Odbc.OdbcConnection) As DataTable
        PropertyInfo = objDB.List("select * from Preferences where OptionID=?", objCnn, OptionID)
    End Function
End Class
