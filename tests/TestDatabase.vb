Imports System.IO
Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Manage

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Makes a fresh database from the shipped script, as an installer would, and points the settings
''' file at it through the library's own SettingsManagement.
''' </summary>
Public Module TestDatabase
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function ScriptPath() As String
        Dim Directory As New DirectoryInfo(Folder)
        While Not File.Exists(Path.Combine(Directory.FullName, "src", "eTimeTrackLiteLibrary", "Database", "eTimeTrackLite1.sql"))
            Directory = Directory.Parent
        End While
        Return Path.Combine(Directory.FullName, "src", "eTimeTrackLiteLibrary", "Database", "eTimeTrackLite1.sql")
    End Function

    ''' <summary>Creates the SQLite file from the script, replacing one that is there.</summary>
    Public Sub CreateDatabase(ByVal FileName As String)
        If File.Exists(FileName) Then File.Delete(FileName)
        Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
            objConnection.Open()
            Using objCommand As New SqliteCommand(File.ReadAllText(ScriptPath()), objConnection)
                objCommand.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A new Access-type database for one test, with the settings file pointing at it.</summary>
    Public Function Fresh() As String
        Dim FileName As String = Path.Combine(Folder, "test.mdb")
        CreateDatabase(FileName)
        Dim objError As New ErrorObj With {.Message = ""}
        SettingsManagement.SaveDBSettings("MS Access", FileName, "False", "", objError)
        Assert.Equal("", objError.Message)
        Return FileName
    End Function

    ''' <summary>Runs the calls under German settings (comma decimals, dots in dates), then puts the
    ''' culture back.</summary>
    Public Sub UnderGermanCulture(ByVal Calls As Action)
        Dim Culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Calls()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    ''' <summary>Runs one query on the file directly, to see a row the library wrote.</summary>
    Public Function Query(ByVal FileName As String, ByVal Sql As String) As DataTable
        Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
            objConnection.Open()
            Using objAdapter As New SqliteDataAdapter(Sql, objConnection)
                Dim objTable As New DataTable
                objAdapter.Fill(objTable)
                Return objTable
            End Using
        End Using
    End Function
End Module
