' Stand-in for the Windows OLE DB providers (Jet/ACE for Access, sqloledb for SQL Server), which
' cannot be had here: the System.Data.OleDb members the library calls, handing the work to SQLite
' through Mono.Data.Sqlite. Jet's SQL dialect is translated by JetSql before it runs.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    ''' <summary>
    ''' A connection to a SQLite file: Jet/ACE name it by Data Source, sqloledb by database. Any other
    ''' provider fails on Open as a provider that is not installed does.
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable
        Public Property ConnectionString As String
        Friend SqliteConnection As SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Private Function Setting(ByVal Name As String) As String
            For Each Part As String In (ConnectionString & "").Split(";"c)
                Dim Pair() As String = Part.Split(New Char() {"="c}, 2)
                If Pair.Length = 2 AndAlso String.Equals(Pair(0).Trim(), Name, StringComparison.OrdinalIgnoreCase) Then Return Pair(1).Trim()
            Next
            Return ""
        End Function

        Public ReadOnly Property Provider As String
            Get
                Return Setting("Provider")
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                If SqliteConnection IsNot Nothing AndAlso SqliteConnection.State = ConnectionState.Open Then Return ConnectionState.Open
                Return ConnectionState.Closed
            End Get
        End Property

        Public Sub Open()
            If String.IsNullOrEmpty(ConnectionString) Then Throw New InvalidOperationException("The ConnectionString property has not been initialized.")
            Dim FileName As String
            Select Case Provider.ToLowerInvariant()
                Case "microsoft.ace.oledb.12.0", "microsoft.jet.oledb.4.0"
                    FileName = Setting("Data Source")
                Case "sqloledb"
                    FileName = Setting("database")
                Case Else
                    Throw New OleDbException("The '" & Provider & "' provider is not registered on the local machine.")
            End Select
            If Not Path.IsPathRooted(FileName) Then FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName)
            If Not File.Exists(FileName) Then Throw New OleDbException("Could not find file '" & FileName & "'.")
            SqliteConnection = New SqliteConnection("Data Source=" & FileName & ";Version=3")
            SqliteConnection.Open()
            Using objCommand As New SqliteCommand("PRAGMA busy_timeout=10000", SqliteConnection)
                objCommand.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If SqliteConnection IsNot Nothing Then
                SqliteConnection.Dispose()
                SqliteConnection = Nothing
            End If
        End Sub

        ''' <summary>Closes, and clears the connection string as the real providers do, so a disposed
        ''' connection cannot be opened again.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            ConnectionString = ""
        End Sub
    End Class

    ''' <summary>An error the provider reports, with a message in Jet's words where code reads it.</summary>
    Public Class OleDbException
        Inherits Common.DbException

        Public Sub New(ByVal Message As String, Optional ByVal Inner As Exception = Nothing)
            MyBase.New(Message, Inner)
        End Sub
    End Class
End Namespace
