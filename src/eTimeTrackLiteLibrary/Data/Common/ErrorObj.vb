Namespace Global.eTimeTrackLiteLibrary.Data.Common
    ''' <summary>
    ''' The Management methods put a caught exception's text into Message instead of throwing.
    ''' </summary>
    Public Class ErrorObj
        Public Property Message As String
    End Class
End Namespace
