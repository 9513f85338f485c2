Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master

''' <summary>
''' Shared methods that add, change, delete and read LoanDetails rows through the inherited
''' connection helpers. Each method opens the database with setupDB and closes it in Finally with
''' UnloadDB(False). Failures are reported by setting objError.Message instead of throwing, so
''' callers must check that message after every call.
''' </summary>
Public Class LoanManagement
    Inherits DatabaseConnection
    Public Shared Sub AddLoan(ByRef objLoan As Loan, ByRef objError As ErrorObj)
        ' Validation runs before any connection is opened, so an invalid loan returns with only
        ' the message set and no database work done.
        objError.Message = ValidateLoan(objLoan)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim command As OleDbCommand
            Dim commandGetMaxId As OleDbCommand
            Dim dr As OleDbDataReader
            ' Numeric fields are written inline: Val reads the leading number of the string and
            ' Str renders it with a period separator, e.g. "1500.50" becomes " 1500.5".
            ' IsSalaryAdvance True is written as -1 and False as 0. OleDb placeholders are
            ' positional, so the parameters below must be added in the order LoanDate, LoanType,
            ' Remarks.
            command = New OleDbCommand("Insert into LoanDetails(EmployeeId,LoanDate,LoanType, LoanAmount,InterestRate, TotalAmount , Remarks,IsSalaryAdvance) values(" & objLoan.EmployeeId & ",?,?," & Str(Val(objLoan.LoanAmount)) & " ," & Str(Val(objLoan.InterestRate)) & " ," & Str(Val(objLoan.TotalAmount)) & ",?," & CType(objLoan.IsSalaryAdvance, Integer) & ")")
            ' A Nothing value is sent as an empty string instead.
            command.Parameters.AddWithValue("@LoanDate", If(objLoan.LoanDate, ""))
            command.Parameters.AddWithValue("@LoanType", If(objLoan.LoanType, ""))
            command.Parameters.AddWithValue("@Remarks", If(objLoan.Remarks, ""))
            MyExecuteNonQuery(command)
            ' The new id is read back as the highest LoanId in the table, which is taken to be the
            ' row just inserted.
            commandGetMaxId = New OleDbCommand("Select max(LoanId) From LoanDetails")
            dr = MyExecuteReader(commandGetMaxId)
            If dr.Read() Then
                objLoan.LoanId = CInt(dr.Item(0))
            End If
        Catch ex As Exception
            ' Any exception ends the method with its message as the result; UnloadDB still runs in
            ' Finally.
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub UpdateLoan(ByRef objLoan As Loan, ByRef objError As ErrorObj)
        objError.Message = ValidateLoan(objLoan)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim command As OleDbCommand

            ' The values are formatted as in AddLoan, with the same positional order for the three
            ' placeholders. The row is chosen by objLoan.LoanId, so it must already hold the id of
            ' an existing loan.
            command = New OleDbCommand("Update LoanDetails set EmployeeId=" & objLoan.EmployeeId & ",IsSalaryAdvance=" & CType(objLoan.IsSalaryAdvance, Integer) & ", LoanDate=?,LoanType=?,LoanAmount=" & Str(Val(objLoan.LoanAmount)) & ",InterestRate=" & Str(Val(objLoan.InterestRate)) & ",TotalAmount=" & Str(Val(objLoan.TotalAmount)) & " , Remarks=? where LoanId =" & objLoan.LoanId)
            command.Parameters.AddWithValue("@LoanDate", If(objLoan.LoanDate, ""))
            command.Parameters.AddWithValue("@LoanType", If(objLoan.LoanType, ""))
            command.Parameters.AddWithValue("@Remarks", If(objLoan.Remarks, ""))
            MyExecuteNonQuery(command)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub DeleteLoan(ByRef LoanId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim command As OleDbCommand
            command = New OleDbCommand("Delete from LoanDetails where LoanId=" & LoanId)
            MyExecuteNonQuery(command)
            ' The loan's repayments are removed too, so none remain pointing at the deleted loan.
            command = New OleDbCommand("Delete from LoanRepayments where LoanId=" & LoanId)
            MyExecuteNonQuery(command)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetLoanListwithFilterExpression(ByRef ObjDataview As DataView, ByVal FilterExpression As String, ByVal ObjCompanyIdList As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim command As New OleDbCommand
            ' Both strings are inserted as raw SQL. ObjCompanyIdList must be a comma-separated
            ' list for IN, e.g. "1,3", and FilterExpression must be a complete condition. Only
            ' rows with RecordStatus=1 are returned, ordered by StringCode and then NumericCode.
            command.CommandText = "select *  From ( " & vw_LoanDetails & " )  a where  CompanyId In(" & ObjCompanyIdList & ")and " & FilterExpression & " and RecordStatus=1 order by StringCode,NumericCode"
            Dim ds As New DataSet
            MyFill(command, ds)
            ObjDataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetLoanDetailsById(ByRef ObjLoan As Loan, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objdatareader As OleDbDataReader
            Dim command As New OleDbCommand
            command.CommandText = "select *  From ( " & vw_LoanDetails & " )  a where LoanId= " & ObjLoan.LoanId
            objdatareader = MyExecuteReader(command)
            ' If no row matches, ObjLoan is left unchanged and no error is set.
            If objdatareader.Read Then
                ObjLoan.EmployeeId = CStr(objdatareader.Item("EmployeeId"))
                ' The display value joins the employee code and name with a colon.
                ObjLoan.Employee = CStr(objdatareader.Item("EmployeeCode")) & ":" & CStr(objdatareader.Item("Employeename"))
                ObjLoan.LoanAmount = CStr(objdatareader.Item("LoanAmount"))
                ObjLoan.LoanDate = CDate(objdatareader.Item("LoanDate"))
                ' A database null in any of these columns makes the conversion throw, which
                ' surfaces as objError.Message.
                ObjLoan.Remarks = CStr(objdatareader.Item("Remarks"))
                ObjLoan.LoanType = CStr(objdatareader.Item("LoanType"))
                ObjLoan.InterestRate = CStr(objdatareader.Item("InterestRate"))
                ObjLoan.TotalAmount = CStr(objdatareader.Item("TotalAmount"))
                ObjLoan.IsSalaryAdvance = CBool(objdatareader.Item("IsSalaryAdvance"))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetLoanTypeList(ByVal LoanTypeList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objdatareader As OleDbDataReader
            ' NULL types are excluded as well as empty ones, because NULL <> '' is not true.
            Dim command As New OleDbCommand("Select distinct LoanType from LoanDetails where LoanType <> '' order by LoanType ")
            objdatareader = MyExecuteReader(command)
            ' Types are appended to the caller's list without clearing it, so repeated calls add
            ' the same types again.
            While (objdatareader.Read())
                LoanTypeList.Add(CStr(objdatareader.Item("LoanType")))
            End While
        Catch ex As Exception
            ' ToString is used here instead of Message, so the reported text includes the stack
            ' trace.
            objError.Message = ex.ToString
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in order and return the first failure; an empty string means the loan is
    ''' valid. An EmployeeId of 0 means no employee was chosen. For example, LoanAmount "abc" with
    ''' an employee set returns the Loan Amount numeric message before InterestRate is looked at.
    ''' </summary>
    Public Shared Function ValidateLoan(ByVal objLoan As Loan) As String
        If objLoan.EmployeeId = 0 Then
            Return "Please Select Employee."
        ElseIf objLoan.LoanAmount = "" Then
            Return "Please enter Loan Amount ."
        ElseIf ValidateNumeric(objLoan.LoanAmount) = False Then
            Return "Loan Amount should be Numeric only."
        ElseIf objLoan.InterestRate = "" Then
            Return "Please enter Loan Interest Rate ."
        ElseIf ValidateNumeric(objLoan.InterestRate) = False Then
            Return "Loan Interest Rate should be Numeric only."

        ElseIf objLoan.TotalAmount = "" Then
            Return "Please enter Loan Total Amount ."
        ElseIf ValidateNumeric(objLoan.TotalAmount) = False Then
            Return "Loan Total Amount should be Numeric only."
        Else
            Return ""
        End If
    End Function

End Class
