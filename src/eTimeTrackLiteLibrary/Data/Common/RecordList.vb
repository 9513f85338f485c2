Namespace Global.eTimeTrackLiteLibrary.Data.Common
    ''' <summary>
    ''' Pairs an integer Id with two string values, Name and Valuename.
    ''' </summary>
    Public Class RecordList
        Public Property Id As Integer
        Public Property Name As String
        Public Property Valuename As String
    End Class
End Namespace
