Imports eTimeTrackLiteLibrary.Data.Admin
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>Manual punches, extra-hour records, employee shifts and holidays.</summary>
Public Class EntriesTests
    ''' <summary>Employees 1 (Asha, device code 101, Female) and 2 (Ravi, 102, Male) of company 1.</summary>
    Public Shared Function TwoEmployees() As String
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        For Each Person As String() In {New String() {"Asha", "101", "Female"}, New String() {"Ravi", "102", "Male"}}
            EmployeeManagement.AddEmployee(New Employee With {.EmployeeName = Person(0), .EmployeeCode = "E" & Person(1), .DeviceCode = Person(1), .Gender = Person(2),
                .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .EmployementType = "Permanent", .Status = "Working", .DOJ = #1/1/2020#, .DOR = #1/1/3000#, .DOC = #1/1/1900#}, objError)
        Next
        Assert.Equal("", objError.Message)
        Return FileName
    End Function

    Private Shared Function Punch(ByVal Time As Date, ParamArray UserIds() As String) As ManualEntry
        Dim objEntry As New ManualEntry With {.ManualEntryDate = Time, .DeviceId = 1, .Direction = "out", .WorkCode = "0", .EntryBy = "admin", .EntryStatus = "Manual", .UserId = UserIds(0)}
        objEntry.EmployeeList.AddRange(UserIds)
        Return objEntry
    End Function

    Private Shared Function Rows(ByVal FileName As String, ByVal Sql As String) As String()
        Return TestDatabase.Query(FileName, Sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub ManualPunchesAreAddedOnceEditedAndDeleted()
        Dim FileName As String = TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objEntry As ManualEntry = Punch(#1/15/2024 1:00:00 PM#, "101", "102")
        ManualEntryManagement.AddManualEntry(objEntry, objError)
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 1:00:00 PM#, "101", "102"), objError)
        Const Sql As String = "select DeviceLogId, UserId, LogDate || '', Direction, C2, C3 from DeviceLogs order by DeviceLogId"
        Assert.Equal({"1 101 2024-01-15 13:00:00 out admin Manual", "2 102 2024-01-15 13:00:00 out admin Manual"}, Rows(FileName, Sql))
        Assert.Equal(2, objEntry.ManualEntryId)

        Dim objRead As New ManualEntry With {.ManualEntryId = 2}
        ManualEntryManagement.GetManualEntryDetailsById(objRead, objError)
        Assert.Equal({"Ravi", "2", "102", "admin", "Manual"}, {objRead.EmployeeName, CStr(objRead.EmployeeId), objRead.UserId, objRead.EntryBy, objRead.EntryStatus})

        Dim objLater As ManualEntry = Punch(#1/15/2024 2:00:00 PM#, "101")
        ManualEntryManagement.AddManualEntry(objLater, objError)
        objLater.ManualEntryDate = #1/15/2024 1:00:00 PM#
        ManualEntryManagement.UpdateManualEntryById(objLater, objError)
        Assert.Equal("Duplicate entry", objError.Message)
        objError.Message = ""
        objLater.ManualEntryDate = #1/15/2024 2:30:00 PM#
        objLater.Direction = "in"
        ManualEntryManagement.UpdateManualEntryById(objLater, objError)
        ManualEntryManagement.RestoreDeviceLogs(Punch(#1/15/2024 1:00:00 PM#, "101"), objError)
        ManualEntryManagement.RestoreDeviceLogs(Punch(#1/15/2024 6:00:00 PM#, "102"), objError)
        ManualEntryManagement.DeleteManualEntryById(1, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"2 102 2024-01-15 13:00:00 out admin Manual", "3 101 2024-01-15 14:30:00 in admin Manual", "4 102 2024-01-15 18:00:00 out  "}, Rows(FileName, Sql))
    End Sub

    <Fact>
    Public Sub PunchesAndDevicesAreListed()
        Dim FileName As String = TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        TestDatabase.Query(FileName, "insert into Devices(DeviceId, DeviceSName, DeviceType) values (10, 'Gate', 'Attendance')")
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 6:00:00 PM#, "101", "102"), objError)
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 9:00:00 AM#, "101"), objError)
        ManualEntryManagement.AddManualEntry(Punch(#1/16/2024 9:00:00 AM#, "101"), objError)

        Dim objView As DataView = Nothing
        ManualEntryManagement.GetDeviceLogEntryDetailsByFromAndTodate(objView, "2024-01-15", "2024-01-15", objError)
        Assert.Equal({3, 1, 2}, objView.Cast(Of DataRowView).Select(Function(r) CInt(r("DeviceLogId"))).ToArray())
        ManualEntryManagement.GetEmployeeLogDetailsWithFilterExperession(objView, "1", "UserId='101'", objError)
        Assert.Equal({#1/16/2024 9:00:00 AM#, #1/15/2024 6:00:00 PM#, #1/15/2024 9:00:00 AM#}, objView.Cast(Of DataRowView).Select(Function(r) CDate(r("LogDate"))).ToArray())
        ManualEntryManagement.GetEmployeeLogsForCustomExport(objView, "1", "LogDate < #2024-01-16#", objError)
        Assert.Equal({"Asha", "Asha", "Ravi"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EmployeeName"))).ToArray())
        ManualEntryManagement.GetEmployeeLogsForCustomExport(objView, "2", "1=1", objError)
        Assert.Equal(0, objView.Count)

        Dim objList As New ArrayList
        ManualEntryManagement.GetDeviceList(objList, objError)
        Assert.Equal({"Gate", "ME", "OD"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())
        objList.Clear()
        ManualEntryManagement.GetManualEntriersDeviceList(objList, objError)
        Assert.Equal({1, 2}, objList.Cast(Of RecordList).Select(Function(r) r.Id).ToArray())
        Assert.Equal("", objError.Message)
    End Sub
    <Fact>
    Public Sub ExtraHourRecordsAreKeptAndCompensatedInTime()
        TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objSettings As New MasterSettings With {.ExtraHourShiftExpires = 30}
        Dim objFirst As New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "Asha", .OnBehalfEmployeeId = "2", .OnBehalfEmployeeName = "Ravi", .MultiShiftdate = "2024-01-20", .Remarks = "cover"}
        ExtraHourShiftManagement.AddExtraHourshiftManagement(objFirst, objSettings, objError)
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "2", .EmployeeName = "Ravi", .OnBehalfEmployeeId = "1", .OnBehalfEmployeeName = "Asha", .MultiShiftdate = "2024-01-21", .Remarks = "O'Neil"}, objSettings, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(1, objFirst.ExtraHourshiftId)
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "Asha", .OnBehalfEmployeeName = "Ravi", .MultiShiftdate = "2024-01-20"}, objSettings, objError)
        Assert.Equal("Multi shift already exists on that date for Employee", objError.Message)
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "", .MultiShiftdate = "2024-02-20"}, objSettings, objError)
        Assert.Equal("Please enter employee name.", objError.Message)

        objFirst.IsCompensated = 1
        For Each Day As String In {"2024-01-10", "2024-03-30", "2024-01-25"}
            objFirst.CompensatedDate = Day
            ExtraHourShiftManagement.UpdateExtraHourShift(objFirst, objSettings, objError)
            If Day = "2024-01-10" Then Assert.Equal(" On date Should not be greater than CompensatedDate", objError.Message)
            If Day = "2024-03-30" Then Assert.Equal(" Compensated Date is not valid", objError.Message)
        Next
        Assert.Equal("", objError.Message)
        Dim objRead As New ExtraHourshift With {.ExtraHourshiftId = 1}
        ExtraHourShiftManagement.GetExtraHouShiftDetailsById(objRead, objError)
        Assert.Equal({"1", "2", "1", #1/25/2024#}, {objRead.EmployeeId, objRead.OnBehalfEmployeeId, CStr(objRead.IsCompensated), CDate(objRead.CompensatedDate)})

        Dim objView As DataView = Nothing
        ExtraHourShiftManagement.GetExtraHourShiftDetails(objView, "1", objError)
        Assert.Equal({"Asha Ravi", "Ravi Asha"}, objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeName") & " " & r("OnBehalfEmployeeName")).ToArray())
        ExtraHourShiftManagement.GetExtraHourShiftDetailsWithFilterExperession(objView, "1", False, "IsCompensated=1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(1, objView.Count)
        ExtraHourShiftManagement.DeleteExtraHourShift(1, objError)
        ExtraHourShiftManagement.GetExtraHourShiftDetailsWithFilterExperession(objView, "1", True, "1=1", objError)
        Assert.Equal("O'Neil", objView(0)("Remarks"))
        Assert.Equal(1, objView.Count)
    End Sub

    Private Shared Function Assignment(ByVal ShiftId As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ParamArray EmployeeIds() As Integer) As EmployeeShift
        Dim objShift As New EmployeeShift With {.ShiftId = ShiftId, .FromDate = FromDate, .ToDate = ToDate, .ShiftType = "F", .LastModifiedBy = "admin", .EmployeeId = EmployeeIds(0)}
        objShift.EmployeeList.AddRange(EmployeeIds)
        Return objShift
    End Function

    <Fact>
    Public Sub ShiftAssignmentsSplitTheRangeTheyFallIn()
        Dim FileName As String = TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        EmployeeShiftManagement.AddEmployeeShift(Assignment(4, #1/1/2024#, #12/31/2024#, 1), objError)
        Dim objFebruary As EmployeeShift = Assignment(2, #2/1/2024#, #2/29/2024#, 1, 2)
        EmployeeShiftManagement.AddEmployeeShift(objFebruary, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(4, objFebruary.EmployeeShiftId)
        Const Sql As String = "select EmployeeId, ShiftId, FromDate || '', ToDate || '' from EmployeeShift order by EmployeeId, FromDate"
        Assert.Equal({"1 4 2024-01-01 00:00:00 2024-01-31 00:00:00", "1 2 2024-02-01 00:00:00 2024-02-29 00:00:00", "1 4 2024-03-01 00:00:00 2024-12-31 00:00:00", "2 2 2024-02-01 00:00:00 2024-02-29 00:00:00"}, Rows(FileName, Sql))
        EmployeeShiftManagement.AddEmployeeShift(Assignment(2, #3/2/2024#, #3/1/2024#, 1), objError)
        Assert.Equal("ToDate Should be greater than FromDate.", objError.Message)

        objError.Message = ""
        Dim objRead As New EmployeeShift With {.EmployeeShiftId = 4}
        EmployeeShiftManagement.GetEmployeeShiftDetailsById(objRead, objError)
        Assert.Equal({"2", "2", "F", "2024-02-29"}, {CStr(objRead.EmployeeId), CStr(objRead.ShiftId), objRead.ShiftType, objRead.ToDate.ToString("yyyy-MM-dd")})
        objRead.LastModifiedBy = "admin"
        objRead.FromDate = #2/10/2024#
        EmployeeShiftManagement.UpdateEmployeeShiftById(objRead, objError)
        EmployeeShiftManagement.DeleteEmployeeShiftById(New ArrayList From {1}, objError)
        Dim objView As DataView = Nothing
        EmployeeShiftManagement.GetEmployeeShiftDetails(objView, "1", objError)
        Assert.Equal({"E101 2024-02-01", "E102 2024-02-10", "E101 2024-03-01"}, objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeCode") & " " & CDate(r("FromDate")).ToString("yyyy-MM-dd")).ToArray())
        EmployeeShiftManagement.GetEmployeeShiftDetailsWithFilterExperession(objView, "1", False, "EmployeeId=1", objError)
        Assert.Equal({2, 3}, objView.Cast(Of DataRowView).Select(Function(r) CInt(r("EmployeeShiftId"))).ToArray())
        Assert.Equal("", objError.Message)

        ' an assignment inside one range and over the edges of two others: deleted, trimmed, trimmed
        EmployeeShiftManagement.AddEmployeeShift(Assignment(4, #1/1/2024#, #1/20/2024#, 1), objError)
        EmployeeShiftManagement.AddEmployeeShift(Assignment(2, #1/15/2024#, #3/5/2024#, 1), objError)
        Assert.Equal({"1 4 2024-01-01 00:00:00 2024-01-14 00:00:00", "1 2 2024-01-15 00:00:00 2024-03-05 00:00:00", "1 4 2024-03-06 00:00:00 2024-12-31 00:00:00"}, Rows(FileName, Sql.Replace("order", "where EmployeeId=1 order")))
    End Sub

    Private Shared Function NewHoliday(ByVal Name As String, ByVal CompanyId As Integer, ByVal Day As String) As Holiday
        Return New Holiday With {.HolidayName = Name, .CompanyId = CompanyId, .HolidayDate = Day, .Description = "", .HolidayGroups = ""}
    End Function

    <Fact>
    Public Sub HolidaysAreKeptOnePerDateAndCompany()
        TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objRepublic As Holiday = NewHoliday("Republic Day", 0, "2024-01-26")
        HolidayManagement.AddHoliday(objRepublic, objError)
        HolidayManagement.AddHoliday(NewHoliday("Founders Day", 1, "2024-03-01"), objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(1, objRepublic.HolidayId)
        For Each Mistake As String() In {New String() {"", "Please enter Holiday  Name."}, New String() {"Holi!", "Special characters are not allowed. [  ] ' ! @ % #"}, New String() {"Again", "Holiday already exists on that date for that Company "}}
            HolidayManagement.AddHoliday(NewHoliday(Mistake(0), 0, "2024-01-26"), objError)
            Assert.Equal(Mistake(1), objError.Message)
        Next

        objError.Message = ""
        Dim objView As DataView = Nothing
        HolidayManagement.GetHolidayDetails(objView, "1", objError)
        Assert.Equal({"Republic Day All", "Founders Day Default"}, objView.Cast(Of DataRowView).Select(Function(r) r("HolidayName") & " " & r("CompanySName")).ToArray())
        Dim objRead As New Holiday With {.HolidayId = 2}
        HolidayManagement.GetHolidayDetailsById(objRead, objError)
        objRead.HolidayName = "Foundation Day"
        HolidayManagement.UpdateHoliday(objRead, objError)
        Dim objList As New ArrayList
        HolidayManagement.GetHolidayNamesList(objList, objError)
        Assert.Equal({"Foundation Day (01-03-2024)", "Republic Day (26-01-2024)"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())
        HolidayManagement.GetHolidayDetailsWithFilterExperession(objView, True, "1", "HolidayGroups is not null", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"All", "Default"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("CompanySName"))).ToArray())

        ' a holiday for all companies replaces the others on its date
        HolidayManagement.UpdateHoliday(NewHoliday("Spring", 0, "2024-03-01"), objError)
        HolidayManagement.AddHoliday(NewHoliday("Spring", 0, "2024-03-01"), objError)
        HolidayManagement.DeleteHoliday(1, objError)
        HolidayManagement.GetHolidayDetails(objView, "1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"Spring All"}, objView.Cast(Of DataRowView).Select(Function(r) r("HolidayName") & " " & r("CompanySName")).ToArray())
    End Sub
End Class
