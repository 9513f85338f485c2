Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class AccessGroupTests
    Private Shared Function NoError() As ErrorObj
        Return New ErrorObj With {.Message = ""}
    End Function

    ''' <summary>Two controllers (2 and 3 doors) and three employees; returns the doors as Door{ControllerId, DoorId}.</summary>
    Private Shared Function Setup(ByRef EmployeeIds As Integer()) As Door()
        TestDatabase.Fresh()
        Dim Doors As New List(Of Door)
        For Each Pair As String() In New String()() {New String() {"Main", "2", "192.0.2.10"}, New String() {"Side", "3", "192.0.2.11"}}
            Dim objController As New Controller With {.ControllerName = Pair(0), .Type = "C3", .DoorCount = Pair(1), .BuildingLocationId = 1, .IsTCTIP = True, .IPAddress = Pair(2), .IPPortNo = "4370"}
            ControllerManagement.AddController(objController, NoError())
            Dim objList As New ArrayList
            DoorManagement.GetDoorListByControllerId(objController.ControllerId, objList, NoError())
            Doors.AddRange(objList.Cast(Of RecordList).Select(Function(r) New Door With {.ControllerId = objController.ControllerId, .DoorId = r.Id}))
        Next
        EmployeeIds = {"E1", "E2", "E3"}.Select(Function(Code)
                                                     Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = "Emp " & Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}
                                                     EmployeeManagement.AddEmployee(objEmployee, NoError())
                                                     Return objEmployee.EmployeeId
                                                 End Function).ToArray()
        Return Doors.ToArray()
    End Function

    Private Shared Function Employees(ParamArray Ids As Integer()) As ArrayList
        Return New ArrayList(Ids.Select(Function(Id) New Employee With {.EmployeeId = Id}).ToArray())
    End Function

    Private Shared Function Column(ByVal objView As DataView, ByVal Name As String) As String
        Return String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Name))))
    End Function

    Private Shared Function AddTimeZone(ByVal Name As String) As TimeZone
        Dim objZone As New TimeZone With {.TimeZoneName = Name, .Description = "Office hours", .WeddayTiming = "0800-1800", .SatdayTiming = "0900-1300", .HoliDayType1Timing = "0000-0000"}
        Dim objError As ErrorObj = NoError()
        TimeZoneManagement.AddTimeZone(objZone, objError)
        Assert.Equal("", objError.Message)
        Return objZone
    End Function

    <Fact>
    Public Sub AnAccessGroupHoldsATimeZoneAndDoorsOfSeveralControllers()
        Dim EmployeeIds As Integer() = Nothing
        Dim Doors As Door() = Setup(EmployeeIds)
        Dim objZone As TimeZone = AddTimeZone("Day")
        Dim objError As ErrorObj = NoError()
        Dim objGroup As New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = objZone.TimeZoneId}
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        Assert.Equal("Please Select any door.", objError.Message)
        objGroup.AllowedDoorList.AddRange({Doors(0), Doors(1), Doors(3)})
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        AccessGroupManagement.AddAccessGroup(New AccessGroup With {.AccessGroupName = "Guests", .TimeZoneId = 1, .AllowedDoorList = New ArrayList({Doors(4)})}, objError)
        AccessGroupManagement.AddAccessGroup(New AccessGroup With {.AccessGroupName = "STAFF", .TimeZoneId = 1, .AllowedDoorList = New ArrayList({Doors(4)})}, objError)
        Assert.Equal("Access Group already exists.", objError.Message)

        objError = NoError()
        Dim objView As DataView = Nothing
        AccessGroupManagement.GetAccessGroups(objView, objError)
        Assert.Equal("Day Staff,Default Guests", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("TimeZoneName") & " " & r("AccessGroupName"))))
        Dim objControllers As New ArrayList
        AccessGroupManagement.GetAccessGroupControllerlistInArraylist(objControllers, objGroup.AccessGroupId, objError)
        Assert.Equal({Doors(0).ControllerId, Doors(3).ControllerId}, objControllers.Cast(Of AccessGroup).Select(Function(g) g.ControllerId).OrderBy(Function(i) i).ToArray())
        AccessGroupManagement.GetAccessGroupControllerlistInDataview(objView, Nothing, objGroup.AccessGroupId, objError)
        Assert.Equal("1 2,2 2,2 3", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("DoorNumber") & " " & r("DoorCount")).OrderBy(Function(s) s)))

        objGroup.AccessGroupName = "Crew" : objGroup.TimeZoneId = 1 : objGroup.AllowedDoorList = New ArrayList({Doors(2)})
        AccessGroupManagement.UpdateAccessGroup(objGroup, objError)
        Dim objRead As New AccessGroup With {.AccessGroupId = objGroup.AccessGroupId}
        AccessGroupManagement.GetAccessGroupDetailsById(objRead, objError)
        Assert.Equal({"Crew", "1", CStr(Doors(2).DoorId)}, {objRead.AccessGroupName, CStr(objRead.TimeZoneId), CStr(CType(objRead.AllowedDoorList(0), Door).DoorId)})
        Assert.Equal(1, objRead.AllowedDoorList.Count)
        AccessGroupManagement.DeleteAccessGroup(objGroup.AccessGroupId, objError)
        AccessGroupManagement.GetAccessGroups(objView, objError)
        Assert.Equal("Guests", Column(objView, "AccessGroupName"))
        Assert.Equal("", objError.Message)
    End Sub

    <Fact>
    Public Sub MembersJoinAnAccessGroupOnceAndLeaveIt()
        Dim EmployeeIds As Integer() = Nothing
        Dim Doors As Door() = Setup(EmployeeIds)
        Dim objError As ErrorObj = NoError()
        Dim objGroup As New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = 1, .AllowedDoorList = New ArrayList(Doors)}
        AccessGroupManagement.AddAccessGroup(objGroup, objError)
        Assert.Equal("", AccessGroupManagement.IsEmployeeExist(objGroup))

        Dim objView As DataView = Nothing
        AccessGroupManagement.GetAccessEmployees(objView, "1", "Employees.EmployeeCode<>'E2'", objError, " desc")
        Assert.Equal("E3,E1", Column(objView, "EmployeeCode"))
        objGroup.EmplyeeIdList = Employees(EmployeeIds(0), EmployeeIds(2))
        AccessGroupManagement.AddAccessGroupMembers(objGroup, objError)
        objGroup.EmplyeeIdList = Employees(EmployeeIds(0), EmployeeIds(1))
        AccessGroupManagement.AddAccessGroupMembers(objGroup, objError)
        AccessGroupManagement.GetAccessGroupMembers(objGroup.AccessGroupId, objView, objError)
        Assert.Equal("E1 Default Default Default,E2 Default Default Default,E3 Default Default Default", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeCode") & " " & r("DepartmentSName") & " " & r("CategorySName") & " " & r("CompanySName")).OrderBy(Function(s) s)))
        Assert.Equal("Employee exists for this Access Group.After delete employee you can update Access Group.", AccessGroupManagement.IsEmployeeExist(objGroup))

        AccessGroupManagement.DeleteAccessGroupMembers(objGroup.AccessGroupId, EmployeeIds(0), objError)
        AccessGroupManagement.GetAccessGroupMembers(objGroup.AccessGroupId, objView, objError)
        Assert.Equal("E2,E3", String.Join(",", Column(objView, "EmployeeCode").Split(","c).OrderBy(Function(s) s)))
        Assert.Equal("", objError.Message)
    End Sub

    <Fact>
    Public Sub TimeZonesAreListedAndKeptWhileAGroupUsesThem()
        TestDatabase.Fresh()
        Dim objDay As TimeZone = AddTimeZone("Day")
        Dim objNight As TimeZone = AddTimeZone("Night")
        Dim objError As ErrorObj = NoError()
        TimeZoneManagement.AddTimeZone(New TimeZone With {.TimeZoneName = "day"}, objError)
        Assert.Equal("TimeZone already  exists.", objError.Message)

        objError = NoError()
        Dim objRead As New TimeZone With {.TimeZoneId = objDay.TimeZoneId}
        TimeZoneManagement.GetTimeZoneDetailsById(objRead, objError)
        Assert.Equal({"Day", "0800-1800", "0900-1300", "0000-0000", ""}, {objRead.TimeZoneName, objRead.WeddayTiming, objRead.SatdayTiming, objRead.HoliDayType1Timing, objRead.MondayTiming})
        objRead.TimeZoneName = "Early" : objRead.WeddayTiming = "0600-1400"
        TimeZoneManagement.UpdateTimeZone(objRead, objError)
        Dim objView As DataView = Nothing
        TimeZoneManagement.GetTimeZones(objView, objError)
        Assert.Equal("Default,Early,Night", Column(objView, "TimeZoneName"))
        Assert.Equal("0600-1400", objView(1)("WednesdayTiming"))
        Dim objList As New ArrayList
        TimeZoneManagement.GetTimeZoneList(objList, objError)
        Assert.Equal("0 None,1 Default,2 Early,3 Night", String.Join(",", objList.Cast(Of RecordList).Select(Function(r) r.Id & " " & r.Name)))
        objList = New ArrayList
        TimeZoneManagement.GetTimeZoneListWithoutNoneValue(objList, objError)
        Assert.Equal(3, objList.Count)

        AccessGroupManagement.AddAccessGroup(New AccessGroup With {.AccessGroupName = "Staff", .TimeZoneId = objNight.TimeZoneId, .AllowedDoorList = New ArrayList({New Door With {.ControllerId = 1, .DoorId = 1}})}, objError)
        TimeZoneManagement.DeleteTimeZone(objNight.TimeZoneId, objError)
        Assert.Equal("Access Group exists for this TimeZone.", objError.Message)
        objError = NoError()
        TimeZoneManagement.DeleteTimeZone(objDay.TimeZoneId, objError)
        TimeZoneManagement.GetTimeZones(objView, objError)
        Assert.Equal("Default,Night", Column(objView, "TimeZoneName"))
        Assert.Equal("", objError.Message)
    End Sub

    <Fact>
    Public Sub MultiCardCombinationsAndMultiGroupsReferToEachOther()
        Dim EmployeeIds As Integer() = Nothing
        Dim Doors As Door() = Setup(EmployeeIds)
        Dim objError As ErrorObj = NoError()
        Dim Message As String = ""
        Dim objG1 As New MultiGroup With {.MultiGroupName = "G1", .Description = "x"}
        Dim objG2 As New MultiGroup With {.MultiGroupName = "G2", .Description = "y"}
        MultiGroupManagement.AddMultiGroup(objG1, objError)
        MultiGroupManagement.AddMultiGroup(objG2, objError)
        MultiGroupManagement.AddMultiGroup(New MultiGroup With {.MultiGroupName = "", .Description = ""}, objError)
        Assert.Equal("Please enter MultiGroup Name.", objError.Message)
        objError = NoError()
        objG1.EmplyeeIdList = Employees(EmployeeIds(0), EmployeeIds(1))
        MultiGroupManagement.AddMultiGroupMembers(objG1, Message, objError)
        Assert.Equal("", Message)
        objG2.EmplyeeIdList = Employees(EmployeeIds(1), EmployeeIds(2))
        MultiGroupManagement.AddMultiGroupMembers(objG2, Message, objError)
        Assert.Equal("Multi Group Already assigned to some employee.", Message)
        Dim objView As DataView = Nothing
        MultiGroupManagement.GetMultiGroupMembers(objG2.MultiGroupId, objView, objError)
        Assert.Equal("E3 G2 Default", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeCode") & " " & r("MultiGroupName") & " " & r("CompanySName"))))

        Dim objCombination As New MultiCardCombination With {.MultiCardCombinationName = "Two-man", .ControllerId = Doors(0).ControllerId, .DoorId = 1, .Group1 = objG1.MultiGroupId, .Group2 = objG2.MultiGroupId, .TotalGroupCount = 2, .PersonCount = 1}
        MultiCardCombinationManagement.AddMultiCardCombination(objCombination, objError)
        Assert.Equal("Atleast 2 Persons can open the door at the same time.", objError.Message)
        objCombination.PersonCount = 2
        MultiCardCombinationManagement.AddMultiCardCombination(objCombination, objError)
        MultiCardCombinationManagement.AddMultiCardCombination(New MultiCardCombination With {.MultiCardCombinationName = "Solo", .ControllerId = Doors(0).ControllerId, .DoorId = 2, .Group1 = objG2.MultiGroupId, .TotalGroupCount = 1, .PersonCount = 2}, objError)
        MultiCardCombinationManagement.GetMultiCardCombinations(objView, 1, Doors(0).ControllerId, objError)
        Assert.Equal("Two-man Main", String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) r("MultiCardCombinationName") & " " & r("ControllerName"))))
        MultiGroupManagement.DeleteMultiGroup(objG1.MultiGroupId, objError)
        Assert.Equal("MultiGroup  exists in Multi Card Combinations.", objError.Message)

        objError = NoError()
        objCombination.Group1 = 0 : objCombination.MultiCardCombinationName = "Pair"
        MultiCardCombinationManagement.UpdateMultiCardCombination(objCombination, objError)
        Dim objRead As New MultiCardCombination With {.MultiCardCombinationId = objCombination.MultiCardCombinationId}
        MultiCardCombinationManagement.GetMultiCardCombinationDetailsById(objRead, objError)
        Assert.Equal({"Pair", "0", CStr(objG2.MultiGroupId)}, {objRead.MultiCardCombinationName, CStr(objRead.Group1), CStr(objRead.Group2)})
        MultiGroupManagement.DeleteMultiGroupMembers(objG1.MultiGroupId, EmployeeIds(0), objError)
        MultiGroupManagement.DeleteMultiGroup(objG1.MultiGroupId, objError)
        MultiCardCombinationManagement.DeleteMultiCardCombination(objCombination.MultiCardCombinationId, objError)
        MultiCardCombinationManagement.GetMultiCardCombinations(objView, 1, Doors(0).ControllerId, objError)
        Assert.Equal(0, objView.Count)
        MultiGroupManagement.GetMultiGroups(objView, objError)
        Assert.Equal("G2", Column(objView, "MultiGroupName"))
        objG2.MultiGroupName = "Night crew"
        MultiGroupManagement.UpdateMultiGroup(objG2, objError)
        Dim objGroup As New MultiGroup With {.MultiGroupId = objG2.MultiGroupId}
        MultiGroupManagement.GetMultiGroupDetailsById(objGroup, objError)
        Assert.Equal("Night crew y", objGroup.MultiGroupName & " " & objGroup.Description)
        Assert.Equal("", objError.Message)
    End Sub
End Class
