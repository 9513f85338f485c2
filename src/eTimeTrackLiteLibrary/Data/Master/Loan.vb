Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class Loan
        Public Property Employee As String
        Public Property EmployeeId As Integer
        ''' <summary>
        ''' InterestRate, LoanAmount and TotalAmount are strings, so any arithmetic on them needs a
        ''' numeric conversion first; no numeric check happens here.
        ''' </summary>
        Public Property InterestRate As String
        ''' <summary>
        ''' IsSalaryAdvance is False on a new instance.
        ''' </summary>
        Public Property IsSalaryAdvance As Boolean
        Public Property LoanAmount As String
        Public Property LoanDate As String
        Public Property LoanId As Integer
        Public Property LoanType As String
        Public Property Remarks As String
        Public Property TotalAmount As String
    End Class
End Namespace
