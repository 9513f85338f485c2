Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class logs
        Public Property DeviceId As Integer
        Public Property DeviceSName As String
        Public Property Direction As String
        ''' <summary>
        ''' LogDate is a Date, so it carries a time of day as well as the date.
        ''' </summary>
        Public Property LogDate As Date
    End Class
End Namespace
