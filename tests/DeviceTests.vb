Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class DeviceTests
    Friend Shared Function NewDevice(ByVal Name As String, ByVal Direction As String, ByVal objError As ErrorObj) As Integer
        Dim Id As Integer
        DeviceManagement.AddDevice(Id, New Device With {.DeviceFName = Name & " Gate", .DeviceSName = Name, .SerialNumber = "SN-" & Name, .DeviceDirection = Direction,
            .ConnectionType = "Tcp/IP", .IpAddress = "10.0.0.5", .BaudRate = "", .ComPort = "", .CommKey = "0", .DeviceType = "Attendance", .DownLoadType = 1,
            .TimeZone = "330", .DeviceLocation = "Lobby " & Name, .TimeOut = "5"}, objError)
        Return Id
    End Function

    Friend Shared Function NewEmployee(ByVal Code As String, ByVal Name As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeCode = "E" & Code, .EmployeeName = Name, .DeviceCode = Code, .Gender = "Female", .CompanyId = 1, .DepartmentId = 1,
            .CategoryId = 1, .Designation = "Clerk", .EmployementType = "Permanent", .Status = "Working", .DOJ = #1/1/2020#, .DOR = #1/1/3000#, .DOC = #1/1/2020#}
        EmployeeManagement.AddEmployee(objEmployee, New ErrorObj With {.Message = ""})
        Return objEmployee.EmployeeId
    End Function

    Friend Shared Function Punch(ByVal DeviceId As Integer, ByVal Code As String, ByVal Time As String, ByVal Direction As String) As ErrorObj
        Dim objError As New ErrorObj With {.Message = ""}
        DeviceManagement.AddDeviceLogs(New DeviceLogs With {.DeviceId = DeviceId, .DeviceEmpCode = Code, .LogDateInString = Time, .DownloadDate = "2024-03-05 18:00:00",
            .WorkCode = "0", .DeviceDirection = Direction}, objError)
        Return objError
    End Function

    <Fact>
    Public Sub DevicesAreRegisteredListedUpdatedAndDeleted()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Main As Integer = NewDevice("MG", "inout", objError)
        Dim Back As Integer = NewDevice("BG", "in", objError)
        Assert.Equal({"", "3", "4"}, {objError.Message, CStr(Main), CStr(Back)})

        Dim Id As Integer
        DeviceManagement.GetDeviceIdByName("BG", Id, objError)
        Dim objDevice As New Device With {.DeviceId = Main}
        DeviceManagement.GetDeviceDetailsById(objDevice, objError)
        Assert.Equal({"4", "MG Gate", "SN-MG", "inout", "Lobby MG"}, {CStr(Id), objDevice.DeviceFName, objDevice.SerialNumber, objDevice.DeviceDirection, objDevice.DeviceLocation})
        Dim objNames As New ArrayList
        DeviceManagement.GetDeviceNamesList(objNames, objError)
        Assert.Equal({"MG", "BG"}, objNames.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())
        Dim objLocations As New ArrayList
        DeviceManagement.GetLocationlist(objLocations, objError)
        Assert.Equal({"", "Lobby BG", "Lobby MG"}, objLocations.ToArray())

        DeviceManagement.UpdateDeviceIpAddressById("10.0.0.9", Back, objError)
        DeviceManagement.UpdateDeviceCheckStateById("1", Back, objError)
        Dim objView As DataView = Nothing
        DeviceManagement.GetDeviceDetails(objView, objError, "C1='1'")
        Assert.Equal({"", "1", "10.0.0.9"}, {objError.Message, CStr(objView.Count), objView(0)("IpAddress")})

        objDevice.DeviceSName = "BG"
        DeviceManagement.UpdateDeviceById(objDevice, objError)
        Assert.Equal("Device Short Name is Already Exists", objError.Message)
        objError.Message = ""
        Dim objNew As New Device With {.DeviceFName = "BG Gate", .DeviceSName = "X", .SerialNumber = "S", .CommKey = "0", .ConnectionType = "USB"}
        DeviceManagement.AddDevice(Id, objNew, objError)
        Assert.Equal("Device Full Name is Already Exists", objError.Message)
        objNew.DeviceFName = "New"
        objNew.CommKey = "x"
        DeviceManagement.AddDevice(Id, objNew, objError)
        Assert.Equal("Please Enter Comm Key as a numeric value.", objError.Message)

        objError.Message = ""
        DeviceManagement.DeleteDeviceById(Back, objError)
        objNames.Clear()
        DeviceManagement.GetDeviceNamesList(objNames, objError)
        Assert.Equal(1, objNames.Count)
    End Sub

    <Fact>
    Public Sub DeviceStatusConnectivityAndStampsAreRecorded()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Main As Integer = NewDevice("MG", "inout", objError)
        Dim Back As Integer = NewDevice("BG", "inout", objError)
        DeviceManagement.AddDeviceStatus(Main, "Online", objError)
        DeviceManagement.AddDeviceStatus(Main, "Online", objError)
        DeviceManagement.AddDeviceStatus(Main, "Offline", objError)
        DeviceManagement.AddDeviceStatus(Back, "Online", objError)
        Dim objView As DataView = Nothing
        DeviceManagement.GetDeviceStatusLogsWithFilterExpression(objView, "Devices.DeviceId=" & Main, objError)
        Assert.Equal({"", "2"}, {objError.Message, CStr(objView.Count)})

        DeviceManagement.AddDeviceConnectivityStatus("2024-03-05 10:00:00", CStr(Main), "Connected", "Service", objError)
        DeviceManagement.AddDeviceConnectivityStatus("2024-03-05 11:00:00", CStr(Back), "Disconnected", "Service", objError)
        DeviceManagement.GetDeviceConnectivityLogStatusWithFilterExpression(objView, "Devices.DeviceId=" & Back, objError)
        Assert.Equal({"", "1", "Disconnected", "11:00"}, {objError.Message, CStr(objView.Count), objView(0)("Status"), CDate(objView(0)("StatusDateTime")).ToString("HH:mm")})

        DeviceManagement.UpdateDeviceTransactionStampBySerialNumber("SN-MG", "777", objError)
        DeviceManagement.UpdateDeviceLastPingBySerialNumber("SN-MG", "2024-03-05 12:00:00", objError)
        Dim Stamp As String = "", Zone As String = "", Op As String = ""
        DeviceManagement.GetDeviceTransactionStampAndOpStampAndTimeZoneBySerialNumber("SN-MG", Stamp, Zone, Op, objError)
        Assert.Equal({"", "777", "330", "0"}, {objError.Message, Stamp, Zone, Op})
        DeviceManagement.GetDeviceDetails(objView, objError, "DeviceId=" & Main)
        Assert.Equal(#3/5/2024 12:00:00 PM#, objView(0)("LastPing"))
    End Sub
End Class
