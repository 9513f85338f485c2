Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class PayrollTests
    Private Shared Function Payslip(ByVal EmployeeId As Integer, ByVal Basic As String) As PaySlip
        Return New PaySlip With {.EmployeeId = EmployeeId, .PaySlipDate = "2024-04-30", .Basic = Basic, .HRA = "", .DA = "500", .Conveyance = "", .TDS = "0", .PF = "1200",
            .ESIC = "0", .PT = "200", .OTHours = "05:30", .OTPerHour = "50", .TotalOT = "275", .AbsentDays = "1", .LWOPDays = "1", .LOPPerDay = "333.33", .TotalLOP = "333.33",
            .PFEmployerContribution = "1300", .ESICEmployerContribution = "0"}
    End Function

    <Fact>
    Public Sub PayslipsAreStoredEditedAndFrozen()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim p1 As PaySlip = Payslip(SalaryStructureTests.NewEmployee("E001"), "10000")
        Dim p2 As PaySlip = Payslip(SalaryStructureTests.NewEmployee("E002"), "9000")
        PayslipManagement.AddPayslip(p1, objError)
        PayslipManagement.AddPayslip(p2, objError)
        Assert.Equal("", objError.Message)

        p1.PFEmployerContribution = "1400"
        p1.ESICEmployerContribution = "75"
        p1.OTHours = "06:00"
        PayslipManagement.UpdatePayslip(p1, objError)
        Dim objRead As New PaySlip With {.PaySlipRecordId = p1.PaySlipRecordId}
        PayslipManagement.GetPayslipDetailsById(objRead, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"E001:Name E001", "10000", "0", "06:00", "1400", "75", CStr(#4/30/2024#)},
                     {objRead.Employee, objRead.Basic, objRead.HRA, objRead.OTHours, objRead.PFEmployerContribution, objRead.ESICEmployerContribution, objRead.PaySlipDate})

        PayslipManagement.UpdatePayslipStatus(True, p1.PaySlipRecordId & "," & p2.PaySlipRecordId, objError)
        Dim objView As DataView = Nothing
        PayslipManagement.GetPayslipListwithFilterExpression(objView, "PaySlipDate=#04/30/2024# and IsFreezed=-1", "1", objError)
        Assert.Equal({"E001", "E002"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EmployeeCode"))).ToArray())

        p2.AbsentDays = ""
        PayslipManagement.UpdatePayslip(p2, objError)
        Assert.Equal("Please enter Absent Days.", objError.Message)
        p2.EmployeeId = 0
        PayslipManagement.AddPayslip(p2, objError)
        Assert.Equal("Please Select Employee.", objError.Message)

        objError.Message = ""
        PayslipManagement.DeletePayslip(p2.PaySlipRecordId, objError)
        PayslipManagement.GetPayslipListwithFilterExpression(objView, "1=1", "1", objError)
        Assert.Equal(1, objView.Count)
    End Sub

    <Fact>
    Public Sub PayslipLinesAreEditedByTheirOwnIdAndGoWithThePayslip()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim p As PaySlip = Payslip(SalaryStructureTests.NewEmployee("E001"), "10000")
        PayslipManagement.AddPayslip(p, objError)
        Dim Id As Integer = p.PaySlipRecordId
        Dim objBonus As New EarningDetails With {.PaySlipRecordId = Id, .EarningType = "Bonus", .Amount = "500", .Remarks = "", .IsTaxable = True}
        PayslipManagement.AddPaySlipEarning(objBonus, objError)
        PayslipManagement.AddPaySlipEarning(New EarningDetails With {.PaySlipRecordId = Id, .EarningType = "Arrears", .Amount = "80", .Remarks = ""}, objError)
        Dim objLoan As New DeductableDetails With {.PaySlipRecordId = Id, .DeductionType = "Loan", .Amount = "1000", .Remarks = ""}
        PayslipManagement.AddPaySlipDeductable(New DeductableDetails With {.PaySlipRecordId = Id, .DeductionType = "Canteen", .Amount = "90", .Remarks = ""}, objError)
        PayslipManagement.AddPaySlipDeductable(objLoan, objError)
        Assert.Equal("", objError.Message)

        objLoan.Amount = "875"
        objLoan.IsTaxable = True
        PayslipManagement.UpdatePaySlipDeductable(objLoan, objError)
        Dim objDeduction As New DeductableDetails With {.PaySlipDeductionId = objLoan.PaySlipDeductionId}
        PayslipManagement.GetPayslipDeductableDetailsById(objDeduction, objError)
        Assert.Equal({"Loan", "875", "True"}, {objDeduction.DeductionType, objDeduction.Amount, CStr(objDeduction.IsTaxable)})
        objBonus.Amount = "550"
        PayslipManagement.UpdatePaySlipEarnings(objBonus, objError)
        Dim objEarning As New EarningDetails With {.PaySlipEarningId = objBonus.PaySlipEarningId}
        PayslipManagement.GetPaySlipEarningDetailsById(objEarning, objError)
        Assert.Equal({"Bonus", "550", "True"}, {objEarning.EarningType, objEarning.Amount, CStr(objEarning.IsTaxable)})

        objLoan.Amount = ""
        PayslipManagement.AddPaySlipDeductable(objLoan, objError)
        Assert.Equal("Please enter Deductable Amount.", objError.Message)
        objBonus.Amount = "5x"
        PayslipManagement.AddPaySlipEarning(objBonus, objError)
        Assert.Equal("Earning Amount should be Numeric only.", objError.Message)

        objError.Message = ""
        PayslipManagement.DeletePaySlipEarning(objBonus.PaySlipEarningId, objError)
        PayslipManagement.DeletePaySlipDeductable(objLoan.PaySlipDeductionId, objError)
        Dim objView As DataView = Nothing
        PayslipManagement.GetPaySlipEarningListByPaySlipId(objView, Id, objError)
        Assert.Equal({"Arrears"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EarningType"))).ToArray())
        PayslipManagement.GetPaySlipDeductableListByPaySlipId(objView, Id, objError)
        Assert.Equal({"Canteen"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("DeductionType"))).ToArray())
        PayslipManagement.DeletePaySlipDeductableByPaySlipRecordId(Id, objError)
        PayslipManagement.GetPaySlipDeductableListByPaySlipId(objView, Id, objError)
        Assert.Equal(0, objView.Count)
        PayslipManagement.DeletePayslip(Id, objError)
        PayslipManagement.GetPaySlipEarningListByPaySlipId(objView, Id, objError)
        Assert.Equal(0, objView.Count)
    End Sub

    <Fact>
    Public Sub LoansAndTheirRepaymentsAreRecordedAndDeletedTogether()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim e1 As Integer = SalaryStructureTests.NewEmployee("E001")
        Dim l1 As New Loan With {.EmployeeId = e1, .LoanDate = "2024-04-01", .LoanType = "Personal", .LoanAmount = "10000", .InterestRate = "5", .TotalAmount = "10500", .Remarks = ""}
        Dim l2 As New Loan With {.EmployeeId = SalaryStructureTests.NewEmployee("E002"), .LoanDate = "2024-04-15", .LoanType = "Advance", .LoanAmount = "2000", .InterestRate = "0", .TotalAmount = "2000", .IsSalaryAdvance = True}
        LoanManagement.AddLoan(l1, objError)
        LoanManagement.AddLoan(l2, objError)
        Dim r1 As New LoanRepayment With {.LoanId = l1.LoanId, .RepaymentMonth = "5", .RepaymentYear = "2024", .TotalAmount = "875", .IsAutoDeduct = True, .Remarks = ""}
        Dim r2 As New LoanRepayment With {.LoanId = l1.LoanId, .RepaymentMonth = "6", .RepaymentYear = "2024", .TotalAmount = "875"}
        LoanRepaymentManagement.AddLoanRepayment(r1, objError)
        LoanRepaymentManagement.AddLoanRepayment(r2, objError)
        LoanRepaymentManagement.AddLoanRepayment(New LoanRepayment With {.LoanId = l2.LoanId, .RepaymentMonth = "5", .RepaymentYear = "2024", .TotalAmount = "2000"}, objError)
        Assert.Equal("", objError.Message)

        Dim objTypes As New ArrayList
        LoanManagement.GetLoanTypeList(objTypes, objError)
        Assert.Equal({"Advance", "Personal"}, objTypes.Cast(Of String).ToArray())
        l1.TotalAmount = "10600"
        LoanManagement.UpdateLoan(l1, objError)
        Dim objLoan As New Loan With {.LoanId = l1.LoanId}
        LoanManagement.GetLoanDetailsById(objLoan, objError)
        Assert.Equal({"E001:Name E001", CStr(#4/1/2024#), "Personal", "10600", "False"}, {objLoan.Employee, objLoan.LoanDate, objLoan.LoanType, objLoan.TotalAmount, CStr(objLoan.IsSalaryAdvance)})
        Dim objView As DataView = Nothing
        LoanManagement.GetLoanListwithFilterExpression(objView, "IsSalaryAdvance=-1", "1", objError)
        Assert.Equal({"E002"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EmployeeCode"))).ToArray())

        r2.TotalAmount = "900"
        r2.IsAutoDeduct = True
        LoanRepaymentManagement.UpdateLoanRepayment(r2, objError)
        Dim objRepayment As New LoanRepayment With {.LoanRepaymentId = r2.LoanRepaymentId}
        LoanRepaymentManagement.GetLoanRepaymentDetailsById(objRepayment, objError)
        Assert.Equal({CStr(l1.LoanId), "6", "2024", "900", "True"}, {CStr(objRepayment.LoanId), objRepayment.RepaymentMonth, objRepayment.RepaymentYear, objRepayment.TotalAmount, CStr(objRepayment.IsAutoDeduct)})
        LoanRepaymentManagement.GetLoanRepaymentsWithFilterExpression(objView, "EmployeeId=" & e1 & " and RepaymentYear=2024 order by RepaymentMonth", objError)
        Assert.Equal({875.0, 900.0}, objView.Cast(Of DataRowView).Select(Function(r) CDbl(r("TotalAmount"))).ToArray())

        r1.TotalAmount = "x"
        LoanRepaymentManagement.UpdateLoanRepayment(r1, objError)
        Assert.Equal("LoanRepayment Amount should be Numeric only.", objError.Message)
        l2.InterestRate = ""
        LoanManagement.AddLoan(l2, objError)
        Assert.Equal("Please enter Loan Interest Rate .", objError.Message)

        objError.Message = ""
        LoanRepaymentManagement.DeleteLoanRepayment(r1.LoanRepaymentId, objError)
        LoanRepaymentManagement.GetLoanRepaymentsByLoanId(l1.LoanId, objView, objError)
        Assert.Equal(1, objView.Count)
        LoanManagement.DeleteLoan(l1.LoanId, objError)
        LoanRepaymentManagement.GetLoanRepaymentsByLoanId(l1.LoanId, objView, objError)
        Assert.Equal(0, objView.Count)
        LoanRepaymentManagement.GetLoanRepaymentsByLoanId(l2.LoanId, objView, objError)
        Assert.Equal(1, objView.Count)
    End Sub

    <Fact>
    Public Sub ReimbursementsAreRecordedWithTheirReasons()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim r1 As New Reimbursement With {.EmployeeId = SalaryStructureTests.NewEmployee("E001"), .ReimbursementDate = "2024-04-10", .ReimbursementReason = "Travel", .ReimbursementAmount = "1500", .Remarks = ""}
        Dim r2 As New Reimbursement With {.EmployeeId = SalaryStructureTests.NewEmployee("E002"), .ReimbursementDate = "2024-04-12", .ReimbursementReason = "Medical", .ReimbursementAmount = "700", .Remarks = "bill"}
        ReimbursementManagement.AddReimbursement(r1, objError)
        ReimbursementManagement.AddReimbursement(r2, objError)
        ReimbursementManagement.AddReimbursement(New Reimbursement With {.EmployeeId = r2.EmployeeId, .ReimbursementDate = "2024-04-20", .ReimbursementReason = "Travel", .ReimbursementAmount = "300"}, objError)
        Assert.Equal("", objError.Message)

        r1.IsApproved = True
        r1.ReimbursementAmount = "1600"
        ReimbursementManagement.UpdateReimbursement(r1, objError)
        Dim objRead As New Reimbursement With {.ReimbursementId = r1.ReimbursementId}
        ReimbursementManagement.GetReimbursementDetailsById(objRead, objError)
        Assert.Equal({"E001:Name E001", CStr(#4/10/2024#), "Travel", "1600", "True"}, {objRead.Employee, objRead.ReimbursementDate, objRead.ReimbursementReason, objRead.ReimbursementAmount, CStr(objRead.IsApproved)})
        Dim objReasons As New ArrayList
        ReimbursementManagement.GetReimbursementReasonList(objReasons, objError)
        Assert.Equal({"Medical", "Travel"}, objReasons.Cast(Of String).ToArray())

        r2.ReimbursementAmount = "15x"
        ReimbursementManagement.UpdateReimbursement(r2, objError)
        Assert.Equal("Please enter Reimbursement Amount should be Numeric only.", objError.Message)

        objError.Message = ""
        ReimbursementManagement.DeleteReimbursement(r2.ReimbursementId, objError)
        Dim objView As DataView = Nothing
        ReimbursementManagement.GetReimbursementList(objView, "ReimbursementDate between #2024-04-01# and #2024-04-30#", "1", objError)
        Assert.Equal({"E001 1600", "E002 300"}, objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeCode") & " " & r("ReimbursementAmount")).ToArray())
    End Sub
End Class
