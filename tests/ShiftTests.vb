Imports eTimeTrackLiteLibrary.Data.Admin
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>
''' Tests how the library stores, validates and lists shifts, shift groups, shift calendars and
''' extra-hour records, checking results both through the library's own getters and by querying the
''' database file directly. Each test starts from a fresh database. Results are reported through a
''' shared ErrorObj whose Message the tests read after each call and clear by hand after an expected
''' failure. The shared helpers build a Shift from short strings, seed two ordinary shifts, and
''' flatten lists or view columns into one comma-joined string so that a single Assert checks both
''' content and order.
''' </summary>
Public Class ShiftTests
    ''' <summary>A shift named Name, short name its first two letters; breaks as "HH:mm-HH:mm".</summary>
    Friend Shared Function NewShift(ByVal Name As String, ByVal BeginTime As String, ByVal EndTime As String, Optional ByVal Break1 As String = "-", Optional ByVal Break2 As String = "-") As Shift
        ' Each break string is split on '-', so the default "-" gives empty begin and end times
        ' with the flag False, while "23:30-00:30" gives begin 23:30 and end 00:30. The short name
        ' is Name.Substring(0, 2), so Name needs at least two characters.
        Return New Shift With {.ShiftFullName = Name, .ShiftShortName = Name.Substring(0, 2), .ShiftBeginTime = BeginTime, .ShiftEndTime = EndTime, .ShiftType = "Shift",
            .Break1 = Break1 <> "-", .Break1BeginTime = Break1.Split("-"c)(0), .Break1EndTime = Break1.Split("-"c)(1), .Break2 = Break2 <> "-", .Break2BeginTime = Break2.Split("-"c)(0), .Break2EndTime = Break2.Split("-"c)(1),
            .PunchBeginDuration = 30, .punchEndDuration = 30, .IsGraceTimeApplicable = True, .GraceTime = "10", .PartialDay = "", .PartialDayBeginTime = "", .PartialDayEndTime = ""}
    End Function

    ''' <summary>A fresh database with shifts 5 (Mo) and 6 (Ev) beside the reserved ones.</summary>
    Friend Shared Function FreshWithShifts() As String
        ' Recreates the test file and points the settings at it, so no shifts from an earlier test
        ' remain.
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ShiftManagement.AddShift(NewShift("Morning", "06:00", "14:00"), objError)
        ShiftManagement.AddShift(NewShift("Evening", "14:00", "22:00"), objError)
        ' One check covers both adds, since neither add clears the message in between.
        Assert.Equal("", objError.Message)
        ' Callers get the file name so they can query tables directly; the two shifts get ids 5
        ' and 6 because ids after the reserved rows start at 5.
        Return FileName
    End Function

    ''' <summary>
    ''' Formats each RecordList as "Id:Name", so one string compare checks members and their order.
    ''' </summary>
    Friend Shared Function Names(ByVal objList As ArrayList) As String
        Return String.Join(",", objList.Cast(Of RecordList).Select(Function(r) r.Id & ":" & r.Name))
    End Function

    Friend Shared Function Column(ByVal objView As DataView, ByVal Name As String) As String
        ' CStr is applied to each row's value, so numeric and date columns compare as text.
        Return String.Join(",", objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Name))))
    End Function

    <Fact>
    Public Sub ShiftsAreKeptListedAndRetired()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ' Night runs 22:00 to 06:00 and its break 23:30 to 00:30, so both cross midnight.
        Dim objNight As Shift = NewShift("Night", "22:00", "06:00", "23:30-00:30")
        ShiftManagement.AddShift(objNight, objError)
        ShiftManagement.AddShift(NewShift("Day", "09:00", "17:00"), objError)
        Assert.Equal("", objError.Message)
        ' AddShift writes the new id back onto the object; the first user shift in a fresh file is
        ' 5.
        Assert.Equal(5, objNight.ShiftId)
        ' 480 is 22:00 to 06:00 counted across midnight (8 h), 60 is the break, Break1*1 shows the
        ' stored flag as -1 (True as a VB integer) and RecordStatus 1 marks a live row.
        Assert.Equal("480,60,-1,1", String.Join(",", TestDatabase.Query(FileName, "select ShiftDuration, Break1Duration, Break1*1, RecordStatus from Shifts where ShiftId=5").Rows(0).ItemArray))

        Dim objRead As New Shift With {.ShiftId = 5}
        ShiftManagement.GetShiftDetailsById(objRead, objError)
        Assert.Equal("Night 06:00 True 00:30 30", String.Join(" ", objRead.ShiftFullName, objRead.ShiftEndTime, objRead.Break1, objRead.Break1EndTime, objRead.PunchBeginDuration))
        objRead.ShiftEndTime = "07:00"
        ' Moving the end from 06:00 to 07:00 must make UpdateShift recompute the duration: 22:00
        ' to 07:00 is 540 minutes, read back from SQLite as a Long.
        ShiftManagement.UpdateShift(objRead, objError)
        Assert.Equal(540L, TestDatabase.Query(FileName, "select ShiftDuration from Shifts where ShiftId=5").Rows(0)(0))
        Dim ShiftId As Integer = 0
        ' The short name is found even though "da" differs in case from the stored "Da".
        ShiftManagement.GetShiftIdByShiftSName("da", ShiftId, objError)
        Assert.Equal(6, ShiftId)

        Dim Lists() As ArrayList = {New ArrayList, New ArrayList, New ArrayList}
        ShiftManagement.GetShiftNamesList(Lists(0), objError)
        ShiftManagement.GetShiftNamesListByShiftType("Shift", Lists(1), objError)
        ShiftManagement.GetShiftNamesListByShiftTypewithoutWeeklyOff("Shift", Lists(2), objError)
        ' The plain list is in id order and includes reserved shift 1 (WO), the by-type list is in
        ' short-name order, and the third list leaves out the weekly off.
        Assert.Equal({"1:WO,5:Ni,6:Da", "6:Da,5:Ni,1:WO", "6:Da,5:Ni"}, Lists.Select(Function(l) Names(l)).ToArray())

        ShiftManagement.AddShift(NewShift("Day", "10:00", "18:00"), objError)
        ' The full name "Day" is already taken, so the add is refused even with different times.
        Assert.Equal("Shift Full Name or Shift Short Name already exists.", objError.Message)
        objError.Message = ""
        ShiftManagement.DeleteShift(5, objError)
        ' Deleting is soft: the row stays and its full name gets the "del_" prefix.
        Assert.Equal("del_Night", TestDatabase.Query(FileName, "select ShiftFName from Shifts where ShiftId=5").Rows(0)(0))
        Dim objView As DataView = Nothing
        ShiftManagement.GetShiftDetails(objView, objError)
        ' The details view shows neither the deleted Night nor the reserved WO.
        Assert.Equal("Da", Column(objView, "ShiftSName"))
    End Sub

    <Fact>
    Public Sub DurationsAreCountedAcrossMidnightAndBreaksMustLieInsideTheShift()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ' Each case maps a shift to either "duration,break1,break2" in minutes or the exact error
        ' text, double spaces included.
        For Each objCase In New Dictionary(Of Shift, String) From {
                {NewShift("Late", "22:00", "06:00", "02:00-02:30", "03:00-03:15"), "480,30,15"},
                {NewShift("Evening", "14:00", "23:00", "18:00-18:45"), "540,45,0"},
                {NewShift("Overlap", "20:00", "04:00", "23:45-00:15"), "480,30,0"},
                {NewShift("Wrong", "22:00", "06:00", "02:00-07:00"), "Break1 End Time should be in between Shift time."},
                {NewShift("Wrong", "09:00", "17:00", "12:00-13:00", "12:30-14:00"), "Break2 Begin Time  should be in between Break1 End Time and Shift End Time."},
                {NewShift("Wrong", "09:00", "09:00"), "Shift End Time should be greater than shift begin time."}}
            ' objError is not reset here: the first three cases need it to stay empty, and each
            ' later failing case must overwrite the previous message with its own.
            ShiftManagement.AddShift(objCase.Key, objError)
            ' On success the three durations are read from the object, which AddShift fills in;
            ' for example, Late gives 22:00 to 06:00 = 480, 02:00-02:30 = 30 and 03:00-03:15 = 15.
            Assert.Equal(objCase.Value, If(objError.Message <> "", objError.Message, objCase.Key.ShiftDuration & "," & objCase.Key.Break1Duration & "," & objCase.Key.Break2Duration))
        Next
    End Sub

    <Fact>
    Public Sub AFailedEmployeeShiftLookupSaysWhy()
        EntriesTests.TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objView As DataView = Nothing
        ' The filter names a column that does not exist; the failure must come back through
        ' objError and not as an exception.
        EmployeeShiftManagement.GetEmployeeShiftDetailsWithFilterExperession(objView, "1", False, "NoSuchColumn=2", objError)
        Assert.NotEqual("", objError.Message)
    End Sub

    <Fact>
    Public Sub ASecondExtraHourRecordOnTheSameDateIsRefusedUnderAnyCulture()
        EntriesTests.TwoEmployees()
        Dim objError As New ErrorObj With {.Message = ""}
        ' The calls run under de-DE, so the date string and its duplicate check must not depend on
        ' the current culture.
        UnderGermanCulture(
            Sub()
                ' The same record is added twice: the first add succeeds with an empty message,
                ' and the second, on the same date, must be refused.
                For Each Answer As String In {"", "Multi shift already exists on that date for Employee"}
                    ExtraHourShiftManagement.AddExtraHourshiftManagement(New ExtraHourshift With {.EmployeeId = "1", .EmployeeName = "Asha", .OnBehalfEmployeeId = "2", .OnBehalfEmployeeName = "Ravi", .MultiShiftdate = "2024-01-20", .Remarks = ""}, New MasterSettings, objError)
                    Assert.Equal(Answer, objError.Message)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub ShiftGroupsKeepTheirShiftsAndALoadedGroupSavesAsLoaded()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        ' The group lists shifts 5 and 6 as RecordList entries carrying only an Id; it gets group
        ' id 1.
        Dim objGroup As New ShiftGroup With {.ShiftGroupFName = "Rotating", .ShiftGroupSName = "ROT", .ShiftList = New ArrayList From {New RecordList With {.Id = 5}, New RecordList With {.Id = 6}}}
        ShiftGroupManagement.AddShiftGroup(objGroup, objError)
        ShiftGroupManagement.AddShiftGroup(New ShiftGroup With {.ShiftGroupFName = "Fixed", .ShiftGroupSName = "FIX", .ShiftList = New ArrayList From {New RecordList With {.Id = 5}}}, objError)
        Dim objRead As New ShiftGroup With {.ShiftGroupId = 1}
        ShiftGroupManagement.GetShiftGroupDetailsById(objRead, objError)
        ' Reading the group back returns its shifts in the order they were added.
        Assert.Equal({5, 6}, objRead.ShiftList.Cast(Of RecordList).Select(Function(r) r.Id).ToArray())
        ' The padded short name is stored trimmed, as the later list shows "ROT2".
        objRead.ShiftGroupSName = " ROT2 "
        objRead.ShiftList.RemoveAt(0)
        ' Updating replaces the group's shift rows, so after dropping shift 5 only shift 6 remains
        ' linked.
        ShiftGroupManagement.UpdateShiftGroup(objRead, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(6L, TestDatabase.Query(FileName, "select ShiftId from ShiftGroupShifts where ShiftGroupId=1").Rows.Cast(Of DataRow).Single()(0))
        ShiftManagement.DeleteShift(6, objError)
        ' Shift 6 cannot be deleted while group 1 still links to it.
        Assert.Equal("You Can't delete as Shift Group Shift exists for  selected Shift.", objError.Message)

        objError.Message = ""
        Dim objList As New ArrayList
        ShiftGroupManagement.GetShiftGroupNamesList(objList, objError)
        ' Groups are listed in short-name order, so FIX (id 2) comes before ROT2 (id 1).
        Assert.Equal("2:FIX,1:ROT2", Names(objList))
        ShiftGroupManagement.DeleteShiftGroup(1, objError)
        Dim objView As DataView = Nothing
        ShiftGroupManagement.GetShiftGroupList(objView, objError)
        Assert.Equal("FIX", Column(objView, "ShiftGroupSName"))
        ' The one row left is Fixed's link to shift 5, so deleting group 1 also removed its shift
        ' links.
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from ShiftGroupShifts").Rows.Count)

        objGroup.ShiftGroupFName = "Rot#1"
        ' objGroup is reused with a '#' in its full name, which the name check refuses.
        ShiftGroupManagement.AddShiftGroup(objGroup, objError)
        Assert.Equal("Special characters are not allowed. [  ] ' ! @ % #", objError.Message)
        ' A group with no ShiftList is refused before anything is saved.
        ShiftGroupManagement.UpdateShiftGroup(New ShiftGroup With {.ShiftGroupFName = "F", .ShiftGroupSName = "F"}, objError)
        Assert.Equal("Please Select atleast one Shift.", objError.Message)
    End Sub

    <Fact>
    Public Sub ShiftCalendarsPutOneShiftOnEachDate()
        Dim FileName As String = FreshWithShifts()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objCalendar As New ShiftCalendar With {.ShiftCalendarFullName = "Cal A", .ShiftCalendarShortName = "CA", .ShiftType = "ShiftCalendar"}
        ' A calendar is added with ShiftType "ShiftCalendar" and gets id 7, the next id after
        ' shifts 5 and 6, so calendars draw ids from the same sequence as shifts.
        ShiftCalendarManagement.AddShiftCalendar(objCalendar, objError)
        ShiftCalendarManagement.AddShiftCalendar(New ShiftCalendar With {.ShiftCalendarFullName = "Cal B", .ShiftCalendarShortName = "CB", .ShiftType = "ShiftCalendar"}, objError)
        objCalendar.ShiftCalendarFullName = "Cal A1"
        ShiftCalendarManagement.UpdateShiftCalendar(objCalendar, objError)
        Dim objRead As New ShiftCalendar With {.ShiftCalendarId = 7}
        ShiftCalendarManagement.GetShiftCalendarDetailsById(objRead, objError)
        Assert.Equal("Cal A1/CA", objRead.ShiftCalendarFullName & "/" & objRead.ShiftCalendarShortName)
        Dim Messages As New List(Of String)
        ' "ca" clashes with "CA" regardless of case, "C#" has a refused character and a blank name
        ' counts as empty; each message overwrites the last.
        For Each ShortName As String In {"ca", "C#", "  "}
            ShiftCalendarManagement.AddShiftCalendar(New ShiftCalendar With {.ShiftCalendarFullName = "Cal C", .ShiftCalendarShortName = ShortName, .ShiftType = "ShiftCalendar"}, objError)
            Messages.Add(objError.Message)
        Next
        Assert.Equal({"Shift Calendar Name or Short Name already exists", "Special characters are not allowed. [  ] ' ! @ % #", "Please enter Short Name."}, Messages)

        objError.Message = ""
        ' Shift 5 is put on three dates; the list ends with a comma.
        ShiftCalendarManagement.AddShiftCalendarShifts(New ShiftCalendar With {.ShiftCalendarId = 7, .ShiftId = 5, .Shiftdatelist = "2024-03-01,2024-03-02,2024-03-03,"}, objError)
        ' Shift 6 on 03-02 takes the place of shift 5 there, since a date holds only one shift per
        ' calendar.
        ShiftCalendarManagement.AddShiftCalendarShifts(New ShiftCalendar With {.ShiftCalendarId = 7, .ShiftId = 6, .Shiftdatelist = "2024-03-02,2024-03-04"}, objError)
        ShiftCalendarManagement.DeleteShiftCalendarShiftsbyId(New ShiftCalendar With {.ShiftCalendarId = 7, .Shiftdatelist = "2024-03-03,"}, objError)
        Dim ShiftId As Integer = 0
        ' The filter uses a DataView date literal, and the 6 confirms the replacement on 03-02.
        ShiftCalendarManagement.GetShiftCalendarshiftsWithFilterExpression(ShiftId, "ShiftCalendarId=7 and ShiftDate=#2024-03-02#", objError)
        Assert.Equal(6, ShiftId)
        Dim objSet As New DataSet
        ShiftCalendarManagement.GetShiftCalendarshifts(7, objSet, objError)
        ' Rows are sorted by date: 03-01 keeps Mo, 03-02 now holds Ev, and 03-03 was removed by
        ' the delete above.
        Assert.Equal("Mo 03/01,Ev 03/02", String.Join(",", objSet.Tables(0).Select("", "ShiftDate").Select(Function(r) r("ShiftSName") & " " & CDate(r("ShiftDate")).ToString("MM/dd"))))
        ShiftCalendarManagement.DeleteShiftCalendarbyId(7, objError)
        Assert.Equal("", objError.Message)
        Dim objView As DataView = Nothing
        ShiftCalendarManagement.GetShiftCalendarDetails(objView, objError)
        Assert.Equal("CB", Column(objView, "ShiftSName"))
        ' Deleting the calendar removes it from the list and removes every one of its date rows as
        ' well.
        Assert.Equal(0, TestDatabase.Query(FileName, "select * from ShiftCalendarShifts").Rows.Count)
    End Sub
End Class
