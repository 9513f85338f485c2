Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Holds a location with an optional parent id; ParentBuildingLocationId is 0 when unset.
    ''' </summary>
    Public Class BuildingLocation
        Public Property BuildingLocationId As Integer
        Public Property BuildingLocationName As String
        Public Property BuildingLocationType As String
        Public Property Description As String
        Public Property ParentBuildingLocationId As Integer
    End Class
End Namespace
