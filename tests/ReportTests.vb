Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>The report data the reporting screens load, on data written by the other areas' jobs.</summary>
Public Class ReportTests
    ''' <summary>
    ''' Each Fact gets its own instance, and therefore its own fresh database.
    ''' </summary>
    Private FileName As String = TestDatabase.Fresh()
    Private E As New ErrorObj With {.Message = ""}
    ''' <summary>
    ''' Some tests swap in a new DataSet between loads, so each check reads only what the latest
    ''' load added.
    ''' </summary>
    Private ds As New DataSet

    ''' <summary>
    ''' Adds an employee with code "E" plus the device code in company, department and category 1.
    ''' Asha is added first and gets id 1, Ravi gets id 2.
    ''' </summary>
    Private Function AddEmployee(ByVal Name As String, ByVal Code As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeName = Name, .EmployeeCode = "E" & Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .DOJ = #1/1/2020#}
        EmployeeManagement.AddEmployee(objEmployee, E)
        Return objEmployee.EmployeeId
    End Function

    ''' <summary>
    ''' Makes one manual entry on device 1 with an empty direction for each time given.
    ''' </summary>
    Private Sub Punch(ByVal Code As String, ByVal WorkCode As String, ByVal ParamArray Times() As String)
        For Each Time As String In Times
            ManualEntryManagement.AddManualEntry(New ManualEntry With {.DeviceId = 1, .Direction = "", .WorkCode = WorkCode, .ManualEntryDate = CDate(Time), .EmployeeList = New ArrayList From {Code}}, E)
        Next
    End Sub

    ''' <summary>Asha (1, device 101) and Ravi (2, 102): punches, Asha's leave on the 6th and Ravi's OD on
    ''' the 7th, and attendance calculated for the week of 4-10 March 2024.</summary>
    Private Sub Week()
        ' Creates the March log table keyed on user and time, turns on fixed shifts, adds leave
        ' type 3 ("CL"), and records an approved OD for employee 2 on the 7th.
        TestDatabase.Query(FileName, "CREATE TABLE DeviceLogs_3_2024 (DeviceLogId INTEGER, DeviceId INT, UserId TEXT COLLATE NOCASE NOT NULL, LogDate DATETIME NOT NULL, Direction TEXT, AttDirection TEXT, PRIMARY KEY (UserId, LogDate));" &
            "UPDATE MasterSettings SET IsFixedShift=-1;INSERT INTO LeaveTypes VALUES (3,'CL','All',12,0);" &
            "INSERT INTO SpecialEntries (EmployeeId, FromDate, ToDate, SpecialType, BeginTime, EndTime, IsApproved, Remarks) VALUES (2, '2024-03-07 00:00:00', '2024-03-07 00:00:00', 'OD', '09:00', '18:00', -1, 'client')")
        Dim A As Integer = AddEmployee("Asha", "101"), B As Integer = AddEmployee("Ravi", "102")
        Dim objLeave As New LeaveEntry With {.LeaveTypeId = 3, .LeaveStatus = "FullDay", .FromDate = #3/6/2024#, .ToDate = #3/6/2024#, .IsApproved = True, .ApprovedBy = "mgr", .Remarks = "trip", .LastModifiedBy = "admin"}
        objLeave.EmployeeList.Add(A)
        LeaveEntryManagement.AddLeaveEntry(objLeave, New ArrayList, E)
        Punch("101", "", "2024-03-04 09:00", "2024-03-04 18:00", "2024-03-05 09:20", "2024-03-05 18:00")
        Punch("102", "", "2024-03-04 09:00", "2024-03-04 18:00", "2024-03-06 09:00", "2024-03-06 18:00")
        ' Attendance is calculated twice, once with the random check on and once with it off. Each
        ' pass starts with no global data set and shares it between the two employees.
        For Each RandomCheck As Boolean In {True, False}
            Dim GlobalDataSet As DataSet = Nothing
            For Each Id As Integer In {A, B}
                Assert.Equal("", CalculateAttendenceManagement.CalculateEmployeeAttendance(Id, #3/4/2024#, #3/10/2024#, GlobalDataSet, "", True, RandomCheck))
            Next
        Next
        Assert.Equal("", E.Message)
    End Sub

    Private Shared Function Rows(ByVal objTable As DataTable, ByVal ParamArray Columns() As String) As String()
        ' Joins the chosen columns with spaces. Dates are shown as day and time, so 2024-03-06
        ' midnight reads "06 00:00".
        Return objTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", Columns.Select(Function(c) If(TypeOf r(c) Is Date, CDate(r(c)).ToString("dd HH:mm"), CStr(r(c)))))).ToArray()
    End Function

    <Fact>
    Public Sub AttendanceReportsReadTheCalculatedDays()
        Week()
        ReportManagement.LoadReportData("EmployeeId=1 and AttendanceDate <= #2024-03-06#", E, ds)
        ' Asha's days up to the 6th come newest first: the leave day shows CL, and the two punched
        ' days show P.
        Assert.Equal({"06 00:00 CL Asha", "05 00:00 P Asha", "04 00:00 P Asha"}, Rows(ds.Tables(0), "AttendanceDate", "StatusCode", "EmployeeName"))
        ReportManagement.LoadReportDataForMatrix("AttendanceDate = #03/05/2024#", E, ds)
        ' Asha's 09:20 punch gives LateBy 20. Ravi has no punch on the 5th, so he is A with 0.
        Assert.Equal({"P 20 Asha", "A 0 Ravi"}, Rows(ds.Tables(0), "StatusCode", "LateBy", "EmployeeName"))
        ReportManagement.LoadReportDataForYearlySummary("EmployeeId=2 and Absent=1", E, ds)
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        Dim objView As DataView = Nothing
        ' Only Asha's late day on the 5th passes LateBy > 0.
        ReportManagement.GetGenerateMemoDetails(objView, "1", "LateBy > 0", E)
        Assert.Equal({"05 00:00 Asha"}, Rows(objView.ToTable(), "AttendanceDate", "EmployeeName"))
        ' Day status reports a leave code, present on OD as "P(OD)", and an empty string for the
        ' 11th, which was never calculated.
        Assert.Equal({"CL", "P(OD)", ""}, {ReportManagement.GetDayStatusByEmployeeIdAndAttDate(1, #3/6/2024#, E), ReportManagement.GetDayStatusByEmployeeIdAndAttDate(2, #3/7/2024#, E), ReportManagement.GetDayStatusByEmployeeIdAndAttDate(1, #3/11/2024#, E)})
        Assert.Equal("", E.Message)

        ReportManagement.LoadReportData("AttendanceDate <= #2024-03-06# and EmployeId=1", E, ds)
        ' A misspelt column in the filter is reported in E.Message, and the message names that
        ' column.
        Assert.Contains("EmployeId", E.Message)
    End Sub

    <Fact>
    Public Sub PunchLogReportsListThePunches()
        Week()
        ' Canteen item code 5 matches the work code of Ravi's punch on the 11th.
        TestDatabase.Query(FileName, "INSERT INTO CanteenItems (CanteenItemName, CanteenItemCode) VALUES ('Lunch', '5')")
        Punch("102", "5", "2024-03-11 13:00")
        ReportManagement.GetEmployeeLogDetailsByDatasset(ds, "LogDate < #2024-03-05#", E)
        ' Rows are grouped by employee, with each employee's punches latest first.
        Assert.Equal({"04 18:00 Asha", "04 09:00 Asha", "04 18:00 Ravi", "04 09:00 Ravi"}, Rows(ds.Tables(0), "LogDate", "EmployeeName"))
        ds = New DataSet
        ' For the 4th at noon, only the 09:00 in-punches are listed.
        ReportManagement.LoadRandomCheckReportData(ds, #3/4/2024 12:00:00 PM#, E)
        Assert.Equal({"04 09:00 in Asha", "04 09:00 in Ravi"}, Rows(ds.Tables(0), "LogDate", "AttDirection", "EmployeeName"))
        ds = New DataSet
        ReportManagement.GetEmployeeCanteenLogsInDatasset(ds, "CompanyId=1", E)
        Assert.Equal({"11 13:00 Lunch Ravi"}, Rows(ds.Tables(0), "LogDate", "CanteenItemName", "EmployeeName"))
        ds = New DataSet
        ReportManagement.GetManualEntryDetailsWithFilterExperession("EmployeeId=2", E, ds)
        ' Ravi's manual entries come newest first and include the canteen punch.
        Assert.Equal({"11 13:00 Ravi", "06 18:00 Ravi", "06 09:00 Ravi", "04 18:00 Ravi", "04 09:00 Ravi"}, Rows(ds.Tables(0), "LogDate", "EmployeeName"))
        Assert.Equal("", E.Message)

        ReportManagement.GetManualEntryDetailsWithFilterExperession("LogDate < #x#", E, ds)
        ' A date literal that cannot be parsed is reported rather than thrown.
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

    <Fact>
    Public Sub ShiftScheduleReportLoadsTheShiftsInTheRange()
        Dim A As Integer = AddEmployee("Asha", "101"), B As Integer = AddEmployee("Ravi", "102")
        ' Each entry is "ShiftId FromDate ToDate" for both employees. The April assignment lies
        ' outside the range asked for below.
        For Each Assignment As String In {"2 2024-03-01 2024-03-05", "3 2024-03-06 2024-03-31", "4 2024-04-01 2024-04-30"}
            Dim Part() As String = Assignment.Split(" "c)
            Dim objShift As New EmployeeShift With {.ShiftId = Part(0), .FromDate = CDate(Part(1)), .ToDate = CDate(Part(2)), .ShiftType = "F", .LastModifiedBy = "admin"}
            objShift.EmployeeList.AddRange({A, B})
            EmployeeShiftManagement.AddEmployeeShift(objShift, E)
        Next
        For Each Day As String In {"2024-03-08", "2024-03-20"}
            HolidayManagement.AddHoliday(New Holiday With {.HolidayName = "H" & Day, .CompanyId = 0, .HolidayDate = Day, .Description = "", .HolidayGroups = ""}, E)
        Next
        ' Shift 2 is placed on the 3rd, 9th and 12th of March. The schedule below returns only the
        ' 3rd and the 9th.
        ShiftCalendarManagement.AddShiftCalendarShifts(New ShiftCalendar With {.ShiftCalendarId = 1, .ShiftId = 2, .Shiftdatelist = "2024-03-03,2024-03-09,2024-03-12,"}, E)
        ' Of the two department shifts, only the one starting on the 10th meets the 4-10 March
        ' range.
        TestDatabase.Query(FileName, "INSERT INTO CompanyDepartmentShifts (CompanyId, DepartmentId, ShiftId, FromDate, ToDate) VALUES (1, 1, 4, '2024-02-01 00:00:00', '2024-02-28 00:00:00'), (1, 1, 2, '2024-03-10 00:00:00', '2024-03-31 00:00:00')")
        ReportManagement.GetEmployeeShiftSchedulerDetails("EmployeeId=2", "2024-03-04", "2024-03-10", E, ds)
        Assert.Equal("", E.Message)
        ' The assignment starting on the 1st still meets the range, so it is listed alongside the
        ' one from the 6th.
        Assert.Equal({"2 2 01 00:00", "2 3 06 00:00"}, Rows(ds.Tables("EmployeeShift"), "EmployeeId", "ShiftId", "FromDate"))
        Assert.Equal({"08 00:00"}, Rows(ds.Tables("HolidayDetails"), "HolidayDate"))
        Assert.Equal({"03 00:00", "09 00:00"}, Rows(ds.Tables("ShiftCalendershift"), "ShiftDate"))
        Assert.Equal({"1 2"}, Rows(ds.Tables("Departmentshift"), "DepartmentId", "ShiftId"))
        Assert.Equal({"Ravi"}, Rows(ds.Tables("Employee&CategoryDetails"), "EmployeeName"))
        Assert.Equal(4, ds.Tables("ShiftDetails").Rows.Count)

        ReportManagement.GetEmployeeShiftSchedulerDetails("EmployeeId=2", "x", "2024-03-10", E, New DataSet)
        ' A from-date that cannot be converted comes back as the conversion message.
        Assert.Contains("Conversion from string ""x"" to type 'Date' is not valid.", E.Message)
    End Sub

    <Fact>
    Public Sub PayrollReportsListPayslipsLoansAndReimbursements()
        ' E002 is added first, so it gets id 1 and a basic of 10000, while E001 gets id 2 and
        ' 20000. Its loan is dated the 1st and its reimbursement the 11th.
        For Each Code As String In {"E002", "E001"}
            Dim Id As Integer = PayrollEmployee(Code)
            PayslipManagement.AddPayslip(New PaySlip With {.EmployeeId = Id, .PaySlipDate = "2024-04-30", .Basic = Id & "0000", .HRA = "", .DA = "500", .PF = "1200", .OTHours = "05:30", .OTPerHour = "50", .AbsentDays = "1", .PFEmployerContribution = "1300"}, E)
            LoanManagement.AddLoan(New Loan With {.EmployeeId = Id, .LoanDate = "2024-04-0" & Id, .LoanType = "Personal", .LoanAmount = Id & "000", .InterestRate = "0", .TotalAmount = Id & "000"}, E)
            ReimbursementManagement.AddReimbursement(New Reimbursement With {.EmployeeId = Id, .ReimbursementDate = "2024-04-1" & Id, .ReimbursementReason = "Travel", .ReimbursementAmount = Id & "00"}, E)
        Next
        Assert.Equal("", E.Message)
        ReportManagement.GetEmployeePaySlipRecordInDatasset(ds, "PaySlipDate = #04/30/2024#", E)
        ' The payslip rows come back ordered by employee code.
        Assert.Equal({"E001 20000", "E002 10000"}, Rows(ds.Tables(0), "EmployeeCode", "Basic"))
        ds = New DataSet
        ' The " desc" argument lists E002 before E001.
        ReportManagement.GetEmployeeLoanRecordInDatasset(ds, "LoanDate >= #2024-04-01#", E, " desc")
        Assert.Equal({"E002 1000", "E001 2000"}, Rows(ds.Tables(0), "EmployeeCode", "LoanAmount"))
        ds = New DataSet
        ReportManagement.GetEmployeeReimbursementRecordInDatasset(ds, "ReimbursementDate = #2024-04-11#", E)
        Assert.Equal({"E002 100"}, Rows(ds.Tables(0), "EmployeeCode", "ReimbursementAmount"))
        Assert.Equal("", E.Message)

        ReportManagement.GetEmployeePaySlipRecordInDatasset(ds, "PaySlipDat = #04/30/2024#", E)
        Assert.Contains("PaySlipDat", E.Message)
    End Sub

    <Fact>
    Public Sub VehicleLogReportListsTheLatestEntryFirst()
        Dim A As Integer = AddEmployee("Asha", "101")
        For Each Number As String In {"KA01", "KA02"}
            Dim objVehicle As New Vehicle With {.VehicleNumber = Number, .VehicleOwnerName = "Owner " & Number, .VehicleOwnerPhoneNumber = "99"}
            VehicleManagement.AddVehicle(objVehicle, E)
            For Each Day As Integer In {4, 5}
                ' The in-hour is 8 plus the vehicle id, so KA01 enters at 09:00 and KA02 at 10:00
                ' on each day.
                VehicleLogManagement.AddVehicleLogs(New VehicleLogs With {.VehicleId = objVehicle.VehicleId, .VehicleNumber = Number, .EmployeeId = A, .EmployeeCode = "E101", .Purpose = "Delivery",
                    .VehicleIntime = New Date(2024, 3, Day, 8 + objVehicle.VehicleId, 0, 0), .VehicleOutTime = New Date(2024, 3, Day, 17, 0, 0), .Status = "Out"}, E)
            Next
        Next
        Assert.Equal("", E.Message)
        ReportManagement.LoadReportDataForVehicleLogs("VehicleIntime >= #2024-03-05#", E, ds)
        Assert.Equal({"05 10:00 KA02 Asha", "05 09:00 KA01 Asha"}, Rows(ds.Tables(0), "VehicleIntime", "VehicleNumber", "EmployeeName"))

        ReportManagement.LoadReportDataForVehicleLogs("VehicleIntime >= #2024-03-05# and", E, ds)
        ' A filter that ends in a dangling "and" is reported rather than thrown.
        Assert.NotEqual("", E.Message)
    End Sub

    <Fact>
    Public Sub CustomReportColumnsAreSavedAndReadInOrder()
        Dim Columns As New ArrayList From {New RecordList With {.Name = "Code", .Valuename = "EmployeeCode"}, New RecordList With {.Name = "Name", .Valuename = "EmployeeName"}}
        ' A report name containing an apostrophe is saved and read back unchanged.
        ReportManagement.SaveExportedList("O'Neil", Columns, E)
        Columns.Reverse()
        Columns.Add(New RecordList With {.Name = "Status", .Valuename = "StatusCode"})
        ReportManagement.SaveExportedList("Daily", Columns, E)
        Columns.RemoveAt(0)
        ' Saving "Daily" again replaces its earlier list. Name, Code, Status loses its first
        ' entry, leaving Code, Status in that order.
        ReportManagement.SaveExportedList("Daily", Columns, E)
        Assert.Equal("", E.Message)
        For Each Report As String In {"Daily", "O'Neil"}
            Dim objList As New ArrayList
            ReportManagement.GetCustomReportField(Report, E, objList)
            Assert.Equal(If(Report = "Daily", {"Code:EmployeeCode", "Status:StatusCode"}, {"Code:EmployeeCode", "Name:EmployeeName"}), objList.Cast(Of RecordList).Select(Function(r) r.Name & ":" & r.Valuename).ToArray())
        Next
        Assert.Equal("", E.Message)
    End Sub
End Class
