Imports System.Data.Odbc
Imports System.IO
Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Utilities
Imports DM = eTimeTrackLiteLibrary.Manage.DeviceManagement

Public Class ParallelTests
    ''' <summary>
    ''' Connection string for the parallel MySQL database, used here to read and empty Punches and
    ''' passed straight to the library in FailedCopiesAreReportedAndOracleIsRefused. Because
    ''' CreateParallelTable only deletes rows on this path, the server must already hold a Punches
    ''' table with the columns that ParallelRows selects.
    ''' </summary>
    Private Const MySql As String = "DRIVER={MySQL ODBC 5.1 Driver};SERVER=127.0.0.1;Port=3306;DATABASE=parallel;UID=attendance;PASSWORD=attendance;"
    ''' <summary>
    ''' Settings file in the test database folder that the ServiceManagement readers take as their
    ''' source. SettingsAreSavedReadBackAndChecked deletes it to provoke the missing-file report.
    ''' </summary>
    Private Shared ReadOnly Source As String = Path.Combine(TestDatabase.Folder, "DatabaseSettings.txt")
    ''' <summary>
    ''' SQLite file that Settings names as the database for every type other than "My Sql".
    ''' CreateParallelTable rebuilds it, and ParallelRows reads it back.
    ''' </summary>
    Private Shared ReadOnly SqlServerFile As String = Path.Combine(TestDatabase.Folder, "parallel.db")

    ''' <summary>
    ''' Maps the Punches columns for the copy. Only "My Sql" gets a user name and an encrypted
    ''' password; other types get empty credentials and the SQLite file as the database name. With
    ''' these formats a punch at 2024-03-05 09:00 is stored as "05.03.2024" and "09:00". Direction 0
    ''' or 1 becomes "I" or "O". The quoted 'HQ' lands as HQ in Site.
    ''' </summary>
    Private Shared Function Settings(ByVal DatabaseType As String) As ParallelDatabaseDetails
        Return New ParallelDatabaseDetails With {.IsParallelDatabaseDowload = True, .DatabaseType = DatabaseType, .ServerName = "127.0.0.1", .Port = "3306",
            .DatabaseName = If(DatabaseType = "My Sql", "parallel", SqlServerFile), .DatabaseUserName = If(DatabaseType = "My Sql", "attendance", ""),
            .DatabasePassword = If(DatabaseType = "My Sql", Encryption64.Encrypt("attendance", "ENCRYPTION_KEY_PLACEHOLDER"), ""), .TableName = "Punches",
            .EmployeeCode = "EmpCode", .LogDate = "PunchDate", .LogDateFormat = "dd.MM.yyyy", .LogTime = "PunchTime", .LogTimeFormat = "HH:mm",
            .Direction = "Dir", .InValue = "I", .OutValue = "O", .WorkCode = "Wc", .IsReservedField1 = True, .ReservedField1 = "Site", .ReservedField1Value = "'HQ'"}
    End Function

    Private Shared Function ParallelRows(ByVal DatabaseType As String) As String()
        Const Sql As String = "select EmpCode, PunchDate, PunchTime, Dir, Wc, Site from Punches order by EmpCode, PunchDate, PunchTime"
        Dim objTable As New DataTable
        If DatabaseType = "My Sql" Then
            ' Fill opens and closes the connection itself. The Using block disposes both the
            ' adapter and the connection.
            Using objConnection As New OdbcConnection(MySql), objAdapter As New OdbcDataAdapter(Sql, objConnection)
                objAdapter.Fill(objTable)
            End Using
        Else
            objTable = TestDatabase.Query(SqlServerFile, Sql)
        End If
        Return objTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    Private Shared Sub CreateParallelTable(ByVal DatabaseType As String)
        If DatabaseType = "My Sql" Then
            Using objConnection As New OdbcConnection(MySql)
                objConnection.Open()
                Using objCommand As New OdbcCommand("delete from Punches", objConnection)
                    objCommand.ExecuteNonQuery()
                End Using
            End Using
        Else
            ' Deleting the file first lets the connection create an empty database. Otherwise the
            ' create table below would fail on any run after the first, because Punches would
            ' already exist.
            If File.Exists(SqlServerFile) Then File.Delete(SqlServerFile)
            Using objConnection As New SqliteConnection("Data Source=" & SqlServerFile & ";Version=3")
                objConnection.Open()
                Using objCommand As New SqliteCommand("create table Punches (EmpCode INT, PunchDate TEXT, PunchTime TEXT, Dir TEXT, Wc INT, Site TEXT)", objConnection)
                    objCommand.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Punches of two employees over two months, pushed through both services, twice over (the service
    ''' batch repeats one device punch): each lands once in its month's table and in the parallel
    ''' database. A code that is not all digits is not copied.
    ''' </summary>
    Private Shared Sub PushTwice(ByVal DatabaseType As String, Optional ByVal MainOnSqlServer As Boolean = False)
        ' Fresh returns the main database file, which is used at the end to count the month
        ' tables.
        Dim FileName As String = TestDatabase.Fresh()
        CreateParallelTable(DatabaseType)
        Dim E As New ErrorObj With {.Message = ""}
        ' Both batches below are pushed for this device id.
        Dim Gate As Integer = DeviceTests.NewDevice("MG", "inout")
        DM.UpdateParallelDatabaseDetails(Settings(DatabaseType), E)
        ' When asked, records the main database as MS SQL Server under the test's file name before
        ' any punch is pushed.
        If MainOnSqlServer Then SettingsManagement.SaveSqlDBSettings("MS SQL Server", "srv", FileName, "SQL Server Authentication", "sa", "pw", E)
        Assert.Equal("", E.Message)
        Dim objParallel As New ParallelDatabaseDetails, Dirty As Boolean
        ' The service path reads the parallel details through the settings file into objParallel,
        ' and both pushes then use that object.
        ServiceManagement.GetParallelDatabaseDetailsForWeb(objParallel, E, Source)
        ' Turns compact text into the tab-separated fields and line-feed-separated records that
        ' the pushes take. For example "101,2024-03-05 09:00:00,0,1,7;" becomes 101, the time and
        ' 0, 1, 7 separated by tabs, ending in a line feed.
        Dim Lines = Function(Text As String) Text.Replace(",", vbTab).Replace(";", vbLf)
        ' The second round repeats both batches exactly, so it must add nothing to the month
        ' tables or to the parallel table.
        For Repeat As Integer = 1 To 2
            ' Four device punches fall in March and one in April. Code A7 is not all digits.
            DM.AddDeviceLogsForWebMonthwise(Gate, Lines("101,2024-03-05 09:00:00,0,1,7;102,2024-03-05 09:05:00,0;101,2024-03-05 17:30:00,1;A7,2024-03-05 10:00:00,0;102,2024-04-01 08:00:00,0;"), Dirty, E, objParallel)
            Assert.Equal("", E.Message & "")
            ' The service batch repeats 102 at 2024-03-05 09:05 from the device batch, so within a
            ' single round that punch is stored once.
            ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Lines("101,2024-03-06 08:55:00,0;102,2024-03-06 18:00:00,1;102,2024-03-05 09:05:00,0;A7,2024-03-06 10:00:00,1;101,2024-04-02 09:00:00,1;"), Dirty, E, objParallel, Source)
            Assert.Equal("", E.Message & "")
        Next
        ' March holds 4 device punches plus 3 new service punches (the repeated 102 is dropped),
        ' giving 7. April holds 102 on the 1st and 101 on the 2nd, giving 2. The two A7 punches
        ' are part of the March count.
        Assert.Equal({"7|2"}, DeviceTests.Rows(FileName, "select (select count(*) from DeviceLogs_3_2024), (select count(*) from DeviceLogs_4_2024)"))
        ' The seven parallel rows are the nine stored punches minus the two A7 ones. A missing
        ' work code is copied as 0.
        Assert.Equal({"101|02.04.2024|09:00|O|0|HQ", "101|05.03.2024|09:00|I|7|HQ", "101|05.03.2024|17:30|O|0|HQ", "101|06.03.2024|08:55|I|0|HQ",
                      "102|01.04.2024|08:00|I|0|HQ", "102|05.03.2024|09:05|I|0|HQ", "102|06.03.2024|18:00|O|0|HQ"}, ParallelRows(DatabaseType))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedReadBackAndChecked()
        Dim FileName As String = TestDatabase.Fresh()
        Dim E As New ErrorObj With {.Message = ""}
        ' The first save of the connection alone makes the row; the columns it leaves out read back empty.
        DM.UpdateIsParrelDatabaseDownloadEnabled(New ParallelDatabaseDetails With {.IsParallelDatabaseDowload = True, .DatabaseType = "Oracle", .ServerName = "db1"}, E)
        Dim objFirst As New ParallelDatabaseDetails
        DM.GetParallelDatabaseDetails(objFirst, E)
        Assert.Equal({"", "Oracle", "db1", "", "True"}, {E.Message, objFirst.DatabaseType, objFirst.ServerName, objFirst.LogTimeFormat, CStr(objFirst.IsParallelDatabaseDowload)})

        ' A full save overwrites that row, and so does a second; switching the copy off keeps the columns.
        Dim objSettings As ParallelDatabaseDetails = Settings("My Sql")
        DM.UpdateParallelDatabaseDetails(objSettings, E)
        ' A second full save with a changed server; the count below shows that it overwrote the
        ' single row.
        objSettings.ServerName = "localhost"
        DM.UpdateParallelDatabaseDetails(objSettings, E)
        objSettings.IsParallelDatabaseDowload = False
        DM.UpdateIsParrelDatabaseDownloadEnabled(objSettings, E)
        Assert.Equal(1L, TestDatabase.Query(FileName, "select count(*) from ParallelDatabaseDetails").Rows(0)(0))
        ' Three readers (device path, web path and service path through the settings file) must
        ' return identical values.
        Dim objDevice As New ParallelDatabaseDetails, objWeb As New ParallelDatabaseDetails, objService As New ParallelDatabaseDetails
        DM.GetParallelDatabaseDetails(objDevice, E)
        DM.GetParallelDatabaseDetailsForWeb(objWeb, E)
        ServiceManagement.GetParallelDatabaseDetailsForWeb(objService, E, Source)
        Assert.Equal("", E.Message)
        For Each objRead As ParallelDatabaseDetails In {objDevice, objWeb, objService}
            ' The password decrypts back to the saved one. The last two fields are ReservedField2,
            ' never set, and the copy flag switched off above.
            Assert.Equal("My Sql|localhost|3306|parallel|attendance|attendance|Punches|EmpCode|dd.MM.yyyy|HH:mm|Dir|I|O|Wc|True|Site|'HQ'|False|False",
                String.Join("|", objRead.DatabaseType, objRead.ServerName, objRead.Port, objRead.DatabaseName, objRead.DatabaseUserName,
                    Encryption64.Decrypt(objRead.DatabasePassword, "ENCRYPTION_KEY_PLACEHOLDER"), objRead.TableName, objRead.EmployeeCode, objRead.LogDateFormat,
                    objRead.LogTimeFormat, objRead.Direction, objRead.InValue, objRead.OutValue, objRead.WorkCode, objRead.IsReservedField1, objRead.ReservedField1,
                    objRead.ReservedField1Value, objRead.IsReservedField2, objRead.IsParallelDatabaseDowload))
        Next

        ' With the copy on, a mistake is refused with its message and the stored row stays as it was.
        objSettings.IsParallelDatabaseDowload = True
        objSettings.TableName = ""
        DM.UpdateParallelDatabaseDetails(objSettings, E)
        Assert.Equal({"Please Enter Table Name.", "Punches"}, {E.Message, CStr(TestDatabase.Query(FileName, "select TableName from ParallelDatabaseDetails").Rows(0)(0))})
        ' Builds fresh settings for one database type, applies a single change, and returns the
        ' validation message without saving anything.
        Dim Check = Function(DatabaseType As String, Change As Action(Of ParallelDatabaseDetails)) As String
                        Dim objChanged As ParallelDatabaseDetails = Settings(DatabaseType)
                        Change(objChanged)
                        Return DM.ValidateParallelDatabaseDetails(objChanged)
                    End Function
        ' A DatabaseType of a single space counts as not selected. An empty database name is
        ' refused for My Sql but not for Oracle. An empty details object passes with no message.
        Assert.Equal({"Please Select Database Type.", "Please Enter Server Name.", "Please Enter Database Name.", "", "Please Enter ReservedField1 Name.", ""},
            {Check("My Sql", Sub(p) p.DatabaseType = " "), Check("My Sql", Sub(p) p.ServerName = ""), Check("My Sql", Sub(p) p.DatabaseName = ""),
             Check("Oracle", Sub(p) p.DatabaseName = ""), Check("My Sql", Sub(p) p.ReservedField1 = ""), DM.ValidateParallelDatabaseDetails(New ParallelDatabaseDetails)})

        ' Without a settings file the failure is reported, not thrown from Finally.
        File.Delete(Source)
        ' Failure is reported through E.Message, starting with the standard missing-file text.
        DM.GetParallelDatabaseDetailsForWeb(objWeb, E)
        Assert.StartsWith("Could not find file", E.Message)
    End Sub

    <Fact>
    Public Sub PunchesPushedUnderSqlServerSettingsAreCopiedOnceToSqlServer()
        ' The main database is recorded as MS SQL Server, and the copies go to the SQLite file
        ' named in Settings.
        PushTwice("MS SQL Server", True)
    End Sub

    <Fact>
    Public Sub PunchesAreCopiedOnceToMySql()
        ' Needs a reachable MySQL server holding the Punches table.
        PushTwice("My Sql")
    End Sub

    <Fact>
    Public Sub FailedCopiesAreReportedAndOracleIsRefused()
        Dim FileName As String = TestDatabase.Fresh()
        CreateParallelTable("My Sql")
        Dim E As New ErrorObj With {.Message = ""}
        ' Called directly, a copy inserts only when its check finds no row, and reports what fails.
        Const Insert As String = "Insert Into Punches(EmpCode,Dir) Values(5,'I') ", Check As String = "Select 1 from Punches where EmpCode=5"
        ' The second call's check finds the row written by the first call, so only one row exists
        ' afterwards. Columns left out of the insert read back empty.
        DM.AddDeviceLogsToParallelMySqlDatabase(Insert, Check, MySql, E)
        DM.AddDeviceLogsToParallelMySqlDatabase(Insert, Check, MySql, E)
        Assert.Equal({"", "5|||I||"}, {E.Message}.Concat(ParallelRows("My Sql")).ToArray())
        ' With a wrong password, the login failure comes back in E.Message rather than as an
        ' exception.
        DM.AddDeviceLogsToParallelMySqlDatabase(Insert, Check, MySql.Replace("PASSWORD=attendance", "PASSWORD=wrong"), E)
        Assert.Contains("Access denied", E.Message)
        ' With this connection string pointing at the main test file, the reported error is that
        ' the file has no Punches table.
        DM.AddDeviceLogsToParallelDatabase(Insert, Check, "Provider=sqloledb;Server=x;database=" & FileName & ";Integrated Security = true", E)
        Assert.Contains("no such table: Punches", E.Message)
        ' A provider that cannot load is reported with its message, not thrown.
        DM.AddDeviceLogsToParallelDatabase(Insert, Check, "Provider=OraOLEDB.Oracle;User ID= a;password= b;Data Source= (DESCRIPTION=)", E)
        Assert.Equal("The 'OraOLEDB.Oracle' provider is not registered on the local machine.", E.Message)

        ' Pushed with Oracle settings, the punch is stored and the copy that cannot run is reported.
        Dim Gate As Integer = DeviceTests.NewDevice("MG", "inout")
        Dim objOracle As ParallelDatabaseDetails = Settings("Oracle")
        DM.UpdateParallelDatabaseDetails(objOracle, E)
        Dim Dirty As Boolean, Data As String = "101" & vbTab & "2024-03-05 09:00:00" & vbTab & "0" & vbLf
        Const NoOracle As String = "The 'OraOLEDB.Oracle' provider is not registered on the local machine."
        ' The punch is still stored in the March table and Dirty is set, while E carries the
        ' failed-copy message.
        ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Data, Dirty, E, objOracle, Source)
        Assert.Equal({NoOracle, "True", "101"}, {E.Message & "", CStr(Dirty), CStr(TestDatabase.Query(FileName, "select UserId from DeviceLogs_3_2024").Rows(0)(0))})
        DM.AddDeviceLogsForWebMonthwise(Gate, "102" & vbTab & "2024-03-05 09:00:00" & vbTab & "0" & vbLf, Dirty, E, objOracle)
        Assert.Equal({NoOracle, "True"}, {E.Message & "", CStr(Dirty)})
        ' The A7 punch is stored too (3 March rows: 101, 102 and A7). Its copy is refused as not
        ' numeric before any connection is tried.
        DM.AddDeviceLogsForWebMonthwise(Gate, "A7" & vbTab & "2024-03-05 09:00:00" & vbTab & "0" & vbLf, Dirty, E, objOracle)
        Assert.Equal({"Value is not numeric.", "3"}, {E.Message & "", CStr(TestDatabase.Query(FileName, "select count(*) from DeviceLogs_3_2024").Rows(0)(0))})
    End Sub
End Class
