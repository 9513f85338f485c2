Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class AttendanceTests
    Private FileName As String

    ''' <summary>Rows that no library job writes (settings, categories, leave, OD, rosters, month tables).</summary>
    Private Sub Exec(ByVal Sql As String)
        Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
            objConnection.Open()
            Using objCommand As New SqliteCommand(Sql, objConnection)
                objCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A fresh database with January 2024's month table, as a device download makes it.</summary>
    Private Sub NewDatabase(Optional ByVal Settings As String = "IsFixedShift=-1")
        FileName = TestDatabase.Fresh()
        Exec("CREATE TABLE DeviceLogs_1_2024 (DeviceLogId INTEGER, DownloadDate DATETIME, DeviceId INT, UserId TEXT COLLATE NOCASE NOT NULL, LogDate DATETIME NOT NULL, Direction TEXT COLLATE NOCASE, AttDirection TEXT COLLATE NOCASE, C1 TEXT, C2 TEXT, C3 TEXT, C4 TEXT, C5 TEXT, C6 TEXT, C7 TEXT, WorkCode TEXT, PRIMARY KEY (UserId, LogDate));" &
             "UPDATE MasterSettings SET " & Settings)
    End Sub

    Private Shared Function AddEmployee(ByVal Code As String) As Integer
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = "E" & Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .Gender = "Male", .Status = "Working", .HolidayGroup = -1, .DOJ = #1/1/2020#, .DOR = #1/1/3000#}
        EmployeeManagement.AddEmployee(objEmployee, objError)
        Assert.Equal("", objError.Message)
        Return objEmployee.EmployeeId
    End Function

    ''' <summary>Manual punches for one device code, "yyyy-MM-dd HH:mm" each, no direction.</summary>
    Private Shared Sub Punch(ByVal Code As String, ByVal ParamArray Times() As String)
        For Each Time As String In Times
            Dim objError As New ErrorObj With {.Message = ""}
            Dim objEntry As New ManualEntry With {.DeviceId = 1, .Direction = "", .ManualEntryDate = CDate(Time)}
            objEntry.EmployeeList.Add(Code)
            ManualEntryManagement.AddManualEntry(objEntry, objError)
            Assert.Equal("", objError.Message)
        Next
    End Sub

    Private Shared Function Calculate(ByVal EmployeeId As Integer, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal RandomCheck As Boolean = False) As String
        Return CalculateAttendenceManagement.CalculateEmployeeAttendance(EmployeeId, FromDate, ToDate, Nothing, "", True, RandomCheck)
    End Function

    ''' <summary>The day's row as the library reads it back.</summary>
    Private Shared Function Day(ByVal EmployeeId As Integer, ByVal AttDate As String) As AttendenceLogs
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objList As New ArrayList
        AttendenceManagement.GetAttendanceLogDetailsByAttDate(AttDate, objList, objError)
        Assert.Equal("", objError.Message)
        For Each objLog As AttendenceLogs In objList
            If objLog.EmployeeId = EmployeeId Then Return objLog
        Next
        Return Nothing
    End Function

    Private Shared Function Summary(ByVal objLog As AttendenceLogs) As String
        Return String.Join("|", objLog.StatusCode, objLog.Duration, objLog.LateBy, objLog.EarlyBy, objLog.OverTime, objLog.Present, objLog.Absent)
    End Function

    Private Shared Function NewShift(ByVal Name As String, ByVal BeginTime As String, ByVal EndTime As String) As Integer
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objShift As New Shift With {.ShiftFullName = Name, .ShiftShortName = Name, .ShiftBeginTime = BeginTime, .ShiftEndTime = EndTime, .ShiftType = "Shift"}
        ShiftManagement.AddShift(objShift, objError)
        Assert.Equal("", objError.Message)
        Return objShift.ShiftId
    End Function

    <Fact>
    Public Sub CalculatesEachDayFromPunchesShiftAndCategory()
        NewDatabase()
        Exec("UPDATE Categories SET OTFormula='Out Punch - Shift End Time', ConsiderLatePunch=-1, GraceTime=10, CalculateHalfDay=-1, HalfDayMins=300, SaturdayWeeklyOff=-1, WhichSaturday='2,4,'")
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        Punch("101", "2024-01-15 09:20", "2024-01-15 18:30", "2024-01-16 09:05", "2024-01-19 09:00", "2024-01-19 18:00", "2024-01-19 19:00", "2024-01-19 21:00")
        Punch("102", "2024-01-15 08:55", "2024-01-15 13:00")
        Dim objError As New ErrorObj With {.Message = ""}
        HolidayManagement.AddHoliday(New Holiday With {.HolidayName = "Fest", .CompanyId = 0, .HolidayDate = "2024-01-17", .Description = "", .HolidayGroups = ""}, objError)
        Assert.Equal("", objError.Message)

        Dim GlobalDataSet As DataSet = Nothing
        Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(A, #1/13/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(B, #1/13/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        ' Late 20 past a 10-minute grace, 30 minutes after shift end as overtime.
        Assert.Equal("P|520|20|0|30|1|0", Summary(Day(A, "2024-01-15")))
        Assert.Equal("½P|240|0|300|0|0.5|0.5", Summary(Day(B, "2024-01-15")))
        ' One punch: the missing out is put at shift end.
        Dim objLog As AttendenceLogs = Day(A, "2024-01-16")
        Assert.Equal("P|535|0|0|0|1|0", Summary(objLog))
        Assert.Equal({"09:05:in(ME),18:00:out(SE),", "True"}, {objLog.PunchRecords, CStr(TestDatabase.Query(FileName, "select MissedOutPunch from AttendanceLogs where AttendanceLogId=" & objLog.AttendanceLogId).Rows(0)(0))})
        Assert.Equal("H|0|0|0|0|0|0", Summary(Day(A, "2024-01-17")))
        Assert.Equal("A|0|0|0|0|0|1", Summary(Day(A, "2024-01-18")))
        ' Every pair after shift end counts as overtime, also after an out at shift end.
        Assert.Equal("P|540|0|0|120|1|0", Summary(Day(A, "2024-01-19")))
        ' The second Saturday and Sunday are weekly offs; the third Saturday is not.
        Assert.Equal({"WO", "WO", "A", "WO"}, {Day(B, "2024-01-13").StatusCode, Day(B, "2024-01-14").StatusCode, Day(B, "2024-01-20").StatusCode, Day(B, "2024-01-21").StatusCode})

        ' An employee that was not loaded (left, or outside the filter) stops the run with a message.
        Assert.NotEqual("", CalculateAttendenceManagement.CalculateEmployeeAttendance(B + 1, #1/13/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        Assert.Equal(18L, TestDatabase.Query(FileName, "select count(*) from AttendanceLogs").Rows(0)(0))
    End Sub
End Class
