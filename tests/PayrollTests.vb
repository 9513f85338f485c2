Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Manage.PayslipManagement
Imports eTimeTrackLiteLibrary.Manage.LoanRepaymentManagement
Imports eTimeTrackLiteLibrary.Manage.LoanManagement
Imports eTimeTrackLiteLibrary.Manage.ReimbursementManagement

Public Class PayrollTests
    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so E and V start fresh in every test.
    ''' </summary>
    Private E As New ErrorObj With {.Message = ""}
    ''' <summary>
    ''' Receives the view filled by each list call. It is overwritten by the next call.
    ''' </summary>
    Private V As DataView

    ''' <summary>
    ''' Builds a slip whose amounts are strings. HRA is left empty, and it reads back as "0".
    ''' </summary>
    Private Shared Function Payslip(ByVal Code As String) As PaySlip
        Return New PaySlip With {.EmployeeId = PayrollEmployee(Code), .PaySlipDate = "2024-04-30", .Basic = "10000", .HRA = "", .DA = "500",
            .PF = "1200", .OTHours = "05:30", .OTPerHour = "50", .AbsentDays = "1", .PFEmployerContribution = "1300"}
    End Function

    <Fact>
    Public Sub PayslipsAreStoredEditedAndFrozen()
        TestDatabase.Fresh()
        Dim p1 As PaySlip = Payslip("E001"), p2 As PaySlip = Payslip("E002")
        ' Each add stores the new record id on its object, which later updates, reads and deletes
        ' rely on.
        AddPayslip(p1, E)
        AddPayslip(p2, E)
        p1.PFEmployerContribution = "1400"
        p1.ESICEmployerContribution = "75"
        UpdatePayslip(p1, E)
        Dim objRead As New PaySlip With {.PaySlipRecordId = p1.PaySlipRecordId}
        GetPayslipDetailsById(objRead, E)
        Assert.Equal("", E.Message)
        ' The date reads back as a Date, so it is compared through CStr in the current culture.
        Assert.Equal({"E001:NE001", "10000", "0", "05:30", "1400", "75", CStr(#4/30/2024#)},
                     {objRead.Employee, objRead.Basic, objRead.HRA, objRead.OTHours, objRead.PFEmployerContribution, objRead.ESICEmployerContribution, objRead.PaySlipDate})

        ' Freezes several slips at once from a comma-separated list of ids.
        UpdatePayslipStatus(True, p1.PaySlipRecordId & "," & p2.PaySlipRecordId, E)
        ' The filter uses DataView expression syntax: # delimits a date literal, and -1 stands for
        ' True.
        GetPayslipListwithFilterExpression(V, "PaySlipDate=#04/30/2024# and IsFreezed=-1", "1", E)
        Assert.Equal("E001,E002", PayrollColumn(V, "EmployeeCode"))

        p2.AbsentDays = ""
        ' An empty AbsentDays is refused with this message.
        UpdatePayslip(p2, E)
        Assert.Equal("Please enter Absent Days.", E.Message)
    End Sub

    <Fact>
    Public Sub PayslipLinesAreEditedByTheirOwnIdAndGoWithThePayslip()
        TestDatabase.Fresh()
        Dim p As PaySlip = Payslip("E001")
        AddPayslip(p, E)
        Dim Id As Integer = p.PaySlipRecordId
        Dim objBonus As EarningDetails, objLoan As DeductableDetails
        ' After the loop, objBonus and objLoan hold the Bonus lines. The edits below must reach
        ' only those lines, leaving the Arrears ones as they were.
        For Each Type As String In {"Arrears", "Bonus"}
            objBonus = New EarningDetails With {.PaySlipRecordId = Id, .EarningType = Type, .Amount = "500"}
            AddPaySlipEarning(objBonus, E)
            objLoan = New DeductableDetails With {.PaySlipRecordId = Id, .DeductionType = Type & " Loan", .Amount = "1000"}
            AddPaySlipDeductable(objLoan, E)
        Next
        objLoan.Amount = "875"
        objLoan.IsTaxable = True
        ' Located by PaySlipDeductionId. The amount and taxable flag are both changed and read
        ' back below.
        UpdatePaySlipDeductable(objLoan, E)
        Dim objDeduction As New DeductableDetails With {.PaySlipDeductionId = objLoan.PaySlipDeductionId}
        GetPayslipDeductableDetailsById(objDeduction, E)
        Assert.Equal({"Bonus Loan", "875", "True"}, {objDeduction.DeductionType, objDeduction.Amount, CStr(objDeduction.IsTaxable)})
        objBonus.EarningType = "Bonus 2"
        UpdatePaySlipEarnings(objBonus, E)
        Assert.Equal("", E.Message)
        objLoan.Amount = ""
        ' Adding with an empty amount is refused before anything is stored.
        AddPaySlipDeductable(objLoan, E)
        Assert.Equal("Please enter Deductable Amount.", E.Message)

        ' Removes Bonus Loan, so the deductions list below holds only Arrears Loan.
        DeletePaySlipDeductable(objLoan.PaySlipDeductionId, E)
        GetPaySlipEarningListByPaySlipId(V, Id, E)
        Dim Earnings As String = PayrollColumn(V, "EarningType")
        GetPaySlipDeductableListByPaySlipId(V, Id, E)
        Assert.Equal("Arrears,Bonus 2/Arrears Loan", Earnings & "/" & PayrollColumn(V, "DeductionType"))
        DeletePaySlipEarning(objBonus.PaySlipEarningId, E)
        ' Deleting the slip also removes its remaining Arrears earning, so the earnings list comes
        ' back empty.
        DeletePayslip(Id, E)
        GetPaySlipEarningListByPaySlipId(V, Id, E)
        Assert.Equal(0, V.Count)
    End Sub

    <Fact>
    Public Sub PayslipAmountsKeepTheirFractionsUnderACommaCulture()
        Dim FileName As String = TestDatabase.Fresh()
        Dim p As PaySlip = Payslip("E001")
        p.Basic = "10000.5"
        p.AbsentDays = "1.5"
        ' TDS is written with a comma and the other amounts with a point. Both must store the same
        ' fractional value.
        p.TDS = "12,5"
        Dim objBonus As New EarningDetails With {.EarningType = "Bonus", .Amount = "250.5"}
        Dim objLoan As New DeductableDetails With {.DeductionType = "Loan", .Amount = "100.25"}
        Dim Sql As String = "select p.Basic, p.AbsentDays, p.TDS, e.Amount, d.Amount from PayslipRecords p join PaySlipEarnings e on e.PaySlipRecordId=p.PaySlipRecordId join PaySlipDeductions d on d.PaySlipRecordId=p.PaySlipRecordId"
        ' Every add, update and read runs inside UnderGermanCulture. The stored columns must still
        ' match the doubles exactly, both after the adds and after the updates.
        UnderGermanCulture(
            Sub()
                AddPayslip(p, E)
                objBonus.PaySlipRecordId = p.PaySlipRecordId
                AddPaySlipEarning(objBonus, E)
                objLoan.PaySlipRecordId = p.PaySlipRecordId
                AddPaySlipDeductable(objLoan, E)
                Assert.Equal({10000.5, 1.5, 12.5, 250.5, 100.25}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
                p.AbsentDays = "2.5"
                UpdatePayslip(p, E)
                objBonus.Amount = "275.75"
                UpdatePaySlipEarnings(objBonus, E)
                objLoan.Amount = "90.5"
                UpdatePaySlipDeductable(objLoan, E)
                Assert.Equal({10000.5, 2.5, 12.5, 275.75, 90.5}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
            End Sub)
    End Sub

    <Fact>
    Public Sub LoansAndTheirRepaymentsAreRecordedAndDeletedTogether()
        TestDatabase.Fresh()
        Dim e1 As Integer = PayrollEmployee("E001")
        Dim l1 As New Loan With {.EmployeeId = e1, .LoanDate = "2024-04-01", .LoanType = "Personal", .LoanAmount = "10000", .InterestRate = "5", .TotalAmount = "10500"}
        Dim l2 As New Loan With {.EmployeeId = PayrollEmployee("E002"), .LoanDate = "2024-04-15", .LoanType = "Advance", .LoanAmount = "2000", .InterestRate = "0", .TotalAmount = "2000", .IsSalaryAdvance = True}
        AddLoan(l1, E)
        AddLoan(l2, E)
        ' Each repayment points at the LoanId that AddLoan stored on l1.
        Dim r1 As New LoanRepayment With {.LoanId = l1.LoanId, .RepaymentMonth = "5", .RepaymentYear = "2024", .TotalAmount = "875", .IsAutoDeduct = True}
        Dim r2 As New LoanRepayment With {.LoanId = l1.LoanId, .RepaymentMonth = "6", .RepaymentYear = "2024", .TotalAmount = "875"}
        AddLoanRepayment(r1, E)
        AddLoanRepayment(r2, E)

        Dim objTypes As New ArrayList
        GetLoanTypeList(objTypes, E)
        ' Returns the loan types sorted by name, even though Personal was added first.
        Assert.Equal({"Advance", "Personal"}, objTypes.ToArray())
        l1.TotalAmount = "10600"
        UpdateLoan(l1, E)
        Dim objLoan As New Loan With {.LoanId = l1.LoanId}
        GetLoanDetailsById(objLoan, E)
        ' l1 never set IsSalaryAdvance, so it reads back False.
        Assert.Equal({"E001:NE001", CStr(#4/1/2024#), "Personal", "10600", "False"}, {objLoan.Employee, objLoan.LoanDate, objLoan.LoanType, objLoan.TotalAmount, CStr(objLoan.IsSalaryAdvance)})
        GetLoanListwithFilterExpression(V, "IsSalaryAdvance=-1", "1", E)
        Assert.Equal("E002", PayrollColumn(V, "EmployeeCode"))

        r2.TotalAmount = "900"
        UpdateLoanRepayment(r2, E)
        Dim objRead As New LoanRepayment With {.LoanRepaymentId = r2.LoanRepaymentId}
        GetLoanRepaymentDetailsById(objRead, E)
        Assert.Equal({"6", "900", "False"}, {objRead.RepaymentMonth, objRead.TotalAmount, CStr(objRead.IsAutoDeduct)})
        ' Of l1's two repayments, only r1 is auto-deducted, so its 875 is the single match.
        GetLoanRepaymentsWithFilterExpression(V, "EmployeeId=" & e1 & " and IsAutoDeduct=-1", E)
        Assert.Equal("875", PayrollColumn(V, "TotalAmount"))
        Assert.Equal("", E.Message)

        r1.TotalAmount = "x"
        ' A non-numeric amount is refused with this message.
        UpdateLoanRepayment(r1, E)
        Assert.Equal("LoanRepayment Amount should be Numeric only.", E.Message)
        l2.InterestRate = ""
        AddLoan(l2, E)
        Assert.Equal("Please enter Loan Interest Rate .", E.Message)

        DeleteLoanRepayment(r1.LoanRepaymentId, E)
        GetLoanRepaymentsByLoanId(l1.LoanId, V, E)
        Assert.Equal(1, V.Count)
        ' Deleting the loan also removes its remaining repayment, so the count drops from 1 to 0.
        DeleteLoan(l1.LoanId, E)
        GetLoanRepaymentsByLoanId(l1.LoanId, V, E)
        Assert.Equal(0, V.Count)
    End Sub

    <Fact>
    Public Sub LoanAmountsKeepTheirFractionsUnderACommaCulture()
        Dim FileName As String = TestDatabase.Fresh()
        ' Amount, rate and total all carry fractions. They must survive the add and the update
        ' under the comma culture.
        Dim l As New Loan With {.EmployeeId = PayrollEmployee("E001"), .LoanDate = "2024-04-01", .LoanType = "Personal", .LoanAmount = "1000.5", .InterestRate = "2.5", .TotalAmount = "1025.5"}
        Dim r As New LoanRepayment With {.RepaymentMonth = "5", .RepaymentYear = "2024", .TotalAmount = "87.5"}
        Dim Sql As String = "select l.LoanAmount, l.InterestRate, l.TotalAmount, r.TotalAmount as Repaid from LoanDetails l join LoanRepayments r on r.LoanId=l.LoanId"
        UnderGermanCulture(
            Sub()
                AddLoan(l, E)
                r.LoanId = l.LoanId
                AddLoanRepayment(r, E)
                Assert.Equal({1000.5, 2.5, 1025.5, 87.5}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
                l.TotalAmount = "1030.25"
                UpdateLoan(l, E)
                r.TotalAmount = "90.75"
                UpdateLoanRepayment(r, E)
                Assert.Equal({1000.5, 2.5, 1030.25, 90.75}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
            End Sub)
    End Sub

    <Fact>
    Public Sub ReimbursementsAreRecordedWithTheirReasons()
        TestDatabase.Fresh()
        Dim r1 As New Reimbursement With {.EmployeeId = PayrollEmployee("E001"), .ReimbursementDate = "2024-04-10", .ReimbursementReason = "Travel", .ReimbursementAmount = "1500"}
        Dim r2 As New Reimbursement With {.EmployeeId = PayrollEmployee("E002"), .ReimbursementDate = "2024-04-12", .ReimbursementReason = "Medical", .ReimbursementAmount = "700"}
        AddReimbursement(r1, E)
        AddReimbursement(r2, E)
        r1.IsApproved = True
        r1.ReimbursementAmount = "1600"
        UpdateReimbursement(r1, E)
        Dim objRead As New Reimbursement With {.ReimbursementId = r1.ReimbursementId}
        GetReimbursementDetailsById(objRead, E)
        Assert.Equal({"E001:NE001", CStr(#4/10/2024#), "Travel", "1600", "True"}, {objRead.Employee, objRead.ReimbursementDate, objRead.ReimbursementReason, objRead.ReimbursementAmount, CStr(objRead.IsApproved)})
        Dim objReasons As New ArrayList
        GetReimbursementReasonList(objReasons, E)
        ' The reasons come back sorted by name.
        Assert.Equal({"Medical", "Travel"}, objReasons.ToArray())
        Assert.Equal("", E.Message)

        r2.ReimbursementAmount = "15x"
        ' An amount with a letter in it is refused with this message.
        UpdateReimbursement(r2, E)
        Assert.Equal("Please enter Reimbursement Amount should be Numeric only.", E.Message)
        DeleteReimbursement(r2.ReimbursementId, E)
        ' After r2 is deleted, the April range holds only r1 with its updated 1600.
        GetReimbursementList(V, "ReimbursementDate between #2024-04-01# and #2024-04-30#", "1", E)
        Assert.Equal("E001 1600", PayrollColumn(V, "EmployeeCode") & " " & PayrollColumn(V, "ReimbursementAmount"))
    End Sub
End Class
