Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class DeviceLogs
        Public Property DeviceDirection As String
        Public Property DeviceEmpCode As String
        Public Property DeviceId As Integer
        Public Property DownloadDate As String
        ''' <summary>
        ''' The log time is kept as text in LogDateInString, not as a Date.
        ''' </summary>
        Public Property LogDateInString As String
        ''' <summary>
        ''' PunchDirectionId is an integer kept beside the text DeviceDirection; nothing here keeps
        ''' the two in agreement.
        ''' </summary>
        Public Property PunchDirectionId As Integer
        Public Property WorkCode As String
    End Class
End Namespace
