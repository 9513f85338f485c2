Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities
''' <summary>
''' Data access for payslip headers stored in PayslipRecords and for their earning and deduction
''' lines stored in PaySlipEarnings and PaySlipDeductions. Every public member is Shared. Callers
''' detect failure only by checking objError.Message after the call, because exceptions are caught
''' and copied there rather than rethrown. Every member that touches the database calls setupDB
''' first and UnloadDB in its Finally block.
''' </summary>
Public Class PayslipManagement
    Inherits DatabaseConnection

#Region "Payslip Management"

#Region "Add Payslip"
    Public Shared Sub AddPayslip(ByRef objPayslip As Data.Master.PaySlip, ByRef objError As Data.Common.ErrorObj)
        ' Validation runs before setupDB is called, so an invalid payslip returns its message
        ' without touching the database. Validation also fills blank HRA, DA and Conveyance with
        ' 0.
        objError.Message = ValidatePayslip(objPayslip)
        If objError.Message <> "" Then Exit Sub
        Try

            setupDB()
            Dim objDbCommand As OleDbCommand
            Dim objDbCommand1 As OleDbCommand
            Dim objDbDataReader As OleDbDataReader
            ' SQL is built by concatenation. Text values have each single quote doubled so they
            ' stay inside their literal. Str(Val(...)) always writes a period as the decimal
            ' separator and puts a leading space before positive numbers, so Val("12.5") becomes "
            ' 12.5". CInt(True) is -1 in VB, so IsFreezed is stored as -1 or 0. The CDbl fields
            ' are not checked by ValidatePayslip, and CDbl("") or non-numeric text throws, which
            ' is reported through objError.
            objDbCommand = New OleDbCommand("Insert into PayslipRecords(EmployeeId,IsFreezed, PaySlipDate, Basic, HRA, DA, Conveyance, TDS,  PF, ESIC, PT,OTHours,OTPerHour,TotalOT,AbsentDays,LWOPDays,LOPPerDay,TotalLOP,PFEmployerContribution,ESICEmployerContribution) values(" & objPayslip.EmployeeId & "," & CInt(objPayslip.IsFreezed) & ",'" & Replace(objPayslip.PaySlipDate, "'", "''") & "'," & Str(Val(objPayslip.Basic)) & "," & Str(Val(objPayslip.HRA)) & "," & Str(Val(objPayslip.DA)) & "," & Str(Val(objPayslip.Conveyance)) & "," & Str(CDbl(objPayslip.TDS)) & "," & Str(CDbl(objPayslip.PF)) & "," & Str(CDbl(objPayslip.ESIC)) & "," & Str(CDbl(objPayslip.PT)) & " , '" & Replace(objPayslip.OTHours, "'", "''") & "'," & Str(CDbl(objPayslip.OTPerHour)) & "," & Str(CDbl(objPayslip.TotalOT)) & "," & Str(Val(objPayslip.AbsentDays)) & "," & Str(CDbl(objPayslip.LWOPDays)) & "," & Str(CDbl(objPayslip.LOPPerDay)) & "," & Str(CDbl(objPayslip.TotalLOP)) & "," & Str(CDbl(objPayslip.PFEmployerContribution)) & "," & Str(CDbl(objPayslip.ESICEmployerContribution)) & ")")
            MyExecuteNonQuery(objDbCommand)

            ' The new key is read back as the highest PaySlipRecordId and written into the ByRef
            ' payslip. Callers can then pass that id to AddPaySlipEarning and
            ' AddPaySlipDeductable.
            objDbCommand1 = New OleDbCommand("Select max(PaySlipRecordId) From PayslipRecords")
            objDbDataReader = MyExecuteReader(objDbCommand1)
            If objDbDataReader.Read Then
                objPayslip.PaySlipRecordId = CType(objDbDataReader(0), Integer)
            End If

        Catch Ex As Exception
            ' The insert may already have run when a later step fails. In that case the message is
            ' set even though the row exists.
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Update Payslip"
    Public Shared Sub UpdatePayslip(ByRef objPayslip As Data.Master.PaySlip, ByRef objError As Data.Common.ErrorObj)
        ' Validation is the same as in AddPayslip, so an update must pass the same required-field
        ' and numeric rules as an insert.
        objError.Message = ValidatePayslip(objPayslip)
        If objError.Message <> "" Then Exit Sub
        Try

            setupDB()
            Dim objDbCommand As OleDbCommand
            ' Every column is overwritten from the object, including EmployeeId and IsFreezed, so
            ' callers must load the full record first. If no row has this PaySlipRecordId, nothing
            ' changes and no error is reported.
            objDbCommand = New OleDbCommand("Update PayslipRecords Set EmployeeId=" & objPayslip.EmployeeId & ",IsFreezed=" & CInt(objPayslip.IsFreezed) & ",PaySlipDate='" & Replace(objPayslip.PaySlipDate, "'", "''") & "', Basic=" & Str(Val(objPayslip.Basic)) & ", HRA=" & Str(Val(objPayslip.HRA)) & ", DA=" & Str(Val(objPayslip.DA)) & ", Conveyance=" & Str(Val(objPayslip.Conveyance)) & ", TDS=" & Str(CDbl(objPayslip.TDS)) & ", PF=" & Str(CDbl(objPayslip.PF)) & ", ESIC=" & Str(CDbl(objPayslip.ESIC)) & ",PT=" & Str(CDbl(objPayslip.PT)) & ", OTHours= '" & Replace(objPayslip.OTHours, "'", "''") & "', OTPerHour= " & Str(CDbl(objPayslip.OTPerHour)) & " , TotalOT= " & Str(CDbl(objPayslip.TotalOT)) & ", AbsentDays=" & Str(Val(objPayslip.AbsentDays)) & " , LWOPDays=" & Str(CDbl(objPayslip.LWOPDays)) & " , LOPPerDay=" & Str(CDbl(objPayslip.LOPPerDay)) & " , TotalLOP=" & Str(CDbl(objPayslip.TotalLOP)) & ", PFEmployerContribution=" & Str(CDbl(objPayslip.PFEmployerContribution)) & ", ESICEmployerContribution=" & Str(CDbl(objPayslip.ESICEmployerContribution)) & "  where PaySlipRecordId=  " & objPayslip.PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Delete Payslip"

    ''' <summary>
    ''' Removes a payslip header and then its earning and deduction lines. These are three separate
    ''' commands, so if one throws, the earlier deletes stay applied and the later ones are skipped.
    ''' </summary>
    Public Shared Sub DeletePayslip(ByRef PaySlipRecordId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            ' The id is appended directly as an Integer, so no quoting is needed.
            objDbCommand = New OleDbCommand("delete  From PayslipRecords where PaySlipRecordId= " & PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand)

            Dim objDbCommand1 As OleDbCommand
            objDbCommand1 = New OleDbCommand("delete  From PayslipEarnings where PaySlipRecordId= " & PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand1)

            Dim objDbCommand2 As OleDbCommand
            objDbCommand2 = New OleDbCommand("delete  From PayslipDeductions where PaySlipRecordId= " & PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand2)


        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Get Payslip Details"

    ''' <summary>
    ''' Loads one payslip through the vw_Payslip query, with PaySlipRecordId used as input. If no
    ''' row matches, the object is left unchanged and no error is set. A DBNull in any column makes
    ''' its CType throw, which leaves the object partly filled and sets the message.
    ''' </summary>
    Public Shared Sub GetPayslipDetailsById(ByRef ObjPayslip As Data.Master.PaySlip, ByRef objError As Data.Common.ErrorObj)
        Try

            setupDB()

            Dim objDbCommand As New OleDbCommand
            Dim objDbDataReader As OleDbDataReader
            ' vw_Payslip is a SELECT string wrapped as a derived table aliased "a", so its columns
            ' can be filtered by name.
            objDbCommand.CommandText = "select * from ( " & vw_Payslip & " )  a where PayslipRecordId= " & ObjPayslip.PaySlipRecordId
            objDbDataReader = MyExecuteReader(objDbCommand)
            If objDbDataReader.Read Then
                ' The display value joins code and name with a colon, for example employee code
                ' 101 and name Ravi give "101:Ravi".
                ObjPayslip.Employee = CType(objDbDataReader("EmployeeCode"), String) & ":" & CType(objDbDataReader("EmployeeName"), String)
                ObjPayslip.EmployeeId = CType(objDbDataReader("EmployeeId"), Integer)
                ' Numeric columns are read as Double and turned back into strings, because the
                ' payslip object holds amounts as text, which is what ValidatePayslip checks.
                ObjPayslip.Basic = CStr(CType(objDbDataReader("Basic"), Double))
                ObjPayslip.HRA = CStr(CType(objDbDataReader("HRA"), Double))
                ObjPayslip.DA = CStr(CType(objDbDataReader("DA"), Double))
                ObjPayslip.Conveyance = CStr(CType(objDbDataReader("Conveyance"), Double))
                ObjPayslip.PaySlipDate = CType(objDbDataReader("PaySlipDate"), Date)
                ObjPayslip.ESIC = CStr(CType(objDbDataReader("ESIC"), Double))
                ObjPayslip.TDS = CStr(CType(objDbDataReader("TDS"), Double))
                ObjPayslip.PF = CStr(CType(objDbDataReader("PF"), Double))
                ObjPayslip.PT = CStr(CType(objDbDataReader("PT"), Double))
                ObjPayslip.OTHours = CType(objDbDataReader("OTHours"), String)
                ObjPayslip.OTPerHour = CStr(CType(objDbDataReader("OTPerHour"), Double))
                ObjPayslip.TotalOT = CStr(CType(objDbDataReader("TotalOT"), Double))
                ObjPayslip.LWOPDays = CStr(CType(objDbDataReader("LWOPDays"), Double))
                ObjPayslip.AbsentDays = CStr(CType(objDbDataReader("AbsentDays"), Double))
                ObjPayslip.LOPPerDay = CStr(CType(objDbDataReader("LOPPerDay"), Double))
                ObjPayslip.TotalLOP = CStr(CType(objDbDataReader("TotalLOP"), Double))
                ObjPayslip.IsFreezed = CType(objDbDataReader("IsFreezed"), Boolean)
                ObjPayslip.PFEmployerContribution = CStr(CType(objDbDataReader("PFEmployerContribution"), Double))
                ObjPayslip.ESICEmployerContribution = CStr(CType(objDbDataReader("ESICEmployerContribution"), Double))


            End If

        Catch Ex As Exception

            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Get PayslipList with Filter Expression"

    ''' <summary>
    ''' Fills ObjDataview with payslips for the given companies. ObjCompanyIdList is a
    ''' comma-separated id list such as "1,2". FilterExpression is a complete SQL condition,
    ''' inserted verbatim after "and". An empty company list or filter produces invalid SQL, and the
    ''' error then goes to objError.
    ''' </summary>
    Public Shared Sub GetPayslipListwithFilterExpression(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByVal ObjCompanyIdList As String, ByRef objError As Data.Common.ErrorObj)

        Try
            setupDB()
            Dim objDbDataSet As DataSet
            Dim objOleDbCommand As New OleDbCommand
            ' Only rows with RecordStatus=1 are returned, sorted by StringCode and then
            ' NumericCode.
            objOleDbCommand.CommandText = "select * from  ( " & vw_Payslip & " )  a where CompanyId In(" & ObjCompanyIdList & ")and " & FilterExpression & " and RecordStatus=1  order by StringCode,NumericCode"
            objDbDataSet = New DataSet
            MyFill(objOleDbCommand, objDbDataSet)
            ' The caller receives the default view of the first table filled by MyFill.
            ObjDataview = objDbDataSet.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

#Region "ValidatePayslip"

    ''' <summary>
    ''' Returns the first failing rule as a user message, or "" when all pass. Checks run in a fixed
    ''' order: employee, basic, absent days, then the optional allowances.
    ''' </summary>
    Public Shared Function ValidatePayslip(ByVal objPayslip As Data.Master.PaySlip) As String

        ' An EmployeeId of 0 means no employee has been chosen.
        If objPayslip.EmployeeId = 0 Then Return "Please Select Employee."
        If objPayslip.Basic = "" Then Return "Please enter employee basic salary."
        ' The blank check comes first, so an empty Basic gets the "enter" message instead of the
        ' "numeric" one.
        If Not CommonFunctions.ValidateNumeric(objPayslip.Basic) Then Return "Basic salary should be Numeric only."
        If objPayslip.AbsentDays = "" Then Return "Please enter Absent Days."
        If Not CommonFunctions.ValidateNumeric(objPayslip.AbsentDays) Then Return "AbsentDays  should be Numeric only."
        ' VB's And does not short-circuit, so ValidateNumeric also runs on a blank HRA. A blank
        ' still passes, because the second operand is False.
        If Not CommonFunctions.ValidateNumeric(objPayslip.HRA) And objPayslip.HRA <> "" Then Return "HRA should be Numeric only."
        ' A blank optional allowance is set to 0 here, so the stored value is zero rather than
        ' empty text.
        If objPayslip.HRA = "" Then objPayslip.HRA = 0
        If Not CommonFunctions.ValidateNumeric(objPayslip.DA) And objPayslip.DA <> "" Then Return "DA should be Numeric only."
        If objPayslip.DA = "" Then objPayslip.DA = 0
        If Not CommonFunctions.ValidateNumeric(objPayslip.Conveyance) And objPayslip.Conveyance <> "" Then Return "Conveyance should be Numeric only."
        If objPayslip.Conveyance = "" Then objPayslip.Conveyance = 0


        Return ""

    End Function
#End Region

#End Region

#Region "Payslip Deductable Details"

#Region "Add Payslip Deductable Details"
    ''' <summary>
    ''' Inserts one deduction line for the payslip named by PaySlipRecordId, which must already hold
    ''' a real record id such as the one AddPayslip returns.
    ''' </summary>
    Public Shared Sub AddPaySlipDeductable(ByRef objDeductableDetails As Data.Master.DeductableDetails, ByRef objError As Data.Common.ErrorObj)
        objError.Message = ValidatePaySlipDeductionDetails(objDeductableDetails)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            Dim objDbCommand1 As OleDbCommand
            Dim objDbDataReader As OleDbDataReader
            ' DeductionType and Remarks have their quotes doubled. Amount has already passed
            ' ValidateNumeric and is written with Str(Val(...)). IsTaxable becomes -1 or 0 through
            ' CInt.
            objDbCommand = New OleDbCommand("Insert into PaySlipDeductions( PaySlipRecordId, DeductionType, Amount, Remarks,IsTaxable ) values(" & objDeductableDetails.PaySlipRecordId & ",'" & Replace(objDeductableDetails.DeductionType, "'", "''") & "'," & Str(Val(objDeductableDetails.Amount)) & ",'" & Replace(objDeductableDetails.Remarks, "'", "''") & "'," & CInt(objDeductableDetails.IsTaxable) & ")")
            MyExecuteNonQuery(objDbCommand)

            ' As in AddPayslip, the highest PaySlipDeductionId is taken as the new line's key and
            ' written back into the ByRef object.
            objDbCommand1 = New OleDbCommand("Select max(PaySlipDeductionId) From PaySlipDeductions")
            objDbDataReader = MyExecuteReader(objDbCommand1)
            If objDbDataReader.Read Then
                objDeductableDetails.PaySlipDeductionId = CType(objDbDataReader(0), Integer)

            End If

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Update Payslip Deductable Details"
    ''' <summary>
    ''' Rewrites every column of one deduction line, matched by PaySlipDeductionId, after the same
    ''' validation that AddPaySlipDeductable uses.
    ''' </summary>
    Public Shared Sub UpdatePaySlipDeductable(ByRef objDeductableDetails As Data.Master.DeductableDetails, ByRef objError As Data.Common.ErrorObj)
        objError.Message = ValidatePaySlipDeductionDetails(objDeductableDetails)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            ' PaySlipRecordId is also overwritten, so this can move a line to another payslip.
            objDbCommand = New OleDbCommand("Update PaySlipDeductions Set PaySlipRecordId=" & objDeductableDetails.PaySlipRecordId & ",DeductionType='" & Replace(objDeductableDetails.DeductionType, "'", "''") & "', Amount=" & Str(Val(objDeductableDetails.Amount)) & ",Remarks='" & Replace(objDeductableDetails.Remarks, "'", "''") & "' ,IsTaxable=" & CInt(objDeductableDetails.IsTaxable) & " where PaySlipDeductionId=  " & objDeductableDetails.PaySlipDeductionId & "")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Delete Payslip Deductable Details"

    ''' <summary>
    ''' Deletes a single deduction line by its own key. A missing id deletes nothing and sets no
    ''' error.
    ''' </summary>
    Public Shared Sub DeletePaySlipDeductable(ByRef PaySlipDeductionId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            objDbCommand = New OleDbCommand("delete  From PaySlipDeductions where PaySlipDeductionId= " & PaySlipDeductionId & "")
            MyExecuteNonQuery(objDbCommand)

        Catch Ex As Exception
            objError.Message = Ex.Message

        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

#Region "Delete Payslip Deductable Details  list"

    ''' <summary>
    ''' Deletes every deduction line of one payslip while keeping the header. This is useful before
    ''' rewriting the whole deduction list.
    ''' </summary>
    Public Shared Sub DeletePaySlipDeductableByPaySlipRecordId(ByVal PaySlipRecordId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            objDbCommand = New OleDbCommand("delete  From PaySlipDeductions where PayslipRecordId= " & PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message

        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Delete Payslip Earning Details  list"

    ''' <summary>
    ''' Deletes every earning line of one payslip, working like
    ''' DeletePaySlipDeductableByPaySlipRecordId but on PaySlipEarnings.
    ''' </summary>
    Public Shared Sub DeletePaySlipEarningByPaySlipRecordId(ByVal PaySlipRecordId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            objDbCommand = New OleDbCommand("delete  From PaySlipEarnings where PayslipRecordId= " & PaySlipRecordId & "")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message

        Finally
            UnloadDB()
        End Try
    End Sub
#End Region


#Region "Get Payslip Deductable Details"

    ''' <summary>
    ''' Fills a deduction object from its PaySlipDeductionId. If no row matches, nothing changes and
    ''' no error is set. A DBNull in Remarks or another column throws, and the message is reported.
    ''' </summary>
    Public Shared Sub GetPayslipDeductableDetailsById(ByRef objDeductableDetails As Data.Master.DeductableDetails, ByRef objError As Data.Common.ErrorObj)
        Try

            setupDB()

            Dim objDbCommand As New OleDbCommand
            Dim objDbDataReader As OleDbDataReader
            objDbCommand.CommandText = "select * from PaySlipDeductions where PaySlipDeductionId= " & objDeductableDetails.PaySlipDeductionId
            objDbDataReader = MyExecuteReader(objDbCommand)
            If objDbDataReader.Read Then
                objDeductableDetails.PaySlipRecordId = CType(objDbDataReader("PaySlipRecordId"), Integer)
                objDeductableDetails.DeductionType = CType(objDbDataReader("DeductionType"), String)
                ' Amount goes through Double and back to text so that it matches the string form
                ' used by validation.
                objDeductableDetails.Amount = CStr(CType(objDbDataReader("Amount"), Double))
                objDeductableDetails.Remarks = CType(objDbDataReader("Remarks"), String)
                objDeductableDetails.IsTaxable = CType(objDbDataReader("IsTaxable"), String)
            End If

        Catch Ex As Exception

            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#End Region

#Region "Payslip Earning Details"

#Region "Add Payslip Earning Details"
    ''' <summary>
    ''' Inserts one earning line in the same way as AddPaySlipDeductable, but into PaySlipEarnings.
    ''' The new PaySlipEarningId is written back to the caller.
    ''' </summary>
    Public Shared Sub AddPaySlipEarning(ByRef objEarningsDetails As Data.Master.EarningDetails, ByRef objError As Data.Common.ErrorObj)
        objError.Message = ValidatePaySlipEarningDetails(objEarningsDetails)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objOleDBCommand As OleDbCommand
            Dim objDbCommand1 As OleDbCommand
            Dim objOleDBDataReader As OleDbDataReader
            ' EarningType and Remarks have their single quotes doubled. IsTaxable is stored as -1
            ' for True and 0 for False.
            objOleDBCommand = New OleDbCommand("Insert into PaySlipEarnings( PaySlipRecordId, EarningType, Amount,Remarks,IsTaxable ) values(" & objEarningsDetails.PaySlipRecordId & ",'" & Replace(objEarningsDetails.EarningType, "'", "''") & "'," & Str(Val(objEarningsDetails.Amount)) & ",'" & Replace(objEarningsDetails.Remarks, "'", "''") & "'," & CInt(objEarningsDetails.IsTaxable) & ")")
            MyExecuteNonQuery(objOleDBCommand)
            ' The new id is found as the highest PaySlipEarningId after the insert.
            objDbCommand1 = New OleDbCommand("Select max(PaySlipEarningId) From PaySlipEarnings")
            objOleDBDataReader = MyExecuteReader(objDbCommand1)
            If objOleDBDataReader.Read Then
                objEarningsDetails.PaySlipEarningId = CType(objOleDBDataReader(0), Integer)
            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Update Payslip Earning Details"
    ''' <summary>
    ''' Validates the earning line, then overwrites all of its columns, matched by PaySlipEarningId.
    ''' An unmatched id updates nothing.
    ''' </summary>
    Public Shared Sub UpdatePaySlipEarnings(ByRef objEarningsDetails As Data.Master.EarningDetails, ByRef objError As Data.Common.ErrorObj)
        objError.Message = ValidatePaySlipEarningDetails(objEarningsDetails)

        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            objDbCommand = New OleDbCommand("Update PaySlipEarnings Set PaySlipRecordId=" & objEarningsDetails.PaySlipRecordId & ",EarningType='" & Replace(objEarningsDetails.EarningType, "'", "''") & "', Amount=" & Str(Val(objEarningsDetails.Amount)) & ",Remarks='" & Replace(objEarningsDetails.Remarks, "'", "''") & "' ,IsTaxable=" & CInt(objEarningsDetails.IsTaxable) & " where PaySlipEarningId=  " & objEarningsDetails.PaySlipEarningId & "")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message

        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Delete Payslip Earning Details"

    ''' <summary>
    ''' Deletes one earning line by its own key and leaves the payslip header and its other lines
    ''' unchanged.
    ''' </summary>
    Public Shared Sub DeletePaySlipEarning(ByRef PaySlipEarningId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            objDbCommand = New OleDbCommand("delete  From PaySlipEarnings where PaySlipEarningId= " & PaySlipEarningId & "")
            MyExecuteNonQuery(objDbCommand)

        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

#Region "Get Payslip Earning Details"

    ''' <summary>
    ''' Loads one earning line by PaySlipEarningId and copies its columns into the ByRef object,
    ''' IsTaxable included as Boolean. If no row matches, the object is left as it was.
    ''' </summary>
    Public Shared Sub GetPaySlipEarningDetailsById(ByRef objEarningDetails As Data.Master.EarningDetails, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As New OleDbCommand
            Dim objOleDBDataReader As OleDbDataReader
            objDbCommand.CommandText = "select * from PaySlipEarnings where PaySlipEarningId= " & objEarningDetails.PaySlipEarningId
            objOleDBDataReader = MyExecuteReader(objDbCommand)
            If objOleDBDataReader.Read Then
                objEarningDetails.PaySlipRecordId = CType(objOleDBDataReader("PaySlipRecordId"), Integer)
                objEarningDetails.PaySlipEarningId = CType(objOleDBDataReader("PaySlipEarningId"), Integer)
                objEarningDetails.EarningType = CType(objOleDBDataReader("EarningType"), String)
                objEarningDetails.Amount = CStr(CType(objOleDBDataReader("Amount"), Double))
                objEarningDetails.Remarks = CType(objOleDBDataReader("Remarks"), String)
                objEarningDetails.IsTaxable = CType(objOleDBDataReader("IsTaxable"), Boolean)
            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Validate"
    ''' <summary>
    ''' Checks an earning line in order: type, then amount present, then amount numeric. It returns
    ''' the first message, or "" when the line is valid, and does not change the object.
    ''' </summary>
    Private Shared Function ValidatePaySlipEarningDetails(ByRef objEarningDetails As Data.Master.EarningDetails) As String


        If objEarningDetails.EarningType = "" Then Return "Please enter Earning Type."
        ' The blank check comes first, so an empty Amount reports "enter" rather than "numeric".
        If objEarningDetails.Amount = "" Then Return "Please enter Earning Amount."
        If Not CommonFunctions.ValidateNumeric(objEarningDetails.Amount) Then Return "Earning Amount should be Numeric only."
        Return ""
    End Function

    ''' <summary>
    ''' Checks a deduction line with the same rules and order as earnings, returning its own
    ''' messages.
    ''' </summary>
    Private Shared Function ValidatePaySlipDeductionDetails(ByRef objDeductableDetails As Data.Master.DeductableDetails) As String


        If objDeductableDetails.DeductionType = "" Then Return "Please enter Deductable Type."
        If objDeductableDetails.Amount = "" Then Return "Please enter Deductable Amount."
        If Not CommonFunctions.ValidateNumeric(objDeductableDetails.Amount) Then Return "Deductable Amount should be Numeric only."
        Return ""
    End Function
#End Region

#End Region

#Region "PaySlip Earning Deductions List "
#Region "Get Payslip Earning List By PaySlipId"


    ''' <summary>
    ''' Returns every earning line of one payslip as a DataView, with no ordering applied. A payslip
    ''' with no lines gives an empty view, not an error.
    ''' </summary>
    Public Shared Sub GetPaySlipEarningListByPaySlipId(ByRef ObjDataview As DataView, ByVal PaySlipRecordId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objOleDbCommand As New OleDbCommand
            objOleDbCommand.CommandText = "select * from  PaySlipEarnings where PaySlipRecordId=" & PaySlipRecordId
            Dim objDbDataSet As New DataSet
            MyFill(objOleDbCommand, objDbDataSet)
            ObjDataview = objDbDataSet.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region
#Region "Get Payslip Deductable List By PaySlipId"


    ''' <summary>
    ''' Returns every deduction line of one payslip as a DataView, working the same way as the
    ''' earning list.
    ''' </summary>
    Public Shared Sub GetPaySlipDeductableListByPaySlipId(ByRef ObjDataview As DataView, ByVal PaySlipRecordId As Integer, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objOleDbCommand As New OleDbCommand
            objOleDbCommand.CommandText = "select * from  PaySlipDeductions where PaySlipRecordId=" & PaySlipRecordId
            Dim objDbDataSet As New DataSet
            MyFill(objOleDbCommand, objDbDataSet)
            ObjDataview = objDbDataSet.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#End Region

#Region " PaySlip Freeze/Unfreeze Status"
    ''' <summary>
    ''' Sets the freeze flag on many payslips with one statement. PaySlipRecordIdList is a
    ''' comma-separated list such as "5,7,9", inserted verbatim into IN (...).
    ''' </summary>
    Public Shared Sub UpdatePayslipStatus(ByVal IsFreezed As Boolean, ByVal PaySlipRecordIdList As String, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim objDbCommand As OleDbCommand
            ' CInt turns the Boolean into -1 for True or 0 for False, matching how AddPayslip
            ' stores IsFreezed.
            objDbCommand = New OleDbCommand("Update PayslipRecords set IsFreezed=" & CInt(IsFreezed) & "  where PaySlipRecordId in (" & PaySlipRecordIdList & ")")
            MyExecuteNonQuery(objDbCommand)
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region
End Class
