Imports System.IO
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports DM = eTimeTrackLiteLibrary.Manage.DeviceManagement
Imports eTimeTrackLiteLibrary.Utilities

Public Class DeviceEmployeeTests
    ''' <summary>
    ''' Shared across every test of the class, so a test that asserts an empty message clears it
    ''' first.
    ''' </summary>
    Private Shared E As New ErrorObj

    Friend Shared Function NewEmployee(ByVal Code As String, ByVal Name As String) As Integer
        ' The employee code is "E" followed by the device code, so "101" gives employee code E101
        ' and device code 101; the far-off DOR keeps the employee current.
        Dim objEmployee As New Employee With {.EmployeeCode = "E" & Code, .EmployeeName = Name, .DeviceCode = Code, .Gender = "Female", .CompanyId = 1, .DepartmentId = 1,
            .CategoryId = 1, .Designation = "Clerk", .EmployementType = "Permanent", .Status = "Working", .DOJ = #1/1/2020#, .DOR = #1/1/3000#, .DOC = #1/1/2020#}
        EmployeeManagement.AddEmployee(objEmployee, New ErrorObj)
        Return objEmployee.EmployeeId
    End Function

    <Fact>
    Public Sub CredentialsAndTemplatesAreStoredPerEmployee()
        Dim FileName As String = TestDatabase.Fresh()
        E.Message = ""
        Dim Asha As Integer = NewEmployee("101", "Asha"), Ravi As Integer = NewEmployee("102", "Ravi")
        DM.SaveEmployeeBio(Asha, "1234", "5566", 2, New ArrayList From {"FP0", "FP1"}, "FACE", "10", E)
        DM.SaveEmployeeBio(Ravi, "", "", 0, New ArrayList From {"FPR"}, "", "9", E)
        Dim Fp As String = "", Face As String = "", Rfid As String = "", Group As String = "", FpIds As String = ""
        ' Counts by device code 101: the two fingerprints and the one face saved just above.
        DM.getFpAndFaceServerCount("101", Fp, Face, E)
        DM.GetEmpRFIDAndGroupByEmpId(Asha, Rfid, Group, E)
        ' The RFID 5566 and group 2 passed to SaveEmployeeBio read back by employee id.
        Assert.Equal({"", "2", "1", "5566", "2"}, {E.Message, Fp, Face, Rfid, Group})
        Dim objList As New ArrayList, objView As DataView = Nothing
        DM.GetEmployeeBioDetailsByEmployeeId(objList, Asha, E)
        DM.GetEmployeeBioDetails(objView, E)
        ' Each template is one list item, while the all-employees view gives 2 rows, not one per
        ' template.
        Assert.Equal({"FACE", "FP0", "FP1", "2"}, objList.Cast(Of EmployeeBio).Select(Function(b) b.Bio).OrderBy(Function(b) b).Concat({CStr(objView.Count)}).ToArray())
        Fp = ""
        ' Each fingerprint and its id come back followed by a comma, as "FPR," and "0,".
        DM.GetEmpFPByEmpDeviceCode("102", Fp, FpIds, E)
        DM.DeleteEmployeeFpByEmployeeId(Asha, E)
        ' After DeleteEmployeeFpByEmployeeId only the face row is left for that employee.
        Assert.Equal({"FPR,", "0,", "Face"}, {Fp, FpIds}.Concat(DeviceTests.Rows(FileName, "select BioType from EmployeesBio where EmployeeId=" & Asha)).ToArray())

        ' SaveEmployeeBioForWeb also renames the employee to "Ravi K", as the Employees row read
        ' below shows.
        DM.SaveEmployeeBioForWeb(Ravi, "Ravi K", "4321", "[0000000000]", 1, New ArrayList From {"W0", "W1"}, "F", "9", E, 1)
        Dim Name As String = ""
        ' For known device code 102 the device password 1, RFID 77 and group 3 are written to the
        ' employee, and the stored name comes back in Name.
        DM.AddEmployeeBio(New EmployeeBio With {.EmployeeCodeInDevice = "102", .BioType = "Face", .BioVersion = "9", .Bio = "Z", .Group = 3}, "1", "77", Name, E)
        ' Device code 103 has no employee, so one is created with that code as its name, empty
        ' password and RFID, and group 1.
        DM.AddEmployeeBio(New EmployeeBio With {.EmployeeCodeInDevice = "103", .BioType = "Fingerprint", .BioVersion = "9", .Bio = "Y", .Group = 1}, "", "", Name, E)
        ' Employee ids above 1 are the second employee and the one created for 103.
        Assert.Equal({"", "Ravi K", "Ravi K|1|77|3", "103|||1"}, {E.Message, Name}.Concat(DeviceTests.Rows(FileName, "select EmployeeName, EmployeeDevicePassword, EmployeeRFIDNumber, EmployeeDeviceGroup from Employees where EmployeeId>1")).ToArray())
        ' The face template Z is stored encrypted, the fingerprint Y as given; W1 from the web
        ' save does not appear.
        Assert.Equal({"W0", "FPR", Encryption64.Encrypt("Z", "<encryption-key>"), "Y"}, DeviceTests.Rows(FileName, "select Bio from EmployeesBio where EmployeeId>1 order by EmployeeId, BioType desc, BioId desc"))

        DM.UpdateEmployeeGroupById(Asha, "4", E)
        DM.UpdateEmployeeRFIDById(Asha, "9988", E)
        DM.GetEmpRFIDAndGroupByEmpId(Asha, Rfid, Group, E)
        Assert.Equal({"9988", "4"}, {Rfid, Group})
        DM.UpdateEmployeeRFIDById(Asha, "", E)
        ' Empty values are refused, and the RFID and group set just before are left as they were.
        Assert.Equal("Please Enter RFID Card Number.", E.Message)
        DM.UpdateEmployeeGroupById(Asha, "", E)
        Assert.Equal("Please Enter Group.", E.Message)
    End Sub

    <Fact>
    Public Sub BioForAnEmployeeThatCannotBeAddedIsNotStored()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Asha As Integer = NewEmployee("101", "Asha"), Name As String = "", objError As New ErrorObj With {.Message = ""}
        ' With employee codes made unique, creating an employee for device code E101 clashes with
        ' the existing employee code E101.
        TestDatabase.Query(FileName, "create unique index EmployeeCodes on Employees(EmployeeCode)")
        DM.AddEmployeeBio(New EmployeeBio With {.EmployeeCodeInDevice = "E101", .BioType = "Fingerprint", .BioVersion = "9", .Bio = "Y", .Group = 1}, "77", "", Name, objError)
        Assert.NotEqual("", objError.Message)
        ' The failed create stores no template and leaves the existing employee's device password
        ' empty.
        Assert.Equal({"|0"}, DeviceTests.Rows(FileName, "select EmployeeDevicePassword, (select count(*) from EmployeesBio) from Employees"))
    End Sub

    <Fact>
    Public Sub EmployeesAreFoundByDeviceCodeOrCreated()
        TestDatabase.Fresh()
        E.Message = ""
        Dim Asha As Integer = NewEmployee("101", "Asha"), Ravi As Integer = NewEmployee("102", "Ravi"), Main As Integer = DeviceTests.NewDevice("MG", "inout")
        DM.SaveEmployeeBio(Ravi, "", "", 0, New ArrayList From {"FPR"}, "", "9", E)
        Dim Name As String = "", Code As String = "", objEmployee As New Employee, objUser As New DeviceUser
        DM.GetEmpNameByEmpDeviceCode("101", Name, E)
        ' GetEmpNameByEmpCode looks up by employee code, E102, and writes the name into its second
        ' argument.
        DM.GetEmpNameByEmpCode("E102", Code, E)
        DM.GetEmpDetailsByEmpDeviceCode("101", objEmployee, E)
        Assert.Equal({"Asha", "Ravi", "Default", "Clerk"}, {Name, Code, objEmployee.CompanySName, objEmployee.Designation})
        ' Given 102, the device code and not the employee code E102, it finds the second employee
        ' and fills UserPin with the device code and Privilege with Normal User.
        DM.GetEmpDetailsByEmpCode("102", objUser, E)
        Assert.Equal({"Ravi", "102", "Normal User"}, {objUser.UserName, objUser.UserPin, objUser.Privilege})
        Dim Id As Integer, Unknown As Integer, CompanyId As Integer
        DM.GetEmployeeIdByEmployeeDeviceCode("101", Id)
        DM.GetEmployeeIdByEmployeeDeviceCode("909", Unknown)
        ' An unknown device code yields 0 rather than an error.
        Assert.Equal({Asha, 0}, {Id, Unknown})

        DM.getEmployeeIdbyDeviceCodeForWeb("101", 0, Id, E, Name, CompanyId)
        Assert.Equal({"", CStr(Asha), "Asha", "1"}, {E.Message, CStr(Id), Name, CStr(CompanyId)})
        ' The unknown code X555 creates an employee whose employee code and device code are both
        ' X555, with status Working and the next id, 3.
        DM.getEmployeeIdbyDeviceCodeForWeb("X555", 0, Id, E)
        Dim objNew As New Employee With {.EmployeeId = Id}
        EmployeeManagement.GetEmployeeDetailsById(objNew, E)
        Assert.Equal({"3", "X555", "X555", "Working"}, {CStr(Id), objNew.EmployeeCode, objNew.DeviceCode, objNew.Status})

        ' The first employee punches twice, the second once, all on the main device.
        For Each Punch As String() In {({"101", "09:00"}), ({"101", "17:00"}), ({"102", "09:00"})}
            DeviceTests.Punch(Main, Punch(0), "2024-03-05 " & Punch(1))
        Next
        Dim objSet As New DataSet
        DM.GetDeviceUsersListByDeviceId(objSet, "DeviceId=" & Main, E)
        ' Each employee who punched on the device is listed once, although one punched twice.
        Assert.Equal({"Asha", "Ravi"}, objSet.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("EmployeeName"))).OrderBy(Function(n) n).ToArray())
        DM.GetEmpNameByEmpCode("  ", Name, E)
        ' A code of only spaces counts as empty.
        Assert.Equal("Please Enter Employee Code.", E.Message)
    End Sub

    <Fact>
    Public Sub ExportFormatIsSavedAsOneRowAndReadBack()
        TestDatabase.Fresh()
        ' V receives the 28 string settings, Status the upload flag, and the three Booleans the
        ' database kinds.
        Dim Status, Sql, Access, Oracle As Boolean, V(27) As String, Value As String = ""
        ' The lambda makes one read of every output, so the same check can run before and after
        ' the save.
        Dim Read = Sub() DM.GetLogRecordsFormatSettings(Status, V(0), V(1), V(2), V(3), V(4), V(5), V(6), V(7), V(8), V(9), V(10), V(11), V(12), V(13), V(14),
            V(15), V(16), V(17), V(18), V(19), V(20), V(21), V(22), V(23), V(24), V(25), V(26), V(27), Sql, Access, Oracle, E)
        Read()
        ' Before any save there is no settings row and the read reports so through E.
        Assert.Equal("LogFormat  Setting Details Is Missing In Database", E.Message)
        Dim objFormat As New FormatSettings With {.UploadlogToTxtFile = True, .FileExtenstion = "txt", .Field_1_Name = "Employee code", .Field_2_Name = "Punch DateTime",
            .Field_3_Name = "Direction", .Field_2_Format = "yyyy-MM-dd HH:mm", .In_Dir_txtbox_Value = "I", .Out_Dir_txtbox_Value = "O", .MSAccessStatus = True}
        DM.SaveFormatSettings(objFormat, E)
        Read()
        DM.GetFieldValueBySequenceNumber("2", Value, E)
        ' E.Message & "" turns a Nothing message into an empty string; Value is the format of
        ' field 2, and only MS Access is set among the database kinds.
        Assert.Equal({"", "True", "txt", "Employee code", "", "I", "False", "True", "yyyy-MM-dd HH:mm"}, {E.Message & "", CStr(Status), V(2), V(4), V(7), V(24), CStr(Sql), CStr(Access), Value})
        objFormat.FileExtenstion = "text"
        DM.SaveFormatSettings(objFormat, E)
        ' A four-letter extension is refused on save.
        Assert.Equal("File Extension Length must not be greater than 3", E.Message)

        ' The files lie where the library looks: the host's application directory joined to the name
        ' (the test runner gives that directory without a closing separator).
        Dim MdbFile As String = TestDatabase.Folder & "MDBDatabaseSettings.txt", TableFile As String = Path.Combine(TestDatabase.Folder, "TableName.txt")
        Dim MdbName As String = "", TableName As String = ""
        ' The second line of the MDB settings file is the file name read back; the table file
        ' gives its first line.
        File.WriteAllText(MdbFile, "True" & vbLf & "my.mdb" & vbLf)
        File.WriteAllText(TableFile, "Punches" & vbLf)
        DM.GetMDBFileLocation(MdbName)
        DM.GetTableName(TableName)
        Assert.Equal({"my.mdb", "Punches"}, {MdbName, TableName})
    End Sub

    <Fact>
    Public Sub CommandsLogsErrorsAndExportSettingsAreKept()
        Dim FileName As String = TestDatabase.Fresh()
        E.Message = ""
        ' Commands and error messages are seeded with SQL, since the test only reads them.
        TestDatabase.Query(FileName, "insert into DeviceCommands(DeviceCommandId, Type, Title, DeviceCommand) values (5, 'Info', 'Reboot', 'REBOOT'), (6, 'Data', 'Clear', 'CLEAR LOG')")
        TestDatabase.Query(FileName, "insert into DeviceErrorMessages values ('SN1', 'Bad', 'x', '2024-03-05 09:00:00'), ('SN2', 'Worse', 'y', '2024-03-05 09:00:00')")
        Dim objCommand As New DeviceCommand With {.DeviceCommandId = 6}, objView As DataView = Nothing, objLogs As DataView = Nothing, objErrors As DataView = Nothing
        DM.GetDeviceCommandById(objCommand, E)
        Assert.Equal({"Data", "Clear", "CLEAR LOG"}, {objCommand.Type, objCommand.Title, objCommand.DeviceCommand})
        DM.DeleteDeviceCommandById(6, E)
        ' After command 6 is deleted, only REBOOT matches ids above 0.
        DM.GetDeviceCommands(objView, "DeviceCommandId>0", E)
        ' The first two logs differ only in whether seconds are written, and only one of them is
        ' kept for SN1, as the count of 1 shows.
        For Each Log As String() In {({"4", "2024-03-05 09:00:00", "SN1"}), ({"4", "2024-03-05 09:00", "SN1"}), ({"5", "2024-03-05 09:00:00", "SN2"})}
            DM.AddDeviceOperationLogs(CInt(Log(0)), Log(1), Log(2), E)
        Next
        DM.GetDeviceOperationLogs(objLogs, "SerialNumber='SN1'", E)
        DM.GetDeviceErrorMesages(objErrors, "SerialNumber='SN2'", E)
        Assert.Equal({"", "REBOOT", "1", "1", "Worse"}, {E.Message, objView(0)("DeviceCommand"), CStr(objView.Count), CStr(objLogs.Count), objErrors(0)("ErrorMessage")})

        ' Fields left unset on the object are stored too; IsReservedField1 reads back False.
        DM.UpdateParallelAttendanceLogsDatabaseDetails(New ParallelAttLogExportDetails With {.IsParallelDatabaseDowload = True, .DBPath = "/x.mdb", .TableName = "Att", .outTime = "OutT"}, E)
        Assert.Equal({"True|/x.mdb|Att|OutT|False"}, DeviceTests.Rows(FileName, "select IsParallelDatabaseDowload, DBPath, TableName, OutTime, IsReservedField1 from ParallelAttLogExportDetails"))
        ' Hash signs after "where" become single quotes while those before it stay; a query
        ' without "where" comes back unchanged.
        Assert.Equal("select #a# from T where D='2024-03-05' and E='x'", DM.ReplaceHashAfterWhereForWeb("select #a# from T where D=#2024-03-05# and E=#x#"))
        Assert.Equal("select #a# from T", DM.ReplaceHashAfterWhereForWeb("select #a# from T"))
    End Sub
End Class
