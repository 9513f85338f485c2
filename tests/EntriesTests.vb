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
End Class
