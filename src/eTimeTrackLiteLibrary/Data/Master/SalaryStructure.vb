Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class SalaryStructure
        ''' <summary>
        ''' The amounts Basic, Conveyance, DA, HRA, LTA, ESIC, PF, PT and TDS are all strings and
        ''' need conversion before arithmetic.
        ''' </summary>
        Public Property Basic As String
        Public Property Conveyance As String
        Public Property DA As String
        ''' <summary>
        ''' EffectiveDate is a string, not a Date.
        ''' </summary>
        Public Property EffectiveDate As String
        Public Property Employee As String
        Public Property EmployeeId As Integer
        Public Property ESIC As String
        ''' <summary>
        ''' ESIC, LOP, OT, PF, PT and TDS each have an Applicable Boolean, and ESIC, PF and PT also
        ''' have a Floating one. All of these start False, so a new structure has each of them
        ''' switched off.
        ''' </summary>
        Public Property ESICApplicable As Boolean
        Public Property ESICEmployerContribution As String
        Public Property HRA As String
        Public Property IsESICFloating As Boolean
        Public Property IsLOPFixed As Boolean
        Public Property IsPFFloating As Boolean
        Public Property IsPTFloating As Boolean
        Public Property LOPApplicable As Boolean
        ''' <summary>
        ''' LOPPerHour here contrasts with LOPPerDay on PaySlip.
        ''' </summary>
        Public Property LOPPerHour As String
        Public Property LTA As String
        Public Property OTApplicable As Boolean
        Public Property OTPerHour As String
        Public Property PF As String
        Public Property PFApplicable As Boolean
        Public Property PFEmployerContribution As String
        Public Property PT As String
        Public Property PTApplicable As Boolean
        Public Property SalaryStructureId As Integer
        Public Property TDS As String
        Public Property TDSApplicable As Boolean
    End Class
End Namespace
