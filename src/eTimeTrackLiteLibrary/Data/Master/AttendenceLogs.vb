Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' A mutable record with no logic; each unset property keeps its type default: 0, False,
    ''' Nothing, or 1/1/0001 for Date.
    ''' </summary>
    Public Class AttendenceLogs
        ''' <summary>
        ''' Absent and Present are Double, so they can hold fractions of a day count, unlike the
        ''' Integer counters below.
        ''' </summary>
        Public Property Absent As Double
        Public Property AbsentDayType As String
        ''' <summary>
        ''' Until they are set, AttendanceDate, InTime, OutTime, FirstPunch and lastPunch all read
        ''' as 1/1/0001, so that value cannot be told apart from a real date.
        ''' </summary>
        Public Property AttendanceDate As Date
        Public Property AttendanceLogId As Integer
        Public Property ContiousLateDays As Integer
        Public Property DOJ As Date
        Public Property DOR As Date
        ''' <summary>
        ''' Duration, EarlyBy, LateBy, OverTime and the other Integer measures carry no unit or
        ''' range in this class; their meaning comes from the code that fills them.
        ''' </summary>
        Public Property Duration As Integer
        Public Property DurationAfterShiftEndtime As Integer
        Public Property DurationBeforeShiftBegintime As Integer
        Public Property EarlyBy As Integer
        Public Property EmployeeCode As String
        Public Property EmployeeId As Integer
        Public Property FirstPunch As Date
        Public Property Holiday As Integer
        Public Property InDeviceId As String
        Public Property InTime As Date
        Public Property IsMarkAsAbsentIfBothPreAndSuffixDayAbsent As Boolean
        Public Property IsMissedOutPunch As Boolean
        Public Property IsOnLeave As Boolean
        Public Property IsonSpecialOff As Boolean
        Public Property IsPreDayMarkAsAbsent As Boolean
        Public Property LastLogRecord As Date
        Public Property LastLogRecordDevice As String
        Public Property lastPunch As Date
        Public Property LateBy As Integer
        Public Property LeaveDuration As Double
        Public Property LeaveRemarks As String
        Public Property LeaveType As String
        Public Property LeaveTypeId As Integer
        ''' <summary>
        ''' LogRecords starts as an empty ArrayList, so it can be added to without a Nothing check;
        ''' its element type is not enforced.
        ''' </summary>
        Public Property LogRecords As ArrayList = New ArrayList
        Public Property MarkAsAbsentForContiousdays As Boolean
        Public Property MarkWOandHAsAbsent As Boolean
        Public Property OutDeviceId As String
        Public Property OutTime As Date
        Public Property OverTime As Integer
        Public Property OverTimeE As Integer
        ''' <summary>
        ''' The three period statuses are free text with no allowed set of values here.
        ''' </summary>
        Public Property P1Status As String
        Public Property P2Status As String
        Public Property P3Status As String
        Public Property Present As Double
        Public Property PrevdayIsAbsent As Boolean
        Public Property PunchRecords As String
        Public Property ShiftDuration As Integer
        Public Property ShiftId As Integer
        ''' <summary>
        ''' SpecialOffDuration is a String that starts as "0", so readers get "0" rather than
        ''' Nothing when it was never set; arithmetic on it needs a conversion first.
        ''' </summary>
        Public Property SpecialOffDuration As String = "0"
        Public Property SpecialOffRemark As String
        Public Property SpecialOffType As String
        Public Property Status As String
        Public Property StatusCode As String
        Public Property WeeklyOff As Integer
    End Class
End Namespace
