Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' BeginTime and EndTime are kept as text; nothing here parses them or checks that they are in
    ''' order.
    ''' </summary>
    Public Class CanteenTiming
        Public Property BeginTime As String
        Public Property CanteenTimingCode As String
        Public Property CanteenTimingId As Integer
        Public Property CanteenTimingName As String
        Public Property DefaultItem As String
        Public Property EndTime As String
    End Class
End Namespace
