Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master

''' <summary>
''' Shared methods for LoanRepayments rows, each loan holding any number of monthly repayments. They
''' follow the same pattern as LoanManagement: open with setupDB, close with UnloadDB(False) in
''' Finally, and report errors through objError.Message.
''' </summary>
Public Class LoanRepaymentManagement
    Inherits DatabaseConnection
    Public Shared Sub AddLoanRepayment(ByRef objLoanRepayment As LoanRepayment, ByRef objError As ErrorObj)
        ' Only the amount is validated; an empty or non-numeric month or year makes CInt throw
        ' below, and that is reported as the error message.
        objError.Message = ValidateLoanRepayment(objLoanRepayment)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim command As OleDbCommand
            Dim commandGetMaxId As OleDbCommand
            Dim dr As OleDbDataReader
            ' Month and year are written as integers. TotalAmount goes through Val and Str, so
            ' "250.75" becomes " 250.75". IsAutoDeduct True is stored as -1. Remarks is the only
            ' positional placeholder.
            command = New OleDbCommand("Insert into LoanRepayments(LoanId,RepaymentMonth,RepaymentYear,TotalAmount,IsAutoDeduct,Remarks) values(" & objLoanRepayment.LoanId & "," & CInt(objLoanRepayment.RepaymentMonth) & "," & CInt(objLoanRepayment.RepaymentYear) & "," & Str(Val(objLoanRepayment.TotalAmount)) & "," & CType(objLoanRepayment.IsAutoDeduct, Integer) & ",?)")
            command.Parameters.AddWithValue("@Remarks", If(objLoanRepayment.Remarks, ""))
            MyExecuteNonQuery(command)
            ' The new id is read back as the highest LoanRepaymentId, which is taken to be the row
            ' just inserted.
            commandGetMaxId = New OleDbCommand("Select max(LoanRepaymentId) From LoanRepayments")
            dr = MyExecuteReader(commandGetMaxId)
            If dr.Read() Then
                objLoanRepayment.LoanRepaymentId = CInt(dr.Item(0))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub UpdateLoanRepayment(ByRef objLoanRepayment As LoanRepayment, ByRef objError As ErrorObj)
        objError.Message = ValidateLoanRepayment(objLoanRepayment)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim command As OleDbCommand

            ' The row is chosen by LoanRepaymentId, which must be set. LoanId is rewritten too, so
            ' this update can move a repayment to another loan.
            command = New OleDbCommand("Update LoanRepayments set LoanId=  " & objLoanRepayment.LoanId & _
            ",RepaymentMonth=" & CInt(objLoanRepayment.RepaymentMonth) & _
            ",RepaymentYear=" & CInt(objLoanRepayment.RepaymentYear) & _
            ",TotalAmount=" & Str(Val(objLoanRepayment.TotalAmount)) & _
            ",IsAutoDeduct=" & CType(objLoanRepayment.IsAutoDeduct, Integer) & _
                                          ",Remarks=? where LoanRepaymentId=" & objLoanRepayment.LoanRepaymentId)
            command.Parameters.AddWithValue("@Remarks", If(objLoanRepayment.Remarks, ""))
            MyExecuteNonQuery(command)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub DeleteLoanRepayment(ByRef LoanRepaymentId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim command As OleDbCommand
            ' Only this one repayment is removed; its loan is left unchanged.
            command = New OleDbCommand("Delete from LoanRepayments where LoanRepaymentId=" & LoanRepaymentId)
            MyExecuteNonQuery(command)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetLoanRepaymentsByLoanId(ByVal LoanId As Integer, ByRef ObjDataview As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim command As New OleDbCommand
            ' Unlike the filtered query, this one has no status condition and no ORDER BY, so rows
            ' come back in whatever order the database returns.
            command.CommandText = "select * from LoanRepayments where LoanId=" & LoanId
            Dim ds As New DataSet
            MyFill(command, ds)
            ObjDataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetLoanRepaymentDetailsById(ByRef ObjLoanRepayment As LoanRepayment, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objdatareader As OleDbDataReader
            Dim command As New OleDbCommand
            command.CommandText = "select * from LoanRepayments where LoanRepaymentId= " & ObjLoanRepayment.LoanRepaymentId
            objdatareader = MyExecuteReader(command)
            ' If no row matches, the object is left unchanged and no error is set.
            If objdatareader.Read Then
                ObjLoanRepayment.LoanId = CStr(objdatareader.Item("LoanId"))
                ObjLoanRepayment.Remarks = CStr(objdatareader.Item("Remarks"))
                ' The amount passes through Double, so a stored 250.00 comes back as "250".
                ObjLoanRepayment.TotalAmount = CStr(CDbl(objdatareader.Item("TotalAmount")))
                ObjLoanRepayment.RepaymentMonth = CStr(objdatareader.Item("RepaymentMonth"))
                ObjLoanRepayment.RepaymentYear = CStr(objdatareader.Item("RepaymentYear"))
                ObjLoanRepayment.IsAutoDeduct = CBool(objdatareader.Item("IsAutoDeduct"))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Only TotalAmount is checked, empty first and then numeric; an empty return means valid.
    ''' </summary>
    Public Shared Function ValidateLoanRepayment(ByVal objLoanRepayment As LoanRepayment) As String
        If objLoanRepayment.TotalAmount = "" Then
            Return "Please enter LoanRepayment Amount."
        ElseIf ValidateNumeric(objLoanRepayment.TotalAmount) = False Then
            Return "LoanRepayment Amount should be Numeric only."
        Else
            Return ""
        End If
    End Function

    Public Shared Sub GetLoanRepaymentsWithFilterExpression(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim command As New OleDbCommand
            ' FilterExpression must be a complete SQL condition, since it is inserted as-is. There
            ' is no company, RecordStatus or ordering restriction as there is in the loan list
            ' query.
            command.CommandText = "select *  From ( " & vw_LoanRepayment & " )  a where " & FilterExpression
            Dim ds As New DataSet
            MyFill(command, ds)
            ObjDataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

End Class
