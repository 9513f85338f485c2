Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ManualEntry
        Public Property DeviceId As Integer
        Public Property Direction As String
        Public Property EmployeeId As Integer
        ''' <summary>
        ''' Each instance gets its own empty, untyped ArrayList, so callers can add employees
        ''' without creating one.
        ''' </summary>
        Public Property EmployeeList As ArrayList = New ArrayList
        Public Property EmployeeName As String
        Public Property EntryBy As String
        Public Property EntryStatus As String
        ''' <summary>
        ''' ManualEntryDate is a Date that starts as Date.MinValue, while UserId, WorkCode and
        ''' Direction are free strings with no checking here.
        ''' </summary>
        Public Property ManualEntryDate As Date
        Public Property ManualEntryId As Integer
        Public Property UserId As String
        Public Property WorkCode As String
    End Class
End Namespace
