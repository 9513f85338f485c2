Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class MultiGroup
        Public Property Description As String
        ''' <summary>
        ''' EmplyeeIdList (spelled as it stands) starts empty on each instance and, being an
        ''' ArrayList, accepts any object.
        ''' </summary>
        Public Property EmplyeeIdList As ArrayList = New ArrayList
        Public Property MultiGroupId As Integer
        Public Property MultiGroupName As String
    End Class
End Namespace
