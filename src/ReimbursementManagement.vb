Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

''' <summary>
''' Adds, updates, deletes and reads reimbursement records in the Reimbursements table. Each public
''' method opens the shared connection with SetupDB and releases it with UnloadDB(False) in a
''' Finally block. Add and Update run ValidateReimbursement first and stop with its message when
''' that message is not empty, so invalid input never reaches the database. Exceptions are caught
''' rather than raised, and their text goes into objError.Message, which callers must check after
''' every call. Lookups select from the vw_Reimbursement query wrapped as a subquery aliased a.
''' </summary>
Public Class ReimbursementManagement
    Inherits DatabaseConnection

    Public Shared Sub AddReimbursement(ByRef objReimbursement As Reimbursement, ByRef objError As ErrorObj)
        objError.Message = ValidateReimbursement(objReimbursement)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            SetupDB()
            Dim objCommand As OleDbCommand
            ' EmployeeId, amount and the approval flag are joined straight into the SQL text,
            ' while the three text columns use ? placeholders. OleDb binds these by position, so
            ' the AddWithValue calls must stay in the order date, reason, remarks. In VB,
            ' CInt(True) is -1 and CInt(False) is 0.
            objCommand = New OleDbCommand("Insert into Reimbursements(EmployeeId,ReimbursementDate,ReimbursementReason,ReimbursementAmount,IsApproved,Remarks) values(" & objReimbursement.EmployeeId & ",?,?," & objReimbursement.ReimbursementAmount & "," & CInt(objReimbursement.IsApproved) & ",? )")
            ' A Nothing value is replaced with an empty string so that each placeholder gets a
            ' value.
            objCommand.Parameters.AddWithValue("@ReimbursementDate", If(objReimbursement.ReimbursementDate, ""))
            objCommand.Parameters.AddWithValue("@ReimbursementReason", If(objReimbursement.ReimbursementReason, ""))
            objCommand.Parameters.AddWithValue("@Remarks", If(objReimbursement.Remarks, ""))
            MyExecuteNonQuery(objCommand)
            Dim objReader As OleDbDataReader
            Dim objCommand2 As OleDbCommand
            ' The new key is read back as the highest ReimbursementId after the insert and written
            ' into the ByRef object. For example, if ids 1 to 7 exist, the new row's id of 8 is
            ' returned to the caller.
            objCommand2 = New OleDbCommand("Select max(ReimbursementId) From Reimbursements")
            objReader = MyExecuteReader(objCommand2)
            If objReader.Read() Then
                objReimbursement.ReimbursementId = CInt(objReader(0))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub UpdateReimbursement(ByRef objReimbursement As Reimbursement, ByRef objError As ErrorObj)
        objError.Message = ValidateReimbursement(objReimbursement)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            SetupDB()
            Dim objCommand As OleDbCommand
            ' Uses the same positional placeholder order as the insert, and ReimbursementId alone
            ' selects the row, so an id that matches no row changes nothing.
            objCommand = New OleDbCommand("Update Reimbursements set EmployeeId=" & objReimbursement.EmployeeId & ",ReimbursementDate=?,ReimbursementReason= ?,ReimbursementAmount=" & objReimbursement.ReimbursementAmount & ", IsApproved=" & CInt(objReimbursement.IsApproved) & ", Remarks=? where ReimbursementId=" & objReimbursement.ReimbursementId)
            objCommand.Parameters.AddWithValue("@ReimbursementDate", If(objReimbursement.ReimbursementDate, ""))
            objCommand.Parameters.AddWithValue("@ReimbursementReason", If(objReimbursement.ReimbursementReason, ""))
            objCommand.Parameters.AddWithValue("@Remarks", If(objReimbursement.Remarks, ""))
            MyExecuteNonQuery(objCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' No validation runs here; an id with no matching row deletes nothing.
    ''' </summary>
    Public Shared Sub DeleteReimbursement(ByRef ReimbursementId As Integer, ByRef objError As ErrorObj)
        Try
            SetupDB()
            Dim objCommand As OleDbCommand
            objCommand = New OleDbCommand("Delete from Reimbursements where ReimbursementId=" & ReimbursementId)
            MyExecuteNonQuery(objCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetReimbursementList(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByVal ObjCompanyIdList As String, ByRef objError As ErrorObj)
        Try
            SetupDB()
            Dim objDataSet As DataSet
            Dim objCommand As New OleDbCommand
            ' FilterExpression and ObjCompanyIdList are inserted as raw SQL text, so the caller
            ' must pass a complete condition such as "1=1" and a comma-separated id list such as
            ' "1,2". An empty value for either makes the statement invalid. Only RecordStatus=1
            ' rows are kept, ordered by StringCode and then NumericCode.
            objCommand.CommandText = "select * From ( " & vw_Reimbursement & " )  a where CompanyId In(" & ObjCompanyIdList & ")and " & FilterExpression & " and RecordStatus=1  order by StringCode,NumericCode"
            objDataSet = New DataSet
            MyFill(objCommand, objDataSet)
            ' The ByRef argument is replaced by the default view of the first filled table.
            ObjDataview = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' The list is passed ByVal, but as a reference type it receives the reasons directly, appended
    ''' after any entries it already holds. Each reason appears only once, in sorted order.
    ''' </summary>
    Public Shared Sub GetReimbursementReasonList(ByVal ReimbursementReasonList As System.Collections.ArrayList, ByRef objError As ErrorObj)
        Try
            SetupDB()
            Dim objCommand As New OleDbCommand("Select distinct ReimbursementReason from Reimbursements order by ReimbursementReason ")
            Dim objReader As OleDbDataReader
            objReader = MyExecuteReader(objCommand)
            While objReader.Read()
                ReimbursementReasonList.Add(CStr(objReader("ReimbursementReason")))
            End While
        Catch ex As Exception
            ' Unlike the other methods, this stores the full exception text, including the stack
            ' trace.
            objError.Message = ex.ToString
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetReimbursementDetailsById(ByRef ObjReimbursement As Reimbursement, ByRef objError As ErrorObj)
        Try
            SetupDB()
            Dim objCommand As New OleDbCommand()
            ' If no row matches the id, the object keeps its current values and no message is set.
            objCommand.CommandText = "select * From ( " & vw_Reimbursement & " )  a where ReimbursementId= " & ObjReimbursement.ReimbursementId

            Dim objReader As OleDbDataReader
            objReader = MyExecuteReader(objCommand)
            If objReader.Read() Then
                ObjReimbursement.EmployeeId = CInt(CStr(objReader("EmployeeId")))
                ' Employee becomes the code and the name joined by a colon.
                ObjReimbursement.Employee = CStr(objReader("EmployeeCode")) & ":" & CStr(objReader("Employeename"))
                ObjReimbursement.ReimbursementReason = CStr(objReader("ReimbursementReason"))
                ' The amount is stored as text through a Double, so 150.50 becomes "150.5". The
                ' date is formatted using the current culture.
                ObjReimbursement.ReimbursementAmount = CStr(CDbl(objReader("ReimbursementAmount")))
                ObjReimbursement.ReimbursementDate = CStr(CDate(objReader("ReimbursementDate")))
                ObjReimbursement.Remarks = CStr(objReader("Remarks"))
                ' IsApproved goes through CStr and then CBool, so the stored value must convert to
                ' text that CBool accepts.
                ObjReimbursement.IsApproved = CBool(CStr(objReader("IsApproved")))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in order and return the first failing message, or an empty string when all
    ''' pass. An EmployeeId of 0 counts as no employee selected, and an empty amount is rejected
    ''' before the numeric check runs.
    ''' </summary>
    Public Shared Function ValidateReimbursement(ByVal objReimbursement As Reimbursement) As String
        If objReimbursement.EmployeeId = 0 Then
            Return "Please Select Employee."
        End If
        If objReimbursement.ReimbursementAmount = "" Then
            Return "Please enter Reimbursement Amount ."
        End If
        If CommonFunctions.ValidateNumeric(objReimbursement.ReimbursementAmount) = False Then
            Return "Please enter Reimbursement Amount should be Numeric only."
        End If
        Return ""
    End Function

End Class
