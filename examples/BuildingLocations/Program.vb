Imports System.IO
Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>
''' Makes the database from the shipped script when it is missing, saves the database settings, adds
''' a building and a floor inside it, and lists the locations back from the database.
''' </summary>
Module Program
    ''' <summary>
    ''' Main runs end to end in one pass: it prepares the database file, saves the settings, writes
    ''' two linked rows, then prints every location the library returns.
    ''' </summary>
    Sub Main()
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim FileName As String = Path.Combine(Folder, "eTimeTrackLite1.mdb")
        ' The script runs only when the file is absent, so later runs reuse the same database and
        ' each run adds another building and floor to it.
        If Not File.Exists(FileName) Then
            ' The script path climbs five folders from the output directory and then descends into
            ' the library's Database folder. Running from any other output depth points at a file
            ' that does not exist.
            Dim Script As String = Path.Combine(Folder, "..", "..", "..", "..", "..", "src", "eTimeTrackLiteLibrary", "Database", "eTimeTrackLite1.sql")
            Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
                objConnection.Open()
                ' The whole script file is sent as one command text, so every statement in it runs
                ' in a single ExecuteNonQuery call.
                Using objCommand As New SqliteCommand(File.ReadAllText(Script), objConnection)
                    objCommand.ExecuteNonQuery()
                End Using
            End Using
        End If
        ' One ErrorObj is shared by all the calls below. Its Message starts empty so that any
        ' failure shows up as a non-empty string.
        Dim objError As New ErrorObj With {.Message = ""}
        SettingsManagement.SaveDBSettings("MS Access", FileName, "False", "", objError)

        ' The HHmmss suffix makes names such as "Building 143005", so runs in different seconds
        ' give different names.
        Dim objBuilding As New BuildingLocation With {.BuildingLocationName = "Building " & Date.Now.ToString("HHmmss"), .BuildingLocationType = "Building", .Description = "Main building"}
        BuildingLocationManagement.AddBuildingLocation(objBuilding, objError)
        ' BuildingLocationId is read from objBuilding after the first add. The floor's parent is
        ' therefore whatever id that add left on the object.
        Dim objFloor As New BuildingLocation With {.BuildingLocationName = objBuilding.BuildingLocationName & " / Floor 1", .BuildingLocationType = "Floor", .Description = "", .ParentBuildingLocationId = objBuilding.BuildingLocationId}
        BuildingLocationManagement.AddBuildingLocation(objFloor, objError)
        ' Both adds write into the same objError, so one check after the pair reports a failure
        ' from either add.
        If objError.Message <> "" Then Console.WriteLine("Error: " & objError.Message) : Return

        Dim objView As DataView = Nothing
        BuildingLocationManagement.GetBuildingLocationDetails(objView, objError)
        For Each objRow As DataRowView In objView
            ' Each row must expose the columns BuildingLocationId, BuildingLocationName, Type and
            ' ParentId, or the indexer throws.
            Console.WriteLine("{0}: {1} ({2}), inside {3}", objRow("BuildingLocationId"), objRow("BuildingLocationName"), objRow("Type"), objRow("ParentId"))
        Next
    End Sub
End Module
