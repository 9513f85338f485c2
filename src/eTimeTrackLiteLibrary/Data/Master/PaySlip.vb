Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class PaySlip
        ''' <summary>
        ''' Every member except EmployeeId, PaySlipRecordId and IsFreezed is a string, including the
        ''' amounts and day counts. Totals must be converted to numbers before any arithmetic.
        ''' </summary>
        Public Property AbsentDays As String
        Public Property Basic As String
        Public Property Conveyance As String
        Public Property DA As String
        Public Property Employee As String
        Public Property EmployeeId As Integer
        Public Property ESIC As String
        Public Property ESICEmployerContribution As String
        Public Property HRA As String
        ''' <summary>
        ''' IsFreezed is False on a new pay slip.
        ''' </summary>
        Public Property IsFreezed As Boolean
        ''' <summary>
        ''' This class holds LOPPerDay, whereas SalaryStructure holds LOPPerHour; the two names
        ''' differ, and nothing here converts one to the other.
        ''' </summary>
        Public Property LOPPerDay As String
        Public Property LWOPDays As String
        Public Property OTHours As String
        Public Property OTPerHour As String
        Public Property PaySlipDate As String
        Public Property PaySlipRecordId As Integer
        Public Property PF As String
        Public Property PFEmployerContribution As String
        Public Property PT As String
        Public Property TDS As String
        Public Property TotalLOP As String
        Public Property TotalOT As String
    End Class
End Namespace
