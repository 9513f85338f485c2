Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class MultiCardCombination
        Public Property ControllerId As Integer
        Public Property DoorId As Integer
        ''' <summary>
        ''' There are five fixed group slots, Group1 to Group5, each an Integer that starts at 0.
        ''' TotalGroupCount and PersonCount are set separately, so nothing here keeps them in step
        ''' with how many slots are filled.
        ''' </summary>
        Public Property Group1 As Integer
        Public Property Group2 As Integer
        Public Property Group3 As Integer
        Public Property Group4 As Integer
        Public Property Group5 As Integer
        Public Property MultiCardCombinationId As Integer
        Public Property MultiCardCombinationName As String
        Public Property PersonCount As Integer
        Public Property TotalGroupCount As Integer
    End Class
End Namespace
