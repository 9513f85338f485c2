Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Manage.SalaryStructureManagement

''' <summary>
''' Helpers used by the payroll tests. They create employees and flatten a DataView column into one
''' comparable string.
''' </summary>
Public Module PayrollData
    ''' <summary>
    ''' Adds an employee whose name is "N" plus the code, with company, department and category all
    ''' set to 1, and returns the EmployeeId that AddEmployee writes back onto the object. Errors go
    ''' to a throwaway ErrorObj, so a failed add is only seen later as a missing or zero id.
    ''' </summary>
    Public Function PayrollEmployee(ByVal Code As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = "N" & Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}
        EmployeeManagement.AddEmployee(objEmployee, New ErrorObj)
        Return objEmployee.EmployeeId
    End Function

    ''' <summary>
    ''' Joins one column's values with commas, in the view's own row order, so assertions on it also
    ''' check ordering. A DBNull cell would make CStr throw rather than give an empty entry.
    ''' </summary>
    Public Function PayrollColumn(ByVal objView As DataView, ByVal Column As String) As String
        Return String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Column))))
    End Function
End Module

Public Class SalaryStructureTests
    ''' <summary>
    ''' One ErrorObj is handed to every call in a test, so assertions see whatever message the
    ''' latest call that set one left behind. xUnit builds a new class instance per test, so each
    ''' test starts with an empty message.
    ''' </summary>
    Private E As New ErrorObj With {.Message = ""}
    ''' <summary>
    ''' Reassigned by each list call that fills it, so every assertion reads the result of the most
    ''' recent list call only.
    ''' </summary>
    Private V As DataView

    ''' <summary>
    ''' A structure with PF and OT applicable and Basic, DA, PF, employer PF and OT rate filled.
    ''' HRA, TDS and the other amounts are left unset.
    ''' </summary>
    Private Shared Function Salary(ByVal EmployeeId As Integer, ByVal EffectiveDate As String) As SalaryStructure
        Return New SalaryStructure With {.EmployeeId = EmployeeId, .EffectiveDate = EffectiveDate, .Basic = "10000", .DA = "500",
            .PFApplicable = True, .PF = "1200", .PFEmployerContribution = "1300", .OTApplicable = True, .OTPerHour = "50"}
    End Function

    ''' <summary>
    ''' The second structure leaves every flag at False and its optional amounts empty, so it is the
    ''' only row that can match the all-zero query. The first structure's PF of 1200 keeps it out.
    ''' </summary>
    <Fact>
    Public Sub StructuresKeepOnlyApplicableAmountsAndOnePerEmployeeAndMonth()
        Dim FileName As String = TestDatabase.Fresh()
        Dim e1 As Integer = PayrollEmployee("E001"), e2 As Integer = PayrollEmployee("E002")
        Dim s1 As SalaryStructure = Salary(e1, "2024-04-01")
        AddSalaryStructure(s1, E)
        ' nothing applicable, amounts left empty: stored as 0
        Dim s2 As New SalaryStructure With {.EmployeeId = e2, .EffectiveDate = "2024-04-01", .Basic = "8000", .HRA = "", .PF = "",
            .PFEmployerContribution = "", .ESICEmployerContribution = "", .OTPerHour = "", .LOPPerHour = ""}
        AddSalaryStructure(s2, E)
        Assert.Equal("", E.Message)
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from SalaryStructures where HRA=0 and PF=0 and PFEmployerContribution=0 and ESICEmployerContribution=0 and OTPerHour=0 and LOP=0").Rows.Count)

        ' SalaryStructureId was written back onto s1 by AddSalaryStructure, so the read targets
        ' the row just stored.
        Dim objRead As New SalaryStructure With {.SalaryStructureId = s1.SalaryStructureId}
        GetSalaryStructureDetailsById(objRead, E)
        ' HRA, never set on s1, comes back as "0", while TDS comes back as Nothing. So unset
        ' amounts are not all read back the same way.
        Assert.Equal({"2024-04-01", "0", "500", "1200", "1300", "50", Nothing}, {objRead.EffectiveDate, objRead.HRA, objRead.DA, objRead.PF, objRead.PFEmployerContribution, objRead.OTPerHour, objRead.TDS})
        ' The filter uses a #date# literal and matches both April structures. The rows come back
        ' ordered by employee code.
        GetSalaryStructureListwithFilterExpression(V, "EffectiveDate=#2024-04-01#", "1", E)
        Assert.Equal("E001,E002", PayrollColumn(V, "EmployeeCode"))

        ' A second structure for the same employee and the same effective date is refused rather
        ' than stored.
        AddSalaryStructure(Salary(e1, "2024-04-01"), E)
        Assert.Equal("Salary Structure Already Exists for specified Month.", E.Message)
        ' Validation runs on update too. A non-numeric Basic gives this message.
        s2.Basic = "abc"
        UpdateSalaryStructure(s2, E)
        Assert.Equal("Basic salary should be Numeric only.", E.Message)
        ' objRead holds the full stored record, so updating it changes only Basic and keeps every
        ' other field as read.
        objRead.Basic = "11000"
        UpdateSalaryStructure(objRead, E)
        ' One row for e1 with Basic 11000 shows the update applied and the refused duplicate was
        ' not added.
        GetSalaryStructureListByEmployeeId(V, e1, E)
        Assert.Equal("11000", PayrollColumn(V, "Basic"))

        ' no Manage method writes bank names
        TestDatabase.Query(FileName, "update SalaryStructures set BankName=case EmployeeId when " & e1 & " then 'State Bank' else '' end")
        ' Only the non-empty bank name is returned. The other structure's empty name is left out
        ' of the list.
        Dim objBanks As New ArrayList
        GetBankNameFromSalaryStructure(objBanks, E)
        Assert.Equal({"State Bank"}, objBanks.ToArray())
    End Sub

    ''' <summary>
    ''' The amounts are written with a dot as decimal separator, while every call runs inside
    ''' UnderGermanCulture. The stored doubles must still keep their fractions, both on add and on
    ''' each update.
    ''' </summary>
    <Fact>
    Public Sub AmountsKeepTheirFractionsUnderACommaCulture()
        Dim FileName As String = TestDatabase.Fresh()
        Dim s As SalaryStructure = Salary(PayrollEmployee("E001"), "2024-04-01")
        s.Basic = "10000.5"
        Dim objBonus As New EarningDetails With {.EarningType = "Bonus", .Amount = "250.5"}
        Dim objLoan As New DeductableDetails With {.DeductionType = "Loan", .Amount = "100.25"}
        ' One earning line and one deduction line are joined to the structure, so the query yields
        ' exactly one row. Its values come back as Doubles in the order Basic, OTPerHour, earning
        ' amount, deduction amount.
        Dim Sql As String = "select s.Basic, s.OTPerHour, e.Amount, d.Amount from SalaryStructures s join SalaryStructureEarnings e on e.SalaryStructureId=s.SalaryStructureId join SalaryStructureDeductions d on d.SalaryStructureId=s.SalaryStructureId"
        UnderGermanCulture(
            Sub()
                AddSalaryStructure(s, E)
                ' Earning and deduction lines are tied to the structure through the id that
                ' AddSalaryStructure assigned to s.
                objBonus.SalaryStructureId = s.SalaryStructureId
                AddSalaryEarning(objBonus, E)
                objLoan.SalaryStructureId = s.SalaryStructureId
                AddSalaryDeductable(objLoan, E)
                ' OTPerHour is 50 from the Salary helper. The others keep their .5 and .25
                ' fractions.
                Assert.Equal({10000.5, 50.0, 250.5, 100.25}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
                ' Each update method is checked separately, so the fraction must survive the
                ' structure, earning and deduction update paths alike.
                s.OTPerHour = "52.5"
                UpdateSalaryStructure(s, E)
                objBonus.Amount = "275.75"
                UpdateSalaryEarnings(objBonus, E)
                objLoan.Amount = "90.5"
                UpdateSalaryDeductable(objLoan, E)
                Assert.Equal({10000.5, 52.5, 275.75, 90.5}, TestDatabase.Query(FileName, Sql).Rows(0).ItemArray)
            End Sub)
    End Sub

    ''' <summary>
    ''' Bonus is added twice, so two lines of the same earning type can coexist. objBonus and
    ''' objCanteen keep only the last line added in each loop, which the later updates and deletes
    ''' target.
    ''' </summary>
    <Fact>
    Public Sub EarningAndDeductionLinesBelongToTheirStructure()
        TestDatabase.Fresh()
        Dim s As SalaryStructure = Salary(PayrollEmployee("E001"), "2024-04-01")
        AddSalaryStructure(s, E)
        Dim Id As Integer = s.SalaryStructureId
        Dim objBonus As EarningDetails, objCanteen As DeductableDetails
        For Each Type As String In {"Allowance", "Bonus", "Bonus"}
            objBonus = New EarningDetails With {.SalaryStructureId = Id, .EarningType = Type, .Amount = "250"}
            AddSalaryEarning(objBonus, E)
        Next
        For Each Type As String In {"Loan", "Canteen"}
            objCanteen = New DeductableDetails With {.SalaryStructureId = Id, .DeductionType = Type, .Amount = "100"}
            AddSalaryDeductable(objCanteen, E)
        Next
        ' Both type lists are appended to one ArrayList. The result shows earning types come back
        ' once each despite the repeated Bonus, and deduction types come back sorted: Loan was
        ' added before Canteen.
        Dim objTypes As New ArrayList
        GetEarningType(objTypes, E)
        GetDeductionType(objTypes, E)
        Assert.Equal({"Allowance", "Bonus", "Canteen", "Loan"}, objTypes.ToArray())

        objBonus.Amount = "275"
        objBonus.IsTaxable = True
        UpdateSalaryEarnings(objBonus, E)
        objCanteen.IsTaxable = True
        UpdateSalaryDeductable(objCanteen, E)
        ' Reading by the id written back on add gives the second Bonus line, now 275 and taxable.
        Dim objEarning As New EarningDetails With {.SalaryStructureEarningId = objBonus.SalaryStructureEarningId}
        GetSalaryEarningDetailsById(objEarning, E)
        Dim objDeduction As New DeductableDetails With {.SalaryStructureDeductionId = objCanteen.SalaryStructureDeductionId}
        GetSalaryDeductableDetailsById(objDeduction, E)
        Assert.Equal("", E.Message)
        Assert.Equal({"Bonus", "275", "True", "Canteen", "True"}, {objEarning.EarningType, objEarning.Amount, CStr(objEarning.IsTaxable), objDeduction.DeductionType, CStr(objDeduction.IsTaxable)})

        ' objCanteen still carries its old id and amount, so the empty type alone causes the
        ' refusal.
        objCanteen.DeductionType = ""
        AddSalaryDeductable(objCanteen, E)
        Assert.Equal("Please enter Deductable Type.", E.Message)

        ' Only the second Bonus line and the Canteen line go. The first Bonus and the Allowance
        ' remain.
        DeleteSalaryEarning(objBonus.SalaryStructureEarningId, E)
        DeleteSalaryDeductable(objCanteen.SalaryStructureDeductionId, E)
        GetSalaryEarningListBySalaryStructureId(V, Id, E)
        Assert.Equal("Allowance,Bonus", PayrollColumn(V, "EarningType"))
        GetSalaryDeductableListBySalaryStructureId(V, Id, E)
        Assert.Equal("Loan", PayrollColumn(V, "DeductionType"))
        ' Deleting the structure also removes its deduction lines, leaving the list empty.
        DeleteSalaryStructure(Id, E)
        GetSalaryDeductableListBySalaryStructureId(V, Id, E)
        Assert.Equal(0, V.Count)
    End Sub

    ''' <summary>
    ''' ImportEmployeeSalarySturuture returns an empty string on success or the error text. Rows are
    ''' matched to employees by the code in Employee, and a row for an existing employee and date
    ''' updates that structure instead of adding one.
    ''' </summary>
    <Fact>
    Public Sub ImportAddsOrUpdatesByEmployeeCodeAndExportReadsThemBack()
        TestDatabase.Fresh()
        PayrollEmployee("E001")
        PayrollEmployee("E002")
        ' one object reused for every row of the file
        Dim objRow As New SalaryStructure With {.Employee = "E001", .EffectiveDate = "2024-05-01", .Basic = "12000"}
        Assert.Equal("", ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "E002"
        objRow.Basic = "9000"
        Assert.Equal("", ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "E001"
        objRow.Basic = "13000"
        objRow.PFApplicable = True
        ' Same code and date as the first row, so E001's structure is updated to 13000 rather than
        ' duplicated. PFApplicable stays True on the reused object for any later row.
        Assert.Equal("", ImportEmployeeSalarySturuture(objRow))
        objRow.Employee = "NOPE"
        Assert.Equal("Employee Code Does not exists.", ImportEmployeeSalarySturuture(objRow))

        ' The export lists one row per employee in code order, with EffectiveDate typed as a Date.
        GetSalaryStructureListForExport(V, "1=1", "1", E)
        Assert.Equal("", E.Message)
        Assert.Equal("E001,E002 13000,9000", PayrollColumn(V, "EmployeeCode") & " " & PayrollColumn(V, "Basic"))
        Assert.Equal(#5/1/2024#, V(0)("EffectiveDate"))
        ' Only E001 matches, because its PFApplicable was set by the third import, while E002 was
        ' imported before the flag was set.
        GetSalaryStructureListwithFilterExpression(V, "PFApplicable=-1", "1", E)
        Assert.Equal("E001", PayrollColumn(V, "EmployeeCode"))
    End Sub
End Class
