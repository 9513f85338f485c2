Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ControllerLogRecords
        Public Property ControllerId As Integer
        Public Property ControllerLogId As Integer
        Public Property DoorNo As Integer
        ''' <summary>
        ''' DownloadDateTime and LogDateTime are kept as strings, not Date, so ordering or comparing
        ''' them means parsing them first.
        ''' </summary>
        Public Property DownloadDateTime As String
        Public Property EventType As String
        Public Property InOutState As String
        Public Property LogDateTime As String
        ''' <summary>
        ''' UserId is a string, unlike the integer controller, log and door ids.
        ''' </summary>
        Public Property UserId As String
        Public Property VerifyType As String
    End Class
End Namespace
