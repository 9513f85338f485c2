Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class SalaryStructureTests
    Friend Shared Function NewEmployee(ByVal Code As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = "Name " & Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}
        Dim objError As New ErrorObj With {.Message = ""}
        EmployeeManagement.AddEmployee(objEmployee, objError)
        Assert.Equal("", objError.Message)
        Return objEmployee.EmployeeId
    End Function

    Private Shared Function Structure1(ByVal EmployeeId As Integer, ByVal EffectiveDate As String) As SalaryStructure
        Return New SalaryStructure With {.EmployeeId = EmployeeId, .EffectiveDate = EffectiveDate, .Basic = "10000", .HRA = "", .DA = "500", .Conveyance = "",
            .PFApplicable = True, .PF = "1200", .PFEmployerContribution = "1300", .OTApplicable = True, .OTPerHour = "50", .LTA = ""}
    End Function

    <Fact>
    Public Sub StructuresKeepOnlyApplicableAmountsAndOnePerEmployeeAndMonth()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim e1 As Integer = NewEmployee("E001"), e2 As Integer = NewEmployee("E002")
        Dim s1 As SalaryStructure = Structure1(e1, "2024-04-01")
        SalaryStructureManagement.AddSalaryStructure(s1, objError)
        ' nothing applicable and every optional amount left empty
        Dim s2 As New SalaryStructure With {.EmployeeId = e2, .EffectiveDate = "2024-04-01", .Basic = "8000", .HRA = "", .DA = "", .Conveyance = "",
            .TDS = "", .PT = "", .PF = "", .PFEmployerContribution = "", .ESIC = "", .ESICEmployerContribution = "", .OTPerHour = "", .LOPPerHour = "", .LTA = ""}
        SalaryStructureManagement.AddSalaryStructure(s2, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from SalaryStructures where HRA=0 and TDS=0 and PF=0 and PFEmployerContribution=0 and ESICEmployerContribution=0 and OTPerHour=0 and LOP=0").Rows.Count)

        Dim objRead As New SalaryStructure With {.SalaryStructureId = s1.SalaryStructureId}
        SalaryStructureManagement.GetSalaryStructureDetailsById(objRead, objError)
        Assert.Equal({"2024-04-01", "0", "500", "1200", "1300", "50"}, {objRead.EffectiveDate, objRead.HRA, objRead.DA, objRead.PF, objRead.PFEmployerContribution, objRead.OTPerHour})
        Assert.Null(objRead.TDS)

        Dim objView As DataView = Nothing
        SalaryStructureManagement.GetSalaryStructureListwithFilterExpression(objView, "EffectiveDate=#2024-04-01#", "1", objError)
        Assert.Equal({"E001", "E002"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EmployeeCode"))).ToArray())

        ' a second structure for the same employee and month is refused; another month is not
        SalaryStructureManagement.AddSalaryStructure(Structure1(e1, "2024-04-01"), objError)
        Assert.Equal("Salary Structure Already Exists for specified Month.", objError.Message)
        objError.Message = ""
        objRead.EffectiveDate = "2024-05-01"
        objRead.Basic = "11000"
        SalaryStructureManagement.UpdateSalaryStructure(objRead, objError)
        Assert.Equal("", objError.Message)
        SalaryStructureManagement.AddSalaryStructure(Structure1(e1, "04/01/2024"), objError)
        SalaryStructureManagement.GetSalaryStructureListByEmployeeId(objView, e1, objError)
        Assert.Equal({10000.0, 11000.0}, objView.Cast(Of DataRowView).Select(Function(r) CDbl(r("Basic"))).OrderBy(Function(b) b).ToArray())

        Dim objBad As SalaryStructure = Structure1(e2, "2024-06-01")
        objBad.Basic = "abc"
        SalaryStructureManagement.AddSalaryStructure(objBad, objError)
        Assert.Equal("Basic salary should be Numeric only.", objError.Message)

        ' bank names are written elsewhere; the list is distinct, sorted and leaves out empty ones
        TestDatabase.Query(FileName, "update SalaryStructures set BankName=case EmployeeId when " & e1 & " then 'State Bank' else '' end")
        Dim objBanks As New ArrayList
        objError.Message = ""
        SalaryStructureManagement.GetBankNameFromSalaryStructure(objBanks, objError)
        Assert.Equal({"State Bank"}, objBanks.Cast(Of String).ToArray())

        SalaryStructureManagement.DeleteSalaryStructure(s2.SalaryStructureId, objError)
        SalaryStructureManagement.GetSalaryStructureListByEmployeeId(objView, e2, objError)
        Assert.Equal(0, objView.Count)
    End Sub

    <Fact>
    Public Sub EarningAndDeductionLinesBelongToTheirStructure()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim s As SalaryStructure = Structure1(NewEmployee("E001"), "2024-04-01")
        SalaryStructureManagement.AddSalaryStructure(s, objError)
        Dim Id As Integer = s.SalaryStructureId
        Dim objBonus As New EarningDetails With {.SalaryStructureId = Id, .EarningType = "Bonus", .Amount = "250", .Remarks = "", .IsTaxable = True}
        SalaryStructureManagement.AddSalaryEarning(objBonus, objError)
        SalaryStructureManagement.AddSalaryEarning(New EarningDetails With {.SalaryStructureId = Id, .EarningType = "Allowance", .Amount = "100", .Remarks = ""}, objError)
        SalaryStructureManagement.AddSalaryEarning(New EarningDetails With {.SalaryStructureId = Id, .EarningType = "Bonus", .Amount = "50", .Remarks = ""}, objError)
        Dim objCanteen As New DeductableDetails With {.SalaryStructureId = Id, .DeductionType = "Canteen", .Amount = "100", .Remarks = ""}
        SalaryStructureManagement.AddSalaryDeductable(objCanteen, objError)
        SalaryStructureManagement.AddSalaryDeductable(New DeductableDetails With {.SalaryStructureId = Id, .DeductionType = "Loan", .Amount = "300", .Remarks = "", .IsTaxable = True}, objError)
        Assert.Equal("", objError.Message)

        Dim objTypes As New ArrayList
        SalaryStructureManagement.GetEarningType(objTypes, objError)
        SalaryStructureManagement.GetDeductionType(objTypes, objError)
        Assert.Equal({"Allowance", "Bonus", "Canteen", "Loan"}, objTypes.Cast(Of String).ToArray())

        objBonus.Amount = "275"
        objBonus.IsTaxable = False
        SalaryStructureManagement.UpdateSalaryEarnings(objBonus, objError)
        Dim objEarning As New EarningDetails With {.SalaryStructureEarningId = objBonus.SalaryStructureEarningId}
        SalaryStructureManagement.GetSalaryEarningDetailsById(objEarning, objError)
        Assert.Equal({"Bonus", "275", "False"}, {objEarning.EarningType, objEarning.Amount, CStr(objEarning.IsTaxable)})
        objCanteen.IsTaxable = True
        SalaryStructureManagement.UpdateSalaryDeductable(objCanteen, objError)
        Dim objDeduction As New DeductableDetails With {.SalaryStructureDeductionId = objCanteen.SalaryStructureDeductionId}
        SalaryStructureManagement.GetSalaryDeductableDetailsById(objDeduction, objError)
        Assert.Equal({"Canteen", "100", "True"}, {objDeduction.DeductionType, objDeduction.Amount, CStr(objDeduction.IsTaxable)})

        objBonus.Amount = ""
        SalaryStructureManagement.UpdateSalaryEarnings(objBonus, objError)
        Assert.Equal("Please enter Earning Amount.", objError.Message)
        objCanteen.DeductionType = ""
        SalaryStructureManagement.AddSalaryDeductable(objCanteen, objError)
        Assert.Equal("Please enter Deductable Type.", objError.Message)

        objError.Message = ""
        SalaryStructureManagement.DeleteSalaryEarning(objBonus.SalaryStructureEarningId, objError)
        SalaryStructureManagement.DeleteSalaryDeductable(objCanteen.SalaryStructureDeductionId, objError)
        Dim objView As DataView = Nothing
        SalaryStructureManagement.GetSalaryEarningListBySalaryStructureId(objView, Id, objError)
        Assert.Equal(2, objView.Count)
        SalaryStructureManagement.DeleteSalaryStructure(Id, objError)
        SalaryStructureManagement.GetSalaryEarningListBySalaryStructureId(objView, Id, objError)
        Assert.Equal(0, objView.Count)
        SalaryStructureManagement.GetSalaryDeductableListBySalaryStructureId(objView, Id, objError)
        Assert.Equal(0, objView.Count)
    End Sub

    <Fact>
    Public Sub ImportAddsOrUpdatesByEmployeeCodeAndExportReadsThemBack()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        NewEmployee("E001")
        NewEmployee("E002")
        ' one object reused for every row of the file, as an import loop fills it
        Dim objRow As New SalaryStructure With {.Employee = "E001", .EffectiveDate = "2024-05-01", .Basic = "12000", .HRA = "0", .DA = "0", .Conveyance = "0", .TDS = "0",
            .PF = "0", .PFEmployerContribution = "0", .ESIC = "0", .ESICEmployerContribution = "0", .PT = "0", .OTPerHour = "0", .LOPPerHour = "0", .LTA = ""}
        Assert.Equal("", SalaryStructureManagement.ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "E002"
        objRow.Basic = "9000"
        Assert.Equal("", SalaryStructureManagement.ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "E001"
        objRow.Basic = "13000"
        objRow.DA = ""
        objRow.PFApplicable = True
        Assert.Equal("", SalaryStructureManagement.ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "NOPE"
        Assert.Equal("Employee Code Does not exists.", SalaryStructureManagement.ImportEmployeeSalarySturuture(objRow))

        Dim objView As DataView = Nothing
        SalaryStructureManagement.GetSalaryStructureListForExport(objView, "1=1", "1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"E001 13000", "E002 9000"}, objView.Cast(Of DataRowView).Select(Function(r) r("EmployeeCode") & " " & r("Basic")).ToArray())
        Assert.Equal(#5/1/2024#, objView(0)("EffectiveDate"))
        SalaryStructureManagement.GetSalaryStructureListwithFilterExpression(objView, "EmployeeCode='E001'", "1", objError)
        Assert.True(CBool(objView(0)("PFApplicable")))
    End Sub
End Class
