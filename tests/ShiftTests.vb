Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class ShiftTests
    Friend Shared Function NewShift(ByVal Name As String, ByVal BeginTime As String, ByVal EndTime As String, Optional ByVal Break1 As String = "", Optional ByVal Break2 As String = "") As Shift
        Dim objShift As New Shift With {.ShiftFullName = Name, .ShiftShortName = Name.Substring(0, 2), .ShiftBeginTime = BeginTime, .ShiftEndTime = EndTime, .ShiftType = "Shift",
            .Break1 = Break1 <> "", .Break1BeginTime = "", .Break1EndTime = "", .Break2 = Break2 <> "", .Break2BeginTime = "", .Break2EndTime = "",
            .PunchBeginDuration = 30, .punchEndDuration = 30, .IsGraceTimeApplicable = True, .GraceTime = "10", .IsPartialDayApplicable = False, .PartialDay = "", .PartialDayBeginTime = "", .PartialDayEndTime = ""}
        If Break1 <> "" Then objShift.Break1BeginTime = Break1.Split("-"c)(0) : objShift.Break1EndTime = Break1.Split("-"c)(1)
        If Break2 <> "" Then objShift.Break2BeginTime = Break2.Split("-"c)(0) : objShift.Break2EndTime = Break2.Split("-"c)(1)
        Return objShift
    End Function

    Friend Shared Function Names(ByVal objList As ArrayList) As String
        Return String.Join(",", objList.Cast(Of RecordList).Select(Function(r) r.Id & ":" & r.Name))
    End Function

    <Fact>
    Public Sub ShiftsAreKeptListedAndRetired()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objNight As Shift = NewShift("Night", "22:00", "06:00", "23:30-00:30")
        ShiftManagement.AddShift(objNight, objError)
        Dim objDay As Shift = NewShift("Day", "09:00", "17:00")
        ShiftManagement.AddShift(objDay, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({5, 6}, {objNight.ShiftId, objDay.ShiftId})
        Dim objRow As DataRow = TestDatabase.Query(FileName, "select ShiftDuration, Break1Duration, Break1*1 as Break1, RecordStatus from Shifts where ShiftId=5").Rows(0)
        Assert.Equal({"480", "60", "-1", "1"}, {objRow("ShiftDuration"), objRow("Break1Duration"), objRow("Break1"), objRow("RecordStatus")}.Select(Function(v) CStr(v)).ToArray())

        Dim objRead As New Shift With {.ShiftId = 5}
        ShiftManagement.GetShiftDetailsById(objRead, objError)
        Assert.Equal({"Night", "22:00", "00:30", "30", "10"}, {objRead.ShiftFullName, objRead.ShiftBeginTime, objRead.Break1EndTime, CStr(objRead.PunchBeginDuration), objRead.GraceTime})
        Assert.True(objRead.Break1)
        objRead.ShiftEndTime = "07:00"
        ShiftManagement.UpdateShift(objRead, objError)
        Assert.Equal("540", CStr(TestDatabase.Query(FileName, "select ShiftDuration from Shifts where ShiftId=5").Rows(0)(0)))
        Dim ShiftId As Integer = 0
        ShiftManagement.GetShiftIdByShiftSName("da", ShiftId, objError)
        Assert.Equal(6, ShiftId)

        Dim objList As New ArrayList
        ShiftManagement.GetShiftNamesList(objList, objError)
        Assert.Equal("1:WO,5:Ni,6:Da", Names(objList))
        objList.Clear()
        ShiftManagement.GetShiftNamesListByShiftType("Shift", objList, objError)
        Assert.Equal("6:Da,5:Ni,1:WO", Names(objList))
        objList.Clear()
        ShiftManagement.GetShiftNamesListByShiftTypewithoutWeeklyOff("Shift", objList, objError)
        Assert.Equal("6:Da,5:Ni", Names(objList))

        ShiftManagement.AddShift(NewShift("Day", "10:00", "18:00"), objError)
        Assert.Equal("Shift Full Name or Shift Short Name already exists.", objError.Message)
        objError.Message = ""
        ShiftManagement.DeleteShift(objNight.ShiftId, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal("del_Night", TestDatabase.Query(FileName, "select ShiftFName from Shifts where ShiftId=5").Rows(0)(0))
        Dim objView As DataView = Nothing
        ShiftManagement.GetShiftDetails(objView, objError)
        Assert.Equal({"Da"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("ShiftSName"))).ToArray())
    End Sub

    <Fact>
    Public Sub DurationsAreCountedAcrossMidnightAndBreaksMustLieInsideTheShift()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim Cases As New Dictionary(Of Shift, String) From {
            {NewShift("Late", "22:00", "06:00", "02:00-02:30", "03:00-03:15"), "480,30,15"},
            {NewShift("Evening", "14:00", "23:00", "18:00-18:45"), "540,45,0"},
            {NewShift("Overlap", "20:00", "04:00", "23:45-00:15"), "480,30,0"}}
        For Each objCase In Cases
            ShiftManagement.AddShift(objCase.Key, objError)
            Assert.Equal("", objError.Message)
            Assert.Equal(objCase.Value, objCase.Key.ShiftDuration & "," & objCase.Key.Break1Duration & "," & objCase.Key.Break2Duration)
        Next
        Dim Mistakes As New Dictionary(Of Shift, String) From {
            {NewShift("Wrong", "22:00", "06:00", "02:00-07:00"), "Break1 End Time should be in between Shift time."},
            {NewShift("Wrong", "09:00", "17:00", "08:00-10:00"), "Break1 Begin Time should be in between Shift time."},
            {NewShift("Wrong", "09:00", "17:00", "12:00-13:00", "12:30-14:00"), "Break2 Begin Time  should be in between Break1 End Time and Shift End Time."},
            {NewShift("Wrong", "09:00", "09:00"), "Shift End Time should be greater than shift begin time."},
            {NewShift("Wr#ng", "09:00", "17:00"), "Special characters are not allowed. [  ] ' ! @ % #"}}
        For Each objCase In Mistakes
            ShiftManagement.AddShift(objCase.Key, objError)
            Assert.Equal(objCase.Value, objError.Message)
        Next
    End Sub

    <Fact>
    Public Sub ShiftGroupsKeepTheirShiftsAndALoadedGroupSavesAsLoaded()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ShiftManagement.AddShift(NewShift("Morning", "06:00", "14:00"), objError)
        ShiftManagement.AddShift(NewShift("Evening", "14:00", "22:00"), objError)
        Dim objGroup As New ShiftGroup With {.ShiftGroupFName = "Rotating", .ShiftGroupSName = "ROT", .ShiftList = New ArrayList From {New RecordList With {.Id = 5}, New RecordList With {.Id = 6}}}
        ShiftGroupManagement.AddShiftGroup(objGroup, objError)
        ShiftGroupManagement.AddShiftGroup(New ShiftGroup With {.ShiftGroupFName = "Fixed", .ShiftGroupSName = "FIX", .ShiftList = New ArrayList From {New RecordList With {.Id = 5}}}, objError)
        Assert.Equal("", objError.Message)

        Dim objRead As New ShiftGroup With {.ShiftGroupId = objGroup.ShiftGroupId}
        ShiftGroupManagement.GetShiftGroupDetailsById(objRead, objError)
        Assert.Equal("ROT", objRead.ShiftGroupSName)
        Assert.Equal({5, 6}, objRead.ShiftList.Cast(Of RecordList).Select(Function(r) r.Id).ToArray())
        objRead.ShiftGroupFName = "Rotating Two"
        objRead.ShiftList.RemoveAt(0)
        ShiftGroupManagement.UpdateShiftGroup(objRead, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from ShiftGroupShifts where ShiftGroupId=1").Rows.Count)
        ShiftManagement.DeleteShift(6, objError)
        Assert.Equal("You Can't delete as Shift Group Shift exists for  selected Shift.", objError.Message)

        objError.Message = ""
        Dim objList As New ArrayList
        ShiftGroupManagement.GetShiftGroupNamesList(objList, objError)
        Assert.Equal("2:FIX,1:ROT", Names(objList))
        ShiftGroupManagement.DeleteShiftGroup(objGroup.ShiftGroupId, objError)
        Dim objView As DataView = Nothing
        ShiftGroupManagement.GetShiftGroupList(objView, objError)
        Assert.Equal(1, objView.Count)
        Assert.Equal(0, TestDatabase.Query(FileName, "select * from ShiftGroupShifts where ShiftGroupId=1").Rows.Count)

        objGroup.ShiftGroupFName = "Rot#1"
        ShiftGroupManagement.AddShiftGroup(objGroup, objError)
        Assert.Equal("Special characters are not allowed. [  ] ' ! @ % #", objError.Message)
        objGroup.ShiftGroupFName = "Rotating"
        objGroup.ShiftList.Clear()
        ShiftGroupManagement.AddShiftGroup(objGroup, objError)
        Assert.Equal("Please Select atleast one Shift.", objError.Message)
    End Sub

    <Fact>
    Public Sub ShiftCalendarsPutOneShiftOnEachDate()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ShiftManagement.AddShift(NewShift("Morning", "06:00", "14:00"), objError)
        ShiftManagement.AddShift(NewShift("Evening", "14:00", "22:00"), objError)
        Dim objCalendar As New ShiftCalendar With {.ShiftCalendarFullName = "Cal A", .ShiftCalendarShortName = "CA", .ShiftType = "ShiftCalendar"}
        ShiftCalendarManagement.AddShiftCalendar(objCalendar, objError)
        ShiftCalendarManagement.AddShiftCalendar(New ShiftCalendar With {.ShiftCalendarFullName = "Cal B", .ShiftCalendarShortName = "CB", .ShiftType = "ShiftCalendar"}, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal(7, objCalendar.ShiftCalendarId)
        objCalendar.ShiftCalendarFullName = "Cal A1"
        ShiftCalendarManagement.UpdateShiftCalendar(objCalendar, objError)
        Dim objRead As New ShiftCalendar With {.ShiftCalendarId = 7}
        ShiftCalendarManagement.GetShiftCalendarDetailsById(objRead, objError)
        Assert.Equal("Cal A1/CA", objRead.ShiftCalendarFullName & "/" & objRead.ShiftCalendarShortName)

        ShiftCalendarManagement.AddShiftCalendarShifts(New ShiftCalendar With {.ShiftCalendarId = 7, .ShiftId = 5, .Shiftdatelist = "2024-03-01,2024-03-02,"}, objError)
        ShiftCalendarManagement.AddShiftCalendarShifts(New ShiftCalendar With {.ShiftCalendarId = 7, .ShiftId = 6, .Shiftdatelist = "2024-03-02,"}, objError)
        Dim ShiftId As Integer = 0
        ShiftCalendarManagement.GetShiftCalendarshiftsWithFilterExpression(ShiftId, "ShiftCalendarId=7 and ShiftDate=#2024-03-02#", objError)
        Assert.Equal(6, ShiftId)
        Dim objSet As New DataSet
        ShiftCalendarManagement.GetShiftCalendarshifts(7, objSet, objError)
        Assert.Equal("2024-03-01 Mo,2024-03-02 Ev", String.Join(",", objSet.Tables(0).Select("", "ShiftDate").Select(Function(r) CDate(r("ShiftDate")).ToString("yyyy-MM-dd") & " " & CStr(r("ShiftSName")))))
        ShiftCalendarManagement.DeleteShiftCalendarShiftsbyId(New ShiftCalendar With {.ShiftCalendarId = 7, .Shiftdatelist = "2024-03-01,"}, objError)
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from ShiftCalendarShifts").Rows.Count)
        Assert.Equal("", objError.Message)

        ShiftCalendarManagement.AddShiftCalendar(New ShiftCalendar With {.ShiftCalendarFullName = "Cal C", .ShiftCalendarShortName = "ca", .ShiftType = "ShiftCalendar"}, objError)
        Assert.Equal("Shift Calendar Name or Short Name already exists", objError.Message)
        ShiftCalendarManagement.AddShiftCalendar(New ShiftCalendar With {.ShiftCalendarFullName = "Cal C", .ShiftCalendarShortName = "C#", .ShiftType = "ShiftCalendar"}, objError)
        Assert.Equal("Special characters are not allowed. [  ] ' ! @ % #", objError.Message)
        objError.Message = ""
        ShiftCalendarManagement.DeleteShiftCalendarbyId(7, objError)
        Dim objView As DataView = Nothing
        ShiftCalendarManagement.GetShiftCalendarDetails(objView, objError)
        Assert.Equal({"CB"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("ShiftSName"))).ToArray())
        Assert.Equal(0, TestDatabase.Query(FileName, "select * from ShiftCalendarShifts").Rows.Count)
    End Sub
End Class
