Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class DeviceLogTests
    Private Shared Function Rows(ByVal FileName As String, ByVal Sql As String) As String()
        Return TestDatabase.Query(FileName, Sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), CStr(v & ""))))).ToArray()
    End Function

    <Fact>
    Public Sub PunchesTakeTheDeviceDirectionAndArriveOnce()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Main As Integer = DeviceTests.NewDevice("MG", "inout", objError)
        Dim Back As Integer = DeviceTests.NewDevice("BG", "out", objError)
        Assert.Equal("", "" & DeviceTests.Punch(Main, "101", "2024-03-05 09:00:00", "in").Message)
        Assert.Equal("", "" & DeviceTests.Punch(Back, "102", "2024-03-05 09:05:00", "in").Message)
        Assert.Equal("", "" & DeviceTests.Punch(Main, "101", "2024-03-05 17:00", "out").Message)
        Assert.Equal("duplicate", DeviceTests.Punch(Back, "101", "2024-03-05 09:00:00", "out").Message)
        Assert.Equal("duplicate", DeviceTests.Punch(Main, " 101", "2024-03-05 17:00:00", "out").Message)
        DeviceManagement.AddDeviceLogsForWeb(New DeviceLogs With {.DeviceId = Back, .DeviceEmpCode = " 102", .LogDateInString = "2024-03-05 09:05:00",
            .DownloadDate = "2024-03-05 18:00:00", .WorkCode = "0", .DeviceDirection = "in"}, objError)
        Assert.Equal("duplicate", objError.Message)
        DeviceManagement.AddDeviceLogsForWeb(New DeviceLogs With {.DeviceId = Back, .DeviceEmpCode = "102", .LogDateInString = "2024-03-05 18:00:00",
            .DownloadDate = "2024-03-05 18:00:00", .WorkCode = "0", .DeviceDirection = "in"}, objError)
        Assert.Equal("", objError.Message & "")
        Assert.Equal({"3|101|2024-03-05 09:00:00|in|in", "4|102|2024-03-05 09:05:00|out|in", "3|101|2024-03-05 17:00:00|out|out", "4|102|2024-03-05 18:00:00|out|in"},
                     Rows(FileName, "select DeviceId, UserId, LogDate, Direction, C1 from DeviceLogs order by DeviceLogId"))

        Dim LastDate As String = ""
        DeviceManagement.GetLastLogDownloadDate(Main, LastDate, objError)
        Assert.Equal(CStr(#3/5/2024 5:00:00 PM#), LastDate)
        Assert.Equal({"in", "out"}, {DeviceManagement.GetLastDirection(#3/5/2024 9:30:00 AM#, "101", objError), DeviceManagement.GetLastDirection(#3/5/2024 9:00:00 AM#, "101", objError)})

        Dim objDevice As New Device With {.DeviceId = Main}
        DeviceManagement.GetDeviceDetailsById(objDevice, objError)
        objDevice.DeviceDirection = "altinout"
        DeviceManagement.UpdateDeviceById(objDevice, objError)
        Assert.Equal({"", ""}, Rows(FileName, "select Direction from DeviceLogs where DeviceId=3 order by DeviceLogId"))
        objDevice.DeviceDirection = "inout"
        DeviceManagement.UpdateDeviceById(objDevice, objError)
        Assert.Equal({"in", "out"}, Rows(FileName, "select Direction from DeviceLogs where DeviceId=3 order by DeviceLogId"))
        DeviceManagement.DeleteDeviceById(Main, objError)
        Assert.Equal("Log records exists for this device.", objError.Message)
    End Sub

    <Fact>
    Public Sub PunchesAreCopiedToPunchTimeDetailsOnSqlServer()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Main As Integer = DeviceTests.NewDevice("MG", "inout", objError)
        SettingsManagement.SaveSqlDBSettings("MS SQL Server", "srv", FileName, "SQL Server Authentication", "sa", "pw", objError)
        For Each Time As String In {"2024-03-05 09:00:00", "2024-03-05 09:05:00", "2024-03-05 17:00:00", "2024-03-06 09:00:00"}
            DeviceTests.Punch(Main, "123", Time, If(Time.EndsWith("17:00:00"), "out", "in"))
        Next
        DeviceTests.Punch(Main, "1234567", "2024-03-05 08:00:00", "in")
        Assert.Equal({"000123|MG|2024-03-05 09:00:00|1|in", "000123|MG|2024-03-05 17:00:00|2|out", "000123|MG|2024-03-06 09:00:00|1|in", "1234567|MG|2024-03-05 08:00:00|1|in"},
                     Rows(FileName, "select tktno, flag, date, sno, INOUT from PunchTimeDetails order by tktno, date"))
        Assert.Equal(5, TestDatabase.Query(FileName, "select * from DeviceLogs").Rows.Count)
    End Sub

    <Fact>
    Public Sub PushedBatchesFillTheMonthlyTablesAndCreateEmployees()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Main As Integer = DeviceTests.NewDevice("MG", "inout", objError)
        Dim Back As Integer = DeviceTests.NewDevice("BG", "altinout", objError)
        DeviceTests.NewEmployee("101", "Asha")
        Dim objParallel As New ParallelDatabaseDetails With {.IsParallelDatabaseDowload = False}
        Dim Dirty As Boolean
        Dim Data As String = "101" & vbTab & "2024-03-05 09:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbLf & "102" & vbTab & "2024-03-05 09:05:00" & vbTab & "1" & vbLf &
            "102" & vbTab & "2024-04-01 08:00:00" & vbTab & "0" & vbLf
        DeviceManagement.AddDeviceLogsForWebMonthwise(Main, Data, Dirty, objError, objParallel)
        Assert.Equal({"", "True"}, {objError.Message & "", CStr(Dirty)})
        DeviceManagement.AddDeviceLogsForWebMonthwise(Back, "103" & vbTab & "2024-03-06 10:00:00" & vbTab & "0" & vbLf & "103" & vbTab & "2024-03-06 10:00:00" & vbTab & "1" & vbLf, Dirty, objError, objParallel)
        Assert.Equal("", objError.Message & "")
        Assert.Equal({"3|101|2024-03-05 09:00:00|in|0|in|0|1", "3|102|2024-03-05 09:05:00|out|0|out|1|", "4|103|2024-03-06 10:00:00||0|in|0|"},
                     Rows(FileName, "select DeviceId, UserId, LogDate, Direction, WorkCode, C1, C4, C5 from DeviceLogs_3_2024 order by DeviceLogId"))
        Assert.Equal({"1|102|2024-04-01 08:00:00"}, Rows(FileName, "select DeviceLogId, UserId, LogDate from DeviceLogs_4_2024"))
        Assert.Equal({"Asha|E101", "102|102", "103|103"}, Rows(FileName, "select EmployeeName, EmployeeCode from Employees order by EmployeeId"))

        Data = "104" & vbTab & "xx" & vbTab & "0" & vbLf & "105" & vbTab & "2024-03-06 10:00:00" & vbTab & "0" & vbLf
        DeviceManagement.AddDeviceLogsForWebMonthwise(Main, Data, Dirty, objError, objParallel)
        Assert.Equal("AddDeviceLogsToDB Web: Conversion from string ""xx"" to type 'Date' is not valid.", objError.Message)
        Assert.Equal(3L, DeviceManagement.GetDevicesCount("3", "2024"))
        Assert.Equal(0L, DeviceManagement.GetDevicesCount("03", "2024"))

        Dim objView As DataView = Nothing
        objError.Message = ""
        DeviceManagement.GetDeviceLogList(objView, "3", "2024", CStr(Back), objError, "10")
        Assert.Equal({"", "1", "103"}, {objError.Message, CStr(objView.Count), objView(0)("UserId")})
        DeviceManagement.GetDeviceLogList(objView, "3", "2024", "0", objError, "2")
        Assert.Equal(2, objView.Count)
        DeviceManagement.GetDeviceLogList1(objView, "3", "2024", "0", objError, 1, 2, 2)
        Assert.Equal({"", "2"}, {objError.Message, CStr(objView.Count)})
        DeviceManagement.GetDeviceLogList(objView, "Mar", "2024", "0", objError, "10")
        Assert.Equal("Invalid month or year.", objError.Message)
    End Sub
End Class
