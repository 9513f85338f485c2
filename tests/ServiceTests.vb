Imports System.IO
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>
''' The push-service methods take the path of the settings file as their last argument and reach the
''' database through it. The tests therefore pass the file that TestDatabase.Fresh wrote.
''' </summary>
Public Class ServiceTests
    ''' <summary>The settings file that Fresh() wrote, handed to the push service as sSource.</summary>
    Private Shared ReadOnly Source As String = Path.Combine(TestDatabase.Folder, "DatabaseSettings.txt")

    ''' <summary>
    ''' Adds a Web attendance device whose full and short names are both Name, with empty location,
    ''' IP, time zone and timeout. It asserts no error and returns the id that AddDevice sets
    ''' through its ByRef argument.
    ''' </summary>
    Private Shared Function AddDevice(ByVal Name As String, ByVal SerialNumber As String, ByVal Direction As String) As Integer
        Dim DeviceId As Integer
        Dim objError As New ErrorObj With {.Message = ""}
        DeviceManagement.AddDevice(DeviceId, New Device With {.DeviceFName = Name, .DeviceSName = Name, .SerialNumber = SerialNumber, .DeviceDirection = Direction,
            .ConnectionType = "Web", .CommKey = "0", .DeviceType = "Attendance", .DeviceLocation = "", .IpAddress = "", .TimeZone = "", .TimeOut = ""}, objError)
        Assert.Equal("", objError.Message)
        Return DeviceId
    End Function

    <Fact>
    Public Sub DevicesAreKeptBySerialNumber()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Gate As Integer = AddDevice("Gate", "ABC123", "inout")
        Dim Canteen As Integer = AddDevice("Canteen", "XYZ789", "in")
        Dim objError As New ErrorObj With {.Message = ""}
        ' The service reads the same settings layout, here with an encrypted password line.
        SettingsManagement.SaveDBSettings("MS Access", FileName, "True", "pw", objError)
        ' Only the first three lines are compared: provider, database file and the flag. The
        ' password line is not read here.
        Assert.Equal({"MS Access", FileName, "True"}, File.ReadAllLines(Source).Take(3).ToArray())

        ' The answer comes back through the ByRef flag, which is True for a stored serial number
        ' and False for an unknown one.
        Dim IsExists As Boolean = False
        ServiceManagement.CheckExistenceOfDevice("XYZ789", IsExists, objError, Source)
        Assert.True(IsExists)
        IsExists = False
        ServiceManagement.CheckExistenceOfDevice("NOPE", IsExists, objError, Source)
        Assert.False(IsExists)

        ' The -7 start value shows that found ids overwrite DeviceId. The lowercase "xyz789" still
        ' finds Canteen, so the serial lookup ignores case. An unknown serial leaves the previous
        ' value in place.
        Dim DeviceId As Integer = -7
        ServiceManagement.GetDeviceIdBySerialNumber("ABC123", DeviceId, objError, Source)
        Assert.Equal(Gate, DeviceId)
        ServiceManagement.GetDeviceIdBySerialNumber("xyz789", DeviceId, objError, Source)
        Assert.Equal(Canteen, DeviceId)
        ServiceManagement.GetDeviceIdBySerialNumber("NOPE", DeviceId, objError, Source)
        Assert.Equal(Canteen, DeviceId)

        ' Each stamp is written only to the device with that serial. The untouched stamp of the
        ' other device reads back as "0".
        ServiceManagement.UpdateDeviceOpStampBySerialNumber("ABC123", "777", objError, Source)
        ServiceManagement.UpdateDeviceTransactionStampBySerialNumber("XYZ789", "9001", objError, Source)
        Dim objDevices As DataTable = TestDatabase.Query(FileName, "select SerialNumber, OpStamp, TransactionStamp from Devices where DeviceId in (" & Gate & "," & Canteen & ") order by DeviceId")
        Assert.Equal({"ABC123", "777", "0"}, objDevices.Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal({"XYZ789", "0", "9001"}, objDevices.Rows(1).ItemArray.Select(Function(v) CStr(v)).ToArray())

        ' The first two calls are identical in code, time and serial, yet only one row with code 4
        ' is stored. Different codes for the same or another device each get a row.
        ServiceManagement.AddDeviceOperationLogs(4, "2024-03-05 08:00:00", "ABC123", objError, Source)
        ServiceManagement.AddDeviceOperationLogs(4, "2024-03-05 08:00:00", "ABC123", objError, Source)
        ServiceManagement.AddDeviceOperationLogs(5, "2024-03-05 08:00:00", "XYZ789", objError, Source)
        ServiceManagement.AddDeviceOperationLogs(6, "2024-03-05 09:30:00", "ABC123", objError, Source)
        ServiceManagement.AddDeviceErrorMessage("ABC123", "bad", "raw", "2024-03-05 08:00:00", objError, Source)
        ServiceManagement.AddDeviceErrorMessage("XYZ789", "worse", "raw2", "2024-03-06 10:00:00", objError, Source)
        Assert.Equal("", objError.Message)
        Dim objLogs As DataTable = TestDatabase.Query(FileName, "select DeviceOperationLogCode, SerialNumber from DeviceOperationLogs order by DeviceOperationLogCode")
        Assert.Equal({"4 ABC123", "5 XYZ789", "6 ABC123"}, objLogs.Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)).ToArray())
        ' The || '' concatenation makes SQLite return CreatedDate as text, so it can be compared
        ' to the time string passed in.
        Dim objMessages As DataTable = TestDatabase.Query(FileName, "select SerialNumber, ErrorMessage, LogStream, CreatedDate || '' from DeviceErrorMessages order by CreatedDate")
        Assert.Equal({"ABC123 bad raw 2024-03-05 08:00:00", "XYZ789 worse raw2 2024-03-06 10:00:00"}, objMessages.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())

        ' With a settings path that does not exist, the failure is reported through objError
        ' rather than thrown.
        ServiceManagement.CheckExistenceOfDevice("ABC123", IsExists, objError, Path.Combine(TestDatabase.Folder, "missing.txt"))
        Assert.StartsWith("Could not find file", objError.Message)

        ' #value# literals after the WHERE keyword become quoted 'value' strings. A statement
        ' without WHERE is returned unchanged, hash marks and all.
        Assert.Equal("select * from T where D='x' and E='y'", ServiceManagement.ReplaceHashAfterWhereForWeb("select * from T where D=#x# and E=#y#"))
        Assert.Equal("select #a# from T", ServiceManagement.ReplaceHashAfterWhereForWeb("select #a# from T"))
    End Sub

    <Fact>
    Public Sub PunchesGoToMonthlyTablesOnceAndMakeUnknownEmployees()
        Dim FileName As String = TestDatabase.Fresh()
        Dim Gate As Integer = AddDevice("Gate", "ABC123", "inout")
        Dim objError As New ErrorObj With {.Message = ""}
        Dim IsDirty As Boolean
        ' Tab-separated punches, one per vbLf-ended line, with user id, time, direction code and
        ' optional extra fields. Per the assertions, direction code 0 or 1 becomes in or out in
        ' both Direction and C1 and is kept raw in C4. The fourth field lands in C5, and WorkCode
        ' is 0 whether the fifth field is 0 or absent.
        Dim Batch As String = "101" & vbTab & "2024-03-05 08:00:00" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbLf &
            "101" & vbTab & "2024-03-05 17:30:00" & vbTab & "1" & vbTab & "1" & vbLf &
            "202" & vbTab & "2024-04-01 09:00:00" & vbTab & "0" & vbLf
        ' Data is reset from Batch before each call, so the unchanged Batch can be replayed later.
        Dim Data As String = Batch
        ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Data, IsDirty, objError, New ParallelDatabaseDetails, Source)
        Assert.Equal("", objError.Message & "")
        ' IsDirty reports that new punches were written.
        Assert.True(IsDirty)

        ' Punches go to a table per month named DeviceLogs_<month>_<year>, so the March rows are
        ' here and user 202's April punch is in DeviceLogs_4_2024.
        Dim objMarch As DataTable = TestDatabase.Query(FileName, "select DeviceId, UserId, LogDate || '', Direction, C1, C4, C5, WorkCode from DeviceLogs_3_2024 order by LogDate")
        Assert.Equal({Gate & " 101 2024-03-05 08:00:00 in in 0 1 0", Gate & " 101 2024-03-05 17:30:00 out out 1 1 0"},
            objMarch.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        ' Each unknown user id becomes an active employee whose code, name and device code all
        ' equal the id, under company, department and category 1.
        Dim objEmployees As DataTable = TestDatabase.Query(FileName, "select EmployeeCode, EmployeeName, EmployeeCodeInDevice, CompanyId, DepartmentId, CategoryId, RecordStatus from Employees order by EmployeeCode")
        Assert.Equal({"101 101 101 1 1 1 1", "202 202 202 1 1 1 1"}, objEmployees.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())

        ' A device set to "in" stores that direction whatever the punch says; C1 keeps the punch's own.
        Dim Canteen As Integer = AddDevice("Canteen", "XYZ789", "in")
        Data = "202" & vbTab & "2024-04-01 13:00:00" & vbTab & "1" & vbLf
        ServiceManagement.AddDeviceLogsForWebMonthwise(Canteen, Data, IsDirty, objError, New ParallelDatabaseDetails, Source)
        ' DeviceLogId numbering starts at 1 in the April table. Row 1 is Gate's 09:00 punch, and
        ' row 2 is Canteen's, with Direction from the device and C1 from the punch code 1.
        Assert.Equal({"1 202 in in", "2 202 in out"}, TestDatabase.Query(FileName, "select DeviceLogId, UserId, Direction, C1 from DeviceLogs_4_2024 order by LogDate").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())

        ' Replaying the same batch writes nothing. IsDirty turns False, and neither the March
        ' table nor the employee count grows.
        Data = Batch
        ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Data, IsDirty, objError, New ParallelDatabaseDetails, Source)
        Assert.Equal("", objError.Message & "")
        Assert.False(IsDirty)
        Assert.Equal(2L, TestDatabase.Query(FileName, "select count(*) from DeviceLogs_3_2024").Rows(0)(0))
        Assert.Equal(2L, TestDatabase.Query(FileName, "select count(*) from Employees").Rows(0)(0))

        Data = "303" & vbTab & "notadate" & vbTab & "0" & vbLf
        ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Data, IsDirty, objError, New ParallelDatabaseDetails, Source)
        ' A time that cannot be converted aborts the batch. The conversion error's text is
        ' reported behind the "AddDeviceLogsToDB Web:" prefix.
        Assert.Equal("AddDeviceLogsToDB Web: Conversion from string ""notadate"" to type 'Date' is not valid.", objError.Message)
    End Sub

    <Fact>
    Public Sub EmployeesFromDevicesAreFoundOrMadeAndKeepTheirTemplates()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Ann As Integer, Bob As Integer, Again As Integer
        Dim Name As String = "", CompanyId As Integer
        ' An unknown device code creates an employee and returns its id. The padded " 555 " finds
        ' the same employee, so the code is trimmed before lookup. The optional arguments return
        ' that employee's name and company.
        ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(Source, "555", 1, Ann, objError)
        ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(Source, "E77", 1, Bob, objError)
        ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(Source, " 555 ", 1, Again, objError, Name, CompanyId)
        Assert.Equal("", objError.Message)
        Assert.True(Ann > 0 AndAlso Bob > Ann)
        Assert.Equal(Ann, Again)
        Assert.Equal("555", Name)
        Assert.Equal(1, CompanyId)
        ' The device code "E77" is stored split into a letter part "E" and a numeric part 77.
        Assert.Equal("E 77", String.Join(" ", TestDatabase.Query(FileName, "select StringCode, NumericCode from Employees where EmployeeId=" & Bob).Rows(0).ItemArray))

        ' A device code that an active employee holds as employee code makes no second employee.
        EmployeeManagement.AddEmployee(New Employee With {.EmployeeName = "Cy", .EmployeeCode = "888", .DeviceCode = "9", .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}, objError)
        ' -1 shows the id is overwritten. 0 comes back and the employee count stays at three: Ann,
        ' Bob and Cy.
        Dim Taken As Integer = -1
        ServiceManagement.getEmployeeIdbyDeviceCodeForWeb(Source, "888", 1, Taken, objError)
        Assert.Equal(0, Taken)
        Assert.Equal(3L, TestDatabase.Query(FileName, "select count(*) from Employees").Rows(0)(0))

        ' Ann gets password 1234, device group 2, two fingerprint templates as BioId 0 and 1, and
        ' a face template, all with BioVersion 10. The card value given is stored as empty.
        ServiceManagement.SaveEmployeeBioForWeb(Source, Ann, "Ann", "1234", "[0000000000]", 2, New ArrayList From {"T0", "T1"}, "F", "10", objError)
        ' Empty or zero name, password, card and group leave Ann's stored values as they were. The
        ' trailing 1 makes T1b the fingerprint with BioId 1, replacing T1 while T0 stays, and F2
        ' replaces the face template.
        ServiceManagement.SaveEmployeeBioForWeb(Source, Ann, "", "0", "0", 0, New ArrayList From {"T1b"}, "F2", "10", objError, 1)
        ' Group 0 leaves Bob's group empty. An empty template list and empty face add no bio rows
        ' for him.
        ServiceManagement.SaveEmployeeBioForWeb(Source, Bob, "Bob", "", "12345", 0, New ArrayList, "", "10", objError)
        Assert.Equal("", objError.Message)
        Dim objRows As DataTable = TestDatabase.Query(FileName, "select EmployeeName, EmployeeDevicePassword, EmployeeRFIDNumber, EmployeeDeviceGroup from Employees where EmployeeId in (" & Ann & "," & Bob & ") order by EmployeeId")
        Assert.Equal({"Ann 1234  2", "Bob  12345 "}, objRows.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Dim objBio As DataTable = TestDatabase.Query(FileName, "select EmployeeId, BioType, BioVersion, BioId, Bio from EmployeesBio order by BioType, BioId")
        Assert.Equal({Ann & " Face 10 0 F2", Ann & " Fingerprint 10 0 T0", Ann & " Fingerprint 10 1 T1b"}, objBio.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
    End Sub
End Class
