''' <summary>
''' Runs parameterised SQL on a connection the caller has already opened. List fills a DataTable
''' through an adapter, and sqlExecute returns the affected row count. Both build their command in
''' NewCommand, which binds the values to the ? markers by position, in the order given, each under
''' an empty name.
''' </summary>
Public Class CDBUtil
    Public Function List(ByVal sql As String, ByVal objCnn As Odbc.OdbcConnection, ByVal ParamArray Values() As Object) As DataTable
        Dim dt As New DataTable
        Dim objAdapter As New Odbc.OdbcDataAdapter(NewCommand(sql, objCnn, Values))
        objAdapter.Fill(dt)
        List = dt
    End Function

    Public Function sqlExecute(ByVal sql As String, ByVal objCnn As Odbc.OdbcConnection, ByVal ParamArray Values() As Object) As Integer
        sqlExecute = NewCommand(sql, objCnn, Values).ExecuteNonQuery()
    End Function

    Private Function NewCommand(ByVal sql As String, ByVal objCnn As Odbc.OdbcConnection, ByVal Values() As Object) As Odbc.OdbcCommand
        Dim objCmd As New Odbc.OdbcCommand(sql, objCnn)
        Dim Value As Object
        For Each Value In Values
            objCmd.Parameters.AddWithValue("", Value)
        Next
        NewCommand = objCmd
    End Function
End Class
