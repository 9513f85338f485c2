Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Holds only settings: Boolean switches default to False and minute or count values to 0 until
    ''' they are assigned.
    ''' </summary>
    Public Class Category
        Public Property AbsentDayMins As Integer
        Public Property AbsentDayType As String
        Public Property CalculateAbsentDay As Boolean
        Public Property CalculateHalfDay As Boolean
        Public Property CategoryFName As String
        Public Property CategorySName As String
        Public Property ChkMarkEarlyGoing As Boolean
        Public Property ChkMarkHalfDayLate As Boolean
        Public Property ConsiderEarlyPunch As Boolean
        Public Property ConsiderFirstLastPunch As Boolean
        Public Property ConsiderLatePunch As Boolean
        Public Property ContiousLateDay As Integer
        Public Property DeductBreakHours As Boolean
        Public Property EarlyGoingGraceTime As Integer
        Public Property ForMissedPunch As Boolean
        ''' <summary>
        ''' GraceTime and EarlyGoingGraceTime are plain integers with no check of sign or range
        ''' here.
        ''' </summary>
        Public Property GraceTime As Integer
        Public Property HalfDayMins As Integer
        Public Property MarkAsAbsentForLate As Boolean
        Public Property MarkHalfDayEarlyGoingMins As Integer
        Public Property MarkHalfDayLateMins As Integer
        Public Property MarkWOandHAsAbsent As Boolean
        Public Property MarkWOandHAsBothDayAbsent As Boolean
        Public Property MarkWOandHAsPreDayAbsent As Boolean
        ''' <summary>
        ''' Nothing in this class checks that MinOT is no larger than MaxOT; any relation between
        ''' them is left to the code that reads them.
        ''' </summary>
        Public Property MaxOT As Integer
        Public Property MinOT As Integer
        ''' <summary>
        ''' OvertimeFormula and WhichSaturday are stored as raw strings; their format is decided
        ''' wherever they are read.
        ''' </summary>
        Public Property OvertimeFormula As String
        Public Property PAbsentDayMins As Integer
        Public Property PCalculateAbsentDay As Boolean
        Public Property PCalculateHalfDay As Boolean
        Public Property PHalfDayMins As Integer
        Public Property SaturdayWeeklyOff As Boolean
        Public Property SundayWeeklyOff As Boolean
        Public Property TransferHPintoCompOff As Boolean
        Public Property TransferWOPintoCompOff As Boolean
        Public Property WhichSaturday As String
    End Class
End Namespace
