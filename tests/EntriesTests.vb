Imports eTimeTrackLiteLibrary.Data.Admin
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>Manual punches, extra-hour records, employee shifts and holidays.</summary>
Public Class EntriesTests
    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts on its own fresh database
    ''' holding the two employees made below.
    ''' </summary>
    Private FileName As String = TwoEmployees()
    ''' <summary>
    ''' Every call in a test shares this error object. A test clears Message after an expected
    ''' failure, so later checks for "" cover only the calls that follow.
    ''' </summary>
    Private objError As New ErrorObj With {.Message = ""}
    ''' <summary>
    ''' The Get... calls fill this view, and Listed reads it back in the row order the view gives.
    ''' </summary>
    Private objView As DataView

    ''' <summary>A fresh database with employees 1 (Asha, device code 101, female) and 2 (Ravi, 102, male).</summary>
    Public Shared Function TwoEmployees() As String
        Dim Name As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        For Each Person As String In {"Asha 101 Female", "Ravi 102 Male"}
            Dim Part() As String = Person.Split(" "c)
            EmployeeManagement.AddEmployee(New Employee With {.EmployeeName = Part(0), .EmployeeCode = "E" & Part(1), .DeviceCode = Part(1), .Gender = Part(2),
                .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .EmployementType = "Permanent", .Status = "Working"}, objError)
        Next
        ' Both adds share one error object, so a failure in either one leaves a message here.
        Assert.Equal("", objError.Message)
        Return Name
    End Function

    ''' <summary>
    ''' Each row's values are joined with single spaces. Null columns come out empty, which is why
    ''' expected strings can hold doubled or trailing spaces.
    ''' </summary>
    Private Function Rows(ByVal Sql As String) As String()
        Return TestDatabase.Query(FileName, Sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    ''' <summary>
    ''' Takes CStr of one column for every row of objView, so an earlier call must have filled the
    ''' view.
    ''' </summary>
    Private Function Listed(ByVal Column As String) As String()
        Return objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Column))).ToArray()
    End Function

    ''' <summary>
    ''' Every punch is an out punch on device 1, entered manually by admin. UserId takes only the
    ''' first code, while EmployeeList holds all of them, and AddManualEntry writes one log row per
    ''' code in that list.
    ''' </summary>
    Private Shared Function Punch(ByVal Time As Date, ParamArray UserIds() As String) As ManualEntry
        Dim objEntry As New ManualEntry With {.ManualEntryDate = Time, .DeviceId = 1, .Direction = "out", .WorkCode = "0", .EntryBy = "admin", .EntryStatus = "Manual", .UserId = UserIds(0)}
        objEntry.EmployeeList.AddRange(UserIds)
        Return objEntry
    End Function

    <Fact>
    Public Sub ManualPunchesAreAddedOnceEditedAndDeleted()
        ' One punch for codes 101 and 102 writes rows 1 and 2.
        Dim objEntry As ManualEntry = Punch(#1/15/2024 1:00:00 PM#, "101", "102")
        ManualEntryManagement.AddManualEntry(objEntry, objError)
        ' The identical punch adds nothing the second time, since the next new punch still gets id
        ' 3.
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 1:00:00 PM#, "101", "102"), objError)
        ' After a multi-employee add, the object carries the id of the last row written.
        Assert.Equal(2, objEntry.ManualEntryId)
        Dim objRead As New ManualEntry With {.ManualEntryId = 2}
        ManualEntryManagement.GetManualEntryDetailsById(objRead, objError)
        ' Row 2's UserId 102 is matched to the employee with that device code, which gives
        ' employee 2's name and id.
        Assert.Equal("Ravi 2 Manual", objRead.EmployeeName & " " & objRead.EmployeeId & " " & objRead.EntryStatus)

        Dim objLater As ManualEntry = Punch(#1/15/2024 2:00:00 PM#, "101")
        ManualEntryManagement.AddManualEntry(objLater, objError)
        ' Row 3 (code 101) moved onto 13:00 would clash with row 1, the same code at the same
        ' time, so the update is refused.
        objLater.ManualEntryDate = #1/15/2024 1:00:00 PM#
        ManualEntryManagement.UpdateManualEntryById(objLater, objError)
        Assert.Equal("Duplicate entry", objError.Message)
        objError.Message = ""
        objLater.ManualEntryDate = #1/15/2024 2:30:00 PM#
        objLater.Direction = "in"
        ManualEntryManagement.UpdateManualEntryById(objLater, objError)
        ' Restoring a punch that is already logged (code 101 at 13:00, row 1) adds no row. The
        ' 18:00 punch for code 102 becomes row 4.
        ManualEntryManagement.RestoreDeviceLogs(Punch(#1/15/2024 1:00:00 PM#, "101"), objError)
        ManualEntryManagement.RestoreDeviceLogs(Punch(#1/15/2024 6:00:00 PM#, "102"), objError)
        Dim objRestored As New ManualEntry With {.ManualEntryId = 4}
        ManualEntryManagement.GetManualEntryDetailsById(objRestored, objError)
        ' A restored row keeps its user code but has no entry status. The final row check also
        ' shows C2 and C3 left empty.
        Assert.Equal({"102", ""}, {objRestored.UserId, objRestored.EntryStatus})
        ManualEntryManagement.DeleteManualEntryById(1, objError)
        Assert.Equal("", objError.Message)
        ' Concatenating with '' makes the database return LogDate as text. Row 1 is gone, row 3
        ' shows its edited time and direction, and C2/C3 hold EntryBy and EntryStatus for manual
        ' rows.
        Assert.Equal({"2 102 2024-01-15 13:00:00 out admin Manual", "3 101 2024-01-15 14:30:00 in admin Manual", "4 102 2024-01-15 18:00:00 out  "},
                     Rows("select DeviceLogId, UserId, LogDate || '', Direction, C2, C3 from DeviceLogs"))
    End Sub

    <Fact>
    Public Sub PunchesAndDevicesAreListed()
        ' Device 10 joins devices 1 and 2, which the fresh database already holds, as the list
        ' check at the end shows.
        TestDatabase.Query(FileName, "insert into Devices(DeviceId, DeviceSName) values (10, 'Gate')")
        ' Ids follow insertion order: 1 and 2 for this punch, 3 for 09:00 the same day, and 4 for
        ' the next morning.
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 6:00:00 PM#, "101", "102"), objError)
        ManualEntryManagement.AddManualEntry(Punch(#1/15/2024 9:00:00 AM#, "101"), objError)
        ManualEntryManagement.AddManualEntry(Punch(#1/16/2024 9:00:00 AM#, "101"), objError)
        ' A range from one day to the same day still covers its 18:00 punches. The rows run by
        ' time: 09:00 (row 3) comes before the two 18:00 rows.
        ManualEntryManagement.GetDeviceLogEntryDetailsByFromAndTodate(objView, "2024-01-15", "2024-01-15", objError)
        Assert.Equal({"3", "1", "2"}, Listed("DeviceLogId"))
        ' Only code 101 is kept, newest first: row 4 on the next day, then row 1 at 18:00, then
        ' row 3 at 09:00.
        ManualEntryManagement.GetEmployeeLogDetailsWithFilterExperession(objView, "1", "UserId='101'", objError)
        Assert.Equal({"4", "1", "3"}, Listed("DeviceLogId"))
        ' Rows 1 to 3 fall before the 16th. Both of employee 1's rows come before employee 2's.
        ManualEntryManagement.GetEmployeeLogsForCustomExport(objView, "1", "LogDate < #2024-01-16#", objError)
        Assert.Equal({"Asha", "Asha", "Ravi"}, Listed("EmployeeName"))

        Dim objList As New ArrayList
        ManualEntryManagement.GetDeviceList(objList, objError)
        ' The second call appends to the same list without clearing it. It adds devices 1 and 2
        ' again but not device 10.
        ManualEntryManagement.GetManualEntriersDeviceList(objList, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"10 Gate", "1 ME", "2 OD", "1 ME", "2 OD"}, objList.Cast(Of RecordList).Select(Function(r) r.Id & " " & r.Name).ToArray())
    End Sub

    <Fact>
    Public Sub ExtraHourRecordsAreKeptAndCompensatedInTime()
        Dim objSettings As New MasterSettings With {.ExtraHourShiftExpires = 30}
        Dim objFirst As New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "Asha", .OnBehalfEmployeeId = "2", .OnBehalfEmployeeName = "Ravi", .MultiShiftdate = "2024-01-20", .Remarks = "cover"}
        ExtraHourShiftManagement.AddExtraHourshiftManagement(objFirst, objSettings, objError)
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "2", .EmployeeName = "Ravi", .OnBehalfEmployeeId = "1", .OnBehalfEmployeeName = "Asha", .MultiShiftdate = "2024-01-21", .Remarks = ""}, objSettings, objError)
        ' The two records get ids 1 and 2 in the order they are added.
        Assert.Equal(1, objFirst.ExtraHourshiftId)
        ' An employee may have only one record per date. The duplicate message appears even though
        ' this record has no name.
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "1", .MultiShiftdate = "2024-01-20"}, objSettings, objError)
        Assert.Equal("Multi shift already exists on that date for Employee", objError.Message)
        ' On a free date, the missing name is what gets reported.
        ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "", .MultiShiftdate = "2024-02-20"}, objSettings, objError)
        Assert.Equal("Please enter employee name.", objError.Message)

        objFirst.IsCompensated = 1
        ' Each answer holds a date in its first ten characters and the expected message from index
        ' 11. The double space means both messages begin with a space, and the last answer expects
        ' "". Against the 01-20 record, 01-10 comes too early, 03-30 is refused with
        ' ExtraHourShiftExpires at 30, and 01-25 is accepted. objError is never cleared, so the
        ' final "" shows that a successful update resets it.
        For Each Answer As String In {"2024-01-10  On date Should not be greater than CompensatedDate", "2024-03-30  Compensated Date is not valid", "2024-01-25 "}
            objFirst.CompensatedDate = Answer.Substring(0, 10)
            ExtraHourShiftManagement.UpdateExtraHourShift(objFirst, objSettings, objError)
            Assert.Equal(Answer.Substring(11), objError.Message)
        Next
        Dim objRead As New ExtraHourshift With {.ExtraHourshiftId = 1}
        ExtraHourShiftManagement.GetExtraHouShiftDetailsById(objRead, objError)
        ' The accepted compensated date is stored and read back.
        Assert.Equal(#1/25/2024#, CDate(objRead.CompensatedDate))

        ExtraHourShiftManagement.GetExtraHourShiftDetails(objView, "1", objError)
        ' Record 1, on behalf of employee 2, is listed before record 2.
        Assert.Equal({"Ravi", "Asha"}, Listed("OnBehalfEmployeeName"))
        ' Only record 1 has been compensated, so this filter keeps it alone.
        ExtraHourShiftManagement.GetExtraHourShiftDetailsWithFilterExperession(objView, "1", False, "IsCompensated=1", objError)
        Assert.Equal({"cover"}, Listed("Remarks"))
        ExtraHourShiftManagement.DeleteExtraHourShift(1, objError)
        ' "1=1" keeps every row, so after record 1 is deleted only record 2 remains.
        ExtraHourShiftManagement.GetExtraHourShiftDetailsWithFilterExperession(objView, "1", True, "1=1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"2"}, Listed("ExtraHourshiftId"))
    End Sub

    ''' <summary>
    ''' Adds a type F assignment for each listed employee. The returned object carries the id of the
    ''' last row written.
    ''' </summary>
    Private Function Assign(ByVal ShiftId As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ParamArray EmployeeIds() As Integer) As EmployeeShift
        Dim objShift As New EmployeeShift With {.ShiftId = ShiftId, .FromDate = FromDate, .ToDate = ToDate, .ShiftType = "F", .LastModifiedBy = "admin"}
        objShift.EmployeeList.AddRange(EmployeeIds)
        EmployeeShiftManagement.AddEmployeeShift(objShift, objError)
        Return objShift
    End Function

    <Fact>
    Public Sub ShiftAssignmentsSplitTrimOrReplaceTheRangesTheyOverlap()
        ' Employee 1 gets shift 4 for the whole year as row 1.
        Assign(4, #1/1/2024#, #12/31/2024#, 1)
        ' February inside the year splits employee 1's range: row 1 is cut back to January and the
        ' 03-01..12-31 tail becomes a new row. Row 4 is employee 2's new row, as read back below.
        ' The last check of this test shows the tail is row 2, which leaves row 3 for employee 1's
        ' February.
        Assert.Equal(4, Assign(2, #2/1/2024#, #2/29/2024#, 1, 2).EmployeeShiftId)
        ' Only month-day is kept. 2024 is a leap year, so February ends on 02-29.
        Const Sql As String = "select EmployeeId, ShiftId, substr(FromDate,6,5), substr(ToDate,6,5) from EmployeeShift order by EmployeeId, FromDate"
        Assert.Equal({"1 4 01-01 01-31", "1 2 02-01 02-29", "1 4 03-01 12-31", "2 2 02-01 02-29"}, Rows(Sql))
        ' A range that ends before it starts is refused.
        Assign(2, #3/2/2024#, #3/1/2024#, 1)
        Assert.Equal("ToDate Should be greater than FromDate.", objError.Message)

        objError.Message = ""
        Dim objRead As New EmployeeShift With {.EmployeeShiftId = 4, .LastModifiedBy = "admin"}
        EmployeeShiftManagement.GetEmployeeShiftDetailsById(objRead, objError)
        Assert.Equal("2 2 F", objRead.EmployeeId & " " & objRead.ShiftId & " " & objRead.ShiftType)
        objRead.FromDate = #2/10/2024#
        ' Moves the start of employee 2's assignment to 02-10.
        EmployeeShiftManagement.UpdateEmployeeShiftById(objRead, objError)
        EmployeeShiftManagement.GetEmployeeShiftDetails(objView, "1", objError)
        ' The list runs by start date: employee 1's 01-01 and 02-01, employee 2's 02-10, then
        ' employee 1's 03-01 tail.
        Assert.Equal({"E101", "E101", "E102", "E101"}, Listed("EmployeeCode"))
        ' Deletes employee 1's January and February rows, which leaves employee 1 only row 2
        ' (03-01..12-31).
        EmployeeShiftManagement.DeleteEmployeeShiftById(New ArrayList From {1, 3}, objError)
        EmployeeShiftManagement.GetEmployeeShiftDetailsWithFilterExperession(objView, "1", False, "EmployeeId=2", objError)
        Assert.Equal({"4"}, Listed("EmployeeShiftId"))

        ' one range inside the new one goes, the two over its edges are cut back
        Assign(4, #1/1/2024#, #1/20/2024#, 1)
        Assign(3, #2/1/2024#, #2/10/2024#, 1)
        ' Against 01-15..03-05, the 01-01..01-20 range ends at 01-14, the 02-01..02-10 range is
        ' removed, and the tail now starts at 03-06.
        Assign(2, #1/15/2024#, #3/5/2024#, 1)
        Assert.Equal("", objError.Message)
        Assert.Equal({"1 4 01-01 01-14", "1 2 01-15 03-05", "1 4 03-06 12-31"}, Rows(Sql.Replace("order", "where EmployeeId=1 order")))
    End Sub

    ''' <summary>
    ''' Saves a holiday with an empty description and empty groups. objError keeps whatever message
    ''' the call leaves.
    ''' </summary>
    Private Function AddHoliday(ByVal Name As String, ByVal CompanyId As Integer, ByVal Day As String) As Holiday
        Dim objHoliday As New Holiday With {.HolidayName = Name, .CompanyId = CompanyId, .HolidayDate = Day, .Description = "", .HolidayGroups = ""}
        HolidayManagement.AddHoliday(objHoliday, objError)
        Return objHoliday
    End Function

    <Fact>
    Public Sub HolidaysAreKeptOnePerDateAndCompany()
        ' Company 0 is listed as "All" further down.
        Assert.Equal(1, AddHoliday("Republic Day", 0, "2024-01-26").HolidayId)
        AddHoliday("Founders Day", 1, "2024-03-01")
        ' Each answer holds a name and its expected message, split at "|". All three use company 0
        ' on 01-26, where holiday 1 already stands. The empty name and the name with "!" report
        ' their own messages, and only a valid name reports the clash.
        For Each Answer As String In {"|Please enter Holiday  Name.", "Holi!|Special characters are not allowed. [  ] ' ! @ % #", "Again|Holiday already exists on that date for that Company "}
            AddHoliday(Answer.Split("|"c)(0), 0, "2024-01-26")
            Assert.Equal(Answer.Split("|"c)(1), objError.Message)
        Next

        objError.Message = ""
        HolidayManagement.GetHolidayDetails(objView, "1", objError)
        ' Company 0 shows as All and company 1 as Default.
        Assert.Equal({"All", "Default"}, Listed("CompanySName"))
        Dim objRead As New Holiday With {.HolidayId = 2}
        HolidayManagement.GetHolidayDetailsById(objRead, objError)
        objRead.HolidayName = "Foundation Day"
        ' Renames holiday 2, which the list below then shows.
        HolidayManagement.UpdateHoliday(objRead, objError)
        Dim objList As New ArrayList
        HolidayManagement.GetHolidayNamesList(objList, objError)
        ' Each name carries its date in day-month-year form.
        Assert.Equal({"Foundation Day (01-03-2024)", "Republic Day (26-01-2024)"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())
        ' The empty HolidayGroups strings were stored as values rather than nulls, so this filter
        ' keeps both holidays.
        HolidayManagement.GetHolidayDetailsWithFilterExperession(objView, True, "1", "HolidayGroups is not null", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"All", "Default"}, Listed("CompanySName"))

        ' a holiday for all companies replaces the others on its date
        AddHoliday("Spring", 0, "2024-03-01")
        ' Deleting holiday 1 leaves only Spring, so company 1's holiday on 03-01 went when Spring
        ' was added.
        HolidayManagement.DeleteHoliday(1, objError)
        HolidayManagement.GetHolidayDetails(objView, "1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"Spring"}, Listed("HolidayName"))
    End Sub
End Class
