Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ExtraHourshift
        ''' <summary>
        ''' CompensatedDate and MultiShiftdate are strings rather than Dates, so this class does no
        ''' date parsing or checking.
        ''' </summary>
        Public Property CompensatedDate As String
        Public Property EmployeeId As String
        Public Property EmployeeName As String
        Public Property ExtraHourshiftId As Integer
        ''' <summary>
        ''' IsCompensated is an Integer rather than a Boolean, so it can hold any whole number, not
        ''' only 0 or 1.
        ''' </summary>
        Public Property IsCompensated As Integer
        Public Property MultiShiftdate As String
        Public Property OnBehalfEmployeeId As String
        Public Property OnBehalfEmployeeName As String
        Public Property Remarks As String
    End Class
End Namespace
