Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class LoanRepayment
        Public Property IsAutoDeduct As Boolean
        Public Property LoanId As Integer
        Public Property LoanRepaymentId As Integer
        Public Property Remarks As String
        ''' <summary>
        ''' RepaymentMonth and RepaymentYear are two separate strings rather than one Date, so their
        ''' combination is not checked as a valid date.
        ''' </summary>
        Public Property RepaymentMonth As String
        Public Property RepaymentYear As String
        ''' <summary>
        ''' TotalAmount is a string and needs conversion before any arithmetic.
        ''' </summary>
        Public Property TotalAmount As String
    End Class
End Namespace
