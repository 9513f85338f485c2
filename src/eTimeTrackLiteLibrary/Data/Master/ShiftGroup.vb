Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ShiftGroup
        Public Property ShiftGroupFName As String
        Public Property ShiftGroupId As Integer
        Public Property ShiftGroupSName As String
        Public Property ShiftList As ArrayList = New ArrayList
    End Class
End Namespace
