Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Utilities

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

    <Fact>
    Public Sub CredentialsAndTemplatesAreStoredPerEmployee()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Asha As Integer = NewEmployee("101", "Asha")
        Dim Ravi As Integer = NewEmployee("102", "Ravi")
        DeviceManagement.SaveEmployeeBio(Asha, "1234", "5566", 2, New ArrayList From {"FP0", "FP1"}, "FACE", "10", objError)
        DeviceManagement.SaveEmployeeBio(Ravi, "", "", 0, New ArrayList From {"FPR"}, "", "9", objError)
        DeviceManagement.SaveEmployeeBio(Asha, "", "", 0, New ArrayList From {"FPX"}, "", "10", objError, 1)
        Dim Fp As String = "", Face As String = "", Rfid As String = "", Group As String = ""
        DeviceManagement.getFpAndFaceServerCount("101", Fp, Face, objError)
        DeviceManagement.GetEmpRFIDAndGroupByEmpId(Asha, Rfid, Group, objError)
        Assert.Equal({"", "2", "1", "5566", "2"}, {objError.Message, Fp, Face, Rfid, Group})
        Dim objList As New ArrayList
        DeviceManagement.GetEmployeeBioDetailsByEmployeeId(objList, Asha, objError)
        Assert.Equal({"FACE", "FP0", "FPX"}, objList.Cast(Of EmployeeBio).Select(Function(b) b.Bio).OrderBy(Function(b) b).ToArray())
        Dim objView As DataView = Nothing
        DeviceManagement.GetEmployeeBioDetails(objView, objError)
        Assert.Equal(2, objView.Count)
        Dim FpIds As String = ""
        Fp = ""
        DeviceManagement.GetEmpFPByEmpDeviceCode("102", Fp, FpIds, objError)
        Assert.Equal({"FPR,", "0,"}, {Fp, FpIds})
        DeviceManagement.DeleteEmployeeFpByEmployeeId(Asha, objError)
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from EmployeesBio where EmployeeId=" & Asha).Rows.Count)

        DeviceManagement.SaveEmployeeBioForWeb(Ravi, "Ravi K", "4321", "[0000000000]", 1, New ArrayList From {"W0", "W1"}, "F", "9", objError, 1)
        Dim Name As String = ""
        DeviceManagement.AddEmployeeBio(New EmployeeBio With {.EmployeeCodeInDevice = "102", .BioType = "Face", .BioVersion = "9", .BioId = 0, .Bio = "Z", .Group = 3}, "1", "77", Name, objError)
        DeviceManagement.AddEmployeeBio(New EmployeeBio With {.EmployeeCodeInDevice = "103", .BioType = "Fingerprint", .BioVersion = "9", .BioId = 0, .Bio = "Y", .Group = 1}, "", "", Name, objError)
        Assert.Equal({"Ravi K", "1", "77", "3"}, TestDatabase.Query(FileName, "select EmployeeName, EmployeeDevicePassword, EmployeeRFIDNumber, EmployeeDeviceGroup from Employees where EmployeeId=" & Ravi).Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal({"W0", "FPR", Encryption64.Encrypt("Z", "<encryption-key>"), "Y"}, TestDatabase.Query(FileName, "select Bio from EmployeesBio where EmployeeId<>" & Asha & " order by EmployeeId, BioType desc, BioId desc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"", "Ravi K", "103"}, {objError.Message, Name, CStr(TestDatabase.Query(FileName, "select EmployeeName from Employees where EmployeeId=3").Rows(0)(0))})

        DeviceManagement.UpdateEmployeeGroupById(Asha, "4", objError)
        DeviceManagement.UpdateEmployeeRFIDById(Asha, "9988", objError)
        DeviceManagement.GetEmpRFIDAndGroupByEmpId(Asha, Rfid, Group, objError)
        Assert.Equal({"9988", "4"}, {Rfid, Group})
        DeviceManagement.UpdateEmployeeRFIDById(Asha, "", objError)
        Assert.Equal("Please Enter RFID Card Number.", objError.Message)
        DeviceManagement.UpdateEmployeeGroupById(Asha, "", objError)
        Assert.Equal("Please Enter Group.", objError.Message)
    End Sub

    <Fact>
    Public Sub EmployeesAreFoundByDeviceCodeOrCreated()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Asha As Integer = NewEmployee("101", "Asha")
        Dim Ravi As Integer = NewEmployee("102", "Ravi")
        Dim Main As Integer = NewDevice("MG", "inout", objError)
        DeviceManagement.SaveEmployeeBio(Ravi, "", "", 0, New ArrayList From {"FPR"}, "", "9", objError)
        Dim Name As String = ""
        DeviceManagement.GetEmpNameByEmpDeviceCode("101", Name, objError)
        Assert.Equal("Asha", Name)
        DeviceManagement.GetEmpNameByEmpCode("E102", Name, objError)
        Assert.Equal("Ravi", Name)
        Dim objEmployee As New Employee
        DeviceManagement.GetEmpDetailsByEmpDeviceCode("101", objEmployee, objError)
        Assert.Equal({"Asha", "Default", "Default", "Clerk", "Working"}, {objEmployee.EmployeeName, objEmployee.CompanySName, objEmployee.DepartmentSName, objEmployee.Designation, objEmployee.Status})
        Dim objUser As New DeviceUser
        DeviceManagement.GetEmpDetailsByEmpCode("101", objUser, objError)
        Assert.Null(objUser.UserName)
        DeviceManagement.GetEmpDetailsByEmpCode("102", objUser, objError)
        Assert.Equal({"Ravi", "102", "Normal User"}, {objUser.UserName, objUser.UserPin, objUser.Privilege})
        Dim Id As Integer = Ravi
        DeviceManagement.GetEmployeeIdByEmployeeDeviceCode("101", Id)
        Assert.Equal(Ravi, Id)

        Dim CompanyId As Integer
        DeviceManagement.getEmployeeIdbyDeviceCodeForWeb("101", 0, Id, objError, Name, CompanyId)
        Assert.Equal({"", CStr(Asha), "Asha", "1"}, {objError.Message, CStr(Id), Name, CStr(CompanyId)})
        DeviceManagement.getEmployeeIdbyDeviceCodeForWeb("X555", 0, Id, objError)
        Assert.Equal(3, Id)
        Dim objNew As New Employee With {.EmployeeId = Id}
        EmployeeManagement.GetEmployeeDetailsById(objNew, objError)
        Assert.Equal({"X555", "X555", "Working", "1"}, {objNew.EmployeeCode, objNew.DeviceCode, objNew.Status, CStr(objNew.CategoryId)})

        DeviceTests.Punch(Main, "101", "2024-03-05 09:00:00", "in")
        DeviceTests.Punch(Main, "101", "2024-03-05 17:00:00", "out")
        DeviceTests.Punch(Main, "102", "2024-03-05 09:00:00", "in")
        DeviceTests.Punch(NewDevice("BG", "in", objError), "X555", "2024-03-05 09:00:00", "in")
        Dim objSet As New DataSet
        DeviceManagement.GetDeviceUsersListByDeviceId(objSet, "DeviceId=" & Main, objError)
        Assert.Equal({"Asha", "Ravi"}, objSet.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EmployeeName"))).OrderBy(Function(n) n).ToArray())
        DeviceManagement.GetEmpNameByEmpCode("  ", Name, objError)
        Assert.Equal("Please Enter Employee Code.", objError.Message)
    End Sub
End Class
