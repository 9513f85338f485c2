Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Same layout as DeductableDetails, for earnings instead of deductions; Amount is a String.
    ''' </summary>
    Public Class EarningDetails
        Public Property Amount As String
        Public Property EarningType As String
        Public Property IsTaxable As Boolean
        Public Property PaySlipEarningId As Integer
        Public Property PaySlipRecordId As Integer
        Public Property Remarks As String
        ''' <summary>
        ''' Ids link the earning to a salary structure and a pay slip, and are 0 when unset.
        ''' </summary>
        Public Property SalaryStructureEarningId As Integer
        Public Property SalaryStructureId As Integer
    End Class
End Namespace
