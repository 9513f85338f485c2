Imports Mono.Data.Sqlite
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class ShiftRotationTests
    ''' <summary>A fresh database with shifts 5 and 6 beside the reserved ones.</summary>
    Private Shared Function FreshWithShifts() As String
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ShiftManagement.AddShift(ShiftTests.NewShift("Morning", "06:00", "14:00"), objError)
        ShiftManagement.AddShift(ShiftTests.NewShift("Evening", "14:00", "22:00"), objError)
        Assert.Equal("", objError.Message)
        Return FileName
    End Function

    Private Shared Function Roster(ByVal Name As String, ByVal RotationType As String, ByVal BeginDay As Date, ByVal EndDay As Date, ByVal Shiftidlist As String) As ShiftRotationMaster
        Return New ShiftRotationMaster With {.ShiftRotationMasterName = Name, .ShiftRotationMasterType = RotationType, .BeginDay = BeginDay, .EndDay = EndDay, .Shiftidlist = Shiftidlist,
            .SundayWeeklyOff = "-1", .WeeklyOff1 = "Sunday", .SaturdayWeeklyOff = "0", .WeeklyOff2 = "Saturday", .WhichSaturDay = "Every"}
    End Function

    ''' <summary>The generated rotation of a master as "day:shift" pairs in date order.</summary>
    Private Shared Function Rotation(ByVal FileName As String, ByVal Table As String, ByVal Filter As String) As String
        Dim objTable As DataTable = TestDatabase.Query(FileName, "select ShiftDate, ShiftId from " & Table & " where " & Filter & " order by ShiftDate")
        Return String.Join(",", objTable.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("ShiftDate")).Day & ":" & r("ShiftId")))
    End Function

    <Fact>
    Public Sub RosterMastersAreKeptAndLoadedAsSaved()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objRoster As ShiftRotationMaster = Roster("Wk A", "Weekly", #3/4/2024#, #3/10/2024#, "5,5,5,5,5,6,6")
        ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Month B", "Monthly", #3/1/2024#, #3/31/2024#, "6"), objError)
        Assert.Equal("", objError.Message)

        Dim objRead As New ShiftRotationMaster With {.ShiftRotationMasterId = objRoster.ShiftRotationMasterId}
        ShiftRotationMasterManagement.GetShiftRotationDetailsById(objRead, objError)
        Assert.Equal({"Wk A", "Weekly", "2024-03-04", "2024-03-10", "-1", "0", "Sunday", "Every"}, {objRead.ShiftRotationMasterName, objRead.ShiftRotationMasterType, objRead.BeginDay.ToString("yyyy-MM-dd"), objRead.EndDay.ToString("yyyy-MM-dd"), objRead.SundayWeeklyOff, objRead.SaturdayWeeklyOff, objRead.WhichDayWeeklyOff1, objRead.WhichSaturDay})
        Assert.StartsWith("5,5,5,5,5,6,6,0,", objRead.Shiftidlist)
        objRead.ShiftRotationMasterName = "Week A"
        objRead.EndDay = #3/17/2024#
        ShiftRotationMasterManagement.UpdateShiftRotation(objRead, objError)
        Dim objList As New ArrayList
        ShiftRotationMasterManagement.GetShiftRosterNamesList(objList, objError)
        Assert.Equal("2:Month B,1:Week A", ShiftTests.Names(objList))
        Assert.Equal("2024-03-17", CDate(TestDatabase.Query(FileName, "select EndDay from ShiftRotationMasters where ShiftRotationMasterId=1").Rows(0)(0)).ToString("yyyy-MM-dd"))

        ShiftRotationMasterManagement.AddShiftRotation(Roster("Week A", "Weekly", #3/4/2024#, #3/10/2024#, "5"), objError)
        Assert.Equal("Shift Rotation Master Name is already exists.", objError.Message)
        ShiftRotationMasterManagement.AddShiftRotation(Roster("Wk C", "Weekly", #3/10/2024#, #3/4/2024#, "5"), objError)
        Assert.Equal("BeginDay should not be greater than EndDay", objError.Message)

        objError.Message = ""
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRead, objError)
        ShiftRotationMasterManagement.DeleteShiftRotation(objRead.ShiftRotationMasterId, objError)
        Assert.Equal("", objError.Message)
        Dim objView As DataView = Nothing
        ShiftRotationMasterManagement.GetShiftRotationDetails(objView, objError)
        Assert.Equal({"Month B"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("ShiftRotationMasterName"))).ToArray())
        Assert.Equal("del_Week A", TestDatabase.Query(FileName, "select ShiftRotationMasterName from ShiftRotationMasters where ShiftRotationMasterId=1").Rows(0)(0))
        Assert.Equal("", Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=1"))
    End Sub

    <Fact>
    Public Sub AWeeklyRosterGivesWeeklyOffOnSundaysAndALoadedRosterRegeneratesTheSameDates()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objRoster As ShiftRotationMaster = Roster("Wk A", "Weekly", #3/4/2024#, #3/10/2024#, "5,5,5,5,5,6,6")
        ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
        Assert.Equal("", objError.Message)
        Const Expected As String = "4:5,5:5,6:5,7:5,8:5,9:6,10:1"
        Assert.Equal(Expected, Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=1"))

        Dim objRead As New ShiftRotationMaster With {.ShiftRotationMasterId = 1}
        ShiftRotationMasterManagement.GetShiftRotationDetailsById(objRead, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRead, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(Expected, Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=1"))
    End Sub

    <Fact>
    Public Sub WeeklyOffsFollowTheChosenSaturdaysForEveryRotationType()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Saturdays As New Dictionary(Of String, String) From {
            {"Every", "2:1,9:1,16:1,23:1,30:1"}, {"3rd", "2:5,9:5,16:1,23:5,30:5"},
            {"Alt(2,4)", "2:5,9:1,16:5,23:1,30:5"}, {"Alt(1,3,5)", "2:1,9:5,16:1,23:5,30:1"}}
        Dim Id As Integer = 0
        For Each objCase In Saturdays
            Dim objRoster As ShiftRotationMaster = Roster("M " & objCase.Key.Replace(",", " "), "Monthly", #3/1/2024#, #3/31/2024#, String.Join(",", Enumerable.Repeat("5", 31)))
            objRoster.SaturdayWeeklyOff = "-1"
            objRoster.WhichSaturDay = objCase.Key
            ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
            ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
            Assert.Equal("", objError.Message)
            Assert.Equal(objCase.Value, Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=" & objRoster.ShiftRotationMasterId & " and strftime('%w', ShiftDate)='6'"))
            Assert.Equal("3:1,10:1,17:1,24:1,31:1", Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=" & objRoster.ShiftRotationMasterId & " and strftime('%w', ShiftDate)='0'"))
            Id = objRoster.ShiftRotationMasterId
        Next

        ' Daily: a seven-shift cycle that starts again on the 1st of each month; Sunday weekly off not chosen.
        Dim objDaily As ShiftRotationMaster = Roster("Daily", "Daily", #3/27/2024#, #4/2/2024#, "5,6,0,6,5,6,5")
        objDaily.SundayWeeklyOff = "0"
        ShiftRotationMasterManagement.AddShiftRotation(objDaily, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objDaily, objError)
        Assert.Equal("27:6,28:5,29:5,30:6,1:5,2:6", Rotation(FileName, "ShiftRotationMasterShifts", "ShiftRotationMasterId=" & objDaily.ShiftRotationMasterId))
    End Sub

    <Fact>
    Public Sub ARosterIsCopiedToItsEmployeesAndFollowsAChange()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objRoster As ShiftRotationMaster = Roster("Wk A", "Weekly", #3/4/2024#, #3/10/2024#, "5,5,5,5,5,6,6")
        ShiftRotationMasterManagement.AddShiftRotation(objRoster, objError)
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
        Dim Ids As New List(Of Integer)
        For Each Code As String In {"E001", "E002"}
            Dim objEmployee As New Employee With {.EmployeeName = "Name " & Code, .EmployeeCode = Code, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1}
            EmployeeManagement.AddEmployee(objEmployee, objError)
            Ids.Add(objEmployee.EmployeeId)
            objEmployee.ShiftRosterId = objRoster.ShiftRotationMasterId
            ShiftRotationMasterManagement.AddEmployeeShiftFromRosters(objEmployee, objError)
            Using objConnection As New SqliteConnection("Data Source=" & FileName & ";Version=3")
                objConnection.Open()
                Call New SqliteCommand("insert into EmployeeShiftRosters(ShiftRosterId, EmployeeId, RecordStatus) values(1, " & objEmployee.EmployeeId & ", 1)", objConnection).ExecuteNonQuery()
            End Using
        Next
        Assert.Equal("", objError.Message)
        Assert.Equal("4:5,5:5,6:5,7:5,8:5,9:6,10:1", Rotation(FileName, "EmpShiftFromRosters", "EmployeeId=" & Ids(0)))
        Dim objView As DataView = Nothing
        ShiftRotationMasterManagement.GetShiftRosterMembers(1, objView, objError)
        Assert.Equal({"E001", "E002"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("EmployeeCode"))).ToArray())

        objRoster.Shiftidlist = "6,6,6,6,6,6,6"
        ShiftRotationMasterManagement.AddUpdateShiftRotationMasterShifts(objRoster, objError)
        ShiftRotationMasterManagement.UpdateEmployeeShiftFromRosters(objRoster, objError)
        Assert.Equal("", objError.Message)
        For Each EmployeeId As Integer In Ids
            Assert.Equal("4:6,5:6,6:6,7:6,8:6,9:6,10:1", Rotation(FileName, "EmpShiftFromRosters", "EmployeeId=" & EmployeeId))
        Next
        ShiftRotationMasterManagement.DeleteShiftRotation(objRoster.ShiftRotationMasterId, objError)
        Assert.Equal("Can not delete.Employee exists for this Shift Roster.", objError.Message)

        ShiftRotationMasterManagement.AddEmployeeShiftFromRosters(New Employee With {.EmployeeId = Ids(0), .ShiftRosterId = 0}, objError)
        Assert.Equal("", Rotation(FileName, "EmpShiftFromRosters", "EmployeeId=" & Ids(0)))
    End Sub
End Class
