Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class AttendanceTests
    ''' <summary>
    ''' Set by NewDatabase. xUnit makes a new instance for each test, so each test has its own file.
    ''' </summary>
    Private FileName As String
    Private objError As New ErrorObj With {.Message = ""}

    ''' <summary>Rows no library job writes (settings, categories, leave, OD, rosters, duplicates).</summary>
    Private Sub Exec(ByVal Sql As String)
        ' Opens the test file directly, without going through the library.
        Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
            objConnection.Open()
            ' The text may hold several statements separated by semicolons, and NewDatabase and
            ' the tests rely on all of them running.
            Call New SqliteCommand(Sql, objConnection).ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(ByVal Sql As String) As Object
        Return TestDatabase.Query(FileName, Sql).Rows(0)(0)
    End Function

    ''' <summary>A fresh database with January 2024's month table, as a device download makes it.</summary>
    Private Sub NewDatabase(Optional ByVal Settings As String = "IsFixedShift=-1")
        FileName = TestDatabase.Fresh()
        ' The month table is named for month 1 of 2024. Its key is UserId and LogDate, with user
        ' codes compared without case. Settings is appended to an UPDATE of MasterSettings; the
        ' default is IsFixedShift=-1.
        Exec("CREATE TABLE DeviceLogs_1_2024 (DeviceLogId INTEGER, DeviceId INT, UserId TEXT COLLATE NOCASE NOT NULL, LogDate DATETIME NOT NULL, Direction TEXT, AttDirection TEXT, PRIMARY KEY (UserId, LogDate));UPDATE MasterSettings SET " & Settings)
    End Sub

    Private Function AddEmployee(ByVal Code As String) As Integer
        ' A 2020 joining date comes before every test date.
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .DOJ = #1/1/2020#}
        EmployeeManagement.AddEmployee(objEmployee, objError)
        Return objEmployee.EmployeeId
    End Function

    Private Sub Punch(ByVal Code As String, ByVal ParamArray Times() As String)
        For Each Time As String In Times
            ' One manual entry per time, on device 1 and with no direction, so the calculation has
            ' to infer the direction.
            ManualEntryManagement.AddManualEntry(New ManualEntry With {.DeviceId = 1, .Direction = "", .ManualEntryDate = CDate(Time), .EmployeeList = New ArrayList From {Code}}, objError)
        Next
        ' Checked once, after all the entries.
        Assert.Equal("", objError.Message)
    End Sub

    ''' <summary>Employees one after another on the data loaded once, as a caller does.</summary>
    Private Shared Function CalculateAll(ByVal RandomCheck As Boolean, ByVal FromDate As Date, ByVal ToDate As Date, ByVal ParamArray Ids() As Integer) As DataSet
        ' Starts as Nothing. The same variable goes to every call and is returned, so a test can
        ' call again with what the run loaded.
        Dim GlobalDataSet As DataSet = Nothing
        For Each Id As Integer In Ids
            ' Each call returns an empty string on success.
            Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(Id, FromDate, ToDate, GlobalDataSet, "", True, RandomCheck))
        Next
        Return GlobalDataSet
    End Function

    Private Function Day(ByVal EmployeeId As Integer, ByVal AttDate As String) As AttendenceLogs
        Dim objList As New ArrayList
        ' Loads every employee's log for the date, then picks one; the result is Nothing if the
        ' employee has none.
        AttendenceManagement.GetAttendanceLogDetailsByAttDate(AttDate, objList, objError)
        Assert.Equal("", objError.Message)
        Return objList.Cast(Of AttendenceLogs).FirstOrDefault(Function(l) l.EmployeeId = EmployeeId)
    End Function

    Private Function Days(ByVal Ids() As Integer, ByVal FromDay As Integer, ByVal ToDay As Integer, ByVal Show As Func(Of AttendenceLogs, String)) As String()
        ' Results run employee by employee, and for each employee day by day from FromDay to
        ' ToDay.
        Return Ids.SelectMany(Function(Id) Enumerable.Range(FromDay, ToDay - FromDay + 1).Select(Function(d) Show(Day(Id, "2024-01-" & d)))).ToArray()
    End Function

    Private Shared Function Summary(ByVal objLog As AttendenceLogs) As String
        ' Fields in order: status code, duration, late, early and overtime minutes, then the
        ' present and absent fractions.
        Return String.Join("|", objLog.StatusCode, objLog.Duration, objLog.LateBy, objLog.EarlyBy, objLog.OverTime, objLog.Present, objLog.Absent)
    End Function

    <Fact>
    Public Sub CalculatesEachDayFromPunchesShiftAndCategory()
        NewDatabase()
        ' Overtime counts from shift end, lateness allows 10 minutes of grace, under 300 minutes
        ' makes a half day, and second and fourth Saturdays are weekly offs.
        Exec("UPDATE Categories SET OTFormula='Out Punch - Shift End Time', ConsiderLatePunch=-1, GraceTime=10, CalculateHalfDay=-1, HalfDayMins=300, SaturdayWeeklyOff=-1, WhichSaturday='2,4,'")
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        ' A has a late day on the 15th, one punch on the 16th, nothing on the 17th and 18th, and
        ' two extra pairs after shift end on the 19th.
        Punch("101", "2024-01-15 09:20", "2024-01-15 18:30", "2024-01-16 09:05", "2024-01-19 09:00", "2024-01-19 18:00", "2024-01-19 19:00", "2024-01-19 21:00")
        Punch("102", "2024-01-15 08:55", "2024-01-15 13:00")
        HolidayManagement.AddHoliday(New Holiday With {.HolidayName = "Fest", .CompanyId = 0, .HolidayDate = "2024-01-17", .Description = "", .HolidayGroups = ""}, objError)
        ' A holiday for group 12 is none for group 1.
        Exec("UPDATE Employees SET HolidayGroup=1")
        HolidayManagement.AddHoliday(New Holiday With {.HolidayName = "Group", .CompanyId = 0, .HolidayDate = "2024-01-18", .Description = "", .HolidayGroups = "12"}, objError)
        ' The 13th, a Saturday, to the 21st, a Sunday.
        Dim GlobalDataSet As DataSet = CalculateAll(False, #1/13/2024#, #1/21/2024#, A, B)
        ' Late 20 past a 10-minute grace, 30 minutes after shift end as overtime; B below half-day minutes.
        Assert.Equal("P|520|20|0|30|1|0", Summary(Day(A, "2024-01-15")))
        ' The figures fit a 09:00 to 18:00 shift. A's 520 is 09:20 to 18:00. B's 240 is 09:00 to
        ' 13:00 although B came at 08:55, and 13:00 is 300 minutes before 18:00.
        Assert.Equal("½P|240|0|300|0|0.5|0.5", Summary(Day(B, "2024-01-15")))
        ' One punch: the missing out is put at shift end.
        Dim objLog As AttendenceLogs = Day(A, "2024-01-16")
        ' 09:05 to the 18:00 shift end gives 535. MissedOutPunch is stored as -1 for true and
        ' negated to 1 here.
        Assert.Equal({"P|535|0|0|0|1|0", "09:05:in(ME),18:00:out(SE),", "1"}, {Summary(objLog), objLog.PunchRecords, CStr(Scalar("select -MissedOutPunch from AttendanceLogs where AttendanceLogId=" & objLog.AttendanceLogId))})
        ' The 17th's holiday applies to everyone. The 18th's names group 12, so for group 1 the
        ' day is absent.
        Assert.Equal({"H|0|0|0|0|0|0", "A|0|0|0|0|0|1"}, Days({A}, 17, 18, AddressOf Summary))
        ' Every pair after shift end is overtime, also after an out at shift end.
        Assert.Equal("P|540|0|0|120|1|0", Summary(Day(A, "2024-01-19")))
        ' The second Saturday and Sundays are weekly offs; the third Saturday is not.
        Assert.Equal({"WO", "WO", "A", "WO"}, Days({B}, 13, 21, Function(l) l.StatusCode).Where(Function(c, i) i < 2 Or i > 6))

        ' An employee not loaded (left, or outside the filter) stops the run with a message.
        Assert.NotEqual("", CalculateAttendenceManagement.CalculateEmployeeAttendance(B + 1, #1/13/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        ' Nine days for two employees gives 18 rows, and none for the id that was not loaded.
        Assert.Equal(18L, Scalar("select count(*) from AttendanceLogs"))
    End Sub

    <Fact>
    Public Sub WritesTheInferredDirectionBackToEachPunch()
        NewDatabase()
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        Punch("101", "2024-01-15 09:00", "2024-01-15 13:00", "2024-01-15 13:30")
        Punch("102", "2024-01-15 09:10")
        ' A fourth punch for 101, at 18:00, only in the month table and with a NULL direction.
        Exec("INSERT INTO DeviceLogs_1_2024 VALUES (1, 1, '101', '2024-01-15 18:00:00', '', NULL)")
        CalculateAll(True, #1/15/2024#, #1/15/2024#, A, B)
        ' 101's four punches across both tables alternate in, out, in, out by time, and 102's
        ' single punch is in.
        Assert.Equal("101 in,101 out,101 in,102 in,M101 out", Scalar("select group_concat(d) from (select UserId || ' ' || AttDirection d from DeviceLogs union all select 'M' || UserId || ' ' || AttDirection from DeviceLogs_1_2024)"))
        ' With RandomCheck True, the run writes directions but no attendance rows.
        Assert.Equal(0L, Scalar("select count(*) from AttendanceLogs"))
    End Sub

    <Fact>
    Public Sub PurgesDuplicatePunchesAndAttendanceRows()
        NewDatabase()
        ' DeviceLogs ids 1 to 3 are one punch of 101; ids 4 and 5 are one punch of 102.
        Exec("INSERT INTO DeviceLogs (DeviceId, UserId, LogDate) VALUES (1, '101', '2024-01-15 09:00:00'), (1, '101', '2024-01-15 09:00:00'), (1, '101', '2024-01-15 09:00:00'), (1, '102', '2024-01-16 09:00:00'), (1, '102', '2024-01-16 09:00:00');" &
             "INSERT INTO DeviceLogs_1_2024 (DeviceLogId, DeviceId, UserId, LogDate) VALUES (1, 1, '101', '2024-01-15 09:00:00');" &
             "INSERT INTO AttendanceLogs (AttendanceDate, EmployeeId, Status) VALUES ('2024-01-15 00:00:00', 1, 'old'), ('2024-01-15 00:00:00', 1, 'new'), ('2024-01-15 00:00:00', 2, 'only')")
        CalculateAttendenceManagement.DeleteDuplicateDeviceLogs("DeviceLogId > 0 " & CalculateAttendenceManagement.DatewiseFilterExpressionwithLogdate("", #1/15/2024#, #1/16/2024#), objError, #1/15/2024#, #1/16/2024#)
        CalculateAttendenceManagement.DeleteDuplicateAttendanceLogs("AttendanceLogId > 0 " & CalculateAttendenceManagement.DatewiseFilterExpressionwithAttdate("", #1/15/2024#, #1/15/2024#), objError)
        Assert.Equal("", objError.Message)
        ' One row each is left, the latest; the month table's own copy stays.
        Assert.Equal("3,5,M1", Scalar("select group_concat(Id) from (select DeviceLogId Id from DeviceLogs union all select 'M' || DeviceLogId from DeviceLogs_1_2024)"))
        ' For employee 1 the later row, 'new', remains, along with employee 2's only row.
        Assert.Equal("new,only", Scalar("select group_concat(Status) from AttendanceLogs"))

        ' The calculation purges the days it loads: the one before and after the range too.
        Exec("INSERT INTO DeviceLogs (DeviceId, UserId, LogDate) VALUES (1, '102', '2024-01-18 09:00:00'), (1, '102', '2024-01-18 09:00:00');INSERT INTO AttendanceLogs (AttendanceDate, EmployeeId) VALUES ('2024-01-16 00:00:00', 9), ('2024-01-16 00:00:00', 9)")
        CalculateAll(False, #1/17/2024#, #1/17/2024#, AddEmployee("101"), AddEmployee("102"))
        ' Counts after calculating only the 17th. DeviceLogs: 2 kept + 2 added - 1 purged = 3.
        ' Attendance before the 17th: 2 on the 15th + 2 on the 16th - 1 purged = 3. The total is
        ' 6, and it would be 8 without the purge.
        Assert.Equal(6L, Scalar("select count(*) from DeviceLogs") + Scalar("select count(*) from AttendanceLogs where AttendanceDate < '2024-01-17'"))

        CalculateAttendenceManagement.DeleteDuplicateDeviceLogs("NoSuchColumn > 0", objError, #1/15/2024#, #1/16/2024#)
        ' An invalid filter reports the database error, naming the column, through objError.
        Assert.Contains("NoSuchColumn", objError.Message)
    End Sub

    <Fact>
    Public Sub ReadsAndExportsCalculatedAttendance()
        NewDatabase()
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        Punch("101", "2024-01-15 09:00", "2024-01-15 18:00", "2024-01-16 09:30", "2024-01-16 18:00")
        Punch("102", "2024-01-16 10:00", "2024-01-16 18:00")
        CalculateAll(False, #1/15/2024#, #1/16/2024#, A, B)
        Dim objView As DataView = Nothing
        ' "EmployeeId > 0" passes every employee.
        AttendenceManagement.GetEmployeeAttendenceDetails(#1/15/2024#, #1/16/2024#, objView, "1", "EmployeeId > 0", False, objError)
        ' Newest date first, then employee code. Arriving at 09:30 and 10:00 makes 30 and 60
        ' minutes late, and 102 has no punch on the 15th.
        Assert.Equal({"16 101 P 30", "16 102 P 60", "15 101 P 0", "15 102 A 0"}, objView.Cast(Of DataRowView).Select(Function(r) CDate(r("AttendanceDate")).Day & " " & r("EmployeeCode") & " " & r("StatusCode") & " " & r("LateBy")))

        Assert.Equal(Day(B, "2024-01-16").AttendanceLogId, AttendenceManagement.GetAttLogIdByEmployeeIdAndAttDate(B, #1/16/2024#, objError))
        ' No row exists for the 17th, which gives 0.
        Assert.Equal(0, AttendenceManagement.GetAttLogIdByEmployeeIdAndAttDate(B, #1/17/2024#, objError))

        Dim objDataSet As DataSet = Nothing
        AttendenceManagement.LoadPayrollExportData("2024-01-16", "2024-01-16", objDataSet, objError)
        Assert.Equal("", objError.Message)
        ' Each export row carries the day's in and out times.
        Assert.Equal({"101 09:30 18:00", "102 10:00 18:00"}, objDataSet.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("EmployeeCode") & CDate(r("InTime")).ToString(" HH:mm") & CDate(r("OutTime")).ToString(" HH:mm")))

        ' The filter is required: an empty one leaves "and  and (".
        AttendenceManagement.GetEmployeeAttendenceDetails(#1/15/2024#, #1/16/2024#, objView, "1", "", False, objError)
        Assert.NotEqual("", objError.Message)
    End Sub

    <Fact>
    Public Sub OvertimeAndRemarksAreCorrectedByHand()
        NewDatabase()
        Exec("UPDATE Categories SET OTFormula='Out Punch - Shift End Time', ConsiderLatePunch=-1")
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        Punch("101", "2024-01-15 09:00", "2024-01-15 19:00")
        Punch("102", "2024-01-15 09:00", "2024-01-15 18:30")
        CalculateAll(False, #1/15/2024#, #1/15/2024#, A, B)
        ' The attendance log ids of both employees.
        Dim Ids As New ArrayList From {Day(A, "2024-01-15").AttendanceLogId, Day(B, "2024-01-15").AttendanceLogId}

        ' Preserved: a recalculation keeps it.
        AttendenceManagement.UpdateOverTime(Ids, " 45 ", True, objError)
        AttendenceManagement.UpdateAttRemarks(Ids, "Doctor's visit", objError)
        ' Only A is recalculated. Both keep 45, and the remark is stored as given, apostrophe
        ' included.
        CalculateAll(False, #1/15/2024#, #1/15/2024#, A)
        Assert.Equal({"45", "45", "Doctor's visit"}, {CStr(Day(A, "2024-01-15").OverTime), CStr(Day(B, "2024-01-15").OverTime), Scalar("select Remarks from AttendanceLogs where AttendanceLogId=" & Ids(1))})

        ' Not preserved, or no longer preserved: a recalculation computes it again.
        AttendenceManagement.UpdateOverTime(New ArrayList From {Ids(0)}, "50", False, objError)
        ' Not preserved, but the new value is written at once.
        Assert.Equal(50, Day(A, "2024-01-15").OverTime)
        AttendenceManagement.DeletePreservedOverTime(New ArrayList From {Ids(1)}, objError)
        Assert.Equal("", objError.Message)
        CalculateAll(False, #1/15/2024#, #1/15/2024#, A, B)
        ' Both are computed again: A's 19:00 out gives 60 past 18:00, and B's 18:30 gives 30.
        Assert.Equal({60, 30}, {Day(A, "2024-01-15").OverTime, Day(B, "2024-01-15").OverTime})

        AttendenceManagement.UpdateOverTime(Ids, "1h", True, objError)
        Assert.Equal("Please enter OverTime Minutes as a Numeric value only.", objError.Message)
        ' The refused input leaves the stored 60 untouched; the column reads back as a Double.
        Assert.Equal(60.0, Scalar("select OverTime from AttendanceLogs where AttendanceLogId=" & Ids(0)))
    End Sub

    <Fact>
    Public Sub ShiftIsRosteredAssignedOrNearestToTheFirstPunch()
        ' Shifts are chosen per day rather than fixed, with PunchBeginDuration 60.
        NewDatabase("IsFixedShift=0, IsAutoShift=-1, PunchBeginDuration=60")
        Dim M As New Shift With {.ShiftFullName = "M", .ShiftShortName = "M", .ShiftBeginTime = "06:00", .ShiftEndTime = "14:00"}
        Dim G As New Shift With {.ShiftFullName = "G", .ShiftShortName = "G", .ShiftBeginTime = "09:00", .ShiftEndTime = "18:00"}
        ShiftManagement.AddShift(M, objError)
        ShiftManagement.AddShift(G, objError)
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        EmployeeShiftManagement.AddEmployeeShift(New EmployeeShift With {.ShiftId = G.ShiftId, .FromDate = #1/15/2024#, .ToDate = #1/17/2024#, .ShiftType = "Shift", .LastModifiedBy = "", .EmployeeList = New ArrayList From {B}}, objError)
        ' A roster row puts B on M for the 17th.
        Exec("INSERT INTO EmpShiftFromRosters (ShiftRosterId, EmployeeId, ShiftId, ShiftDate) VALUES (1, " & B & ", " & M.ShiftId & ", '2024-01-17 00:00:00')")
        Punch("101", "2024-01-15 06:05", "2024-01-15 14:00", "2024-01-16 08:50", "2024-01-16 18:00")
        Punch("102", "2024-01-15 09:00", "2024-01-15 17:00", "2024-01-17 06:05", "2024-01-17 14:00")
        ' A's 06:05 is 5 past M's 06:00, so M with 5 late. A's 08:50 is 10 from G's 09:00 against
        ' 170 from M's start, so G. A has no punch on the 17th. B leaves at 17:00, 60 before G's
        ' 18:00.
        CalculateAll(False, #1/15/2024#, #1/17/2024#, A, B)
        ' Auto (A): the shift opening nearest before the first punch, else 3 (unknown). B: the
        ' assigned shift (6), replaced by the roster (5) on its day.
        Assert.Equal({"5 5 0", "6 0 0", "3 0 0", "6 0 60", "6 0 0", "5 5 0"}, Days({A, B}, 15, 17, Function(l) l.ShiftId & " " & l.LateBy & " " & l.EarlyBy))
    End Sub

    <Fact>
    Public Sub LeaveOutdoorDutyLatenessAndHalfDayRulesMarkTheDay()
        NewDatabase()
        ' Lateness on consecutive days marks a half day, a weekly off or holiday takes the
        ' previous day's absence, and leaving 30 or more minutes early makes a half day. Late
        ' arrival has no half-day limit.
        Exec("UPDATE Categories SET MarkAsAbsentForLate=-1, ContiousLateDay=2, AbsentDayType='Half Day', MarkWOandHAsPreDayAbsent=-1, MarkHalfDayForLate=-1, HalfDayLateByMins=NULL, MarkHalfDayForEarlyGoing=-1, HalfDayEarlyGoingMins=30;" &
             "INSERT INTO LeaveTypes (LeaveTypeId, LeaveTypeSName) VALUES (1, 'CL');" &
             "INSERT INTO LeaveEntries (LeaveTypeId, LeaveStatus, EmployeeId, FromDate, ToDate, IsApproved, Remarks) VALUES (1, 'FullDay', 1, '2024-01-15 00:00:00', '2024-01-15 00:00:00', -1, 'fever'), (1, 'HalfDay', 1, '2024-01-16 00:00:00', '2024-01-16 00:00:00', -1, ''), (1, 'FullDay', 1, '2024-01-17 00:00:00', '2024-01-17 00:00:00', 0, '');" &
             "INSERT INTO SpecialEntries (EmployeeId, FromDate, ToDate, SpecialType, BeginTime, EndTime, IsApproved, Remarks) VALUES (2, '2024-01-19 00:00:00', '2024-01-19 00:00:00', 'OD', '09:00', '18:00', -1, 'client')")
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        ' On the 19th A leaves at 17:00, 60 minutes early, which is past the 30-minute limit, so
        ' the day is a half day.
        Punch("101", "2024-01-16 09:00", "2024-01-16 13:00", "2024-01-18 09:05", "2024-01-18 18:00", "2024-01-19 09:00", "2024-01-19 17:00")
        ' B is 30 minutes late on both the 17th and the 18th, which meets ContiousLateDay 2 before
        ' the OD day on the 19th.
        Punch("102", "2024-01-15 09:00", "2024-01-15 18:00", "2024-01-17 09:30", "2024-01-17 18:00", "2024-01-18 09:30", "2024-01-18 18:00")
        ' The 14th, a Sunday, to the 22nd, a Monday.
        CalculateAll(False, #1/14/2024#, #1/22/2024#, A, B)
        ' A: full-day leave, half-day leave, unapproved leave, late 5 without a set limit, leaving 60 early.
        ' B: two late days make the OD day a half day; the Sunday before an absent Monday turns absent.
        Assert.Equal({"WO 0", "CL 0", "½CLP 0", "A 1", "P 0", "½P 0.5", "A 1", "A 1", "A 1",
                      "WO 0", "P 0", "A 1", "P 0", "P 0", "½P(OD) 0.5", "A 1", "A 1", "A 1"}, Days({A, B}, 14, 22, Function(l) l.StatusCode & " " & l.Absent))
        ' The full-day leave's remark reaches LeaveRemarks, and B's 19th status names both the OD
        ' and the continuous lateness.
        Assert.Equal({"fever", "½Present(On OD)(Due to Continous Late)"}, {Day(A, "2024-01-15").LeaveRemarks, Day(B, "2024-01-19").Status})
    End Sub
End Class
