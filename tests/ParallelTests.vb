Imports System.Data.Odbc
Imports System.IO
Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Utilities
Imports DM = eTimeTrackLiteLibrary.Manage.DeviceManagement

Public Class ParallelTests
    Private Const MySql As String = "DRIVER={MySQL ODBC 5.1 Driver};SERVER=127.0.0.1;Port=3306;DATABASE=parallel;UID=attendance;PASSWORD=attendance;"
    Private Shared ReadOnly Source As String = Path.Combine(TestDatabase.Folder, "DatabaseSettings.txt")
    Private Shared ReadOnly SqlServerFile As String = Path.Combine(TestDatabase.Folder, "parallel.db")

    Private Shared Function Settings(ByVal DatabaseType As String) As ParallelDatabaseDetails
        Return New ParallelDatabaseDetails With {.IsParallelDatabaseDowload = True, .DatabaseType = DatabaseType, .ServerName = "127.0.0.1", .Port = "3306",
            .DatabaseName = If(DatabaseType = "My Sql", "parallel", SqlServerFile), .DatabaseUserName = "attendance",
            .DatabasePassword = Encryption64.Encrypt("attendance", "ENCRYPTION_KEY_PLACEHOLDER"), .TableName = "Punches",
            .EmployeeCode = "EmpCode", .LogDate = "PunchDate", .LogDateFormat = "dd.MM.yyyy", .LogTime = "PunchTime", .LogTimeFormat = "HH:mm",
            .Direction = "Dir", .InValue = "I", .OutValue = "O", .WorkCode = "Wc", .IsReservedField1 = True, .ReservedField1 = "Site", .ReservedField1Value = "'HQ'"}
    End Function

    Private Shared Function ParallelRows(ByVal DatabaseType As String) As String()
        Const Sql As String = "select EmpCode, PunchDate, PunchTime, Dir, Wc, Site from Punches order by EmpCode, PunchDate, PunchTime"
        Dim objTable As New DataTable
        If DatabaseType = "My Sql" Then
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
            If File.Exists(SqlServerFile) Then File.Delete(SqlServerFile)
            Using objConnection As New SqliteConnection("Data Source=" & SqlServerFile & ";Version=3")
                objConnection.Open()
                Using objCommand As New SqliteCommand("create table Punches (EmpCode INT, PunchDate TEXT, PunchTime TEXT, Dir TEXT, Wc INT, Site TEXT)", objConnection)
                    objCommand.ExecuteNonQuery()
                End Using
            End Using
        End If
    End Sub

    Private Shared Sub PushTwice(ByVal DatabaseType As String)
        TestDatabase.Fresh()
        CreateParallelTable(DatabaseType)
        Dim E As New ErrorObj With {.Message = ""}
        Dim Gate As Integer = DeviceTests.NewDevice("MG", "inout")
        DM.UpdateParallelDatabaseDetails(Settings(DatabaseType), E)
        Assert.Equal("", E.Message)
        Dim objParallel As New ParallelDatabaseDetails, Dirty As Boolean
        ServiceManagement.GetParallelDatabaseDetailsForWeb(objParallel, E, Source)
        Dim Lines = Function(Text As String) Text.Replace(",", vbTab).Replace(";", vbLf)
        For Repeat As Integer = 1 To 2
            DM.AddDeviceLogsForWebMonthwise(Gate, Lines("101,2024-03-05 09:00:00,0,1,7;102,2024-03-05 09:05:00,0;101,2024-03-05 17:30:00,1;"), Dirty, E, objParallel)
            Assert.Equal("", E.Message & "")
            ServiceManagement.AddDeviceLogsForWebMonthwise(Gate, Lines("101,2024-03-06 08:55:00,0;102,2024-03-06 18:00:00,1;102,2024-03-05 09:05:00,0;"), Dirty, E, objParallel, Source)
            Assert.Equal("", E.Message & "")
        Next
        Assert.Equal({"101|05.03.2024|09:00|I|7|HQ", "101|05.03.2024|17:30|O|0|HQ", "101|06.03.2024|08:55|I|0|HQ",
                      "102|05.03.2024|09:05|I|0|HQ", "102|06.03.2024|18:00|O|0|HQ"}, ParallelRows(DatabaseType))
    End Sub

    <Fact>
    Public Sub PunchesAreCopiedOnceToSqlServer()
        PushTwice("MS SQL Server")
    End Sub

    <Fact>
    Public Sub PunchesAreCopiedOnceToMySql()
        PushTwice("My Sql")
    End Sub
End Class
