Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class BuildingLocationTests
    ''' <summary>
    ''' Builds an unsaved location of type Building with an empty description; a ParentId of 0 makes
    ''' it a top-level location in these tests.
    ''' </summary>
    Private Shared Function Location(ByVal Name As String, ByVal ParentId As Integer) As BuildingLocation
        Return New BuildingLocation With {.BuildingLocationName = Name, .BuildingLocationType = "Building", .Description = "", .ParentBuildingLocationId = ParentId}
    End Function

    <Fact>
    Public Sub LocationsFormATreeAndAParentWithAChildStays()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objParent As BuildingLocation = Location("Head Office", 0)
        BuildingLocationManagement.AddBuildingLocation(objParent, objError)
        ' The child can only be built after the parent is added, because AddBuildingLocation
        ' writes the new id back into objParent.BuildingLocationId, which becomes the child's
        ' parent id.
        Dim objChild As BuildingLocation = Location("Floor 1", objParent.BuildingLocationId)
        BuildingLocationManagement.AddBuildingLocation(objChild, objError)
        Assert.Equal("", objError.Message)

        Dim objList As New ArrayList
        BuildingLocationManagement.GetBuildingLocationList(objList, objError)
        ' The list is ordered by name, not by insertion: Floor 1 comes before Head Office even
        ' though Head Office was added first.
        Assert.Equal({"Floor 1", "Head Office"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())

        Dim objRead As New BuildingLocation With {.BuildingLocationId = objChild.BuildingLocationId}
        BuildingLocationManagement.GetBuildingLocationDetailsById(objRead, objError)
        Assert.Equal(objParent.BuildingLocationId, objRead.ParentBuildingLocationId)

        ' Deleting a parent that still has a child is refused through objError rather than by an
        ' exception, so the test can go on and reuse the same objects.
        BuildingLocationManagement.DeleteBuildingLocation(objParent.BuildingLocationId, objError)
        Assert.Equal("Child Building Location exists:You can't delete.", objError.Message)

        objError.Message = ""
        objChild.BuildingLocationName = "Floor 2"
        BuildingLocationManagement.UpdateBuildingLocation(objChild, objError)
        ' The order matters: the child goes first, otherwise deleting the parent would meet the
        ' child-exists message again and leave one row in the view checked below.
        BuildingLocationManagement.DeleteBuildingLocation(objChild.BuildingLocationId, objError)
        BuildingLocationManagement.DeleteBuildingLocation(objParent.BuildingLocationId, objError)
        Assert.Equal("", objError.Message)
        Dim objView As DataView = Nothing
        BuildingLocationManagement.GetBuildingLocationDetails(objView, objError)
        Assert.Equal(0, objView.Count)
    End Sub

    <Fact>
    Public Sub ALocationThatIsItsOwnParentOrNamedTwiceIsRefused()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objLocation As BuildingLocation = Location("Plant", 0)
        BuildingLocationManagement.AddBuildingLocation(objLocation, objError)
        ' Pointing a location at itself is only checked on update, since a new location has no id
        ' to point at until it is added.
        objLocation.ParentBuildingLocationId = objLocation.BuildingLocationId
        BuildingLocationManagement.UpdateBuildingLocation(objLocation, objError)
        Assert.Equal(" Building location and Parent Building location should not be same.", objError.Message)
        ' The name check ignores case, so PLANT collides with Plant; the add overwrites the
        ' message left by the refused update.
        BuildingLocationManagement.AddBuildingLocation(Location("PLANT", 0), objError)
        Assert.Equal("Building Location already exists.", objError.Message)
    End Sub
End Class
