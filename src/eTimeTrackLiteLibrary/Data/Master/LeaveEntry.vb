Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class LeaveEntry
        Public Property ApprovedBy As String
        Public Property EmployeeId As Integer
        ''' <summary>
        ''' Each instance gets its own empty, untyped ArrayList, ready for Add with no null check.
        ''' </summary>
        Public Property EmployeeList As ArrayList = New ArrayList
        ''' <summary>
        ''' FromDate and ToDate are Dates that start as Date.MinValue. Nothing here requires
        ''' FromDate to fall on or before ToDate.
        ''' </summary>
        Public Property FromDate As Date
        ''' <summary>
        ''' IsApproved is an Integer, not a Boolean, so values other than 0 and 1 can be stored.
        ''' </summary>
        Public Property IsApproved As Integer
        Public Property LastModifiedBy As String
        Public Property LeaveEntryId As Integer
        Public Property LeaveStatus As String
        Public Property LeaveTypeId As Integer
        Public Property Remarks As String
        Public Property ToDate As Date
    End Class
End Namespace
