Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Holds three strings: Privilege, UserName and UserPin.
    ''' </summary>
    Public Class DeviceUser
        Public Property Privilege As String
        Public Property UserName As String
        Public Property UserPin As String
    End Class
End Namespace
