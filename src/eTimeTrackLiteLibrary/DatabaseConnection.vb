Imports System.Data.OleDb
Imports System.IO
Imports eTimeTrackLiteLibrary.Utilities

Namespace Global.eTimeTrackLiteLibrary
    ''' <summary>
    ''' The one shared connection that every Management class works through. setupDB opens it from the
    ''' settings file in the application's directory; the My* helpers attach it to a command.
    ''' </summary>
    Public Class DatabaseConnection
        Public Shared objOLEConnection As OleDbConnection
        Public Shared objOleDBCommand As New OleDbCommand
        ''' <summary>319 for Access, 789 for SQL Server, 123 for Oracle, as the latest setup found.</summary>
        Public Shared DBTypeCode As String
        Private Shared objLock As New Object
        Private Const SettingsFileName As String = "DatabaseSettings.txt"
        Private Const PasswordKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

        Private Shared Function SettingsPath() As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, SettingsFileName)
        End Function

        ''' <summary>
        ''' Reads the settings file: the provider on the first line, then its values one per line, with
        ''' passwords encrypted. Outputs the provider does not use are left as passed in.
        ''' </summary>
        Public Shared Sub GetDBSettings(ByRef Provider As String, ByRef Server As String, ByRef DataSource As String, ByRef Authentication As String, ByRef IsPasswordProtected As Boolean, ByRef User As String, ByRef Password As String, ByRef Port As String, ByRef Service As String)
            Using sr As StreamReader = File.OpenText(SettingsPath())
                Provider = sr.ReadLine()
                If Provider = "MS Access" Then
                    DataSource = sr.ReadLine()
                    IsPasswordProtected = CBool(sr.ReadLine())
                    If IsPasswordProtected Then Password = Encryption64.Decrypt(sr.ReadLine(), PasswordKey)
                ElseIf Provider = "MS SQL Server" Then
                    Server = sr.ReadLine()
                    DataSource = sr.ReadLine()
                    Authentication = sr.ReadLine()
                    User = sr.ReadLine()
                    Password = Encryption64.Decrypt(sr.ReadLine(), PasswordKey)
                ElseIf Provider = "Oracle" Then
                    Server = sr.ReadLine()
                    Port = sr.ReadLine()
                    Service = sr.ReadLine()
                    User = sr.ReadLine()
                    Password = Encryption64.Decrypt(sr.ReadLine(), PasswordKey)
                End If
            End Using
        End Sub

        Private Shared Sub WriteSettings(ByVal ParamArray Lines() As String)
            File.WriteAllLines(SettingsPath(), Lines)
        End Sub

        Public Shared Sub SaveDBSettings(ByVal Provider As String, ByVal DataSource As String, ByVal IsPasswordProtected As Boolean, ByVal Password As String)
            If IsPasswordProtected Then
                WriteSettings(Provider, DataSource, "True", Encryption64.Encrypt(Password, PasswordKey))
            Else
                WriteSettings(Provider, DataSource, "False")
            End If
        End Sub

        Public Shared Sub SaveSqlDBSettings(ByVal Provider As String, ByVal Server As String, ByVal Database As String, ByVal Authentication As String, ByVal User As String, ByVal Password As String)
            WriteSettings(Provider, Server, Database, Authentication, User, Encryption64.Encrypt(Password, PasswordKey))
        End Sub

        Public Shared Sub SaveOracleDBSettings(ByVal Provider As String, ByVal Server As String, ByVal UserName As String, ByVal Password As String, ByVal Port As String, ByVal Service As String)
            WriteSettings(Provider, Server, Port, Service, UserName, Encryption64.Encrypt(Password, PasswordKey))
        End Sub

        ''' <summary>
        ''' Builds a new, unopened connection from the settings file and sets DBTypeCode. For a
        ''' provider other than the three known, the connection string stays empty and Open fails.
        ''' </summary>
        Public Shared Sub setupDB1(ByRef objConnection As OleDbConnection)
            Dim Provider, Server, DataSource, Authentication, User, Password, Port, Service As String
            Dim IsPasswordProtected As Boolean
            Dim ConnectionString As String = ""
            SyncLock objLock
                GetDBSettings(Provider, Server, DataSource, Authentication, IsPasswordProtected, User, Password, Port, Service)
                Select Case Provider
                    Case "MS Access"
                        DBTypeCode = "319"
                        If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE").IndexOf("64") > 0 Then
                            Provider = "Microsoft.ACE.OLEDB.12.0"
                        Else
                            Provider = "Microsoft.Jet.OLEDB.4.0"
                        End If
                        If DataSource = "" Then DataSource = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eTimeTrackLite1.mdb")
                        ConnectionString = "Provider=" & Provider & ";Data Source=" & DataSource
                        If IsPasswordProtected Then ConnectionString &= ";Jet OLEDB:Database password=" & Password
                    Case "MS SQL Server"
                        DBTypeCode = "789"
                        ConnectionString = "Provider=sqloledb;Server=" & Server & ";database=" & DataSource
                        If Authentication = "Windows Authentication" Then
                            ConnectionString &= ";Integrated Security=sspi"
                        Else
                            ConnectionString &= ";uid=" & User & ";password=" & Password
                        End If
                    Case "Oracle"
                        DBTypeCode = "123"
                        ConnectionString = "Provider=OraOLEDB.Oracle;User ID=" & User & ";password=" & Password & ";Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & Server & ")(PORT=" & Port & ")))(CONNECT_DATA=(SERVICE_NAME=" & Service & ")))"
                End Select
            End SyncLock
            objConnection = New OleDbConnection(ConnectionString)
        End Sub

        ''' <summary>
        ''' Opens the shared connection when it is not open; safe to call again.
        ''' </summary>
        Public Shared Sub setupDB()
            SyncLock objLock
                If objOLEConnection Is Nothing Then setupDB1(objOLEConnection)
                If objOLEConnection.State <> ConnectionState.Open Then objOLEConnection.Open()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Ends a unit of work. Readers stay readable, so a caller further out is not broken. With
        ''' True the connection is closed and discarded, so the next setupDB reads the settings anew.
        ''' Safe when nothing is open and when called twice.
        ''' </summary>
        Public Shared Sub UnloadDB(Optional ByVal CloseConnection As Boolean = False)
            If Not CloseConnection Then Exit Sub
            SyncLock objLock
                If objOLEConnection IsNot Nothing Then
                    objOLEConnection.Close()
                    objOLEConnection.Dispose()
                    objOLEConnection = Nothing
                End If
            End SyncLock
        End Sub

        Private Shared Sub AttachConnection(ByVal cmd As OleDbCommand)
            setupDB()
            cmd.Connection = objOLEConnection
        End Sub

        Public Shared Function MyExecuteReader(ByVal cmd As OleDbCommand) As OleDbDataReader
            AttachConnection(cmd)
            Return cmd.ExecuteReader()
        End Function

        Public Shared Function MyExecuteNonQuery(ByVal cmd As OleDbCommand) As Integer
            AttachConnection(cmd)
            Return cmd.ExecuteNonQuery()
        End Function

        Public Shared Sub MyFill(ByVal cmd As OleDbCommand, ByVal ds As DataSet)
            AttachConnection(cmd)
            Using objAdapter As New OleDbDataAdapter(cmd)
                objAdapter.Fill(ds)
            End Using
        End Sub

        Public Shared Sub MyTableFill(ByVal cmd As OleDbCommand, ByVal dt As DataTable)
            AttachConnection(cmd)
            Using objAdapter As New OleDbDataAdapter(cmd)
                objAdapter.Fill(dt)
            End Using
        End Sub
    End Class
End Namespace
