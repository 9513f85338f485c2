Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class Reimbursement
        Public Property Employee As String
        Public Property EmployeeId As Integer
        ''' <summary>
        ''' IsApproved is a Boolean here, unlike the Integer IsApproved on LeaveEntry.
        ''' </summary>
        Public Property IsApproved As Boolean
        ''' <summary>
        ''' ReimbursementAmount and ReimbursementDate are strings, so they are neither parsed nor
        ''' checked here.
        ''' </summary>
        Public Property ReimbursementAmount As String
        Public Property ReimbursementDate As String
        Public Property ReimbursementId As Integer
        Public Property ReimbursementReason As String
        Public Property Remarks As String
    End Class
End Namespace
