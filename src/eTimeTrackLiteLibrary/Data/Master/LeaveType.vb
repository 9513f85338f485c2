Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class LeaveType
        Public Property Gender As String
        Public Property IsAllowNegativeBalance As Integer
        Public Property LeaveTypeId As Integer
        ''' <summary>
        ''' YearlyLimit is a Double, so a fractional limit such as 1.5 can be held.
        ''' </summary>
        Public Property YearlyLimit As Double
    End Class
End Namespace
