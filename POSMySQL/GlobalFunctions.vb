Namespace GlobalFunctions
    Public Class MyDateTime
        Public Function CurrentDateTime() As String
            ' Local time on a 24-hour clock, zero-padded, in year-first order, which sorts as text
            ' and suits SQL date columns.
            CurrentDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss")
        End Function
    End Class

    Public Class FormatText
    End Class
End Namespace
