Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class DeviceCommand
        ''' <summary>
        ''' Stores command text with its id, title and type as plain values.
        ''' </summary>
        Public Property DeviceCommand As String
        Public Property DeviceCommandId As Integer
        Public Property Title As String
        Public Property Type As String
    End Class
End Namespace
