Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Holds a canteen item; both contribution amounts are strings, so they need a conversion
    ''' before any arithmetic.
    ''' </summary>
    Public Class CanteenItem
        Public Property CanteenItemCode As String
        Public Property CanteenItemId As Integer
        Public Property CanteenItemName As String
        Public Property CanteenItemSName As String
        Public Property EmployeeContribution As String
        Public Property EmployerContribution As String
    End Class
End Namespace
