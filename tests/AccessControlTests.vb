Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class AccessControlTests
    Private Shared Function NoError() As ErrorObj
        Return New ErrorObj With {.Message = ""}
    End Function

    Private Shared Function AddController(ByVal Name As String, ByVal Doors As Integer, ByVal IP As String) As Controller
        Dim objController As New Controller With {.ControllerName = Name, .Type = "C3", .DoorCount = CStr(Doors), .BuildingLocationId = 1, .IsTCTIP = True, .IPAddress = IP, .IPPortNo = "4370", .BaudRate = "", .SerialPortNo = ""}
        Dim objError As ErrorObj = NoError()
        ControllerManagement.AddController(objController, objError)
        Assert.Equal("", objError.Message)
        Return objController
    End Function

    Private Shared Function DoorIds(ByVal ControllerId As Integer) As Integer()
        Dim objList As New ArrayList
        DoorManagement.GetDoorListByControllerId(ControllerId, objList, NoError())
        Return objList.Cast(Of RecordList).Select(Function(r) r.Id).ToArray()
    End Function

    Private Shared Function AddEmployee(ByVal Code As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = "Emp " & Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .Gender = "Male", .EmployementType = "Permanent", .Status = "Working"}
        EmployeeManagement.AddEmployee(objEmployee, NoError())
        Return objEmployee.EmployeeId
    End Function

    Private Shared Function Names(ByVal objView As DataView, ByVal Column As String) As String()
        Return objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Column))).ToArray()
    End Function

    <Fact>
    Public Sub ControllersGetNumberedDoorsAreRenamedAndDeletedWithThem()
        Dim FileName As String = TestDatabase.Fresh()
        BuildingLocationManagement.AddBuildingLocation(New BuildingLocation With {.BuildingLocationName = "HQ", .BuildingLocationType = "", .Description = ""}, NoError())
        Dim objLocations As New ArrayList
        ControllerManagement.GetBuildingLocationList(objLocations, NoError())
        Assert.Equal("HQ", CType(objLocations(0), RecordList).Name)
        Dim objMain As Controller = AddController("Main", 2, "192.0.2.10")
        Dim objSide As Controller = AddController("Side", 3, "192.0.2.11")

        Dim objView As DataView = Nothing
        ControllerManagement.GetControllerDoorList(objView, NoError())
        Assert.Equal({"Main-1", "Main-2", "Side-1", "Side-2", "Side-3"}, Names(objView, "DoorName"))
        Assert.Equal("3 1 5 2 None 15 Card -1", TestDatabase.Query(FileName, "select DoorNumber||' '||ValidTimeZoneId||' '||LockDriveDuration||' '||PunchInterval||' '||SensorType||' '||DoorStatusDelay||' '||VerifyMode||' '||IsAttendance from ControllerDoors where DoorName='Side-3'").Rows(0)(0))
        Assert.Equal("-1 1 1900-01-01 00:00:00", TestDatabase.Query(FileName, "select IsTCTIP||' '||RecordStatus||' '||LastLogDownloadDate from Controllers").Rows(0)(0))

        objMain.ControllerName = "Front"
        Dim objError As ErrorObj = NoError()
        ControllerManagement.UpdateController(objMain, objError)
        Dim objRead As New Controller With {.ControllerId = objMain.ControllerId}
        ControllerManagement.GetControllerDetailsById(objRead, objError)
        Assert.Equal({"Front", "2", "192.0.2.10", "4370", "True"}, {objRead.ControllerName, objRead.DoorCount, objRead.IPAddress, objRead.IPPortNo, CStr(objRead.IsTCTIP)})
        ControllerManagement.GetControllerDoorsByControllerId(objView, objError)
        Assert.Equal({"Front-1", "Front-2", "Side-1", "Side-2", "Side-3"}, Names(objView, "DoorName"))
        Dim objList As New ArrayList
        ControllerManagement.GetControllerList(objList, objError)
        Assert.Equal({"Front", "Side"}, objList.Cast(Of Controller).Select(Function(c) c.ControllerName).ToArray())
        Assert.Equal("", objError.Message)

        ' The code's own checks: an address, a name or address in use, doors held by a group.
        Dim objBad As New Controller With {.ControllerName = "Other", .BuildingLocationId = 1, .IsTCTIP = True, .IPAddress = "999.1.1.1", .IPPortNo = "4370"}
        Assert.Equal("Please enter valid  IPAddress.", ControllerManagement.ValidateController(objBad))
        objBad.IPAddress = "192.0.2.11"
        Assert.Equal("Controller  already exists.", ControllerManagement.ValidateController(objBad))
        objBad.IPAddress = "192.0.2.12" : objBad.IPPortNo = "x"
        Assert.Equal("Please enter Valid IP PortNo.It should be numeric value.", ControllerManagement.ValidateController(objBad))
        Dim objGroup As New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = 1}
        objGroup.AllowedDoorList.Add(New Door With {.ControllerId = objSide.ControllerId, .DoorId = DoorIds(objSide.ControllerId)(0)})
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        objSide.DoorIdList.AddRange(DoorIds(objSide.ControllerId))
        ControllerManagement.DeleteController(objSide, objError)
        Assert.Equal("Controller and Doors already exists in Access Groups.", objError.Message)

        objError = NoError()
        MultiCardCombinationManagement.AddMultiCardCombination(New MultiCardCombination With {.MultiCardCombinationName = "Pair", .ControllerId = objMain.ControllerId, .DoorId = 1, .Group1 = 1, .TotalGroupCount = 1, .PersonCount = 2}, objError)
        objMain.DoorIdList.AddRange(DoorIds(objMain.ControllerId))
        ControllerManagement.DeleteController(objMain, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal("del_Front 0 0", TestDatabase.Query(FileName, "select c.ControllerName||' '||c.RecordStatus||' '||(select count(*) from ControllerDoors d where d.ControllerId=c.ControllerId and d.RecordStatus=1) from Controllers c where ControllerId=" & objMain.ControllerId).Rows(0)(0))
        Assert.Equal("del_Pair", TestDatabase.Query(FileName, "select MultiCardCombinationName from MultiCardCombinations").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ALogIsStoredOnceWithItsEmployeeDeviceAndDeviceLog()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objMain As Controller = AddController("Main", 2, "192.0.2.10")
        Dim objSide As Controller = AddController("Side", 2, "192.0.2.11")
        Dim objError As ErrorObj = NoError()
        For Each Log As String() In New String()() {New String() {objMain.ControllerId, "1", "101", "2024-03-05 08:00:00"}, New String() {objMain.ControllerId, "1", "102", "2024-03-05 08:05:00"}, New String() {objSide.ControllerId, "2", "101", "2024-03-05 17:00:00"}}
            Dim objLog As New ControllerLogRecords With {.ControllerId = Log(0), .DoorNo = Log(1), .UserId = Log(2), .LogDateTime = Log(3), .DownloadDateTime = "2024-03-05 18:00:00", .VerifyType = "Card", .InOutState = "in", .EventType = "0"}
            ControllerManagement.AddLogRecord(objLog, objError)
            Assert.Equal("", objError.Message & "")
            Assert.True(objLog.ControllerLogId > 0)
        Next
        objError = NoError()
        Assert.Equal("Controller Log already exists.", ControllerManagement.ValidateControllerLogRecords(New ControllerLogRecords With {.ControllerId = objMain.ControllerId, .UserId = "101", .LogDateTime = "2024-03-05 08:00"}))

        Assert.Equal("2024-03-05 08:05:00", TestDatabase.Query(FileName, "select LastLogDownloadDate||'' from Controllers where ControllerId=" & objMain.ControllerId).Rows(0)(0))
        Dim LastDate As String = ""
        ControllerManagement.GetControllerLastLogDownloadDate(objSide.ControllerId, LastDate, objError)
        Assert.Equal(#3/5/2024 5:00:00 PM#, CDate(LastDate))
        Assert.Equal("101,102", TestDatabase.Query(FileName, "select group_concat(EmployeeCodeInDevice) from Employees order by EmployeeId").Rows(0)(0))
        Assert.Equal("Main-1 Tcp/IP Attendance inout 330,Side-2 Tcp/IP Attendance inout 330", TestDatabase.Query(FileName, "select group_concat(DeviceFName||' '||ConnectionType||' '||DeviceType||' '||DeviceDirection||' '||TimeZone) from Devices where DeviceId>2").Rows(0)(0))
        Assert.Equal(3, ControllerManagement.CheckDeviceExists(New Device With {.DeviceFName = "Main-1", .DeviceSName = "Main-1"}))
        Assert.Equal("101 3,102 3,101 4", TestDatabase.Query(FileName, "select group_concat(UserId||' '||DeviceId) from DeviceLogs order by LogDate").Rows(0)(0))

        Dim objView As DataView = Nothing
        ControllerManagement.GetControllerLogs(objView, "top 2", "", objError)
        Assert.Equal({"102", "101"}, Names(objView, "UserId"))
        ControllerManagement.GetControllerLogs(objView, "", "UserId=101", objError)
        Assert.Equal({"Main 101", "Side 101"}, objView.Cast(Of DataRowView).Select(Function(r) r("ControllerName") & " " & r("UserId")).ToArray())
        Assert.Equal("", objError.Message)
        ControllerManagement.GetControllerLogs(objView, "10", "", objError)
        Assert.Equal("Invalid number of records.", objError.Message)
        Dim objList As New ArrayList
        ControllerManagement.GetControllerListForLogs(objList, objError)
        Assert.Equal(2, objList.Count)
    End Sub

    <Fact>
    Public Sub ControllerHolidaysAreKeptOnePerNameAndDate()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As ErrorObj = NoError()
        Dim objDiwali As New ControllerHoliday With {.HolidayName = "Diwali", .HolidayType = "T1", .HolidayTypeId = 1, .HolidayDate = "2024-11-01", .IsAnnualCycle = True}
        ControllerHolidayManagement.AddControllerHoliday(objDiwali, objError)
        ControllerHolidayManagement.AddControllerHoliday(New ControllerHoliday With {.HolidayName = "Holi", .HolidayType = "T2", .HolidayTypeId = 2, .HolidayDate = "2024-03-25"}, objError)
        ControllerHolidayManagement.AddControllerHoliday(New ControllerHoliday With {.HolidayName = "Other", .HolidayDate = "11/01/2024"}, objError)
        Assert.Equal("Holiday exists on that date.", objError.Message)

        objError = NoError()
        Dim objRead As New ControllerHoliday With {.HolidayId = objDiwali.HolidayId}
        ControllerHolidayManagement.GetControllerHolidayDetailsById(objRead, objError)
        Assert.Equal({"Diwali", "T1", "True"}, {objRead.HolidayName, objRead.HolidayType, CStr(objRead.IsAnnualCycle)})
        Assert.Equal(#11/1/2024#, CDate(objRead.HolidayDate))
        objRead.HolidayName = "Deepavali" : objRead.IsAnnualCycle = False
        ControllerHolidayManagement.UpdateControllerHoliday(objRead, objError)
        Dim objView As DataView = Nothing
        ControllerHolidayManagement.GetControllerHolidays(objView, objError)
        Assert.Equal({"Deepavali", "Holi"}, Names(objView, "HolidayName"))
        ControllerHolidayManagement.DeleteControllerHoliday(objDiwali.HolidayId, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal("del_Deepavali 0 0 2024-11-01 00:00:00", TestDatabase.Query(FileName, "select HolidayName||' '||RecordStatus||' '||IsAnnualCycle||' '||HolidayDate from ControllerHolidays where HolidayId=" & objDiwali.HolidayId).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DoorSettingsGoToOneDoorItsControllerOrAllDoors()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objMain As Controller = AddController("Main", 2, "192.0.2.10")
        AddController("Side", 2, "192.0.2.11")
        Dim Id As Integer = DoorIds(objMain.ControllerId)(0)
        Dim objDoor As New Door With {.ControllerDoorId = Id}
        Dim objError As ErrorObj = NoError()
        DoorManagement.GetDoorDetailsById(objDoor, objError)
        objDoor.ControllerId = objMain.ControllerId : objDoor.DoorName = "Front" : objDoor.PunchInterval = "11"
        DoorManagement.UpdateDoor(objDoor, objError)
        Assert.Equal("The card punch interval must range from 0s to 10(second).", objError.Message)
        objDoor.PunchInterval = "3" : objDoor.DuressPassword = "1234"
        DoorManagement.UpdateDoor(objDoor, objError)
        Dim objRead As New Door With {.ControllerDoorId = Id}
        DoorManagement.GetDoorDetailsById(objRead, objError)
        Assert.Equal({"3", "1234", "5", "Card", "1"}, {objRead.PunchInterval, objRead.DuressPassword, objRead.LockDriveDuration, objRead.VerifyMode, objRead.DoorNumber})
        Dim Query As String = "select group_concat(DoorName||' '||PunchInterval) from ControllerDoors"
        Assert.Equal("Front 3,Main-2 2,Side-1 2,Side-2 2", TestDatabase.Query(FileName, Query).Rows(0)(0))

        objDoor.PunchInterval = "4" : objDoor.DoorName = "Ignored" : objDoor.CurrentPanel = True
        DoorManagement.UpdateDoor(objDoor, objError)
        Assert.Equal("Front 4,Main-2 4,Side-1 2,Side-2 2", TestDatabase.Query(FileName, Query).Rows(0)(0))
        objDoor.PunchInterval = "5" : objDoor.AllPanel = True
        DoorManagement.UpdateDoor(objDoor, objError)
        Assert.Equal("Front 5,Main-2 5,Side-1 5,Side-2 5", TestDatabase.Query(FileName, Query).Rows(0)(0))
        Assert.Equal("", objError.Message)
        objDoor.DoorName = "Side-1" : objDoor.CurrentPanel = False : objDoor.AllPanel = False
        Assert.Equal("Door Name already exists.", DoorManagement.ValidateDoor(objDoor))
    End Sub
End Class
