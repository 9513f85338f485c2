Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>Leave: the yearly balance check, overlapping leave split around a new one, lists and the yearly summary.</summary>
Public Class LeaveTests
    ''' <summary>
    ''' Each test gets a new database with the same two employees that EntriesTests uses.
    ''' </summary>
    Private FileName As String = EntriesTests.TwoEmployees()
    Private objError As New ErrorObj With {.Message = ""}
    ''' <summary>
    ''' AddLeaveEntry fills this with the ids of employees whose leave would overrun their balance,
    ''' and those leaves are not stored.
    ''' </summary>
    Private Negative As New ArrayList
    ''' <summary>
    ''' Sets the LeaveStatus for the next Add. Tests switch it between HalfDay and FullDay.
    ''' </summary>
    Private Status As String = "FullDay"

    ''' <summary>
    ''' Runs before each test, so every fresh database holds these leave types.
    ''' </summary>
    Public Sub New()
        ' types 3 CL and 4 SL (12 a year), 5 ML (women only, 10), 6 LOP (no balance kept)
        TestDatabase.Query(FileName, "insert into LeaveTypes values (3,'CL','All',12,0),(4,'SL','All',12,0),(5,'ML','Female',10,0),(6,'LOP','All',0,-1)")
    End Sub

    ''' <summary>
    ''' Adds approved leave for each listed employee. Negative is cleared first so it holds only
    ''' this call's refusals, but objError is not cleared.
    ''' </summary>
    Private Function Add(ByVal TypeId As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Remarks As String, ParamArray EmployeeIds() As Integer) As LeaveEntry
        Dim objLeave As New LeaveEntry With {.LeaveTypeId = TypeId, .LeaveStatus = Status, .FromDate = FromDate, .ToDate = ToDate, .IsApproved = True, .ApprovedBy = "mgr", .Remarks = Remarks, .LastModifiedBy = "admin"}
        objLeave.EmployeeList.AddRange(EmployeeIds)
        Negative.Clear()
        LeaveEntryManagement.AddLeaveEntry(objLeave, Negative, objError)
        Return objLeave
    End Function

    ''' <summary>
    ''' IsApproved*1 turns the stored flag into a number, so approved leave reads as -1.
    ''' </summary>
    Private Function Rows(ByVal EmployeeId As Integer) As String()
        Return TestDatabase.Query(FileName, "select LeaveTypeId, substr(FromDate,6,5), substr(ToDate,6,5), IsApproved*1, ApprovedBy, Remarks from LeaveEntries where EmployeeId=" & EmployeeId & " order by FromDate").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub LeaveIsRecordedWithinTheYearlyLimit()
        Dim objLeave As LeaveEntry = Add(3, #3/4/2024#, #3/5/2024#, "trip", 1, 2)
        ' Writes rows 1 and 2 for employees 1 and 2. The object carries the last id.
        Assert.Equal(2, objLeave.LeaveEntryId)
        ' The 2 days already taken plus these 11 make 13 CL days, which is over 12, so both
        ' employees are refused. As the row checks below show, nothing is written.
        Add(3, #3/10/2024#, #3/20/2024#, "long", 1, 2)
        Assert.Equal({1, 2}, Negative.Cast(Of Integer).ToArray())
        Add(3, #3/10/2024#, #3/9/2024#, "", 1)
        Assert.Equal("ToDate Should be Greater Than FromDate.", objError.Message)
        objError.Message = ""

        Dim objRead As New LeaveEntry With {.LeaveEntryId = 1}
        LeaveEntryManagement.GetLeaveEntryDetailsById(objRead, objError)
        Assert.Equal({"1", "3", "-1", "trip", "2024-03-05"}, {CStr(objRead.EmployeeId), CStr(objRead.LeaveTypeId), CStr(objRead.IsApproved), objRead.Remarks, objRead.ToDate.ToString("yyyy-MM-dd")})
        objRead.LeaveEntryId = 1
        objRead.ToDate = #3/6/2024#
        objRead.Remarks = "trip, longer"
        LeaveEntryManagement.UpdateLeaveEntryById(objRead, objError)
        LeaveEntryManagement.DeleteLeaveEntryById(New ArrayList From {2}, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"3 03-04 03-06 -1 mgr trip, longer"}, Rows(1))
        Assert.Empty(Rows(2))
    End Sub

    <Fact>
    Public Sub TheBalanceCountsPartDaysTheEmployeesOwnLimitAndGender()
        Status = "HalfDay"
        ' Half days count half: these 20 days make 10, and the two full days of 02-01..02-02 bring
        ' employee 1 to exactly 12, which is still allowed.
        Add(3, #1/1/2024#, #1/20/2024#, "", 1)
        Status = "FullDay"
        Add(3, #2/1/2024#, #2/2/2024#, "", 1)
        Assert.Empty(Negative)
        ' One more day makes 13, so this leave is refused and does not appear in the rows below.
        Add(3, #2/5/2024#, #2/5/2024#, "", 1)
        Assert.Equal({1}, Negative.Cast(Of Integer).ToArray())

        ' This row for employee 2 and type 4 in 2024 lowers employee 2's SL allowance. Two days
        ' then overrun it, while employee 1 keeps the type's 12.
        TestDatabase.Query(FileName, "insert into EmployeeLeaves values (2, 4, 2024, 1)")
        Add(4, #2/5/2024#, #2/6/2024#, "", 1, 2)
        Assert.Equal({2}, Negative.Cast(Of Integer).ToArray())
        ' ML is for women only, so male employee 2 is refused and female employee 1 is not.
        Add(5, #3/1/2024#, #3/2/2024#, "", 1, 2)
        Assert.Equal({2}, Negative.Cast(Of Integer).ToArray())
        ' LOP keeps no balance, so even 30 days pass.
        Add(6, #4/1/2024#, #4/30/2024#, "", 2)
        Assert.Empty(Negative)
        ' Balance refusals go to Negative, not to objError.
        Assert.Equal("", objError.Message)
        Assert.Equal({"3 01-01 01-20 -1 mgr ", "3 02-01 02-02 -1 mgr ", "4 02-05 02-06 -1 mgr ", "5 03-01 03-02 -1 mgr "}, Rows(1))
        Assert.Equal({"6 04-01 04-30 -1 mgr "}, Rows(2))
    End Sub

    <Fact>
    Public Sub NewLeaveSplitsTrimsOrReplacesTheLeaveItOverlaps()
        ' Sets up four LOP leaves with gaps between them.
        Add(6, #3/1/2024#, #3/10/2024#, "flu", 1)
        Add(6, #3/12/2024#, #3/14/2024#, "a", 1)
        Add(6, #3/16/2024#, #3/17/2024#, "b", 1)
        Add(6, #3/19/2024#, #3/22/2024#, "c", 1)
        ' 03-04..03-05 falls inside flu and splits it into 03-01..03-03 and 03-06..03-10.
        Add(3, #3/4/2024#, #3/5/2024#, "trip", 1)
        ' 03-13..03-20 cuts a back to 03-12, removes b, which lies inside, and makes c start at
        ' 03-21.
        Add(3, #3/13/2024#, #3/20/2024#, "visit", 1)
        Assert.Equal("", objError.Message)
        Assert.Equal({"6 03-01 03-03 -1 mgr flu", "3 03-04 03-05 -1 mgr trip", "6 03-06 03-10 -1 mgr flu", "6 03-12 03-12 -1 mgr a", "3 03-13 03-20 -1 mgr visit", "6 03-21 03-22 -1 mgr c"}, Rows(1))
    End Sub

    <Fact>
    Public Sub OneDayIsTakenOutOfALeave()
        Add(6, #3/1/2024#, #3/10/2024#, "flu", 1)
        Add(6, #3/5/2024#, #3/5/2024#, "", 2)
        ' 03-05 splits flu into 03-01..03-04 and 03-06..03-10. Then 03-06 moves the second part's
        ' start to 03-07, and 03-04 ends the first part at 03-03.
        For Each Day As Date In {#3/5/2024#, #3/6/2024#, #3/4/2024#}
            LeaveEntryManagement.DeleteEmployeeLeaveByEmployeeIdandDate(1, Day, objError)
        Next
        ' A one-day leave on the removed day is deleted whole.
        LeaveEntryManagement.DeleteEmployeeLeaveByEmployeeIdandDate(2, #3/5/2024#, objError)
        Assert.Equal({"6 03-01 03-03 -1 mgr flu", "6 03-07 03-10 -1 mgr flu"}, Rows(1))
        Assert.Empty(Rows(2))
    End Sub

    <Fact>
    Public Sub LeaveIsListedAndSummedOverTheAttendanceYear()
        ' With the attendance year starting in April, year 2024 runs from 2024-04-01 to
        ' 2025-03-31.
        TestDatabase.Query(FileName, "update MasterSettings set AttendanceYearStartMonth=4")
        Add(3, #3/28/2024#, #4/3/2024#, "", 1)
        Add(3, #3/30/2025#, #4/2/2025#, "", 1)
        Add(3, #2/1/2025#, #2/1/2025#, "", 1, 2)
        ' Turns employee 2's row 4 into unapproved SL.
        LeaveEntryManagement.UpdateLeaveEntryById(New LeaveEntry With {.LeaveEntryId = 4, .EmployeeId = 2, .LeaveTypeId = 4, .FromDate = #2/1/2025#, .ToDate = #2/1/2025#, .IsApproved = False}, objError)

        Dim objView As DataView = Nothing
        ' Entries are clipped to the year: 03-28..04-03 becomes 04-01..04-03, and 03-30..04-02
        ' becomes 03-30..03-31. Row 4 does not appear. The view comes newest first, hence the
        ' Reverse.
        LeaveEntryManagement.GetLeaveSummary("2024", objView, "1", "LeaveStatus is not null", True, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"2024-04-01 2024-04-03", "2025-02-01 2025-02-01", "2025-03-30 2025-03-31"}, objView.Cast(Of DataRowView).Select(Function(r) CDate(r("FromDate")).ToString("yyyy-MM-dd") & " " & CDate(r("ToDate")).ToString("yyyy-MM-dd")).Reverse().ToArray())
        For Each EmployeeId As String In {"1", "2"}
            ' Employee 1 gets its three rows. Employee 2 gets none, even though row 4 is theirs.
            LeaveEntryManagement.GetLeaveEntryDetailsByEmployee(objView, EmployeeId, objError)
            Assert.Equal(If(EmployeeId = "1", 3, 0), objView.Count)
        Next
        LeaveEntryManagement.GetLeaveEntryDetails(objView, "1", objError)
        Assert.Equal(4, objView.Count)
        ' Only the updated row 4 has type 4.
        LeaveEntryManagement.GetLeaveEntryDetailsWithFilterExperession(objView, "1", False, "LeaveTypeId=4", objError)
        Assert.Equal("E102 SL", objView(0)("EmployeeCode") & " " & objView(0)("LeaveTypeSName"))
        Assert.Equal(1, objView.Count)
    End Sub
End Class
