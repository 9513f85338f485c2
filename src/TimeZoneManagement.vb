' Provides shared data-access routines for time zone records, each opening the shared connection
' with DatabaseConnection.setupDB and releasing it with UnloadDB in a Finally block. Errors are
' never thrown to the caller: they are copied into the ErrorObj message, which stays empty on
' success. Add and Update first call ValidateTimeZone, which opens and closes its own connection
' before the write opens another. Delete is a soft delete that sets RecordStatus to 0, and every
' read filters on RecordStatus=1, so deleted rows vanish from lists and lookups.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data
Imports System.Text.RegularExpressions
Imports eTimeTrackLiteLibrary.Data.Common


Public Class TimeZoneManagement

    Inherits DatabaseConnection


''' <summary>
''' Returns the  timezone list
''' </summary>
Public Shared Sub GetTimeZones(ByRef objdataView As DataView, ByRef objError As Data.Common.ErrorObj)

    Try
        ' The connection is opened before MyFill runs, and UnloadDB in Finally closes it whether
        ' the fill succeeds or throws.
        DatabaseConnection.setupDB()
        Dim objCMD As System.Data.OleDb.OleDbCommand
        objCMD = New System.Data.OleDb.OleDbCommand()
        objCMD.CommandText = "select * from TimeZones  where  RecordStatus=1 order by TimeZoneName"
        Dim objds As DataSet
        objds = New DataSet
        MyFill(objCMD, objds)
        ' Only the first table of the filled DataSet is exposed; if MyFill throws, objdataView is
        ' left as the caller passed it.
        objdataView = objds.Tables(0).DefaultView
    Catch ex As Exception
        objError.Message = ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try

End Sub

''' <summary>
''' Adds a new timezone
''' </summary>
Public Shared Sub AddTimeZone(ByRef objTimeZone As Master.TimeZone, ByRef objError As Data.Common.ErrorObj)

    ' Validation runs and closes its connection before setupDB below, so a rejected record returns
    ' with the message set and no insert attempted.
    objError.Message = ValidateTimeZone(objTimeZone)

    If objError.Message <> "" Then
        Return
    End If

    Try
        Dim objCMD As OleDbCommand
        Dim str As String
        DatabaseConnection.setupDB()
        ' OleDb binds ? placeholders by position, not by name, so the AddWithValue calls below
        ' must follow this column order exactly. RecordStatus is written as the literal 1, making
        ' the row active at once.
        str = "Insert into TimeZones(TimeZoneName,Description,SundayTiming,MondayTiming,TuesdayTiming,WednesdayTiming,ThursdayTiming,FridayTiming,SaturdayTiming,HolidayType1Timing,HolidayType2Timing,HolidayType3Timing,RecordStatus) values(?,?,?,?,?,?,?,?,?,?,?,?,1)"

        objCMD = New OleDbCommand(str)
        ' The name is trimmed, matching the trimmed value ValidateTimeZone checked for duplicates;
        ' each If(x, "") turns a Nothing property into an empty string.
        objCMD.Parameters.AddWithValue("@TimeZoneName", Trim(objTimeZone.TimeZoneName))
        objCMD.Parameters.AddWithValue("@Description", If(objTimeZone.Description, ""))
        objCMD.Parameters.AddWithValue("@SundayTiming", If(objTimeZone.SundayTiming, ""))
        objCMD.Parameters.AddWithValue("@MondayTiming", If(objTimeZone.MondayTiming, ""))
        objCMD.Parameters.AddWithValue("@TuesdayTiming", If(objTimeZone.TuesdayTiming, ""))
        objCMD.Parameters.AddWithValue("@WednesdayTiming", If(objTimeZone.WeddayTiming, ""))
        objCMD.Parameters.AddWithValue("@ThursdayTiming", If(objTimeZone.ThursdayTiming, ""))
        objCMD.Parameters.AddWithValue("@FridayTiming", If(objTimeZone.FridayTiming, ""))
        objCMD.Parameters.AddWithValue("@SaturdayTiming", If(objTimeZone.SatdayTiming, ""))
        objCMD.Parameters.AddWithValue("@HolidayType1Timing", If(objTimeZone.HoliDayType1Timing, ""))
        objCMD.Parameters.AddWithValue("@HolidayType2Timing", If(objTimeZone.HoliDayType2Timing, ""))
        objCMD.Parameters.AddWithValue("@HolidayType3Timing", If(objTimeZone.HoliDayType3Timing, ""))
        MyExecuteNonQuery(objCMD)

        'Get the TimeZoneID
        Dim objOleDbDataReader As OleDbDataReader
        ' The new id is taken as the largest TimeZoneId in the table and written back into the
        ' caller's object so it can refer to the saved row.
        objCMD = New OleDbCommand("Select max(TimeZoneId) From TimeZones")
        objOleDbDataReader = MyExecuteReader(objCMD)

        If objOleDbDataReader.Read() Then
            objTimeZone.TimeZoneId = objOleDbDataReader(0)
        End If

    Catch ex As Exception
        objError.Message = ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try

End Sub

''' <summary>
''' Update a timezone
''' </summary>
Public Shared Sub UpdateTimeZone(ByRef objTimeZone As Master.TimeZone, ByRef objError As Data.Common.ErrorObj)

    objError.Message = ValidateTimeZone(objTimeZone)

    If objError.Message <> "" Then
        Return
    End If

    Try
        Dim objCMD As OleDbCommand
        Dim str As String
        DatabaseConnection.setupDB()
        ' The twelve ? placeholders are bound positionally by the parameters below; the id is
        ' concatenated into the text rather than bound.
        str = "Update TimeZones set TimeZoneName=?,Description=?,SundayTiming=?,MondayTiming=?,TuesdayTiming=?,WednesdayTiming=?,ThursdayTiming=?,FridayTiming=?,SaturdayTiming=?,HoliDayType1Timing=?,HoliDayType2Timing=?,HoliDayType3Timing=? where TimeZoneId=  " & objTimeZone.TimeZoneId & ""
        objCMD = New OleDbCommand(str)
        objCMD.Parameters.AddWithValue("@TimeZoneName", Trim(objTimeZone.TimeZoneName))
        objCMD.Parameters.AddWithValue("@Description", If(objTimeZone.Description, ""))
        ' VB's Trim returns an empty string for Nothing, so these Trim'd fields, like the If(x,
        ' "") ones, never bind a null; Trim also strips surrounding spaces.
        objCMD.Parameters.AddWithValue("@SundayTiming", Trim(objTimeZone.SundayTiming))
        objCMD.Parameters.AddWithValue("@MondayTiming", If(objTimeZone.MondayTiming, ""))
        objCMD.Parameters.AddWithValue("@TuesdayTiming", If(objTimeZone.TuesdayTiming, ""))
        objCMD.Parameters.AddWithValue("@WednesdayTiming", Trim(objTimeZone.WeddayTiming))
        objCMD.Parameters.AddWithValue("@ThursdayTiming", If(objTimeZone.ThursdayTiming, ""))
        objCMD.Parameters.AddWithValue("@FridayTiming", If(objTimeZone.FridayTiming, ""))
        objCMD.Parameters.AddWithValue("@SaturdayTiming", Trim(objTimeZone.SatdayTiming))
        objCMD.Parameters.AddWithValue("@HoliDayType1Timing", If(objTimeZone.HoliDayType1Timing, ""))
        objCMD.Parameters.AddWithValue("@HoliDayType2Timing", If(objTimeZone.HoliDayType2Timing, ""))
        objCMD.Parameters.AddWithValue("@HoliDayType3Timing", Trim(objTimeZone.HoliDayType3Timing))
        MyExecuteNonQuery(objCMD)
    Catch ex As Exception
        objError.Message = ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try

End Sub

''' <summary>
''' Returns the timezone details
''' </summary>
Public Shared Sub GetTimeZoneDetailsById(ByRef objTimeZone As Master.TimeZone, ByRef objError As Data.Common.ErrorObj)

    Try
        DatabaseConnection.setupDB()
        Dim objCMD As OleDbCommand
        objCMD = New OleDbCommand
        ' Only an active row matches; if none does, Read returns False and the object keeps its
        ' previous field values with no error set.
        objCMD.CommandText = "select * from TimeZones where TimeZoneId= " & objTimeZone.TimeZoneId & " and RecordStatus=1 "
        Dim objOleDbDataReader As OleDbDataReader
        objOleDbDataReader = MyExecuteReader(objCMD)


        If objOleDbDataReader.Read() Then

            ' Each column is assigned straight from the reader, so a DBNull in any column makes
            ' the assignment throw, and the message lands in objError.
            objTimeZone.TimeZoneName = objOleDbDataReader("TimeZoneName")
            objTimeZone.Description = objOleDbDataReader("Description")
            objTimeZone.SundayTiming = objOleDbDataReader("SundayTiming")
            objTimeZone.MondayTiming = objOleDbDataReader("MondayTiming")
            objTimeZone.TuesdayTiming = objOleDbDataReader("TuesdayTiming")
            objTimeZone.WeddayTiming = objOleDbDataReader("WednesdayTiming")
            objTimeZone.ThursdayTiming = objOleDbDataReader("ThursdayTiming")
            objTimeZone.FridayTiming = objOleDbDataReader("FridayTiming")
            objTimeZone.SatdayTiming = objOleDbDataReader("SaturdayTiming")
            objTimeZone.HoliDayType1Timing = objOleDbDataReader("HoliDayType1Timing")
            objTimeZone.HoliDayType2Timing = objOleDbDataReader("HoliDayType2Timing")
            objTimeZone.HoliDayType3Timing = objOleDbDataReader("HoliDayType3Timing")
        End If
    Catch ex As Exception
        objError.Message = ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try

End Sub

''' <summary>
''' Deletes a timezone
''' </summary>
Public Shared Sub DeleteTimeZone(ByRef TimeZoneId As Integer, ByRef objError As Data.Common.ErrorObj)

    Try
        ' A time zone still referenced by an active access group cannot be deleted; returning here
        ' still runs the Finally block's UnloadDB.
        objError.Message = ValidateTimeZoneInAccessGroup(TimeZoneId)
        If objError.Message <> "" Then
            Return
        End If


        DatabaseConnection.setupDB()
        Dim objCMD As OleDbCommand
        ' The row is kept but marked inactive, and 'del_' is prefixed to its name, e.g. "Night"
        ' becomes "del_Night", so the old name is freed for reuse.
        objCMD = New OleDbCommand("Update TimeZones set RecordStatus=0, TimeZoneName= 'del_'+ TimeZoneName   where TimeZoneId= " & TimeZoneId & "")
        MyExecuteNonQuery(objCMD)
    Catch ex As Exception
        objError.Message = ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try

End Sub

''' <summary>
''' Validates TimeZone
''' </summary>
Public Shared Function ValidateTimeZone(ByVal objTimeZone As Master.TimeZone) As String
    ' A name of only spaces trims to "" and is rejected before any length or database check.
    If Trim(objTimeZone.TimeZoneName) = "" Then
        Return "Please enter TimeZone Name."
    ElseIf Len(objTimeZone.TimeZoneName) > 50 Then
        Return "Please enter TimeZone Name with less than 50 characters."
    ElseIf Len(objTimeZone.Description) > 250 Then
        Return "Please enter Description  with less than 250 characters."
    Else
        Try
            DatabaseConnection.setupDB()
            Dim objOleDbReader As OleDbDataReader
            Dim objCheck As OleDbCommand
            ' Excluding the record's own TimeZoneId lets an update keep its current name, while
            ' any other active row with the same trimmed name is a duplicate.
            objCheck = New OleDbCommand("Select TimeZoneId From TimeZones where TimeZoneName=? and TimeZoneId <>" & objTimeZone.TimeZoneId & " and  RecordStatus = 1")
            objCheck.Parameters.AddWithValue("@TimeZoneName", Trim(objTimeZone.TimeZoneName))
            objOleDbReader = MyExecuteReader(objCheck)

            If objOleDbReader.Read() Then
                ' Returning inside Try still runs Finally, so the connection is unloaded on this
                ' path as well as on the exception path.
                Return "TimeZone already  exists."
            End If

        Catch ex As Exception
            Return ex.Message
        Finally

            DatabaseConnection.UnloadDB()

        End Try

    End If

    ' An empty string means valid; callers test for "" to decide whether to continue.
    Return ""        ' if no error
End Function

''' <summary>
''' Validates timezone in accessgroup
''' </summary>
Public Shared Function ValidateTimeZoneInAccessGroup(ByVal TimeZoneId As Integer) As String
    Try
        DatabaseConnection.setupDB()
        Dim objCheck As OleDbCommand
        ' Finding any single active access group for this id is enough to block deletion.
        objCheck = New OleDbCommand("Select AccessGroupId from  AccessGroups where RecordStatus=1 and TimeZoneId= " & TimeZoneId & "")
        Dim objOleDbReader As OleDbDataReader
        objOleDbReader = MyExecuteReader(objCheck)


        If objOleDbReader.Read() Then
            Return "Access Group exists for this TimeZone."
        End If

    Catch ex As Exception
        Return ex.Message
    Finally

        DatabaseConnection.UnloadDB()

    End Try


    Return ""        ' if no error
End Function

''' <summary>
''' Returns a list of available timezone
''' </summary>
Public Shared Sub GetTimeZoneList(ByRef objarrTimeZone As ArrayList, ByRef objError As Data.Common.ErrorObj)

    Try
        DatabaseConnection.setupDB()
        Dim objCMD As OleDbCommand
        objCMD = New OleDbCommand
        objCMD.CommandText = "Select TimeZoneId,TimeZoneName from TimeZones where RecordStatus=1 order by TimeZoneName"
        Dim objOleDbDataReader As OleDbDataReader
        objOleDbDataReader = MyExecuteReader(objCMD)

        Dim objRecordList As RecordList
        objRecordList = New RecordList
        ' A "None" entry with Id 0 is always added first, ahead of the sorted names, so a
        ' selection list can offer no time zone.
        objRecordList.Id = 0
        objRecordList.Name = "None"
        objarrTimeZone.Add(objRecordList)
        objRecordList = Nothing

        ' Rows arrive in TimeZoneName order; if reading fails partway, the caller's list keeps the
        ' entries already added and objError carries the message.
        Do While objOleDbDataReader.Read()

            objRecordList = New RecordList
            objRecordList.Id = CStr(objOleDbDataReader("TimeZoneId"))
            objRecordList.Name = objOleDbDataReader("TimeZoneName")
            objarrTimeZone.Add(objRecordList)
            objRecordList = Nothing
        Loop

    Catch ex As Exception
        objError.Message = ex.Message
    Finally
        DatabaseConnection.UnloadDB()
    End Try

End Sub

''' <summary>
''' Returns a list of available timezone
''' </summary>
Public Shared Sub GetTimeZoneListWithoutNoneValue(ByRef objarrTimeZone As ArrayList, ByRef objError As Data.Common.ErrorObj)

    Try
        DatabaseConnection.setupDB()
        Dim objCMD As OleDbCommand
        objCMD = New OleDbCommand
        objCMD.CommandText = "Select TimeZoneId,TimeZoneName from TimeZones where RecordStatus=1 order by TimeZoneName"
        Dim objOleDbDataReader As OleDbDataReader
        objOleDbDataReader = MyExecuteReader(objCMD)

        ' Same as GetTimeZoneList but without the leading "None" entry, so an empty table yields
        ' an empty list.
        Do While objOleDbDataReader.Read()
            Dim objRecordList As RecordList
            objRecordList = New RecordList
            objRecordList.Id = CStr(objOleDbDataReader("TimeZoneId"))
            objRecordList.Name = objOleDbDataReader("TimeZoneName")
            objarrTimeZone.Add(objRecordList)
            objRecordList = Nothing
        Loop

    Catch ex As Exception
        objError.Message = ex.Message
    Finally
        DatabaseConnection.UnloadDB()
    End Try

End Sub


End Class
