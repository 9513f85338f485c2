Imports System.Data.OleDb

Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

Public Class SalaryStructureManagement
    Inherits DatabaseConnection

#Region "Salary Structure Operation"


    'Purpose We can use this function for Insert Salary information into SalaryStructures table
    'Param   Reference to a SalaryStructure information
    'Return  void 
    Public Shared Sub AddSalaryStructure(ByRef objSalaryStructure As SalaryStructure, ByRef objError As ErrorObj)
        'Validate Salary Strucutre.
        objError.Message = ValidateSalaryStructure(objSalaryStructure)

        'If Error then Return
        If objError.Message <> "" Then Return

        ' Reader used only to fetch the key of the row just inserted.
        Dim Dr As OleDbDataReader
        Try
            DatabaseConnection.setupDB()

            ' Text values have each single quote doubled so they stay inside their SQL literals.
            ' Amounts pass through Val and then Str, so "1500.50" is written as " 1500.5", with a
            ' leading sign space and a period separator whatever the culture. Booleans pass
            ' through CInt, which writes -1 for True and 0 for False. The LOPPerHour property goes
            ' into the LOP column, and the value list must stay in the same order as the column
            ' list.
            Dim objCommand As New OleDbCommand("Insert into SalaryStructures(EmployeeId, EffectiveDate, Basic, HRA, DA, Conveyance , TDSApplicable, TDS , ESICApplicable,ESIC,ESICEmployerContribution,PFApplicable, PF,  PFEmployerContribution , PTApplicable, PT, OTApplicable, OTPerHour  , LOPApplicable , LOP,IsLOPFixed,IsPFFloating,IsESICFloating,IsPTFloating) values(" & objSalaryStructure.EmployeeId & ",'" & Replace(objSalaryStructure.EffectiveDate, "'", "''") & "'," & Str(Val(objSalaryStructure.Basic)) & "," & Str(Val(objSalaryStructure.HRA)) & "," & Str(Val(objSalaryStructure.DA)) & "," & Str(Val(objSalaryStructure.Conveyance)) & "," & CInt(objSalaryStructure.TDSApplicable) & "," & Str(Val(objSalaryStructure.TDS)) & "," & CInt(objSalaryStructure.ESICApplicable) & "," & Str(Val(objSalaryStructure.ESIC)) & ",'" & Replace(objSalaryStructure.ESICEmployerContribution, "'", "''") & "'," & CInt(objSalaryStructure.PFApplicable) & "," & Str(Val(objSalaryStructure.PF)) & ",'" & Replace(objSalaryStructure.PFEmployerContribution, "'", "''") & "'," & CInt(objSalaryStructure.PTApplicable) & "," & Str(Val(objSalaryStructure.PT)) & "," & CInt(objSalaryStructure.OTApplicable) & "," & Str(Val(objSalaryStructure.OTPerHour)) & "," & CInt(objSalaryStructure.LOPApplicable) & "," & Str(Val(objSalaryStructure.LOPPerHour)) & "," & CInt(objSalaryStructure.IsLOPFixed) & "," & CInt(objSalaryStructure.IsPFFloating) & "," & CInt(objSalaryStructure.IsESICFloating) & "," & CInt(objSalaryStructure.IsPTFloating) & ")")
            DatabaseConnection.MyExecuteNonQuery(objCommand)

            ' The key reported back is whatever SalaryStructureId is highest in the table when
            ' this query runs, taken to be the row inserted just above.
            objCommand = New OleDbCommand("Select max(SalaryStructureId) From SalaryStructures")

            Dr = DatabaseConnection.MyExecuteReader(objCommand)

            ' If no row comes back, SalaryStructureId keeps the value the caller passed in.
            If Dr.Read Then
                objSalaryStructure.SalaryStructureId = CInt(Dr(0))
            End If

        Catch Ex As Exception
            ' Only exceptions from the insert or the key lookup arrive here; validation failures
            ' have already returned, before setupDB was called.
            objError.Message = Ex.Message
        Finally
            ' Runs on both success and failure once the Try block has been entered, so each
            ' setupDB call here is matched by one UnloadDB(False).
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose We can use this function for Update Salary information given to a employee

    'Param   Reference to a SalaryStructure information
    'Return  void 
    Public Shared Sub UpdateSalaryStructure(ByRef objSalaryStructure As SalaryStructure, ByRef objError As ErrorObj)
        'Validate Salary Strucutre.
        objError.Message = ValidateSalaryStructure(objSalaryStructure)

        'If Error then Return
        If objError.Message <> "" Then Return

        ' Validation has already replaced blank optional amounts with 0 and zeroed the amounts
        ' whose Applicable flag is off, so those zeros are what get written.
        Try
            DatabaseConnection.setupDB()

            ' Every column is rewritten, EmployeeId included, for the row whose SalaryStructureId
            ' matches; the method does not check how many rows were affected, so an unknown id
            ' produces no error. The escaping and the Str(Val()) and CInt conversions are the same
            ' as in AddSalaryStructure.
            Dim objCommand As New OleDbCommand("Update SalaryStructures Set EmployeeId=" & objSalaryStructure.EmployeeId & ",EffectiveDate='" & Replace(objSalaryStructure.EffectiveDate, "'", "''") & "', Basic=" & Str(Val(objSalaryStructure.Basic)) & ", HRA=" & Str(Val(objSalaryStructure.HRA)) & ", DA=" & Str(Val(objSalaryStructure.DA)) & ", Conveyance=" & Str(Val(objSalaryStructure.Conveyance)) & ",TDSApplicable=" & CInt(objSalaryStructure.TDSApplicable) & ", TDS=" & Str(Val(objSalaryStructure.TDS)) & ",ESICApplicable=" & CInt(objSalaryStructure.ESICApplicable) & ", PF=" & Str(Val(objSalaryStructure.PF)) & ", PFApplicable=" & CInt(objSalaryStructure.PFApplicable) & ", ESIC=" & Str(Val(objSalaryStructure.ESIC)) & ",PTApplicable=" & CInt(objSalaryStructure.PTApplicable) & ",PT=" & Str(Val(objSalaryStructure.PT)) & ", OTApplicable=" & CInt(objSalaryStructure.OTApplicable) & ", OTPerHour= " & Str(Val(objSalaryStructure.OTPerHour)) & " ,ESICEmployerContribution='" & Replace(objSalaryStructure.ESICEmployerContribution, "'", "''") & "', PFEmployerContribution='" & Replace(objSalaryStructure.PFEmployerContribution, "'", "''") & "',LOPApplicable =" & CInt(objSalaryStructure.LOPApplicable) & " , LOP = " & Str(Val(objSalaryStructure.LOPPerHour)) & ", IsLOPFixed = " & CInt(objSalaryStructure.IsLOPFixed) & " , IsPTFloating = " & CInt(objSalaryStructure.IsPTFloating) & " , IsPFFloating = " & CInt(objSalaryStructure.IsPFFloating) & " , IsESICFloating = " & CInt(objSalaryStructure.IsESICFloating) & " where SalaryStructureId=  " & objSalaryStructure.SalaryStructureId)
            DatabaseConnection.MyExecuteNonQuery(objCommand)

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose We can use this function for Delete Salary information given to a employee
    'Param    Reference to a SalaryStructureId
    'Return  void 
    Public Shared Sub DeleteSalaryStructure(ByRef SalaryStructureId As Integer, ByRef objError As ErrorObj)
        ' No validation step here; the id is used as given.
        Try
            DatabaseConnection.setupDB()

            ' The parent row is removed first, then its earnings and its deductions, as three
            ' separate statements keyed on the same id. If a later statement throws, the earlier
            ' deletions stay in place and the message goes to objError.
            Dim objCommand As New OleDbCommand("delete  From SalaryStructures where SalaryStructureId= " & SalaryStructureId & "")
            DatabaseConnection.MyExecuteNonQuery(objCommand)

            ' Child rows are matched only by SalaryStructureId, so every earning attached to the
            ' structure is removed.
            objCommand = New OleDbCommand("delete  From  SalaryStructureEarnings where SalaryStructureId= " & SalaryStructureId & "")
            DatabaseConnection.MyExecuteNonQuery(objCommand)

            objCommand = New OleDbCommand("delete  From SalaryStructureDeductions where SalaryStructureId= " & SalaryStructureId & "")
            DatabaseConnection.MyExecuteNonQuery(objCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get salary information Details
    '    This function used for reading of salary structure information according to a SalaryStructureID its 
    '    Reading is done from the database.
    'Param: Reference to a Salary Information.
    'Return  void 
    Public Shared Sub GetSalaryStructureDetailsById(ByRef ObjSalaryStructure As SalaryStructure, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader
            Dim objCommand As New OleDbCommand

            ' Looks up a single structure by the id already set on the caller's object; the other
            ' fields are filled in from the row that is found.
            objCommand.CommandText = "select * from SalaryStructures where SalaryStructureId= " & ObjSalaryStructure.SalaryStructureId

            objDataReader = DatabaseConnection.MyExecuteReader(objCommand)

            ' When no row matches, the object is left as it was and objError is not set, so
            ' callers cannot tell "not found" from an unchanged record.
            If objDataReader.Read Then
                ObjSalaryStructure.EmployeeId = CInt(objDataReader("EmployeeId"))
                ' The date is normalised to a yyyy-MM-dd string, the same text form this class
                ' later binds as the EffectiveDate parameter in duplicate checks.
                ObjSalaryStructure.EffectiveDate = CDate(objDataReader("EffectiveDate")).ToString("yyyy-MM-dd")
                ' Amounts are read as Double and turned back into strings with CStr, which follows
                ' the current culture, so trailing zeros disappear (1500.00 becomes "1500").
                ObjSalaryStructure.Basic = CStr(CDbl(objDataReader("Basic")))
                ObjSalaryStructure.HRA = CStr(CDbl(objDataReader("HRA")))
                ObjSalaryStructure.DA = CStr(CDbl(objDataReader("DA")))
                ObjSalaryStructure.Conveyance = CStr(CDbl(objDataReader("Conveyance")))
                ObjSalaryStructure.IsLOPFixed = CBool(objDataReader("IsLOPFixed"))
                ObjSalaryStructure.IsESICFloating = CBool(objDataReader("IsESICFloating"))
                ObjSalaryStructure.IsPFFloating = CBool(objDataReader("IsPFFloating"))
                ObjSalaryStructure.IsPTFloating = CBool(objDataReader("IsPTFloating"))
                ObjSalaryStructure.ESICApplicable = CBool(objDataReader("ESICApplicable"))
                ' Each optional amount is read only when its Applicable flag is set. Otherwise the
                ' object keeps whatever that field already held, so a reused object can carry
                ' earlier values into fields whose flag is off.
                If ObjSalaryStructure.ESICApplicable Then
                    ObjSalaryStructure.ESIC = CStr(CDbl(objDataReader("ESIC")))
                    ObjSalaryStructure.ESICEmployerContribution = CStr(CDbl(objDataReader("ESICEmployerContribution")))
                End If
                ObjSalaryStructure.OTApplicable = CBool(objDataReader("OTApplicable"))
                If ObjSalaryStructure.OTApplicable Then
                    ObjSalaryStructure.OTPerHour = CStr(CDbl(objDataReader("OTPerHour")))
                End If
                ObjSalaryStructure.LOPApplicable = CBool(objDataReader("LOPApplicable"))
                If ObjSalaryStructure.LOPApplicable Then
                    ' The LOP column fills the LOPPerHour property, the reverse of the mapping
                    ' used when writing.
                    ObjSalaryStructure.LOPPerHour = CStr(CDbl(objDataReader("LOP")))
                End If
                ObjSalaryStructure.TDSApplicable = CBool(objDataReader("TDSApplicable"))
                If ObjSalaryStructure.TDSApplicable Then
                    ObjSalaryStructure.TDS = CStr(CDbl(objDataReader("TDS")))
                End If
                ObjSalaryStructure.PFApplicable = CBool(objDataReader("PFApplicable"))
                If ObjSalaryStructure.PFApplicable Then
                    ObjSalaryStructure.PF = CStr(CDbl(objDataReader("PF")))
                    ObjSalaryStructure.PFEmployerContribution = CStr(CDbl(objDataReader("PFEmployerContribution")))
                End If
                ObjSalaryStructure.PTApplicable = CBool(objDataReader("PTApplicable"))
                If ObjSalaryStructure.PTApplicable Then
                    ObjSalaryStructure.PT = CStr(CDbl(objDataReader("PT")))
                End If
            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get employee's all salary structure Details
    '        In this function we read  salary structure details of employees
    '     This function use for to get salary information of employee On specific Effective Date
    'Param    Reference to a Dataview 
    'Return  void 
    Public Shared Sub GetSalaryStructureListwithFilterExpression(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByVal ObjCompanyIdList As String, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()

            Dim SelectCommand As New OleDbCommand
            ' The vw_SalaryStructure query text is wrapped as a derived table aliased a.
            ' ObjCompanyIdList and FilterExpression are pasted in verbatim, so callers must pass a
            ' comma-separated id list and a valid SQL condition. An empty company list produces
            ' "In()", which fails and is reported through objError. Only rows with RecordStatus=1
            ' are returned, ordered by StringCode and then NumericCode.
            SelectCommand.CommandText = "select * from  ( " & DatabaseConnection.vw_SalaryStructure & " )  a where  CompanyId In(" & ObjCompanyIdList & ") and " & FilterExpression & " and RecordStatus=1 order by StringCode,NumericCode"

            Dim ObjDataset As New DataSet
            DatabaseConnection.MyFill(SelectCommand, ObjDataset)

            ' The caller gets the default view of the first table filled; if anything above
            ' throws, ObjDataview keeps whatever the caller passed.
            ObjDataview = ObjDataset.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get employee's salary structure Details by EmployeeId
    '        In this function we read  salary structure details of employees
    'Param    Reference to a Dataview
    'Return  void 
    Public Shared Sub GetSalaryStructureListByEmployeeId(ByRef ObjDataview As DataView, ByVal EmployeeId As Integer, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()

            Dim SelectCommand As New OleDbCommand
            ' Returns every structure stored for the employee, with no status filter and no ORDER
            ' BY, so row order is whatever the database yields.
            SelectCommand.CommandText = "select * from  SalaryStructures where EmployeeId=" & EmployeeId
            Dim ObjDataset As New DataSet
            DatabaseConnection.MyFill(SelectCommand, ObjDataset)

            ObjDataview = ObjDataset.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get All BankName for Auto Complete
    '  This function used for read Distinct BankName For Auto Complete Extender
    '  This function give auto complete option
    'Param   pass reference of BankName
    'Return  nothing
    Public Shared Sub GetBankNameFromSalaryStructure(ByVal BankName As ArrayList, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Dr As OleDbDataReader
            ' The <> '' condition drops empty names, and rows whose BankName is Null are left out
            ' as well, because comparing Null never evaluates to true.
            Dim objCommand As New OleDbCommand("Select distinct BankName from SalaryStructures where BankName <> '' order by BankName ")
            Dr = DatabaseConnection.MyExecuteReader(objCommand)
            While Dr.Read
                ' Names are appended to the caller's list without clearing it first, so repeated
                ' calls on one list accumulate duplicates.
                BankName.Add(CStr(Dr("BankName")))
            End While
        Catch ex As Exception
            ' Uses the full exception text, including the stack trace, where most other methods
            ' here keep only Message.
            objError.Message = ex.ToString
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first failing message, checked in a fixed order: Basic, HRA, DA, Conveyance,
    ''' TDS, PT, PF, ESIC, OT, LOP, LTA, then a duplicate-date query; an empty string means the
    ''' structure passed. It also changes the object it is given, and those changes are what
    ''' AddSalaryStructure and UpdateSalaryStructure then write.
    ''' </summary>
    Public Shared Function ValidateSalaryStructure(ByVal objSalaryStructure As SalaryStructure) As String
        'Validate Basic
        If objSalaryStructure.Basic = "" Then
            ' Basic is the only amount that must always be present; the other fixed components may
            ' be blank.
            Return "Please enter employee basic salary."
        End If
        If Not CommonFunctions.ValidateNumeric(objSalaryStructure.Basic) Then
            Return "Basic salary should be Numeric only."
        End If
        'Validate HRA
        If Not CommonFunctions.ValidateNumeric(objSalaryStructure.HRA) And objSalaryStructure.HRA <> "" Then
            Return "HRA should be Numeric only."
        End If
        ' The numeric check just above skips a blank value because of its <> "" term; only then is
        ' the blank replaced with 0, so the later Str(Val()) writes zero.
        If objSalaryStructure.HRA = "" Then
            objSalaryStructure.HRA = 0
        End If
        'Validate DA
        If Not CommonFunctions.ValidateNumeric(objSalaryStructure.DA) And objSalaryStructure.DA <> "" Then
            Return "DA should be Numeric only."
        End If
        If objSalaryStructure.DA = "" Then
            objSalaryStructure.DA = 0
        End If
        'Validate Conveyance
        If Not CommonFunctions.ValidateNumeric(objSalaryStructure.Conveyance) And objSalaryStructure.Conveyance <> "" Then
            Return "Conveyance should be Numeric only."
        End If
        If objSalaryStructure.Conveyance = "" Then
            objSalaryStructure.Conveyance = 0
        End If
        'Validate TDS
        If objSalaryStructure.TDSApplicable Then
            ' With TDSApplicable set, TDS must be present and numeric.
            If objSalaryStructure.TDS = "" Then
                Return "Please enter TDS."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.TDS) Then
                Return "TDS should be Numeric only."
            End If
        Else
            ' When TDS is not applicable its amount is forced to 0, so a value left in the field
            ' is never saved. The same rule applies to PT, PF, ESIC, OT and LOP below.
            objSalaryStructure.TDS = 0
        End If
        'Validate PT
        If objSalaryStructure.PTApplicable Then
            If objSalaryStructure.PT = "" Then
                Return "Please enter PT."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.PT) Then
                Return "PT should be Numeric only."
            End If
        Else
            objSalaryStructure.PT = 0
        End If
        'Validate PF
        If objSalaryStructure.PFApplicable Then
            If objSalaryStructure.PF = "" Then
                Return "Please enter PF."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.PF) Then
                Return "PF should be Numeric only."
            End If
            ' The employer contribution is only checked with ValidateNumeric; there is no separate
            ' "Please enter" message for it.
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.PFEmployerContribution) Then
                Return "PF Employer Contribution should be Numeric only."
            End If
        Else
            ' Both the employee and employer PF amounts are zeroed together whenever PF does not
            ' apply.
            objSalaryStructure.PF = 0
            objSalaryStructure.PFEmployerContribution = 0
        End If
        'Validate ESIC
        If objSalaryStructure.ESICApplicable Then
            If objSalaryStructure.ESIC = "" Then
                Return "Please enter ESIC."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.ESIC) Then
                Return "ESIC should be Numeric only."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.ESICEmployerContribution) Then
                Return "ESIC employer Contibution should be Numeric only."
            End If
        Else
            objSalaryStructure.ESIC = 0
            ' As with PF, the employer ESIC contribution is cleared along with ESIC when ESIC does
            ' not apply.
            objSalaryStructure.ESICEmployerContribution = 0
        End If
        'Validate OTPerHour
        If objSalaryStructure.OTApplicable Then
            If objSalaryStructure.OTPerHour = "" Then
                Return "Please enter OT Per Hour."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.OTPerHour) Then
                Return "OTPerHour should be Numeric only."
            End If
        Else
            objSalaryStructure.OTPerHour = 0
        End If
        'Validate LOPPerHour
        If objSalaryStructure.LOPApplicable Then
            If objSalaryStructure.LOPPerHour = "" Then
                Return "Please enter LOP Per Hour."
            End If
            If Not CommonFunctions.ValidateNumeric(objSalaryStructure.LOPPerHour) Then
                Return "LOP should be Numeric only."
            End If
        Else
            ' LOPPerHour is the property that the insert and update statements write into the LOP
            ' column.
            objSalaryStructure.LOPPerHour = 0
        End If
        'Validate LTA
        If Not CommonFunctions.ValidateNumeric(objSalaryStructure.LTA) And objSalaryStructure.LTA <> "" Then
            Return "LTA should be Numeric only."
        End If
        ' LTA follows the same blank-to-0 rule as HRA, DA and Conveyance.
        If objSalaryStructure.LTA = "" Then
            objSalaryStructure.LTA = 0
        End If
        Dim Dr As OleDbDataReader
        Try
            DatabaseConnection.setupDB()
            ' Looks for another structure for the same employee on the same EffectiveDate, leaving
            ' out the row being validated by its own id. For example, updating structure 12 of
            ' employee 5 to a date that structure 9 already holds finds structure 9 and rejects
            ' the change. When adding, the object's current SalaryStructureId is the one excluded.
            Dim objCommand As New OleDbCommand("Select SalaryStructureId From SalaryStructures Where EmployeeId=  " & objSalaryStructure.EmployeeId & " and EffectiveDate= ? and SalaryStructureId <> " & objSalaryStructure.SalaryStructureId)
            ' OleDb binds ? placeholders by position, so the parameter name is only a label; this
            ' one value fills the single ? in the text.
            objCommand.Parameters.AddWithValue("@EffectiveDate", objSalaryStructure.EffectiveDate)
            Dr = DatabaseConnection.MyExecuteReader(objCommand)
            If Dr.Read Then
                ' Any matching row blocks the save; the message says "Month", but the comparison
                ' is on the exact EffectiveDate value.
                Return "Salary Structure Already Exists for specified Month."
            End If
        Catch Ex As Exception
            ' A database error counts as a validation failure, so the caller's insert or update
            ' does not run.
            Return Ex.Message
        Finally
            ' Finally still runs after the Return statements inside Try, so UnloadDB is called on
            ' the duplicate, error and success paths alike.
            DatabaseConnection.UnloadDB(False)
        End Try
        ' Reached only when every check has passed and no duplicate row was found.
        Return ""
    End Function

#End Region

#Region "Salary Structure Details Operation"

    '---------------------------SalaryStructureDeductions-------------------------------------------------

    'Purpose We can use this function for Insert Salary Deductionable details in SalaryStructureDeductions table
    'Param   Reference to a DeductableDetails information
    'Return  void 
    Public Shared Sub AddSalaryDeductable(ByRef objDeductableDetails As DeductableDetails, ByRef objError As ErrorObj)
        'Validating Salary Structure of Employee At perticular Date.
        objError.Message = ValidateSalaryDeductionDetails(objDeductableDetails)

        'If Error then Return
        If objError.Message <> "" Then Return

        ' Reader used only to fetch the key of the deduction just inserted.
        Dim Dr As OleDbDataReader
        Try
            DatabaseConnection.setupDB()

            ' Builds the row the same way as a structure insert: quotes doubled in DeductionType
            ' and Remarks, Amount through Str(Val()), and IsTaxable through CInt as -1 or 0.
            ' SalaryStructureId links the deduction to its parent structure.
            Dim objCommand As New OleDbCommand("Insert into SalaryStructureDeductions( SalaryStructureId, DeductionType, Amount, Remarks ,IsTaxable) values(" & objDeductableDetails.SalaryStructureId & ",'" & Replace(objDeductableDetails.DeductionType, "'", "''") & "'," & Str(Val(objDeductableDetails.Amount)) & ",'" & Replace(objDeductableDetails.Remarks, "'", "''") & "'," & CInt(objDeductableDetails.IsTaxable) & ")")

            DatabaseConnection.MyExecuteNonQuery(objCommand)

            ' As with structures, the reported key is the highest SalaryStructureDeductionId
            ' present once the insert has run.
            objCommand = New OleDbCommand("Select max(SalaryStructureDeductionId) From SalaryStructureDeductions")

            Dr = DatabaseConnection.MyExecuteReader(objCommand)

            If Dr.Read Then
                ' Sets the key on the caller's object so that later update or delete calls can
                ' target this row.
                objDeductableDetails.SalaryStructureDeductionId = CInt(Dr(0))
            End If

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    'Purpose We can use this function for Update EmployeeDeductableDetails information of Employee

    'Param   Reference to a DeductableDetails information
    'Return  void 
    Public Shared Sub UpdateSalaryDeductable(ByRef objDeductableDetails As DeductableDetails, ByRef objError As ErrorObj)
        'Validating Salary Structure of Employee At perticular Date.
        objError.Message = ValidateSalaryDeductionDetails(objDeductableDetails)

        'If Error then Return
        If objError.Message <> "" Then Return

        Try
            DatabaseConnection.setupDB()

            ' SalaryStructureId is rewritten too, so an update can move a deduction to a different
            ' structure; the row is chosen by SalaryStructureDeductionId.
            Dim objCommand As New OleDbCommand("Update SalaryStructureDeductions Set SalaryStructureId=" & objDeductableDetails.SalaryStructureId & ",DeductionType='" & Replace(objDeductableDetails.DeductionType, "'", "''") & "', Amount=" & Str(Val(objDeductableDetails.Amount)) & ",Remarks='" & Replace(objDeductableDetails.Remarks, "'", "''") & "' ,IsTaxable=" & CInt(objDeductableDetails.IsTaxable) & " where SalaryStructureDeductionId=  " & objDeductableDetails.SalaryStructureDeductionId)
            DatabaseConnection.MyExecuteNonQuery(objCommand)

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose We can use this function for Delete Employee DeductableDetails information of Employee

    'Param    Reference to a SalaryStructureDeductionId
    'Return  void 
    Public Shared Sub DeleteSalaryDeductable(ByRef SalaryStructureDeductionId As Integer, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            ' Removes a single deduction row by its own key and leaves the parent structure
            ' untouched.
            Dim objCommand As New OleDbCommand("delete  From SalaryStructureDeductions where SalaryStructureDeductionId= " & SalaryStructureDeductionId & "")
            DatabaseConnection.MyExecuteNonQuery(objCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get salary informthis function used for read information about Employee Deductable of employee
    '        In this function we read  DeductableDetails details of employees
    'Param    Reference to a Dataview pass by user. For read deductable details
    'Return  void 
    Public Shared Sub GetSalaryDeductableListBySalaryStructureId(ByRef ObjDataview As DataView, ByVal SalaryStructureId As Integer, ByRef objError As ErrorObj)

        Try
            DatabaseConnection.setupDB()

            Dim SelectCommand As New OleDbCommand
            ' All deductions of one structure, in no stated order, returned to the caller as a
            ' DataView.
            SelectCommand.CommandText = "select * from  SalaryStructureDeductions where SalaryStructureId=" & SalaryStructureId
            Dim ObjDataset As New DataSet
            DatabaseConnection.MyFill(SelectCommand, ObjDataset)

            ObjDataview = ObjDataset.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get employee's Deduction Details
    ' In this function we read  Deduction details of employees
    'Param    Reference to a DeductableDetails information
    'Return  void 
    Public Shared Sub GetSalaryDeductableDetailsById(ByRef objDeductableDetails As DeductableDetails, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader
            Dim objCommand As New OleDbCommand

            objCommand.CommandText = "select * from SalaryStructureDeductions where SalaryStructureDeductionId= " & objDeductableDetails.SalaryStructureDeductionId

            objDataReader = DatabaseConnection.MyExecuteReader(objCommand)

            ' When no row matches, the object is left unchanged and no error is reported.
            If objDataReader.Read Then
                objDeductableDetails.SalaryStructureId = CInt(objDataReader("SalaryStructureId"))
                objDeductableDetails.DeductionType = CStr((objDataReader("DeductionType")))
                ' Amount goes through Double, so its string form follows the CStr rules described
                ' for structure amounts.
                objDeductableDetails.Amount = CStr(CDbl(objDataReader("Amount")))
                ' CStr on a Null column raises an exception, so a Null Remarks ends the read and
                ' its message reaches objError.
                objDeductableDetails.Remarks = CStr((objDataReader("Remarks")))
                ' IsTaxable is converted straight to a string here, whereas the earnings reader
                ' passes it through CBool first, so the two readers can produce different text for
                ' the same stored value.
                objDeductableDetails.IsTaxable = CStr((objDataReader("IsTaxable")))

            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    '---------------------------SalaryStructureEarnings-------------------------------------------------

    'Purpose We can use this function for Insert Salary Earning details in SalaryStructureEarnings table

    'Param   Reference to a EarningDetails information
    'Return  void 
    Public Shared Sub AddSalaryEarning(ByRef objEarningsDetails As EarningDetails, ByRef objError As ErrorObj)
        'Validating Salary Structure of Employee At perticular Date.
        objError.Message = ValidateSalaryEarningDetails(objEarningsDetails)

        'If Error then Return
        If objError.Message <> "" Then Return

        ' Reader used only to fetch the key of the earning just inserted.
        Dim Dr As OleDbDataReader
        Try
            DatabaseConnection.setupDB()

            ' Same construction as the deduction insert, with EarningType in place of
            ' DeductionType.
            Dim objCommand As New OleDbCommand("Insert into SalaryStructureEarnings( SalaryStructureId, EarningType, Amount,Remarks,IsTaxable ) values(" & objEarningsDetails.SalaryStructureId & ",'" & Replace(objEarningsDetails.EarningType, "'", "''") & "'," & Str(Val(objEarningsDetails.Amount)) & ",'" & Replace(objEarningsDetails.Remarks, "'", "''") & "'," & CInt(objEarningsDetails.IsTaxable) & ")")

            DatabaseConnection.MyExecuteNonQuery(objCommand)

            ' The new SalaryStructureEarningId is taken as the table's highest value once the
            ' insert has completed.
            objCommand = New OleDbCommand("Select max(SalaryStructureEarningId) From SalaryStructureEarnings")

            Dr = DatabaseConnection.MyExecuteReader(objCommand)

            If Dr.Read Then
                objEarningsDetails.SalaryStructureEarningId = CInt(Dr(0))
            End If

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    'Purpose We can use this function for Update employee Salary Earning details information of employee

    'Param   Reference to a EarningDetails information
    'Return  void 
    Public Shared Sub UpdateSalaryEarnings(ByRef objEarningsDetails As EarningDetails, ByRef objError As ErrorObj)
        'Validate Employee Salary Earning Detials.
        objError.Message = ValidateSalaryEarningDetails(objEarningsDetails)

        'If Error then Return
        If objError.Message <> "" Then Return

        Try
            DatabaseConnection.setupDB()

            ' Rewrites the parent link, type, amount, remarks and taxable flag of the earning
            ' selected by SalaryStructureEarningId.
            Dim objCommand As New OleDbCommand("Update SalaryStructureEarnings Set SalaryStructureId=" & objEarningsDetails.SalaryStructureId & ",EarningType='" & Replace(objEarningsDetails.EarningType, "'", "''") & "', Amount=" & Str(Val(objEarningsDetails.Amount)) & ",Remarks='" & Replace(objEarningsDetails.Remarks, "'", "''") & "',IsTaxable=" & CInt(objEarningsDetails.IsTaxable) & " where SalaryStructureEarningId=  " & objEarningsDetails.SalaryStructureEarningId)
            DatabaseConnection.MyExecuteNonQuery(objCommand)

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try


    End Sub

    'Purpose We can use this function for Delete employee Salary Earning details information
    'Param    Reference to a SalaryStructureEarningId
    'Return  void 
    Public Shared Sub DeleteSalaryEarning(ByRef SalaryStructureEarningId As Integer, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            ' Deletes one earning by its own key; other earnings of the same structure are
            ' untouched.
            Dim objCommand As New OleDbCommand("delete  From SalaryStructureEarnings where SalaryStructureEarningId= " & SalaryStructureEarningId & "")
            DatabaseConnection.MyExecuteNonQuery(objCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get employee's Earning Details
    ' In this function we read  Earning details of employees
    'Param    Reference to a Dataview for read info about Earning Details
    'Return  void 
    Public Shared Sub GetSalaryEarningListBySalaryStructureId(ByRef ObjDataview As DataView, ByVal SalaryStructureId As Integer, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim SelectCommand As New OleDbCommand
            ' All earnings of one structure, with no ORDER BY.
            SelectCommand.CommandText = "select * from  SalaryStructureEarnings where SalaryStructureId=" & SalaryStructureId
            Dim ObjDataset As New DataSet
            DatabaseConnection.MyFill(SelectCommand, ObjDataset)
            ObjDataview = ObjDataset.Tables(0).DefaultView

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get employee's Earning Details
    ' In this function we read  Earning details of employees
    'Param    Reference to a EarningDetails information
    'Return  void 
    Public Shared Sub GetSalaryEarningDetailsById(ByRef objEarningDetails As EarningDetails, ByRef objError As ErrorObj)

        Try
            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader
            Dim objCommand As New OleDbCommand

            objCommand.CommandText = "select * from SalaryStructureEarnings where SalaryStructureEarningId= " & objEarningDetails.SalaryStructureEarningId

            objDataReader = DatabaseConnection.MyExecuteReader(objCommand)

            ' Unlike the deduction reader, this one also copies the row's key back onto the
            ' object.
            If objDataReader.Read Then
                objEarningDetails.SalaryStructureId = CInt(objDataReader("SalaryStructureId"))
                objEarningDetails.SalaryStructureEarningId = CInt(objDataReader("SalaryStructureEarningId"))
                objEarningDetails.EarningType = CStr(objDataReader("EarningType"))
                objEarningDetails.Amount = CStr(CDbl(objDataReader("Amount")))
                ' As with deductions, a Null Remarks makes CStr throw, and the message goes to
                ' objError.
                objEarningDetails.Remarks = CStr(objDataReader("Remarks"))
                ' CBool first, then CStr, gives "True" or "False" text whatever numeric form the
                ' column stores.
                objEarningDetails.IsTaxable = CStr(CBool(objDataReader("IsTaxable")))
            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get All Deduction Types for Auto Complete
    '  This function used for read Distinct deduction type For Auto Complete Extender
    '  This function give auto complete option
    'Param   pass reference of deduction type
    'Return  nothing
    Public Shared Sub GetDeductionType(ByVal DeductionTypeList As ArrayList, ByRef objError As ErrorObj)

        Try
            DatabaseConnection.setupDB()
            Dim Dr As OleDbDataReader
            ' Distinct, non-empty deduction types in sorted order, appended to the caller's list
            ' without clearing it.
            Dim objCommand As New OleDbCommand("Select distinct DeductionType from SalaryStructureDeductions where DeductionType <> '' order by DeductionType ")
            Dr = DatabaseConnection.MyExecuteReader(objCommand)
            While Dr.Read
                DeductionTypeList.Add(CStr(Dr("DeductionType")))
            End While
        Catch Ex As Exception
            ' Full exception text, stack trace included, like the bank-name lookup.
            objError.Message = Ex.ToString
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for Get All Earning Types for Auto Complete
    '  This function used for read Distinct Earning Type For Auto Complete Extender
    '  This function give auto complete option
    'Param   pass reference of Earning Type
    'Return  nothing
    Public Shared Sub GetEarningType(ByVal EarningTypeList As ArrayList, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Dr As OleDbDataReader
            ' Distinct, non-empty earning types in sorted order, appended without clearing the
            ' list.
            Dim objCommand As New OleDbCommand("Select distinct EarningType from SalaryStructureEarnings where EarningType <> '' order by EarningType ")
            Dr = DatabaseConnection.MyExecuteReader(objCommand)
            While Dr.Read
                EarningTypeList.Add(CStr(Dr("EarningType")))
            End While
        Catch Ex As Exception
            ' Full exception text, stack trace included.
            objError.Message = Ex.ToString
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    'Purpose Function for checking Validation of Information is true or not
    '    For Salary Earning Information.
    'Param: Reference to Employee earning Information.
    'Return  error message, empty if valid
    Private Shared Function ValidateSalaryEarningDetails(ByRef objEarningDetails As EarningDetails) As String
        'Validate Earning Type
        If objEarningDetails.EarningType = "" Then
            ' Checks run in order: type present, amount present, amount numeric. The first failure
            ' is returned, and no database lookup is made.
            Return "Please enter Earning Type."
        End If

        'Validate Amunt
        If objEarningDetails.Amount = "" Then
            Return "Please enter Earning Amount."
        End If
        If Not CommonFunctions.ValidateNumeric(objEarningDetails.Amount) Then
            Return "Earning Amount should be Numeric only."
        End If

        ' An empty string tells AddSalaryEarning and UpdateSalaryEarnings that they may write.
        Return ""
    End Function

    'Purpose Function for checking Validation of Information is true or not
    '    For Employee Salary Deductable information.
    'Param: Reference to Employee Deductable Information.
    'Return  error message, empty if valid
    Private Shared Function ValidateSalaryDeductionDetails(ByRef objDeductableDetails As DeductableDetails) As String
        'Validate DeductionType
        If objDeductableDetails.DeductionType = "" Then
            ' Same three checks, in the same order, as the earnings validator.
            Return "Please enter Deductable Type."
        End If

        'Validate DeductionAmount
        If objDeductableDetails.Amount = "" Then
            Return "Please enter Deductable Amount."
        End If
        If Not CommonFunctions.ValidateNumeric(objDeductableDetails.Amount) Then
            Return "Deductable Amount should be Numeric only."
        End If

        ' An empty string lets the deduction insert or update proceed.
        Return ""
    End Function

#End Region

#Region "Export"
    ''' <summary>
    ''' Returns a fixed set of columns for export, built from the same view and the same verbatim
    ''' company list and filter as GetSalaryStructureListwithFilterExpression. This query has no
    ''' RecordStatus=1 condition, so it can return rows that the list method hides.
    ''' </summary>
    Public Shared Sub GetSalaryStructureListForExport(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByVal ObjCompanyIdList As String, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()

            Dim SelectCommand As New OleDbCommand
            SelectCommand.CommandText = "select EmployeeCode ,EffectiveDate, Basic, HRA, DA, Conveyance ,TDS,PF,PFEmployerContribution,ESIC,ESICEmployerContribution,PT,OTPerHour,LOP from  ( " & DatabaseConnection.vw_SalaryStructure & " )  a where  CompanyId In(" & ObjCompanyIdList & ") and " & FilterExpression & " order by StringCode,NumericCode"
            Dim ObjDataset As New DataSet
            DatabaseConnection.MyFill(SelectCommand, ObjDataset)

            ObjDataview = ObjDataset.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try


    End Sub
#End Region

#Region "Import"
    ''' <summary>
    ''' Imports one structure row keyed by employee code and EffectiveDate, and returns an empty
    ''' string on success or a message. A new date goes through AddSalaryStructure; an existing date
    ''' is patched column by column.
    ''' </summary>
    Public Shared Function ImportEmployeeSalarySturuture(ByRef objSalaryStructure As SalaryStructure) As String
        Try
            DatabaseConnection.setupDB()
            Dim objError As New ErrorObj
            ' Both ids are reset to 0, which serves as the "not found" marker for the two lookups
            ' below; this also keeps values left over from an earlier row from steering the
            ' update.
            objSalaryStructure.EmployeeId = 0
            objSalaryStructure.SalaryStructureId = 0

            ' The code is trimmed and its quotes doubled before matching; if several employees
            ' share a code, the first row returned wins.
            Dim objCommand As New OleDbCommand("Select EmployeeId From Employees Where  EmployeeCode=  '" & Replace(Trim(objSalaryStructure.Employee), "'", "''") & "'")
            Dim Dr As OleDbDataReader = DatabaseConnection.MyExecuteReader(objCommand)
            If Dr.Read Then
                objSalaryStructure.EmployeeId = CInt(Dr("EmployeeId"))
            End If
            ' Each reader is closed before the next command is issued.
            Dr.Close()
            If objSalaryStructure.EmployeeId <> 0 Then
                objError.Message = ""

                ' An existing structure counts only when the EffectiveDate matches exactly for
                ' this employee.
                objCommand = New OleDbCommand("Select SalaryStructureId From SalaryStructures Where  EmployeeId=  " & objSalaryStructure.EmployeeId & " and EffectiveDate=? ")
                objCommand.Parameters.AddWithValue("@EffectiveDate", objSalaryStructure.EffectiveDate)

                Dim Dr1 As OleDbDataReader = DatabaseConnection.MyExecuteReader(objCommand)
                If Dr1.Read Then
                    objSalaryStructure.SalaryStructureId = CInt(Dr1("SalaryStructureId"))
                End If
                Dr1.Close()
                ' The command object is reused below with text that has no placeholders, so the
                ' date parameter is removed first.
                objCommand.Parameters.Clear()

                ' No structure exists for this date, so the whole object goes through
                ' AddSalaryStructure, which includes validation and the duplicate check, and its
                ' message is returned. The column updates below apply only to structures that
                ' already exist.
                If objSalaryStructure.SalaryStructureId = 0 Then
                    AddSalaryStructure(objSalaryStructure, objError)
                    Return objError.Message
                End If

                ' Existing structures are patched directly, without ValidateSalaryStructure. A
                ' blank amount keeps the stored value, while a non-blank one goes through CDbl, so
                ' non-numeric text throws. Updates issued before that point stay applied, and the
                ' exception message is returned.
                If objSalaryStructure.Basic <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set Basic=" & Str(CDbl(objSalaryStructure.Basic)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.HRA <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set HRA=" & Str(CDbl(objSalaryStructure.HRA)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.DA <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set DA=" & Str(CDbl(objSalaryStructure.DA)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.Conveyance <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set Conveyance=" & Str(CDbl(objSalaryStructure.Conveyance)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                ' The six Applicable flags are written every time, unlike the amounts, so an
                ' imported row always overwrites the stored flags with the object's values.
                objCommand.CommandText = "Update SalaryStructures set ESICApplicable=" & CInt(objSalaryStructure.ESICApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                objCommand.CommandText = "Update SalaryStructures set LOPApplicable=" & CInt(objSalaryStructure.LOPApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                objCommand.CommandText = "Update SalaryStructures set PFApplicable=" & CInt(objSalaryStructure.PFApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                objCommand.CommandText = "Update SalaryStructures set PTApplicable=" & CInt(objSalaryStructure.PTApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                objCommand.CommandText = "Update SalaryStructures set TDSApplicable=" & CInt(objSalaryStructure.TDSApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                objCommand.CommandText = "Update SalaryStructures set OTApplicable=" & CInt(objSalaryStructure.OTApplicable) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                DatabaseConnection.MyExecuteNonQuery(objCommand)

                ' From here on, each amount is written only when the imported field is non-blank,
                ' one UPDATE per column.
                If objSalaryStructure.ESIC <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set ESIC=" & Str(CDbl(objSalaryStructure.ESIC)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.ESICEmployerContribution <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set ESICEmployerContribution=" & Str(CDbl(objSalaryStructure.ESICEmployerContribution)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                ' LOPPerHour maps to the LOP column, as elsewhere in this class.
                If objSalaryStructure.LOPPerHour <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set LOP=" & Str(CDbl(objSalaryStructure.LOPPerHour)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.OTPerHour <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set OTPerHour=" & Str(CDbl(objSalaryStructure.OTPerHour)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.PF <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set PF=" & Str(CDbl(objSalaryStructure.PF)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.PFEmployerContribution <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set PFEmployerContribution=" & Str(CDbl(objSalaryStructure.PFEmployerContribution)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.PT <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set PT=" & Str(CDbl(objSalaryStructure.PT)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If

                If objSalaryStructure.TDS <> "" Then
                    objCommand.CommandText = "Update SalaryStructures set TDS=" & Str(CDbl(objSalaryStructure.TDS)) & " where SalaryStructureId=" & objSalaryStructure.SalaryStructureId & ""
                    DatabaseConnection.MyExecuteNonQuery(objCommand)
                End If
            Else
                ' Returned when the code matches no employee; nothing is written in that case.
                Return "Employee Code Does not exists."
            End If

        Catch ex As Exception
            ' Any exception becomes the return value; the Finally block still releases the
            ' connection helper.
            Return ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
        ' Reached after every patch statement has run for an existing structure.
        Return ""
    End Function
#End Region
End Class
