Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class MailDetails
        Public Property email As String
        Public Property EnableSSL As Boolean
        ''' <summary>
        ''' Port is a string and must be converted before use as a number. EnableSSL is False until
        ''' it is set.
        ''' </summary>
        Public Property Port As String
        Public Property SMTPHost As String
        Public Property SMTPPassword As String
        Public Property SMTPUserName As String
    End Class
End Namespace
