Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class AccessControlTests
    ''' <summary>
    ''' Shared by every test in the class. Each management call reports a failure by setting
    ''' Message, so tests read it after a call and clear it after an expected failure.
    ''' </summary>
    Private Shared objError As ErrorObj

    Private Shared Function Fresh() As String
        ' A new object rather than a cleared one, so a message left by an earlier test cannot
        ' reach this one.
        objError = New ErrorObj With {.Message = ""}
        Return TestDatabase.Fresh()
    End Function

    Private Shared Function AddController(ByVal Name As String, ByVal Doors As Integer) As Controller
        Dim objController As New Controller With {.ControllerName = Name, .Type = "C3", .DoorCount = CStr(Doors), .BuildingLocationId = 1, .IsTCTIP = True, .IPAddress = "192.0.2." & Asc(Name), .IPPortNo = "4370", .BaudRate = "", .SerialPortNo = ""}
        ControllerManagement.AddController(objController, objError)
        ' Callers read ControllerId from the returned object, so AddController is expected to fill
        ' it in on the instance it was given.
        Return objController
    End Function

    Private Shared Function DoorsOf(ByVal objController As Controller) As Door()
        Dim objList As New ArrayList
        DoorManagement.GetDoorListByControllerId(objController.ControllerId, objList, objError)
        ' Each listed door becomes a Door whose DoorId and ControllerDoorId both take the entry's
        ' Id. The array follows the list's order, so index 0 is the controller's first door in the
        ' tests below.
        Return objList.Cast(Of RecordList).Select(Function(r) New Door With {.ControllerId = objController.ControllerId, .DoorId = r.Id, .ControllerDoorId = r.Id}).ToArray()
    End Function

    Private Shared Function AddEmployees(ParamArray Codes As String()) As Employee()
        ' The code serves as employee code, name and device code, and every employee goes to
        ' company, department and category 1.
        Dim Result As Employee() = Codes.Select(Function(c) New Employee With {.EmployeeCode = c, .EmployeeName = c, .DeviceCode = c, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}).ToArray()
        For Each objEmployee As Employee In Result
            EmployeeManagement.AddEmployee(objEmployee, objError)
        Next
        Return Result
    End Function

    Private Shared Function Rows(ByVal objView As DataView, ByVal Row As Func(Of DataRowView, String)) As String
        ' Joins one string per row with commas, in the view's current order, so expectations built
        ' with it also check ordering.
        Return String.Join(",", objView.Cast(Of DataRowView).Select(Row))
    End Function

    Private Shared Function Rows(ByVal objView As DataView, ByVal Column As String) As String
        ' Shortcut for a single column, each value converted with CStr.
        Return Rows(objView, Function(r) CStr(r(Column)))
    End Function

    Private Shared Function Sql(ByVal FileName As String, ByVal Text As String) As String
        ' Returns the first cell of the first row as text. The queries below concatenate with ||
        ' or group_concat so that one cell carries the whole expectation.
        Return CStr(TestDatabase.Query(FileName, Text).Rows(0)(0))
    End Function

    <Fact>
    Public Sub ControllersGetNumberedDoorsAreRenamedAndDeletedWithThem()
        Dim FileName As String = Fresh()
        Dim objMain As Controller = AddController("Main", 2)
        Dim objSide As Controller = AddController("Side", 3)
        Dim objView As DataView = Nothing
        ControllerManagement.GetControllerDoorList(objView, objError)
        ' Each controller's doors are named after it with a 1-based suffix: Main-1 to Main-2 and
        ' Side-1 to Side-3.
        Assert.Equal("Main-1,Main-2,Side-1,Side-2,Side-3", Rows(objView, "DoorName"))
        ' Joins Side-3 to its controller and concatenates the stored defaults: DoorNumber 3,
        ' ValidTimeZoneId 1, LockDriveDuration 5, PunchInterval 2, SensorType None,
        ' DoorStatusDelay 15, VerifyMode Card, IsAttendance and IsTCTIP as -1, then
        ' LastLogDownloadDate.
        Assert.Equal("3 1 5 2 None 15 Card -1 -1 1900-01-01 00:00:00", Sql(FileName, "select DoorNumber||' '||ValidTimeZoneId||' '||LockDriveDuration||' '||PunchInterval||' '||SensorType||' '||DoorStatusDelay||' '||VerifyMode||' '||IsAttendance||' '||IsTCTIP||' '||LastLogDownloadDate from ControllerDoors d, Controllers c where d.ControllerId=c.ControllerId and DoorName='Side-3'"))
        ' Renaming the controller carries over to its doors' name prefix, while Side's doors keep
        ' theirs.
        objMain.ControllerName = "Front"
        ControllerManagement.UpdateController(objMain, objError)
        ControllerManagement.GetControllerDoorsByControllerId(objView, objError)
        Assert.Equal("Front-1,Front-2,Side-1,Side-2,Side-3", Rows(objView, "DoorName"))
        ' The first octet, 999, is beyond 255, so ValidateController returns the address message,
        ' double space included, instead of an empty string.
        Assert.Equal("Please enter valid  IPAddress.", ControllerManagement.ValidateController(New Controller With {.ControllerName = "Other", .BuildingLocationId = 1, .IPAddress = "999.1.1.1"}))

        ' Only Side's third door joins the group, and the delete below is still refused for the
        ' whole controller.
        AccessGroupManagement.AddAccessGroup(New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = 1, .AllowedDoorList = New ArrayList({DoorsOf(objSide)(2)})}, objError)
        ' The delete is given every door id of Side through DoorIdList.
        objSide.DoorIdList.AddRange(DoorsOf(objSide).Select(Function(d) d.DoorId).ToArray())
        ControllerManagement.DeleteController(objSide, objError)
        Assert.Equal("Controller and Doors already exists in Access Groups.", objError.Message)
        objError.Message = ""
        ' A combination on Main's door 1 does not block deleting Main. The final query expects the
        ' combination to be renamed with the del_ prefix instead.
        MultiCardCombinationManagement.AddMultiCardCombination(New MultiCardCombination With {.MultiCardCombinationName = "Pair", .ControllerId = objMain.ControllerId, .DoorId = 1, .Group1 = 1, .TotalGroupCount = 1, .PersonCount = 2}, objError)
        ControllerManagement.DeleteController(objMain, objError)
        ' ControllerId 1 is Main, now Front. The delete is soft: the name gets del_ and
        ' RecordStatus drops to 0. Only Side's three doors are left with RecordStatus 1.
        Assert.Equal("del_Front 0 3 del_Pair", Sql(FileName, "select ControllerName||' '||RecordStatus||' '||(select count(*) from ControllerDoors where RecordStatus=1)||' '||(select MultiCardCombinationName from MultiCardCombinations) from Controllers where ControllerId=1"))
    End Sub

    <Fact>
    Public Sub ALogIsStoredOnceWithItsEmployeeDeviceAndDeviceLog()
        Dim FileName As String = Fresh()
        Dim objMain As Controller = AddController("Main", 2)
        Dim objSide As Controller = AddController("Side", 2)
        ' Each entry is controller, door number, user and time. Main logs users 101 and 102, and
        ' Side logs 101 again, so one user appears on two controllers.
        For Each Log As Object() In {New Object() {objMain, 1, "101", "08:00"}, New Object() {objMain, 1, "102", "08:05"}, New Object() {objSide, 2, "101", "17:00"}}
            ' Log is an Object array, so Log(0).ControllerId is resolved late-bound at run time.
            Dim objLog As New ControllerLogRecords With {.ControllerId = Log(0).ControllerId, .DoorNo = Log(1), .UserId = Log(2), .LogDateTime = "2024-03-05 " & Log(3), .DownloadDateTime = "2024-03-05 18:00", .VerifyType = "Card", .InOutState = "in", .EventType = "0"}
            ControllerManagement.AddLogRecord(objLog, objError)
            ' A stored log gets a positive ControllerLogId written back onto the object.
            Assert.True(objError.Message = "" AndAlso objLog.ControllerLogId > 0)
        Next
        ' This has the same controller, user and time as the first log, written with seconds, and
        ' is reported as a duplicate.
        Assert.Equal("Controller Log already exists.", ControllerManagement.ValidateControllerLogRecords(New ControllerLogRecords With {.ControllerId = 1, .UserId = "101", .LogDateTime = "2024-03-05 08:00:00"}))
        Dim LastDate As String = ""
        ControllerManagement.GetControllerLastLogDownloadDate(objMain.ControllerId, LastDate, objError)
        ' Main's last download date follows its latest LogDateTime, 08:05, not the 18:00
        ' DownloadDateTime.
        Assert.Equal(#3/5/2024 8:05:00 AM#, CDate(LastDate))
        ' User 101 logs twice but yields one employee, keyed by EmployeeCodeInDevice.
        Assert.Equal("101,102", Sql(FileName, "select group_concat(EmployeeCodeInDevice) from Employees"))
        ' A device is added for each door that logged, named after the door. Ids above 2 leave out
        ' the devices a fresh database already has.
        Assert.Equal("Main-1 Tcp/IP,Side-2 Tcp/IP", Sql(FileName, "select group_concat(DeviceFName||' '||ConnectionType) from Devices where DeviceId>2"))
        ' Each log also lands in DeviceLogs, pointing at the device made for its door: 3 for
        ' Main-1 and 4 for Side-2.
        Assert.Equal("101 3,102 3,101 4", Sql(FileName, "select group_concat(UserId||' '||DeviceId) from DeviceLogs"))

        ' A new error object, so the error assertion about GetControllerLogs below sees only that
        ' call's message.
        objError = New ErrorObj With {.Message = ""}
        Dim objView As DataView = Nothing
        ' The first argument is a row limit written as "top N". Two rows come back, 102 then 101.
        ControllerManagement.GetControllerLogs(objView, "top 2", "", objError)
        Assert.Equal("102,101", Rows(objView, "UserId"))
        ' The second argument is a filter, and both of user 101's logs come back with their
        ' controller names.
        ControllerManagement.GetControllerLogs(objView, "", "UserId=101", objError)
        Assert.Equal("Main 101,Side 101", Rows(objView, Function(r) r("ControllerName") & " " & r("UserId")))
        ' A bare number without "top" is refused with an error message.
        ControllerManagement.GetControllerLogs(objView, "10", "", objError)
        Assert.Equal("Invalid number of records.", objError.Message)
    End Sub

    <Fact>
    Public Sub ControllerHolidaysAreKeptOnePerNameAndDate()
        Dim FileName As String = Fresh()
        Dim objDiwali As New ControllerHoliday With {.HolidayName = "Diwali", .HolidayDate = "2024-11-01", .IsAnnualCycle = True}
        ControllerHolidayManagement.AddControllerHoliday(objDiwali, objError)
        ControllerHolidayManagement.AddControllerHoliday(New ControllerHoliday With {.HolidayName = "Holi", .HolidayDate = "2024-03-25"}, objError)
        ' "11/01/2024" is read as Diwali's day in another format, so the add is refused on the
        ' date even though the name differs.
        ControllerHolidayManagement.AddControllerHoliday(New ControllerHoliday With {.HolidayName = "Other", .HolidayDate = "11/01/2024"}, objError)
        Assert.Equal("Holiday exists on that date.", objError.Message)
        objError.Message = ""
        ' Only the id is set; the call fills in the other fields.
        Dim objRead As New ControllerHoliday With {.HolidayId = objDiwali.HolidayId}
        ControllerHolidayManagement.GetControllerHolidayDetailsById(objRead, objError)
        Assert.Equal("Diwali True 2024-11-01", String.Join(" ", objRead.HolidayName, objRead.IsAnnualCycle, CDate(objRead.HolidayDate).ToString("yyyy-MM-dd")))
        ' Both the name and the flag change, so the final query proves the update landed before
        ' the delete.
        objRead.HolidayName = "Deepavali" : objRead.IsAnnualCycle = False
        ControllerHolidayManagement.UpdateControllerHoliday(objRead, objError)
        ' Deletion is soft: the row stays, with a del_ prefix.
        ControllerHolidayManagement.DeleteControllerHoliday(objDiwali.HolidayId, objError)
        Dim objView As DataView = Nothing
        ControllerHolidayManagement.GetControllerHolidays(objView, objError)
        ' Only Holi is listed; the deleted holiday is left out.
        Assert.Equal("Holi", Rows(objView, "HolidayName"))
        ' HolidayId 1 is Diwali, the first added. It is expected under del_ with its updated name
        ' and IsAnnualCycle stored as 0.
        Assert.Equal("del_Deepavali 0", Sql(FileName, "select HolidayName||' '||IsAnnualCycle from ControllerHolidays where HolidayId=1"))
    End Sub

    <Fact>
    Public Sub DoorSettingsGoToOneDoorItsControllerOrAllDoors()
        Dim FileName As String = Fresh()
        ' Door 0 is Main's first door. Side is added only to show which settings spread to another
        ' controller.
        Dim objDoor As Door = DoorsOf(AddController("Main", 2))(0)
        AddController("Side", 2)
        ' Loads the stored fields into objDoor, so the updates below send complete values.
        DoorManagement.GetDoorDetailsById(objDoor, objError)
        objDoor.DoorName = "Front" : objDoor.PunchInterval = "11"
        DoorManagement.UpdateDoor(objDoor, objError)
        ' 11 is one past the allowed 10 seconds, and the message states the range.
        Assert.Equal("The card punch interval must range from 0s to 10(second).", objError.Message)
        Dim Query As String = "select group_concat(DoorName||' '||PunchInterval) from ControllerDoors"
        ' Each step is a PunchInterval and the expected doors afterwards. Step 1 reaches only this
        ' door. Step 2, with CurrentPanel, reaches Main's doors (Main-2 gets 4). Step 3, with
        ' AllPanel, reaches all four doors (5).
        For Each Step_ As String() In {New String() {"3", "Front 3,Main-2 2,Side-1 2,Side-2 2"}, New String() {"4", "Front 4,Main-2 4,Side-1 2,Side-2 2"}, New String() {"5", "Front 5,Main-2 5,Side-1 5,Side-2 5"}}
            objDoor.PunchInterval = Step_(0)
            DoorManagement.UpdateDoor(objDoor, objError)
            Assert.Equal(Step_(1), Sql(FileName, Query))
            ' Next: this door's controller, then every door; neither renames a door.
            objDoor.DoorName = "Ignored" : objDoor.AllPanel = objDoor.CurrentPanel : objDoor.CurrentPanel = True
        Next
        ' Read back by ControllerDoorId alone, into a new object.
        Dim objRead As New Door With {.ControllerDoorId = objDoor.ControllerDoorId}
        DoorManagement.GetDoorDetailsById(objRead, objError)
        ' After the all-doors update, the door reads back with PunchInterval 5, LockDriveDuration
        ' 5, VerifyMode Card, DoorNumber 1 and AllPanel True.
        Assert.Equal("5 5 Card 1 True", String.Join(" ", objRead.PunchInterval, objRead.LockDriveDuration, objRead.VerifyMode, objRead.DoorNumber, objRead.AllPanel))
        ' With a sensor, its delay must exceed the lock's duration, in seconds.
        objDoor.SensorType = "NO"
        ' Each triple is lock duration, sensor delay and expected message. 5 against 15 passes, 20
        ' against 9 fails, and 6 against 20 passes.
        For Each Timing As String() In {New String() {"5", "15", ""}, New String() {"20", "9", "The door sensor delay must be longer than the lock driving duration."}, New String() {"6", "20", ""}}
            objDoor.LockDriveDuration = Timing(0) : objDoor.DoorStatusDelay = Timing(1)
            DoorManagement.UpdateDoor(objDoor, objError)
            Assert.Equal(Timing(2), objError.Message)
        Next
        ' The stored pair is the last accepted one, 6 and 20, so the refused 20 and 9 left no
        ' trace.
        Assert.Equal("6 20", Sql(FileName, "select LockDriveDuration||' '||DoorStatusDelay from ControllerDoors where ControllerDoorId=" & objDoor.ControllerDoorId))
        objDoor.DoorName = "Side-1"
        ' Side-1 belongs to another controller, yet the name is refused, so door names must be
        ' unique across controllers.
        Assert.Equal("Door Name already exists.", DoorManagement.ValidateDoor(objDoor))
    End Sub

    <Fact>
    Public Sub AnAccessGroupOpensDoorsOfSeveralControllersToEachMemberOnce()
        Fresh()
        Dim Employees As Employee() = AddEmployees("E1", "E2", "E3")
        ' Doors 0 and 1 are Main's; doors 2 to 4 are Side's.
        Dim Doors As Door() = DoorsOf(AddController("Main", 2)).Concat(DoorsOf(AddController("Side", 3))).ToArray()
        Dim objGroup As New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = 1}
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        ' With an empty AllowedDoorList the group is refused.
        Assert.Equal("Please Select any door.", objError.Message)
        ' Both of Main's doors and Side's second door.
        objGroup.AllowedDoorList.AddRange({Doors(0), Doors(1), Doors(3)})
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        Dim objView As DataView = Nothing
        AccessGroupManagement.GetAccessGroups(objView, objError)
        ' Groups are listed with their time zone name; TimeZoneId 1 shows as Default.
        Assert.Equal("Default Staff", Rows(objView, Function(r) r("TimeZoneName") & " " & r("AccessGroupName")))
        AccessGroupManagement.GetAccessGroupControllerlistInDataview(objView, Nothing, objGroup.AccessGroupId, objError)
        ' One row per allowed door, with its door number, its controller's door count and the
        ' group id: Main's doors 1 and 2 (count 2) and Side's door 2 (count 3). The rows are
        ' sorted, so the order they come back in does not matter.
        Assert.Equal("1 2 1,2 2 1,2 3 1", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("DoorNumber") & " " & r("DoorCount") & " " & r("AccessGroupId")).OrderBy(Function(s) s)))

        ' Two batches share E1: first E1 and E3, then E1 and E2.
        For Each Members As Employee() In {New Employee() {Employees(0), Employees(2)}, New Employee() {Employees(0), Employees(1)}}
            objGroup.EmplyeeIdList = New ArrayList(Members)
            AccessGroupManagement.AddAccessGroupMembers(objGroup, objError)
        Next
        AccessGroupManagement.GetAccessGroupMembers(objGroup.AccessGroupId, objView, objError)
        ' E1 is listed once although it was added twice. Default is both the department and the
        ' company short name.
        Assert.Equal("E1 Default Default,E3 Default Default,E2 Default Default", Rows(objView, Function(r) r("EmployeeCode") & " " & r("DepartmentSName") & " " & r("CompanySName")))
        ' While members remain, IsEmployeeExist returns a message telling that the group cannot be
        ' updated.
        Assert.Equal("Employee exists for this Access Group.After delete employee you can update Access Group.", AccessGroupManagement.IsEmployeeExist(objGroup))
        AccessGroupManagement.DeleteAccessGroupMembers(objGroup.AccessGroupId, Employees(0).EmployeeId, objError)
        AccessGroupManagement.GetAccessGroupMembers(objGroup.AccessGroupId, objView, objError)
        ' Only E1 is removed, and the others keep their order.
        Assert.Equal("E3,E2", Rows(objView, "EmployeeCode"))

        ' The door list is replaced, not extended, so only Side-1 remains.
        objGroup.AccessGroupName = "Crew" : objGroup.AllowedDoorList = New ArrayList({Doors(2)})
        AccessGroupManagement.UpdateAccessGroup(objGroup, objError)
        Dim objRead As New AccessGroup With {.AccessGroupId = objGroup.AccessGroupId}
        AccessGroupManagement.GetAccessGroupDetailsById(objRead, objError)
        ' Reading back gives the new name and exactly one door.
        Assert.Equal("Crew " & Doors(2).DoorId, objRead.AccessGroupName & String.Concat(objRead.AllowedDoorList.Cast(Of Door).Select(Function(d) " " & d.DoorId)))
        AccessGroupManagement.DeleteAccessGroup(objGroup.AccessGroupId, objError)
        AccessGroupManagement.GetAccessGroups(objView, objError)
        ' The deleted group no longer appears, and no other group is listed.
        Assert.Equal(0, objView.Count)
        ' The message from the refused first add was never cleared in this test, so later
        ' successful calls must overwrite it with an empty one.
        Assert.Equal("", objError.Message)
    End Sub

    <Fact>
    Public Sub TimeZonesAreListedAndKeptWhileAGroupUsesThem()
        Fresh()
        ' Timings are text in HHMM-HHMM form.
        Dim objDay As New TimeZone With {.TimeZoneName = "Day", .WeddayTiming = "0800-1800", .SatdayTiming = "0900-1300"}
        TimeZoneManagement.AddTimeZone(objDay, objError)
        Dim objNight As New TimeZone With {.TimeZoneName = "Night"}
        TimeZoneManagement.AddTimeZone(objNight, objError)
        ' Names are compared without regard to case, so "day" clashes with Day.
        TimeZoneManagement.AddTimeZone(New TimeZone With {.TimeZoneName = "day"}, objError)
        Assert.Equal("TimeZone already  exists.", objError.Message)
        objError.Message = ""
        Dim objRead As New TimeZone With {.TimeZoneId = objDay.TimeZoneId}
        TimeZoneManagement.GetTimeZoneDetailsById(objRead, objError)
        Assert.Equal("Day 0800-1800 0900-1300", String.Join(" ", objRead.TimeZoneName, objRead.WeddayTiming, objRead.SatdayTiming))
        objRead.TimeZoneName = "Early" : objRead.WeddayTiming = "0600-1400"
        TimeZoneManagement.UpdateTimeZone(objRead, objError)
        Dim objList As New ArrayList
        TimeZoneManagement.GetTimeZoneList(objList, objError)
        ' The list starts with a 0 None entry, then the stored zones by id: 1 Default, 2 Early
        ' (Day renamed) and 3 Night.
        Assert.Equal("0 None,1 Default,2 Early,3 Night", String.Join(",", objList.Cast(Of RecordList).Select(Function(r) r.Id & " " & r.Name)))
        ' A blank Door meets the group's door requirement; only its TimeZoneId matters here.
        AccessGroupManagement.AddAccessGroup(New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = objNight.TimeZoneId, .AllowedDoorList = New ArrayList({New Door})}, objError)
        TimeZoneManagement.DeleteTimeZone(objNight.TimeZoneId, objError)
        ' Night is used by the group, so it is kept.
        Assert.Equal("Access Group exists for this TimeZone.", objError.Message)
        objError.Message = ""
        ' Early has no group, so it is deleted.
        TimeZoneManagement.DeleteTimeZone(objDay.TimeZoneId, objError)
        Dim objView As DataView = Nothing
        TimeZoneManagement.GetTimeZones(objView, objError)
        ' WednesdayTiming is empty for both remaining zones, and Early no longer appears.
        Assert.Equal("Default ,Night ", Rows(objView, Function(r) r("TimeZoneName") & " " & r("WednesdayTiming")))
    End Sub

    <Fact>
    Public Sub DoorAndTimeZoneListsReportADatabaseThatCannotBeOpened()
        Fresh()
        ' Switches the library's settings to an Access file that does not exist in the test
        ' folder.
        SettingsManagement.SaveDBSettings("MS Access", IO.Path.Combine(TestDatabase.Folder, "missing.mdb"), "False", "", objError)
        Dim objList As New ArrayList
        DoorManagement.GetDoorListByControllerId(1, objList, objError)
        ' The failure comes back in objError's message rather than as an exception.
        Assert.StartsWith("Could not find file", objError.Message)
        ' Cleared between calls, so each assertion sees only its own call's message.
        objError.Message = ""
        TimeZoneManagement.GetTimeZoneList(objList, objError)
        Assert.StartsWith("Could not find file", objError.Message)
        objError.Message = ""
        TimeZoneManagement.GetTimeZoneListWithoutNoneValue(objList, objError)
        Assert.StartsWith("Could not find file", objError.Message)
    End Sub

    <Fact>
    Public Sub MultiCardCombinationsNameMultiGroupsOfOneMemberEach()
        Fresh()
        Dim Employees As Employee() = AddEmployees("E1", "E2", "E3")
        Dim ControllerId As Integer = AddController("Main", 2).ControllerId
        Dim Message As String = ""
        ' E2 is in both groups' lists.
        Dim objG1 As New MultiGroup With {.MultiGroupName = "G1", .Description = "x", .EmplyeeIdList = New ArrayList({Employees(0), Employees(1)})}
        Dim objG2 As New MultiGroup With {.MultiGroupName = "G2", .Description = "y", .EmplyeeIdList = New ArrayList({Employees(1), Employees(2)})}
        ' A name of one space counts as missing.
        Assert.Equal("Please enter MultiGroup Name.", MultiGroupManagement.ValidateMultiGroup(New MultiGroup With {.MultiGroupName = " "}))
        For Each objGroup As MultiGroup In {objG1, objG2}
            MultiGroupManagement.AddMultiGroup(objGroup, objError)
            ' Members go in right after each group. Message receives the refusal when a member
            ' already belongs to a group.
            MultiGroupManagement.AddMultiGroupMembers(objGroup, Message, objError)
        Next
        ' E2, already in G1, is refused for G2.
        Assert.Equal("Multi Group Already assigned to some employee.", Message)
        Dim objView As DataView = Nothing
        MultiGroupManagement.GetMultiGroupMembers(objG2.MultiGroupId, objView, objError)
        ' G2 holds only E3.
        Assert.Equal("E3 G2 Default " & objG2.MultiGroupId, Rows(objView, Function(r) r("EmployeeCode") & " " & r("MultiGroupName") & " " & r("CompanySName") & " " & r("MultiGroupId")))

        Dim objCombination As New MultiCardCombination With {.MultiCardCombinationName = "Two-man", .ControllerId = ControllerId, .DoorId = 1, .Group1 = objG1.MultiGroupId, .Group2 = objG2.MultiGroupId, .TotalGroupCount = 2, .PersonCount = 1}
        MultiCardCombinationManagement.AddMultiCardCombination(objCombination, objError)
        ' PersonCount 1 is refused, since at least 2 are required.
        Assert.Equal("Atleast 2 Persons can open the door at the same time.", objError.Message)
        objCombination.PersonCount = 2
        MultiCardCombinationManagement.AddMultiCardCombination(objCombination, objError)
        MultiCardCombinationManagement.GetMultiCardCombinations(objView, 1, ControllerId, objError)
        Assert.Equal("Two-man Main", Rows(objView, Function(r) r("MultiCardCombinationName") & " " & r("ControllerName")))
        MultiGroupManagement.DeleteMultiGroup(objG1.MultiGroupId, objError)
        ' G1 is used by the combination, so it cannot be deleted.
        Assert.Equal("MultiGroup  exists in Multi Card Combinations.", objError.Message)

        objError.Message = ""
        MultiGroupManagement.DeleteMultiGroupMembers(objG2.MultiGroupId, Employees(2).EmployeeId, objError)
        MultiGroupManagement.GetMultiGroupMembers(objG2.MultiGroupId, objView, objError)
        ' Removing E3 leaves G2 with no members.
        Assert.Equal(0, objView.Count)
        MultiCardCombinationManagement.DeleteMultiCardCombination(objCombination.MultiCardCombinationId, objError)
        ' With the combination gone, G1 can be deleted.
        MultiGroupManagement.DeleteMultiGroup(objG1.MultiGroupId, objError)
        MultiGroupManagement.GetMultiGroups(objView, objError)
        Assert.Equal("G2", Rows(objView, "MultiGroupName"))
        MultiCardCombinationManagement.GetMultiCardCombinations(objView, 1, ControllerId, objError)
        ' Count and message are joined, so one assertion checks both: no rows and no error.
        Assert.Equal("0 ", objView.Count & " " & objError.Message)
    End Sub
End Class
