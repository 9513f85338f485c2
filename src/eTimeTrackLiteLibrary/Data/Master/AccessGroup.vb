Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Ties a name and id to a controller, a time zone and two lists.
    ''' </summary>
    Public Class AccessGroup
        Public Property AccessGroupId As Integer
        Public Property AccessGroupName As String
        ''' <summary>
        ''' Both lists start as empty, untyped ArrayLists, so callers can add to them at once, but
        ''' element types are not checked.
        ''' </summary>
        Public Property AllowedDoorList As ArrayList = New ArrayList
        Public Property ControllerId As Integer
        Public Property EmplyeeIdList As ArrayList = New ArrayList
        Public Property TimeZoneId As Integer
    End Class
End Namespace
