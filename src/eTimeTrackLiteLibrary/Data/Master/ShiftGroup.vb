Imports eTimeTrackLiteLibrary.Data.Common

Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ShiftGroup
        Private objShiftList As New ShiftIdList
        Public Property ShiftGroupFName As String
        Public Property ShiftGroupId As Integer
        Public Property ShiftGroupSName As String
        ''' <summary>
        ''' The group's shifts as RecordList items (Id = ShiftId), the form they are saved from; a shift
        ''' id added as a number, as a loaded group's are, is kept as a RecordList too.
        ''' </summary>
        Public Property ShiftList As ArrayList
            Get
                Return objShiftList
            End Get
            Set(ByVal value As ArrayList)
                objShiftList = New ShiftIdList
                For Each objItem As Object In value
                    objShiftList.Add(objItem)
                Next
            End Set
        End Property

        Private Class ShiftIdList
            Inherits ArrayList
            Public Overrides Function Add(ByVal value As Object) As Integer
                If TypeOf value Is Integer Then value = New RecordList With {.Id = CInt(value)}
                Return MyBase.Add(value)
            End Function
        End Class
    End Class
End Namespace
