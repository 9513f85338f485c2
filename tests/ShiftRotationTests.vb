Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class ShiftRotationTests
    ''' <summary>
    ''' Sundays are marked weekly off with "-1" and Saturdays left working with "0". WhichSaturDay
    ''' is "Every".
    ''' </summary>
    Private Shared Function Roster(ByVal Name As String, ByVal RotationType As String, ByVal BeginDay As Date, ByVal EndDay As Date, ByVal Shiftidlist As String) As ShiftRotationMaster
        Return New ShiftRotationMaster With {.ShiftRotationMasterName = Name, .ShiftRotationMasterType = RotationType, .BeginDay = BeginDay, .EndDay = EndDay, .Shiftidlist = Shiftidlist,
            .SundayWeeklyOff = "-1", .WeeklyOff1 = "Sunday", .SaturdayWeeklyOff = "0", .WeeklyOff2 = "Saturday", .WhichSaturDay = "Every"}
    End Function

    ''' <summary>The dated rows of a table as "day:shift" in date order.</summary>
    Private Shared Function Rotation(ByVal FileName As String, ByVal Table As String, ByVal Filter As String) As String
        ' The filter is pasted into the SQL as written, and only the day of month is kept, so a
        ' range crossing a month end shows its days wrapping, as in 30 followed by 1.
        Dim objTable As DataTable = TestDatabase.Query(FileName, "select ShiftDate, ShiftId from " & Table & " where " & Filter & " order by ShiftDate")
        Return String.Join(",", objTable.Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)).Day & ":" & r(1)))
    End Function

    <Fact>
    Public Sub RosterMastersAreKeptAndALoadedWeeklyRosterGivesWeeklyOffOnSundays()
        ' The roster week runs from Monday 4 March to Sunday 10 March 2024, with one listed shift
        ' per day.
        Dim FileName As String = ShiftTests.FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Wk A", "Weekly", #3/4/2024#, #3/10/2024#, "5,5,5,5,5,6,6"), objError)
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Month B", "Monthly", #3/1/2024#, #3/31/2024#, "6"), objError)
        Assert.Equal("", objError.Message)
        ' Id 1 is the first roster added to the fresh database.
        Dim objRead As New ShiftRotationMaster With {.ShiftRotationMasterId = 1}
        ShiftRotationMasterManagement.GetShiftRotationDetailsById(objRead, objError)
        With objRead
            Assert.Equal("Wk A Weekly 2024-03-04 2024-03-10 -1 Sunday 0 Saturday Every", String.Join(" ", .ShiftRotationMasterName, .ShiftRotationMasterType, .BeginDay.ToString("yyyy-MM-dd"), .EndDay.ToString("yyyy-MM-dd"), .SundayWeeklyOff, .WeeklyOff1, .SaturdayWeeklyOff, .WeeklyOff2, .WhichSaturDay))
            .ShiftRotationMasterName = "Week A"
        End With
        ShiftRotationMasterManagement.UpdateShiftRotation(objRead, objError)
        Dim objList As New ArrayList
        ShiftRotationMasterManagement.GetShiftRosterNamesList(objList, objError)
        ' Names come back ordered by name, not by id, and show the rename.
        Assert.Equal("2:Month B,1:Week A", ShiftTests.Names(objList))

        ' A trailing space does not make the name distinct from the renamed "Week A".
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Week A ", "Weekly", #3/4/2024#, #3/10/2024#, "5"), objError)
        Assert.Equal("Shift Rotation Master Name is already exists.", objError.Message)
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Wk C", "Weekly", #3/10/2024#, #3/4/2024#, "5"), objError)
        Assert.Equal("BeginDay should not be greater than EndDay", objError.Message)
        objError.Message = ""
        ' Generating twice still leaves seven rows, so earlier rows are replaced rather than
        ' added. Days 4 to 8 keep shift 5, Saturday 9 keeps its listed 6, and Sunday 10, marked
        ' off, gets shift 1 instead of 6.
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRead, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRead, objError)
        Assert.Equal("4:5,5:5,6:5,7:5,8:5,9:6,10:1", Rotation(FileName, "ShiftRotationMasterShifts", "1=1"))
        ' Deleting the roster also removes its generated days. Month B never generated any, so the
        ' whole table is empty.
        ShiftRotationMasterManagement.DeleteShiftRotation(1, objError)
        Dim objView As DataView = Nothing
        ShiftRotationMasterManagement.GetShiftRotationDetails(objView, objError)
        Assert.Equal("Month B", ShiftTests.Column(objView, "ShiftRotationMasterName"))
        Assert.Equal("", Rotation(FileName, "ShiftRotationMasterShifts", "1=1"))
    End Sub

    <Fact>
    Public Sub MonthlyAndDailyRotationsFollowTheChosenWeeklyOffs()
        Dim FileName As String = ShiftTests.FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        ' Only Saturdays and Sundays of March 2024 are compared: Saturdays 2, 9, 16, 23 and 30,
        ' and Sundays 3, 10, 17, 24 and 31. A Saturday that is off gets shift 1 like every Sunday,
        ' and a working one keeps shift 5. "2nd" frees Saturday 9, "Alt(2,4)" frees 9 and 23, and
        ' "Alt(1,3,5)" frees 2, 16 and 30. Only the start of each sequence is checked.
        For Each objCase In New Dictionary(Of String, String) From {{"Every", "2:1,3:1,9:1,10:1"}, {"2nd", "2:5,3:1,9:1,10:1"}, {"Alt(2,4)", "2:5,3:1,9:1,10:1,16:5,17:1,23:1"}, {"Alt(1,3,5)", "2:1,3:1,9:5,10:1,16:1,17:1,23:5,24:1,30:1"}}
            Dim objRoster As ShiftRotationMaster = Roster("M " & objCase.Key.Replace(",", ""), "Monthly", #3/1/2024#, #3/31/2024#, String.Join(",", Enumerable.Repeat("5", 31)))
            objRoster.SaturdayWeeklyOff = "-1"
            objRoster.WhichSaturDay = objCase.Key
            ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
            ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
            Dim Days As String = Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=" & objRoster.ShiftRotationMasterId & " and strftime('%w', ShiftDate) in ('0','6')")
            Assert.StartsWith(objCase.Value, Days)
        Next
        ' With Sunday no longer off, the range crossing from March into April gives the listed
        ' days, and 31 March, a Sunday, gets no row.
        Dim objDaily As ShiftRotationMaster = Roster("Daily", "Daily", #3/27/2024#, #4/2/2024#, "5,6,0,6,5,6,5")
        objDaily.SundayWeeklyOff = "0"
        ShiftRotationMasterManagement.AddShiftRotation(objDaily, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objDaily, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal("27:6,28:5,29:5,30:6,1:5,2:6", Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=" & objDaily.ShiftRotationMasterId))
    End Sub

    <Fact>
    Public Sub ARosterIsCopiedToItsEmployeesAndFollowsAChange()
        Dim FileName As String = ShiftTests.FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objRoster As ShiftRotationMaster = Roster("Wk A", "Weekly", #3/4/2024#, #3/10/2024#, "5,5,5,5,5,6,6")
        ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
        ' Each employee is given roster 1, and its generated days are copied to them. The direct
        ' insert into EmployeeShiftRosters records the membership that GetShiftRosterMembers and
        ' the delete check read.
        For Each Code As String In {"E001", "E002"}
            Dim objEmployee As New Employee With {.EmployeeName = Code, .EmployeeCode = Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}
            EmployeeManagement.AddEmployee(objEmployee, objError)
            objEmployee.ShiftRosterId = 1
            ShiftRotationMasterManagement.AddEmployeeShiftFromRosters(objEmployee, objError)
            Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
                objConnection.Open()
                Call New SqliteCommand("insert into EmployeeShiftRosters(ShiftRosterId, EmployeeId, RecordStatus) values(1, " & objEmployee.EmployeeId & ", 1)", objConnection).ExecuteNonQuery()
            End Using
        Next
        Assert.Equal("", objError.Message)
        Assert.Equal("4:5,5:5,6:5,7:5,8:5,9:6,10:1", Rotation(FileName, "EmpShiftFromRosters", "EmployeeId=1"))
        Dim objView As DataView = Nothing
        ShiftRotationMasterManagement.GetShiftRosterMembers(1, objView, objError)
        Assert.Equal("E001,E002", ShiftTests.Column(objView, "EmployeeCode"))

        ' The master days are regenerated first, and then UpdateEmployeeShiftFromRosters carries
        ' them to the members. Sunday 10 stays on shift 1.
        objRoster.Shiftidlist = "6,6,6,6,6,6,6"
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
        ShiftRotationMasterManagement.UpdateEmployeeShiftFromRosters(objRoster, objError)
        Assert.Equal("4:6,5:6,6:6,7:6,8:6,9:6,10:1", Rotation(FileName, "EmpShiftFromRosters", "EmployeeId=2"))
        ' A roster with members cannot be deleted, and the refusal comes back as this message.
        ShiftRotationMasterManagement.DeleteShiftRotation(1, objError)
        Assert.Equal("Can not delete.Employee exists for this Shift Roster.", objError.Message)
        ' An employee with only EmployeeId set drops the table from two copied weeks, fourteen
        ' rows, to seven.
        ShiftRotationMasterManagement.AddEmployeeShiftFromRosters(New Employee With {.EmployeeId = 1}, objError)
        Assert.Equal(7, TestDatabase.Query(FileName, "select * from EmpShiftFromRosters").Rows.Count)
    End Sub
End Class
