Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>The report data the reporting screens load, on data written by the other areas' jobs.</summary>
Public Class ReportTests
    Private FileName As String = TestDatabase.Fresh()
    Private E As New ErrorObj With {.Message = ""}
    Private ds As New DataSet

    Private Function AddEmployee(ByVal Name As String, ByVal Code As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeName = Name, .EmployeeCode = "E" & Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .DOJ = #1/1/2020#}
        EmployeeManagement.AddEmployee(objEmployee, E)
        Return objEmployee.EmployeeId
    End Function

    Private Sub Punch(ByVal Code As String, ByVal WorkCode As String, ByVal ParamArray Times() As String)
        For Each Time As String In Times
            ManualEntryManagement.AddManualEntry(New ManualEntry With {.DeviceId = 1, .Direction = "", .WorkCode = WorkCode, .ManualEntryDate = CDate(Time), .EmployeeList = New ArrayList From {Code}}, E)
        Next
    End Sub

    ''' <summary>Asha (1, device 101) and Ravi (2, 102): punches, Asha's leave on the 6th and Ravi's OD on
    ''' the 7th, and attendance calculated for the week of 4-10 March 2024.</summary>
    Private Sub Week()
        TestDatabase.Query(FileName, "CREATE TABLE DeviceLogs_3_2024 (DeviceLogId INTEGER, DeviceId INT, UserId TEXT COLLATE NOCASE NOT NULL, LogDate DATETIME NOT NULL, Direction TEXT, AttDirection TEXT, PRIMARY KEY (UserId, LogDate));" &
            "UPDATE MasterSettings SET IsFixedShift=-1;INSERT INTO LeaveTypes VALUES (3,'CL','All',12,0);" &
            "INSERT INTO SpecialEntries (EmployeeId, FromDate, ToDate, SpecialType, BeginTime, EndTime, IsApproved, Remarks) VALUES (2, '2024-03-07 00:00:00', '2024-03-07 00:00:00', 'OD', '09:00', '18:00', -1, 'client')")
        Dim A As Integer = AddEmployee("Asha", "101"), B As Integer = AddEmployee("Ravi", "102")
        Dim objLeave As New LeaveEntry With {.LeaveTypeId = 3, .LeaveStatus = "FullDay", .FromDate = #3/6/2024#, .ToDate = #3/6/2024#, .IsApproved = True, .ApprovedBy = "mgr", .Remarks = "trip", .LastModifiedBy = "admin"}
        objLeave.EmployeeList.Add(A)
        LeaveEntryManagement.AddLeaveEntry(objLeave, New ArrayList, E)
        Punch("101", "", "2024-03-04 09:00", "2024-03-04 18:00", "2024-03-05 09:20", "2024-03-05 18:00")
        Punch("102", "", "2024-03-04 09:00", "2024-03-04 18:00", "2024-03-06 09:00", "2024-03-06 18:00")
        For Each RandomCheck As Boolean In {True, False}
            Dim GlobalDataSet As DataSet = Nothing
            For Each Id As Integer In {A, B}
                Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(Id, #3/4/2024#, #3/10/2024#, GlobalDataSet, "", True, RandomCheck))
            Next
        Next
        Assert.Equal("", E.Message)
    End Sub

    Private Shared Function Rows(ByVal objTable As DataTable, ByVal ParamArray Columns() As String) As String()
        Return objTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", Columns.Select(Function(c) If(TypeOf r(c) Is Date, CDate(r(c)).ToString("dd HH:mm"), CStr(r(c)))))).ToArray()
    End Function

    <Fact>
    Public Sub AttendanceReportsReadTheCalculatedDays()
        Week()
        ReportManagement.LoadReportData("EmployeeId=1 and AttendanceDate <= #2024-03-06#", E, ds)
        Assert.Equal({"06 00:00 CL Asha", "05 00:00 P Asha", "04 00:00 P Asha"}, Rows(ds.Tables(0), "AttendanceDate", "StatusCode", "EmployeeName"))
        ReportManagement.LoadReportDataForMatrix("AttendanceDate = #03/05/2024#", E, ds)
        Assert.Equal({"P 20 Asha", "A 0 Ravi"}, Rows(ds.Tables(0), "StatusCode", "LateBy", "EmployeeName"))
        ReportManagement.LoadReportDataForYearlySummary("EmployeeId=2 and Absent=1", E, ds)
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        Dim objView As DataView = Nothing
        ReportManagement.GetGenerateMemoDetails(objView, "1", "LateBy > 0", E)
        Assert.Equal({"05 00:00 Asha"}, Rows(objView.ToTable(), "AttendanceDate", "EmployeeName"))
        Assert.Equal({"CL", "P(OD)", ""}, {ReportManagement.GetDayStatusByEmployeeIdAndAttDate(1, #3/6/2024#, E), ReportManagement.GetDayStatusByEmployeeIdAndAttDate(2, #3/7/2024#, E), ReportManagement.GetDayStatusByEmployeeIdAndAttDate(1, #3/11/2024#, E)})
        Assert.Equal("", E.Message)

        ReportManagement.LoadReportData("AttendanceDate <= #2024-03-06# and EmployeId=1", E, ds)
        Assert.Contains("EmployeId", E.Message)
    End Sub

    <Fact>
    Public Sub PunchLogReportsListThePunches()
        Week()
        TestDatabase.Query(FileName, "INSERT INTO CanteenItems (CanteenItemName, CanteenItemCode) VALUES ('Lunch', '5')")
        Punch("102", "5", "2024-03-11 13:00")
        ReportManagement.GetEmployeeLogDetailsByDatasset(ds, "LogDate < #2024-03-05#", E)
        Assert.Equal({"04 18:00 Asha", "04 09:00 Asha", "04 18:00 Ravi", "04 09:00 Ravi"}, Rows(ds.Tables(0), "LogDate", "EmployeeName"))
        ds = New DataSet
        ReportManagement.LoadRandomCheckReportData(ds, #3/4/2024 12:00:00 PM#, E)
        Assert.Equal({"04 09:00 in Asha", "04 09:00 in Ravi"}, Rows(ds.Tables(0), "LogDate", "AttDirection", "EmployeeName"))
        ds = New DataSet
        ReportManagement.GetEmployeeCanteenLogsInDatasset(ds, "CompanyId=1", E)
        Assert.Equal({"11 13:00 Lunch Ravi"}, Rows(ds.Tables(0), "LogDate", "CanteenItemName", "EmployeeName"))
        ds = New DataSet
        ReportManagement.GetManualEntryDetailsWithFilterExperession("EmployeeId=2", E, ds)
        Assert.Equal({"11 13:00 Ravi", "06 18:00 Ravi", "06 09:00 Ravi", "04 18:00 Ravi", "04 09:00 Ravi"}, Rows(ds.Tables(0), "LogDate", "EmployeeName"))
        Assert.Equal("", E.Message)

        ReportManagement.GetManualEntryDetailsWithFilterExperession("LogDate < #x#", E, ds)
        Assert.NotEqual("", E.Message)
    End Sub

    <Fact>
    Public Sub LeaveAndOutdoorDutyReportsListTheEntries()
        Week()
        ReportManagement.GetLeaveEntryDetailsWithFilterExperession("EmployeeId=1", E, ds)
        Assert.Equal({"CL 06 00:00 trip Asha"}, Rows(ds.Tables(0), "LeaveTypeSName", "FromDate", "LeaveRemarks", "EmployeeName"))
        ds = New DataSet
        ReportManagement.GetOutDoorEntryDetailsWithFilterExperession("FromDate >= #2024-03-01#", E, ds)
        Assert.Equal({"07 00:00 client Ravi"}, Rows(ds.Tables(0), "FromDate", "SpecialEntriesRemarks", "EmployeeName"))
        Assert.Equal("", E.Message)

        ReportManagement.GetLeaveEntryDetailsWithFilterExperession("EmployeId=1", E, ds)
        Assert.Contains("EmployeId", E.Message)
    End Sub
End Class
