Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class DeductableDetails
        ''' <summary>
        ''' Amount is a String, so totals need a numeric conversion; Remarks and DeductionType are
        ''' free text.
        ''' </summary>
        Public Property Amount As String
        Public Property DeductionType As String
        Public Property IsTaxable As Boolean
        Public Property PaySlipDeductionId As Integer
        Public Property PaySlipRecordId As Integer
        Public Property Remarks As String
        ''' <summary>
        ''' A row links to a salary structure and a pay slip through these integer ids, which are 0
        ''' when unset.
        ''' </summary>
        Public Property SalaryStructureDeductionId As Integer
        Public Property SalaryStructureId As Integer
    End Class
End Namespace
