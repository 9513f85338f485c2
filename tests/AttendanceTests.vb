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

    <Fact>
    Public Sub Explore()
        NewDatabase()
        Exec("UPDATE Categories SET OTFormula='Out Punch - Shift End Time', ConsiderLatePunch=-1, GraceTime=10, CalculateHalfDay=-1, HalfDayMins=300")
        Dim A As Integer = AddEmployee("101")
        Dim B As Integer = AddEmployee("102")
        Punch("101", "2024-01-15 09:20", "2024-01-15 18:30", "2024-01-16 09:00")
        Punch("102", "2024-01-15 08:55", "2024-01-15 13:00")
        Dim objError As New ErrorObj With {.Message = ""}
        HolidayManagement.AddHoliday(New Holiday With {.HolidayName = "Fest", .CompanyId = 0, .HolidayDate = "2024-01-17", .Description = "", .HolidayGroups = ""}, objError)
        Assert.Equal("", objError.Message)
        Dim GlobalDataSet As DataSet = Nothing
        Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(A, #1/15/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(B, #1/15/2024#, #1/21/2024#, GlobalDataSet, "", True, False))
        Dim s As String = ""
        For d As Integer = 15 To 21
            s &= d & ": " & Summary(Day(A, "2024-01-" & d)) & " / " & Summary(Day(B, "2024-01-" & d)) & vbLf
        Next
        System.IO.File.WriteAllText("/tmp/att_out.txt", s)
    End Sub
End Class
