' Maintains shift definitions in a Shifts table over OleDb, using the inherited setupDB,
' MyExecuteNonQuery, MyExecuteReader, MyFill and UnloadDB helpers. AddShift and UpdateShift share
' one pipeline. ValidateShift checks the input and looks for duplicate names, then CheckShift
' fixes each time onto a calendar date and checks break placement, and the minute durations are
' computed from those dates before the SQL runs. The public Sub methods report failure by putting
' text in objError.Message instead of throwing, and an empty message means success. Deletion only
' marks a row with RecordStatus=0, and every read filters on RecordStatus=1.
Imports eTimeTrackLiteLibrary.Utilities
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports System.Data.OleDb
Public Class ShiftManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Requires the two checks to run in this order. ValidateShift confirms every time string
    ''' converts to a date before CheckShift calls CDate on it, and CheckShift fills the begin and
    ''' end date-times that the duration lines read. On success the caller's objShift comes back
    ''' with its durations and new ShiftId filled in.
    ''' </summary>
    Public Shared Sub AddShift(ByRef objShift As Shift, ByRef objError As ErrorObj)
        'Validate
        objError.Message = ValidateShift(objShift)
        ' An empty string is the success signal, so any message stops the method before the
        ' database is opened.
        If objError.Message <> "" Then Exit Sub

        'calculate shiftdateTime,break1 date Time,break 2dateTime
        objError.Message = CheckShift(objShift)
        If objError.Message <> "" Then Exit Sub


        ' Counts minutes between the anchored date-times that CheckShift stored. For an overnight
        ' shift of 22:00 to 06:00, CheckShift puts the end on the next day, so the span is 480
        ' minutes, not a negative value.
        objShift.ShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objShift.ShiftBeginDateTime, objShift.ShiftEndDateTime))
        ' Break durations are computed only when the break flag is set. Otherwise whatever value
        ' Break1Duration or Break2Duration already holds is written.
        If objShift.Break1 = True Then
            objShift.Break1Duration = Math.Abs(DateDiff(DateInterval.Minute, objShift.Break1BeginDateTime, objShift.Break1EndDateTime))
        End If
        If objShift.Break2 = True Then
            objShift.Break2Duration = Math.Abs(DateDiff(DateInterval.Minute, objShift.Break2BeginDateTime, objShift.Break2EndDateTime))
        End If

        Try
            setupDB()
            Dim mycommandReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            ' OleDb binds '?' placeholders by position, so the 13 AddWithValue calls below must
            ' stay in the same left-to-right order as the question marks. The flags, durations and
            ' punch durations are concatenated into the SQL text instead. In VB CInt(True) gives
            ' -1 and CInt(False) gives 0.
            Dim myquery As New OleDbCommand("Insert into Shifts(ShiftFName,ShiftSName,BeginTime,EndTime,Break1,Break2,Break1BeginTime,Break2BeginTime,Break1EndTime,Break2EndTime,ShiftType,ShiftDuration,Break1duration,Break2Duration,PunchBeginDuration,PunchEndDuration,IsGraceTimeApplicable,GraceTime,IsPartialDayApplicable,PartialDay,PartialDayBeginTime,PartialDayEndTime) values(?,?,?,?," & CInt(objShift.Break1) & "," & CInt(objShift.Break2) & ",?,?,?,?,?," & objShift.ShiftDuration & "," & objShift.Break1Duration & "," & objShift.Break2Duration & "," & objShift.PunchBeginDuration & "," & objShift.punchEndDuration & "," & CInt(objShift.IsGraceTimeApplicable) & ",?," & CInt(objShift.IsPartialDayApplicable) & ",?,?,? )")
            myquery.Parameters.AddWithValue("@ShiftFName", Trim(objShift.ShiftFullName))
            myquery.Parameters.AddWithValue("@ShiftSName", Trim(objShift.ShiftShortName))
            ' If(value, "") substitutes an empty string when the property is Nothing, so no
            ' parameter is bound with a Nothing value.
            myquery.Parameters.AddWithValue("@BeginTime", If(objShift.ShiftBeginTime, ""))
            myquery.Parameters.AddWithValue("@EndTime", If(objShift.ShiftEndTime, ""))
            myquery.Parameters.AddWithValue("@Break1BeginTime", If(objShift.Break1BeginTime, ""))
            myquery.Parameters.AddWithValue("@Break2BeginTime", If(objShift.Break2BeginTime, ""))
            myquery.Parameters.AddWithValue("@Break1EndTime", If(objShift.Break1EndTime, ""))
            myquery.Parameters.AddWithValue("@Break2EndTime", If(objShift.Break2EndTime, ""))
            myquery.Parameters.AddWithValue("@ShiftType", If(objShift.ShiftType, ""))
            myquery.Parameters.AddWithValue("@GraceTime", If(objShift.GraceTime, ""))
            myquery.Parameters.AddWithValue("@PartialDay", If(objShift.PartialDay, ""))
            myquery.Parameters.AddWithValue("@PartialDayBeginTime", If(objShift.PartialDayBeginTime, ""))
            myquery.Parameters.AddWithValue("@PartialDayEndTime", If(objShift.PartialDayEndTime, ""))
            MyExecuteNonQuery(myquery)
            ' The new row's key is taken as the largest ShiftId in the table, read straight after
            ' the insert on the same open connection.
            mycommand = New OleDbCommand("Select max(ShiftId) From Shifts")
            mycommandReader = MyExecuteReader(mycommand)
            If mycommandReader.Read Then
                ' ShiftId is assigned only when the query returns a row. Otherwise it keeps the
                ' value it came in with.
                objShift.ShiftId = mycommandReader.Item(0)
            End If
        Catch ex As Exception
            ' Only the exception text reaches the caller. Finally still runs UnloadDB on both the
            ' success and the failure path.
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub


    ''' <summary>
    ''' Runs the same validate, anchor and duration steps as AddShift before writing. Because
    ''' ValidateShift excludes the shift's own ShiftId from its duplicate-name search, saving a
    ''' shift with its unchanged names passes. ShiftType is absent from the SET list, so an update
    ''' never changes a shift's type.
    ''' </summary>
    Public Shared Sub UpdateShift(ByRef objShift As Shift, ByRef objError As ErrorObj)
        'Validate
        objError.Message = ValidateShift(objShift)
        If objError.Message <> "" Then Exit Sub

        'calculate shiftdateTime,break1 date Time,break 2dateTime
        objError.Message = CheckShift(objShift)
        If objError.Message <> "" Then Exit Sub


        objShift.ShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objShift.ShiftBeginDateTime, objShift.ShiftEndDateTime))
        If objShift.Break1 = True Then
            objShift.Break1Duration = Math.Abs(DateDiff(DateInterval.Minute, objShift.Break1BeginDateTime, objShift.Break1EndDateTime))
        End If
        If objShift.Break2 = True Then
            objShift.Break2Duration = Math.Abs(DateDiff(DateInterval.Minute, objShift.Break2BeginDateTime, objShift.Break2EndDateTime))
        End If


        Try
            setupDB()
            ' The statement has 12 positional placeholders, bound in the order of the AddWithValue
            ' calls below. The row is chosen by the ShiftId concatenated at the end.
            Dim myquery As New OleDbCommand("Update Shifts set ShiftFName=?,ShiftSName=?,BeginTime=?,EndTime=?,Break1=" & CInt(objShift.Break1) & ",Break2=" & CInt(objShift.Break2) & ",Break1BeginTime=?,Break2BeginTime=?,Break1EndTime=?,Break2EndTime=? , ShiftDuration=" & objShift.ShiftDuration & ", Break1Duration=" & objShift.Break1Duration & ", Break2Duration=" & objShift.Break2Duration & " , PunchBeginDuration=" & objShift.PunchBeginDuration & " , punchEndDuration=" & objShift.punchEndDuration & ",IsGraceTimeApplicable= " & CInt(objShift.IsGraceTimeApplicable) & ",GraceTime=?,IsPartialDayApplicable= " & CInt(objShift.IsPartialDayApplicable) & ",PartialDay=?,PartialDayBeginTime=?,PartialDayEndTime=? where ShiftId=  " & objShift.ShiftId & "")
            myquery.Parameters.AddWithValue("@ShiftFName", Trim(objShift.ShiftFullName))
            myquery.Parameters.AddWithValue("@ShiftSName", Trim(objShift.ShiftShortName))
            myquery.Parameters.AddWithValue("@BeginTime", If(objShift.ShiftBeginTime, ""))
            myquery.Parameters.AddWithValue("@EndTime", If(objShift.ShiftEndTime, ""))
            myquery.Parameters.AddWithValue("@Break1BeginTime", If(objShift.Break1BeginTime, ""))
            myquery.Parameters.AddWithValue("@Break2BeginTime", If(objShift.Break2BeginTime, ""))
            myquery.Parameters.AddWithValue("@Break1EndTime", If(objShift.Break1EndTime, ""))
            myquery.Parameters.AddWithValue("@Break2EndTime", If(objShift.Break2EndTime, ""))
            myquery.Parameters.AddWithValue("@GraceTime", If(objShift.GraceTime, ""))
            myquery.Parameters.AddWithValue("@PartialDay", If(objShift.PartialDay, ""))
            myquery.Parameters.AddWithValue("@PartialDayBeginTime", If(objShift.PartialDayBeginTime, ""))
            myquery.Parameters.AddWithValue("@PartialDayEndTime", If(objShift.PartialDayEndTime, ""))
            MyExecuteNonQuery(myquery)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub


    ''' <summary>
    ''' Looks for references to the shift in four tables in turn: department, employee, calendar and
    ''' group shifts. The first table that holds any row sets a message and leaves, and Finally
    ''' still calls UnloadDB. Only when all four are clear is the shift row marked deleted.
    ''' </summary>
    Public Shared Sub DeleteShift(ByRef ShiftId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mycommandReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            ' The selected constant is never read. Only whether Read returns a row matters.
            Dim mycommand1 As New OleDbCommand("select 1 as DepartmentShiftStatus From CompanyDepartmentShifts where ShiftId= " & ShiftId & "")
            mycommandReader = MyExecuteReader(mycommand1)
            If mycommandReader.Read Then
                objError.Message = "You Can't delete as Department Shift exists for selected Shift."
                Exit Sub
            End If
            Dim mycommand2 As New OleDbCommand("select 2 as EmployeeShiftStatus From EmployeeShift where ShiftId= " & ShiftId & "")
            mycommandReader = MyExecuteReader(mycommand2)
            If mycommandReader.Read Then
                objError.Message = "You Can't delete as EmployeeShift exists for  selected Shift."
                Exit Sub
            End If
            Dim mycommand4 As New OleDbCommand("select 4 as ShiftCalendarStatus From ShiftCalendarShifts where ShiftId= " & ShiftId & "")
            mycommandReader = MyExecuteReader(mycommand4)
            If mycommandReader.Read Then
                objError.Message = "You Can't delete as Shift Calendar Shift exists for  selected Shift."
                Exit Sub
            End If
            mycommandReader.Close()
            ' The command object is reused for the fourth lookup by swapping its CommandText after
            ' the previous reader is closed.
            mycommand4.CommandText = "select 5 as ShiftGroupStatus From ShiftGroupShifts where ShiftId= " & ShiftId & ""
            mycommandReader = MyExecuteReader(mycommand4)
            If mycommandReader.Read Then
                objError.Message = "You Can't delete as Shift Group Shift exists for  selected Shift."
                Exit Sub
            End If

            ' Marks the row deleted rather than removing it. RecordStatus=0 hides it from every
            ' read and from the duplicate-name check here, and both stored names get a del_
            ' prefix.
            mycommand = New OleDbCommand("Update Shifts set RecordStatus=0 , ShiftFName= 'del_'+ ShiftFName, ShiftSName = 'del_'+ ShiftSName Where ShiftId= " & ShiftId & "")
            MyExecuteNonQuery(mycommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default view of the first table filled. It holds active rows of type 'Shift'
    ''' with ids 1 to 4 left out, sorted by short name.
    ''' </summary>
    Public Shared Sub GetShiftDetails(ByRef ObjDataview As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mycommand As New OleDbCommand
            mycommand.CommandText = "select * from Shifts where RecordStatus=1 and ShiftType= 'Shift' and ShiftId not in(1,2,3,4) order by ShiftSName"
            Dim myDataSet As New DataSet
            MyFill(mycommand, myDataSet)
            ObjDataview = myDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub


    ''' <summary>
    ''' The caller supplies objShift.ShiftId, and the remaining fields are overwritten from the
    ''' matching active row. If no active row matches, the object is left as it was and no error
    ''' message is set.
    ''' </summary>
    Public Shared Sub GetShiftDetailsById(ByRef objShift As Shift, ByRef objError As ErrorObj)
        Try
            Dim mycommandReader As OleDbDataReader
            setupDB()
            Dim mycommand As New OleDbCommand
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = "select * from Shifts where RecordStatus = 1 and ShiftId= " & objShift.ShiftId & " "
            mycommandReader = MyExecuteReader(mycommand)
            If mycommandReader.Read() Then
                objShift.ShiftFullName = mycommandReader.Item("ShiftFName")
                objShift.ShiftShortName = mycommandReader.Item("ShiftSName")
                objShift.Break1 = mycommandReader.Item("Break1")
                objShift.Break2 = mycommandReader.Item("Break2")
                objShift.ShiftBeginTime = mycommandReader.Item("BeginTime")
                objShift.ShiftEndTime = mycommandReader.Item("EndTime")
                ' Calling ToString on the break columns turns a database null into an empty
                ' string. The other columns are assigned as returned.
                objShift.Break1BeginTime = mycommandReader.Item("Break1BeginTime").ToString
                objShift.Break1EndTime = mycommandReader.Item("Break1EndTime").ToString
                objShift.Break2BeginTime = mycommandReader.Item("Break2BeginTime").ToString
                objShift.Break2EndTime = mycommandReader.Item("Break2EndTime").ToString
                ' The numeric column goes through CInt and back to text, so a stored 30 reaches
                ' the string property as "30".
                objShift.PunchBeginDuration = CInt(mycommandReader.Item("PunchBeginDuration")).ToString
                objShift.punchEndDuration = CInt(mycommandReader.Item("punchEndDuration")).ToString

                objShift.IsPartialDayApplicable = mycommandReader.Item("IsPartialDayApplicable")
                objShift.IsGraceTimeApplicable = mycommandReader.Item("IsGraceTimeApplicable")

                objShift.PartialDayBeginTime = mycommandReader.Item("PartialDayBeginTime")
                objShift.PartialDayEndTime = mycommandReader.Item("PartialDayEndTime")
                objShift.PartialDay = mycommandReader.Item("PartialDay")
                objShift.GraceTime = mycommandReader.Item("GraceTime")
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' The short name is passed as a parameter. If several active rows share it, the first one read
    ''' wins, and if none match ShiftId keeps its incoming value.
    ''' </summary>
    Public Shared Sub GetShiftIdByShiftSName(ByVal ShiftSName As String, ByRef ShiftId As Integer, ByRef objError As ErrorObj)
        Try
            Dim mycommandReader As OleDbDataReader
            setupDB()
            Dim mycommand As New OleDbCommand
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = "select * from Shifts where RecordStatus = 1 and ShiftSName= ? "
            mycommand.Parameters.AddWithValue("@ShiftSName", If(ShiftSName, ""))
            mycommandReader = MyExecuteReader(mycommand)
            If mycommandReader.Read() Then
                ShiftId = CInt(mycommandReader.Item("ShiftId"))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' Appends to the caller's list without clearing it first. This filter leaves out ids 2, 3 and
    ''' 4 but keeps id 1, and results are sorted by short name.
    ''' </summary>
    Public Shared Sub GetShiftNamesListByShiftType(ByVal ShiftType As String, ByRef objShiftList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mycommandReader As OleDbDataReader
            Dim mycommand As New OleDbCommand
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = "select * from Shifts Where RecordStatus=1 and ShiftType=? and ShiftId not in(2,3,4) order by ShiftSName"
            mycommand.Parameters.AddWithValue("@ShiftType", If(ShiftType, ""))
            mycommandReader = MyExecuteReader(mycommand)
            While mycommandReader.Read()
                Dim rec As New RecordList
                rec.Id = mycommandReader.Item("ShiftId")
                rec.Name = mycommandReader.Item("ShiftSName")
                objShiftList.Add(rec)
                rec = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the typed variants, this applies no ShiftType filter and no ORDER BY, so rows arrive
    ''' in whatever order the provider returns.
    ''' </summary>
    Public Shared Sub GetShiftNamesList(ByRef objShiftList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mycommandReader As OleDbDataReader
            Dim mycommand As New OleDbCommand
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = "select * from Shifts where shiftId not in (2,3,4) and RecordStatus=1 "
            mycommandReader = MyExecuteReader(mycommand)
            While mycommandReader.Read()
                Dim rec As New RecordList
                rec.Id = mycommandReader.Item("ShiftId")
                rec.Name = mycommandReader.Item("ShiftSName")
                objShiftList.Add(rec)
                rec = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Same as GetShiftNamesListByShiftType except that id 1 is also excluded.
    ''' </summary>
    Public Shared Sub GetShiftNamesListByShiftTypewithoutWeeklyOff(ByVal ShiftType As String, ByRef objShiftList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mycommandReader As OleDbDataReader
            Dim mycommand As New OleDbCommand
            mycommand.CommandType = CommandType.Text
            mycommand.CommandText = "select * from Shifts Where RecordStatus=1 and ShiftType=? and ShiftId not in(1,2,3,4) order by ShiftSName"
            mycommand.Parameters.AddWithValue("@ShiftType", If(ShiftType, ""))
            mycommandReader = MyExecuteReader(mycommand)
            While mycommandReader.Read()
                Dim rec As New RecordList
                rec.Id = mycommandReader.Item("ShiftId")
                rec.Name = mycommandReader.Item("ShiftSName")
                objShiftList.Add(rec)
                rec = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first rule broken as a message, or "" when all rules pass. The checks run in
    ''' order: names, special characters, begin and end times, punch durations, time conversion,
    ''' breaks, grace time, partial day, and last a database search for an active 'Shift' with the
    ''' same full or short name.
    ''' </summary>
    Public Shared Function ValidateShift(ByVal objShift As Shift) As String

        If Trim(objShift.ShiftFullName) = "" Then
            Return "Please enter Shift Name "
        ElseIf Trim(objShift.ShiftShortName) = "" Then
            Return "Please enter Short Name "

        ElseIf CheckSpecialCharacters(objShift.ShiftShortName) = True Then
            Return "Special characters are not allowed. [  ] ' ! @ % #"
        ElseIf CheckSpecialCharacters(objShift.ShiftFullName) = True Then
            Return "Special characters are not allowed. [  ] ' ! @ % #"

        ElseIf objShift.ShiftBeginTime.Replace(" :", "") = " " Then
            Return "Please enter Begin Time. "
        ElseIf objShift.ShiftEndTime.Replace(" :", "") = " " Then
            Return "Please enter End Time. "
        ElseIf ValidateNumeric(objShift.PunchBeginDuration) = False Then
            Return "Please enter Punch Begin Duration  as a Numeric value."
        ElseIf ValidateNumeric(objShift.punchEndDuration) = False Then
            Return "Please enter punch End Duration  as a Numeric value."

        Else
            ' Assigning the string to a DateTime performs an implicit conversion. A value that
            ' cannot convert throws, and the exception is turned into a message. The converted
            ' value itself is never used.
            Dim dt As DateTime
            Try
                dt = objShift.ShiftBeginTime
            Catch ex As Exception
                Return "Please enter valid Begin Time."
            End Try

            Try
                dt = objShift.ShiftEndTime
            Catch ex As Exception
                Return "Please enter valid End Time. "
            End Try

            ' Compared as text, so only identical strings are rejected here. Whether the two
            ' values are the same time of day is worked out later by CheckShift.
            If objShift.ShiftBeginTime = objShift.ShiftEndTime Then
                Return "Shift End Time should be greater than shift begin time."
            End If

            ' The break times are checked only when that break is enabled. A disabled break's
            ' times are not examined at all.
            If objShift.Break1 = True Then

                If objShift.Break1BeginTime.Replace(" :", "") = " " Then
                    Return "Please enter Break1 Begin Time. "
                ElseIf objShift.Break1EndTime.Replace(" :", "") = " " Then
                    Return "Please enter Break1 End Time."
                Else
                    Dim dt1 As DateTime
                    Try
                        dt1 = objShift.Break1BeginTime
                    Catch ex As Exception
                        Return "Please enter valid Break1 Begin Time."
                    End Try

                    Try
                        dt1 = objShift.Break1EndTime
                    Catch ex As Exception
                        Return "Please enter valid Break1 End Time. "
                    End Try

                End If
            End If

            If objShift.Break2 = True Then
                If objShift.Break2BeginTime.Replace(" :", "") = " " Then
                    Return "Please enter Break2 Begin Time."
                ElseIf objShift.Break2EndTime.Replace(" :", "") = " " Then
                    Return "Please enter Break2 End Time. "
                Else
                    Dim dt2 As DateTime
                    Try
                        dt2 = objShift.Break2BeginTime
                    Catch ex As Exception
                        Return "Please enter valid Break2 Begin Time. "
                    End Try

                    Try
                        dt2 = objShift.Break2EndTime
                    Catch ex As Exception
                        Return "Please enter valid Break2 End Time. "
                    End Try
                End If
            End If

            ' Checks for empty input before numeric input, so a blank grace time gets the more
            ' specific message.
            If objShift.IsGraceTimeApplicable = True Then
                If Trim(objShift.GraceTime) = "" Then
                    Return "Please enter GraceTime. "
                ElseIf ValidateNumeric(objShift.GraceTime) = False Then
                    Return "GraceTime Should be Numreic value only . "
                End If
            End If

            If objShift.IsPartialDayApplicable = True Then
                ' Unlike the shift and break checks, this one trims after removing " :". Both " :
                ' " and "" are rejected as missing.
                If Trim(objShift.PartialDayBeginTime.Replace(" :", "")) = "" Then
                    Return "Please enter Partial Day Begin Time. "
                ElseIf Trim(objShift.PartialDayEndTime.Replace(" :", "")) = "" Then
                    Return "Please enter Partial Day End Time. "
                End If

                ' Only convertibility is checked for the partial-day times. Their order and their
                ' position within the shift are not checked.
                Dim dt11 As DateTime
                Try
                    dt11 = objShift.PartialDayBeginTime
                Catch ex As Exception
                    Return "Please enter valid Partial Day Begin Time."
                End Try
                Try
                    dt11 = objShift.PartialDayEndTime
                Catch ex As Exception
                    Return "Please enter valid Partial Day End Time."
                End Try

            End If
            Try
                setupDB()
                Dim myexreader As OleDbDataReader
                ' The ShiftId <> condition keeps a shift from matching itself when it is being
                ' updated. Only active rows of type 'Shift' take part, and the names are compared
                ' after trimming.
                Dim myexquery As New OleDbCommand("Select ShiftId From Shifts Where  RecordStatus = 1 and ShiftType='Shift' and (ShiftFName=  ? or ShiftSName=  ?) and ShiftId <> " & objShift.ShiftId & "")
                myexquery.Parameters.AddWithValue("@ShiftFName", Trim(objShift.ShiftFullName))
                myexquery.Parameters.AddWithValue("@ShiftSName", Trim(objShift.ShiftShortName))
                myexreader = MyExecuteReader(myexquery)
                If myexreader.Read Then
                    ' Returning inside the Try still runs the Finally block, so the connection is
                    ' unloaded.
                    Return "Shift Full Name or Shift Short Name already exists."
                End If
            Catch ex As Exception
                ' A database failure during the duplicate search is returned as the validation
                ' message, so the save stops.
                Return ex.Message
            Finally
                UnloadDB()
            End Try
        End If

        Return ""


    End Function

    ''' <summary>
    ''' Reduces each time to zero-padded 24-hour "HH:mm" text and compares those strings. Text order
    ''' of this form matches clock order, so "06:00" &lt; "22:00". The shift is fixed onto today's
    ''' date, and its end moves to tomorrow when it does not come after the begin. Each enabled
    ''' break is placed on the matching day. The anchored values are written back into objShift and
    ''' the first placement rule broken is returned.
    ''' </summary>
    Private Shared Function CheckShift(ByRef objShift As Shift) As String

        Dim ShiftBeginTime As String
        Dim ShiftEndTime As String
        Dim Break1BeginTime As String
        Dim Break1EndTime As String
        Dim Break2BeginTime As String
        Dim Break2EndTime As String

        ShiftBeginTime = CDate(objShift.ShiftBeginTime).ToString("HH:mm")
        ShiftEndTime = CDate(objShift.ShiftEndTime).ToString("HH:mm")

        ' In a day shift such as "08:00" to "17:00", both ends fall on today. For "22:00" to
        ' "06:00" the test is false, so the end goes to tomorrow. Equal clock times, such as
        ' "9:00" and "09:00", also take the Else branch and yield a 1440-minute span.
        If ShiftBeginTime < ShiftEndTime Then
            ' CStr(Today) formats the date in the current culture and CDate parses it back in the
            ' same culture. The result is stored as "yyyy-MM-dd HH:mm" text.
            objShift.ShiftBeginDateTime = CDate(CStr(Today) & " " & objShift.ShiftBeginTime).ToString("yyyy-MM-dd HH:mm")
            objShift.ShiftEndDateTime = CDate(CStr(Today) & " " & objShift.ShiftEndTime).ToString("yyyy-MM-dd HH:mm")
        Else
            objShift.ShiftBeginDateTime = CDate(CStr(Today) & " " & objShift.ShiftBeginTime).ToString("yyyy-MM-dd HH:mm")
            objShift.ShiftEndDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.ShiftEndTime).ToString("yyyy-MM-dd HH:mm")
        End If

        If objShift.Break1 = True Then
            Break1BeginTime = CDate(objShift.Break1BeginTime).ToString("HH:mm")
            Break1EndTime = CDate(objShift.Break1EndTime).ToString("HH:mm")
            ' When the shift does not cross midnight, both break times go on today.
            If ShiftBeginTime < ShiftEndTime Then
                objShift.Break1BeginDateTime = CDate(CStr(Today) & " " & objShift.Break1BeginTime).ToString("yyyy-MM-dd HH:mm")
                objShift.Break1EndDateTime = CDate(CStr(Today) & " " & objShift.Break1EndTime).ToString("yyyy-MM-dd HH:mm")

            ElseIf Break1BeginTime > ShiftBeginTime Then
                If Break1BeginTime < Break1EndTime Then
                    objShift.Break1BeginDateTime = CDate(CStr(Today) & " " & objShift.Break1BeginTime).ToString("yyyy-MM-dd HH:mm")
                    objShift.Break1EndDateTime = CDate(CStr(Today) & " " & objShift.Break1EndTime).ToString("yyyy-MM-dd HH:mm")
                Else
                    objShift.Break1BeginDateTime = CDate(CStr(Today) & " " & objShift.Break1BeginTime).ToString("yyyy-MM-dd HH:mm")
                    objShift.Break1EndDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break1EndTime).ToString("yyyy-MM-dd HH:mm")
                End If
            Else
                ' A break starting at or before the shift's begin clock time in an overnight shift
                ' is taken as after midnight. In a 22:00 to 06:00 shift, 02:00 to 02:30 lands on
                ' tomorrow at both ends.
                objShift.Break1BeginDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break1BeginTime).ToString("yyyy-MM-dd HH:mm")
                objShift.Break1EndDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break1EndTime).ToString("yyyy-MM-dd HH:mm")
            End If

            ' All values share the yyyy-MM-dd HH:mm form, so comparing them orders them by time.
            ' The break must lie strictly inside the shift. With a 09:00 to 17:00 shift, a 09:00
            ' break start is rejected because it equals the shift begin, and a 07:00 start is
            ' rejected because it falls on today before 09:00.
            If objShift.Break1BeginDateTime >= objShift.Break1EndDateTime Then
                Return "Break1 Begin Time should be less Than Break1 EndTime."
            ElseIf objShift.Break1BeginDateTime <= objShift.ShiftBeginDateTime Or objShift.Break1BeginDateTime >= objShift.ShiftEndDateTime Then
                Return "Break1 Begin Time should be in between Shift time."
            ElseIf objShift.Break1EndDateTime <= objShift.ShiftBeginDateTime Or objShift.Break1EndDateTime >= objShift.ShiftEndDateTime Then
                Return "Break1 End Time should be in between Shift time."
            End If
        End If

        If objShift.Break2 = True Then

            ' Break2 is anchored by exactly the same day rules as Break1 above.
            Break2BeginTime = CDate(objShift.Break2BeginTime).ToString("HH:mm")
            Break2EndTime = CDate(objShift.Break2EndTime).ToString("HH:mm")

            If ShiftBeginTime < ShiftEndTime Then
                objShift.Break2BeginDateTime = CDate(CStr(Today) & " " & objShift.Break2BeginTime).ToString("yyyy-MM-dd HH:mm")
                objShift.Break2EndDateTime = CDate(CStr(Today) & " " & objShift.Break2EndTime).ToString("yyyy-MM-dd HH:mm")
            ElseIf Break2BeginTime > ShiftBeginTime Then
                If Break2BeginTime < Break2EndTime Then
                    objShift.Break2BeginDateTime = CDate(CStr(Today) & " " & objShift.Break2BeginTime).ToString("yyyy-MM-dd HH:mm")
                    objShift.Break2EndDateTime = CDate(CStr(Today) & " " & objShift.Break2EndTime).ToString("yyyy-MM-dd HH:mm")
                Else
                    objShift.Break2BeginDateTime = CDate(CStr(Today) & " " & objShift.Break2BeginTime).ToString("yyyy-MM-dd HH:mm")
                    objShift.Break2EndDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break2EndTime).ToString("yyyy-MM-dd HH:mm")
                End If
            Else
                objShift.Break2BeginDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break2BeginTime).ToString("yyyy-MM-dd HH:mm")
                objShift.Break2EndDateTime = CDate(CStr(DateAdd(DateInterval.Day, 1, Today)) & " " & objShift.Break2EndTime).ToString("yyyy-MM-dd HH:mm")
            End If

            ' Break2 must lie strictly after Break1 ends (after the shift begins when there is no
            ' Break1) and strictly before the shift ends.
            If objShift.Break2BeginDateTime <= If(objShift.Break1, objShift.Break1EndDateTime, objShift.ShiftBeginDateTime) Or objShift.Break2BeginDateTime >= objShift.ShiftEndDateTime Then
                Return "Break2 Begin Time  should be in between Break1 End Time and Shift End Time."
            ElseIf objShift.Break2EndDateTime <= If(objShift.Break1, objShift.Break1EndDateTime, objShift.ShiftBeginDateTime) Or objShift.Break2EndDateTime >= objShift.ShiftEndDateTime Then
                Return "Break2 End Time should be in between Break1 End Time and Shift End Time."
            ElseIf objShift.Break2BeginDateTime >= objShift.Break2EndDateTime Then
                Return "Break2 Begin Time  should be less Than Break2 EndTime."

            End If
        End If
        ' An empty result means every enabled break fits. The anchored date-times are already
        ' stored on objShift for the caller's duration calculations.
        Return ""
    End Function

End Class
