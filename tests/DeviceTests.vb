Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports DM = eTimeTrackLiteLibrary.Manage.DeviceManagement

Public Class DeviceTests
    ''' <summary>
    ''' Shared by the helpers and tests here and by DeviceEmployeeTests through NewDevice and Punch,
    ''' so each test that checks for an empty message clears it first.
    ''' </summary>
    Friend Shared E As New ErrorObj

    ''' <summary>
    ''' AddDevice writes the new id into Id; the serial number is "SN-" plus the name and the
    ''' location is "Lobby " plus the name.
    ''' </summary>
    Friend Shared Function NewDevice(ByVal Name As String, ByVal Direction As String) As Integer
        Dim Id As Integer
        DM.AddDevice(Id, New Device With {.DeviceFName = Name & " Gate", .DeviceSName = Name, .SerialNumber = "SN-" & Name, .DeviceDirection = Direction,
            .ConnectionType = "Tcp/IP", .IpAddress = "10.0.0.5", .CommKey = "0", .DeviceType = "Attendance", .DownLoadType = 1, .TimeZone = "330", .DeviceLocation = "Lobby " & Name}, E)
        Return Id
    End Function

    Friend Shared Function Punch(ByVal DeviceId As Integer, ByVal Code As String, ByVal Time As String, Optional ByVal Direction As String = "in") As String
        DM.AddDeviceLogs(New DeviceLogs With {.DeviceId = DeviceId, .DeviceEmpCode = Code, .LogDateInString = Time, .DownloadDate = "2024-03-05 18:00:00",
            .WorkCode = "0", .DeviceDirection = Direction}, E)
        ' E.Message & "" turns a Nothing message into "", so a stored punch yields "" and a
        ' refused one its message.
        Return E.Message & ""
    End Function

    ''' <summary>The rows of a query on the file, each as "a|b|c", dates as yyyy-MM-dd HH:mm:ss.</summary>
    Friend Shared Function Rows(ByVal FileName As String, ByVal Sql As String) As String()
        ' Null columns come out empty, which is why some expected rows end in a bare "|".
        Return TestDatabase.Query(FileName, Sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), CStr(v & ""))))).ToArray()
    End Function

    <Fact>
    Public Sub DevicesAreRegisteredListedAndDeleted()
        TestDatabase.Fresh()
        E.Message = ""
        ' In a fresh database the first device added gets id 3.
        Dim Main As Integer = NewDevice("MG", "inout"), Back As Integer = NewDevice("BG", "in"), Id As Integer
        ' The lookup is by short name: "BG" finds the second device.
        DM.GetDeviceIdByName("BG", Id, E)
        Dim objDevice As New Device With {.DeviceId = Main}
        DM.GetDeviceDetailsById(objDevice, E)
        Assert.Equal({"", "3", "4", "MG Gate", "SN-MG"}, {E.Message, CStr(Main), CStr(Id), objDevice.DeviceFName, objDevice.SerialNumber})
        Dim objNames As New ArrayList, objLocations As New ArrayList
        DM.GetDeviceNamesList(objNames, E)
        DM.GetLocationlist(objLocations, E)
        ' Device names come in the order added, while locations are sorted and begin with an empty
        ' entry.
        Assert.Equal({"MG", "BG", "", "Lobby BG", "Lobby MG"}, objNames.Cast(Of RecordList).Select(Function(r) r.Name).Concat(objLocations.Cast(Of String)).ToArray())
        DM.UpdateDeviceIpAddressById("10.0.0.9", Back, E)
        DM.UpdateDeviceCheckStateById("1", Back, E)
        Dim objView As DataView = Nothing
        DM.GetDeviceDetails(objView, E, "C1='1'")
        ' Only the device whose check state was set to 1 matches C1='1', and it shows its new IP
        ' address.
        Assert.Equal({"", "1", "10.0.0.9"}, {E.Message, CStr(objView.Count), objView(0)("IpAddress")})

        Dim objNew As New Device With {.DeviceFName = "BG Gate", .DeviceSName = "X", .SerialNumber = "S", .CommKey = "0", .ConnectionType = "USB"}
        DM.AddDevice(Id, objNew, E)
        ' The full name alone decides the clash; every other field of the new device differs.
        Assert.Equal("Device Full Name is Already Exists", E.Message)
        E.Message = ""
        DM.DeleteDeviceById(Back, E)
        DM.GetDeviceDetails(objView, E)
        ' The device without logs is deleted, leaving one.
        Assert.Equal({"", "1"}, {E.Message, CStr(objView.Count)})
    End Sub

    <Fact>
    Public Sub StatusConnectivityAndStampsAreRecorded()
        TestDatabase.Fresh()
        E.Message = ""
        Dim Main As Integer = NewDevice("MG", "inout"), Back As Integer = NewDevice("BG", "inout")
        DM.UpdateDeviceLastPingBySerialNumber("SN-MG", "2024-03-05 12:00:00", E)
        For Each Status As String In {"Online", "Online", "Offline"}
            ' Three statuses are added but two rows result, so repeating the current status adds
            ' no row.
            DM.AddDeviceStatus(Main, Status, E)
        Next
        DM.AddDeviceConnectivityStatus("2024-03-05 10:00:00", CStr(Main), "Connected", "Service", E)
        DM.AddDeviceConnectivityStatus("2024-03-05 11:00:00", CStr(Back), "Disconnected", "Service", E)
        Dim objView As DataView = Nothing, objLinks As DataView = Nothing
        DM.GetDeviceStatusLogsWithFilterExpression(objView, "Devices.DeviceId=" & Main, E)
        DM.GetDeviceConnectivityLogStatusWithFilterExpression(objLinks, "Devices.DeviceId=" & Back, E)
        ' LastPing in the status view is the time set by serial number.
        Assert.Equal({"", "2", "1", "Disconnected", "12:00"}, {E.Message, CStr(objView.Count), CStr(objLinks.Count), objLinks(0)("Status"), CDate(objView(0)("LastPing")).ToString("HH:mm")})

        DM.UpdateDeviceTransactionStampBySerialNumber("SN-MG", "777", E)
        Dim Stamp As String = "", Zone As String = "", Op As String = ""
        DM.GetDeviceTransactionStampAndOpStampAndTimeZoneBySerialNumber("SN-MG", Stamp, Zone, Op, E)
        ' The stamp just set comes back with the device's time zone 330 and an operation stamp of
        ' 0.
        Assert.Equal({"", "777", "330", "0"}, {E.Message, Stamp, Zone, Op})
    End Sub

    <Fact>
    Public Sub PunchesTakeTheDeviceDirectionAndArriveOnce()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Main As Integer = NewDevice("MG", "inout"), Back As Integer = NewDevice("BG", "out"), LastDate As String = ""
        DM.GetLastLogDownloadDate(Main, LastDate, E)
        ' With no logs the last download date is 1/1/1900.
        Assert.Equal({"", CStr(#1/1/1900#)}, {E.Message & "", LastDate})
        ' Trace: the inout device keeps the given direction; 101 at 09:00 on another device is a
        ' duplicate; " 101" at 17:00:00 is trimmed and matches the 17:00 punch stored with
        ' seconds.
        Assert.Equal({"", "", "", "duplicate", "duplicate"}, {Punch(Main, "101", "2024-03-05 09:00:00"), Punch(Back, "102", "2024-03-05 09:05:00"),
            Punch(Main, "101", "2024-03-05 17:00", "out"), Punch(Back, "101", "2024-03-05 09:00:00"), Punch(Main, " 101", "2024-03-05 17:00:00")})
        ' The web path also trims the code and refuses the duplicate.
        DM.AddDeviceLogsForWeb(New DeviceLogs With {.DeviceId = Back, .DeviceEmpCode = " 102", .LogDateInString = "2024-03-05 09:05:00", .DownloadDate = "2024-03-05 18:00:00"}, E)
        Assert.Equal("duplicate", E.Message)
        ' With no direction given, the out device still stores out, and C1 stays empty.
        DM.AddDeviceLogsForWeb(New DeviceLogs With {.DeviceId = Back, .DeviceEmpCode = "102", .LogDateInString = "2024-03-05 18:00:00", .DownloadDate = "2024-03-05 18:00:00", .WorkCode = "0"}, E)
        ' Direction holds the device's choice, C1 the direction asked for: the out device stores
        ' out for a punch that asked for in.
        Assert.Equal({"3|101|2024-03-05 09:00:00|in|in", "4|102|2024-03-05 09:05:00|out|in", "3|101|2024-03-05 17:00:00|out|out", "4|102|2024-03-05 18:00:00|out|"},
                     Rows(FileName, "select DeviceId, UserId, LogDate, Direction, C1 from DeviceLogs order by DeviceLogId"))
        DM.GetLastLogDownloadDate(Main, LastDate, E)
        ' The last download date is the latest punch; at 09:30 the last earlier punch of 101 is
        ' the 09:00 in, and at 09:00 itself the result is out.
        Assert.Equal({CStr(#3/5/2024 5:00:00 PM#), "in", "out"}, {LastDate, DM.GetLastDirection(#3/5/2024 9:30:00 AM#, "101", E), DM.GetLastDirection(#3/5/2024 9:00:00 AM#, "101", E)})

        Dim objDevice As New Device With {.DeviceId = Main}
        DM.GetDeviceDetailsById(objDevice, E)
        For Each Direction As String In {"altinout", "inout"}
            objDevice.DeviceDirection = Direction
            DM.UpdateDeviceById(objDevice, E)
            ' Changing a device's direction rewrites its stored punches: altinout empties them and
            ' inout restores in and out, the values kept in C1.
            Assert.Equal(If(Direction = "inout", {"in", "out"}, {"", ""}), Rows(FileName, "select Direction from DeviceLogs where DeviceId=3 order by DeviceLogId"))
        Next
        DM.DeleteDeviceById(Main, E)
        ' A device with punches cannot be deleted.
        Assert.Equal("Log records exists for this device.", E.Message)
        SettingsManagement.SaveDBSettings("MS Access", FileName & ".gone", "False", "", New ErrorObj With {.Message = ""})
        DM.GetLastLogDownloadDate(Main, LastDate, E)
        ' Settings now point at a missing Access file, and the next call reports the failure
        ' through E instead of throwing.
        Assert.StartsWith("Could not find file", E.Message)
    End Sub

    <Fact>
    Public Sub PunchesAreCopiedToPunchTimeDetailsOnSqlServer()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Main As Integer = NewDevice("MG", "inout")
        ' From here the settings name MS SQL Server, under which each punch is also copied to
        ' PunchTimeDetails.
        SettingsManagement.SaveSqlDBSettings("MS SQL Server", "srv", FileName, "SQL Server Authentication", "sa", "pw", E)
        For Each Time As String In {"2024-03-05 09:00:00", "2024-03-05 09:05:00", "2024-03-05 17:00:00", "2024-03-06 09:00:00"}
            Punch(Main, "123", Time, If(Time.EndsWith("17:00:00"), "out", "in"))
        Next
        ' The code is padded to six digits and flag holds the device short name; the 09:05 punch
        ' is not copied, and sno counts the copied punches within each day.
        Assert.Equal({"000123|MG|2024-03-05 09:00:00|1|in", "000123|MG|2024-03-05 17:00:00|2|out", "000123|MG|2024-03-06 09:00:00|1|in"},
                     Rows(FileName, "select tktno, flag, date, sno, INOUT from PunchTimeDetails order by date"))
    End Sub

    <Fact>
    Public Sub PushedBatchesFillTheMonthlyTablesAndCreateEmployees()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Main As Integer = NewDevice("MG", "inout"), Back As Integer = NewDevice("BG", "altinout")
        DeviceEmployeeTests.NewEmployee("101", "Asha")
        Dim objParallel As New ParallelDatabaseDetails, Dirty As Boolean
        ' Commas become tabs and semicolons line feeds, so each line holds the device code, time
        ' and further fields.
        Dim Lines = Function(Text As String) Text.Replace(",", vbTab).Replace(";", vbLf)
        ' Punches go to a table per month and year, so the April punch lands alone in
        ' DeviceLogs_4_2024; Dirty turns True.
        DM.AddDeviceLogsForWebMonthwise(Main, Lines("101,2024-03-05 09:00:00,0,1,0;102,2024-03-05 09:05:00,1;102,2024-04-01 08:00:00,0;"), Dirty, E, objParallel)
        Assert.Equal({"", "True"}, {E.Message & "", CStr(Dirty)})
        DM.AddDeviceLogsForWebMonthwise(Back, Lines("103,2024-03-06 10:00:00,0;103,2024-03-06 10:00:00,1;"), Dirty, E, objParallel)
        Assert.Equal("", E.Message & "")
        ' Trace: the third field 0 gives in and 1 gives out on the inout device, and is also kept
        ' in C4, with the fourth in C5; on the altinout device Direction stays empty while C1
        ' holds in; the repeated 103 line is dropped.
        Assert.Equal({"3|101|2024-03-05 09:00:00|in|0|in|0|1", "3|102|2024-03-05 09:05:00|out|0|out|1|", "4|103|2024-03-06 10:00:00||0|in|0|"},
                     Rows(FileName, "select DeviceId, UserId, LogDate, Direction, WorkCode, C1, C4, C5 from DeviceLogs_3_2024 order by DeviceLogId"))
        Assert.Equal({"1|102"}, Rows(FileName, "select DeviceLogId, UserId from DeviceLogs_4_2024"))
        ' Device codes 102 and 103 have no employee, so each gets one whose name and code are the
        ' device code.
        Assert.Equal({"Asha|E101", "102|102", "103|103"}, Rows(FileName, "select EmployeeName, EmployeeCode from Employees order by EmployeeId"))

        DM.AddDeviceLogsForWebMonthwise(Main, Lines("104,xx,0;105,2024-03-06 10:00:00,0;"), Dirty, E, objParallel)
        ' A bad time ends the batch with a prefixed message, and 105 after it is not stored, as
        ' the count of 3 below shows.
        Assert.Equal("AddDeviceLogsToDB Web: Conversion from string ""xx"" to type 'Date' is not valid.", E.Message)
        ' The month names the table as written, so "03" finds no rows.
        Assert.Equal({3L, 0L}, {DM.GetDevicesCount("3", "2024"), DM.GetDevicesCount("03", "2024")})
        Dim objView As DataView = Nothing, objPage As DataView = Nothing
        E.Message = ""
        DM.GetDeviceLogList(objView, "3", "2024", CStr(Back), E, "10")
        DM.GetDeviceLogList1(objPage, "3", "2024", "0", E, 1, 2, 2)
        ' Filtered by device, the list holds the one punch from 103; the paged call returns two
        ' rows.
        Assert.Equal({"", "1", "103", "2"}, {E.Message, CStr(objView.Count), objView(0)("UserId"), CStr(objPage.Count)})
        DM.GetDeviceLogList(objView, "Mar", "2024", "0", E, "10")
        ' A month given as a name is refused.
        Assert.Equal("Invalid month or year.", E.Message)

        ' Without a settings file the failure is reported, not thrown from the Catch.
        IO.File.Delete(IO.Path.Combine(TestDatabase.Folder, "DatabaseSettings.txt"))
        DM.AddDeviceLogsForWebMonthwise(Main, Lines("106,2024-03-06 11:00:00,0;"), Dirty, E, objParallel)
        Assert.StartsWith("AddDeviceLogsToDB Web: Could not find file", E.Message)
    End Sub
End Class
