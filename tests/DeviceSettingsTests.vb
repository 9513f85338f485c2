Imports System.IO
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class DeviceSettingsTests
    <Fact>
    Public Sub ExportFormatIsSavedAsOneRowAndReadBack()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Status, Sql, Access, Oracle As Boolean
        Dim V(28) As String
        Dim Read = Sub() DeviceManagement.GetLogRecordsFormatSettings(Status, V(0), V(1), V(2), V(3), V(4), V(5), V(6), V(7), V(8), V(9), V(10), V(11), V(12), V(13), V(14),
            V(15), V(16), V(17), V(18), V(19), V(20), V(21), V(22), V(23), V(24), V(25), V(26), V(27), Sql, Access, Oracle, objError)
        Read()
        Assert.Equal("LogFormat  Setting Details Is Missing In Database", objError.Message)
        Dim objFormat As New FormatSettings With {.UploadlogToTxtFile = True, .FileName = "yyyyMMdd", .PrefixFileName = "LOG", .FileExtenstion = "txt", .FieldSeperator = "Comma",
            .Field_1_Name = "Employee code", .Field_2_Name = "Punch DateTime", .Field_3_Name = "Direction", .Field_2_Format = "yyyy-MM-dd HH:mm", .In_Dir_txtbox_Value = "I",
            .Out_Dir_txtbox_Value = "O", .MSAccessStatus = True}
        DeviceManagement.SaveFormatSettings(objFormat, objError)
        DeviceManagement.SaveFormatSettings(objFormat, objError)
        Read()
        Assert.Equal({"", "True", "txt", "Employee code", "", "I", "False", "True"}, {objError.Message & "", CStr(Status), V(2), V(4), V(7), V(24), CStr(Sql), CStr(Access)})
        Dim Value As String = ""
        DeviceManagement.GetFieldValueBySequenceNumber("2", Value, objError)
        Assert.Equal("yyyy-MM-dd HH:mm", Value)

        objFormat.FileExtenstion = "text"
        DeviceManagement.SaveFormatSettings(objFormat, objError)
        Assert.Equal("File Extension Length must not be greater than 3", objError.Message)
        objFormat.FileExtenstion = "csv"
        objFormat.Field_4_Name = "Direction"
        DeviceManagement.SaveFormatSettings(objFormat, objError)
        Assert.Equal("Please Select  distinct DIRECTION Data field.", objError.Message)
        objFormat.Field_4_Name = ""
        objFormat.In_Dir_txtbox_Value = ""
        DeviceManagement.SaveFormatSettings(objFormat, objError)
        Assert.Equal("In Direction Field Vlaue or Out Direction field Value Cannot be Blank.", objError.Message)
        Read()
        Assert.Equal("txt", V(2))
    End Sub

    <Fact>
    Public Sub DownloaderFilesAndExportSettingsAreRead()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim MdbName As String = "", TableName As String = ""
        ' The files lie where the library looks: the host's application directory joined to the name
        ' (the test runner gives that directory without a closing separator).
        Dim MdbFile As String = TestDatabase.Folder & "MDBDatabaseSettings.txt", TableFile As String = Path.Combine(TestDatabase.Folder, "TableName.txt")
        File.Delete(MdbFile)
        File.Delete(TableFile)
        DeviceManagement.GetMDBFileLocation(MdbName)
        DeviceManagement.GetTableName(TableName)
        Assert.Equal({"DB_Downloader.mdb", "LogRecords"}, {MdbName, TableName})
        File.WriteAllText(MdbFile, "True" & vbLf & "my.mdb" & vbLf)
        File.WriteAllText(TableFile, "Punches" & vbLf)
        DeviceManagement.GetMDBFileLocation(MdbName)
        DeviceManagement.GetTableName(TableName)
        Assert.Equal({"my.mdb", "Punches"}, {MdbName, TableName})

        DeviceManagement.UpdateParallelAttendanceLogsDatabaseDetails(New ParallelAttLogExportDetails With {.IsParallelDatabaseDowload = True, .DBPath = "/x.mdb", .TableName = "Att", .outTime = "OutT"}, objError)
        Assert.Equal({"True", "/x.mdb", "Att", "OutT", "False"}, TestDatabase.Query(FileName, "select IsParallelDatabaseDowload, DBPath, TableName, OutTime, IsReservedField1 from ParallelAttLogExportDetails").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub DeviceCommandsOperationLogsAndErrorsAreListed()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        TestDatabase.Query(FileName, "insert into DeviceCommands(DeviceCommandId, Type, Title, DeviceCommand) values (5, 'Info', 'Reboot', 'REBOOT'), (6, 'Data', 'Clear', 'CLEAR LOG')")
        TestDatabase.Query(FileName, "insert into DeviceErrorMessages values ('SN1', 'Bad', 'x', '2024-03-05 09:00:00'), ('SN2', 'Worse', 'y', '2024-03-05 09:00:00')")
        Dim objCommand As New DeviceCommand With {.DeviceCommandId = 6}
        DeviceManagement.GetDeviceCommandById(objCommand, objError)
        Assert.Equal({"Data", "Clear", "CLEAR LOG"}, {objCommand.Type, objCommand.Title, objCommand.DeviceCommand})
        DeviceManagement.DeleteDeviceCommandById(6, objError)
        Dim objView As DataView = Nothing
        DeviceManagement.GetDeviceCommands(objView, "DeviceCommandId>0", objError)
        Assert.Equal({"", "1", "REBOOT"}, {objError.Message, CStr(objView.Count), objView(0)("DeviceCommand")})

        DeviceManagement.AddDeviceOperationLogs(4, "2024-03-05 09:00:00", "SN1", objError)
        DeviceManagement.AddDeviceOperationLogs(4, "2024-03-05 09:00", "SN1", objError)
        DeviceManagement.AddDeviceOperationLogs(5, "2024-03-05 09:00:00", "SN2", objError)
        DeviceManagement.GetDeviceOperationLogs(objView, "SerialNumber='SN1'", objError)
        Assert.Equal({"", "1", "4"}, {objError.Message, CStr(objView.Count), CStr(objView(0)("DeviceOperationLogCode"))})
        DeviceManagement.GetDeviceErrorMesages(objView, "SerialNumber='SN2'", objError)
        Assert.Equal({"", "1", "Worse"}, {objError.Message, CStr(objView.Count), objView(0)("ErrorMessage")})

        Assert.Equal("select #a# from T where D='2024-03-05' and E='x'", DeviceManagement.ReplaceHashAfterWhereForWeb("select #a# from T where D=#2024-03-05# and E=#x#"))
        Assert.Equal("select #a# from T", DeviceManagement.ReplaceHashAfterWhereForWeb("select #a# from T"))
    End Sub
End Class
