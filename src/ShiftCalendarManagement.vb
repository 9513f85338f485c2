Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities

''' <summary>
''' Shift calendars are stored as rows of Shifts with ShiftType 'ShiftCalendar'. Their date-to-shift
''' assignments are kept in ShiftCalendarShifts. Each method opens the database with setupDB,
''' reports failures in objError.Message, and calls UnloadDB(False) in Finally.
''' </summary>
Public Class ShiftCalendarManagement
    Inherits DatabaseConnection

    '
    'AddShiftCalendar
    '

    Public Shared Sub AddShiftCalendar(ByRef objShiftCalendar As eTimeTrackLiteLibrary.Data.Master.ShiftCalendar, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)

        ' Validation runs first and opens and unloads the database on its own. Any message ends
        ' the method before setupDB is called here.
        objError.Message = ValidateShiftCalendar(objShiftCalendar)

        If objError.Message <> ("") Then Exit Sub

        Try

            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader

            ' OleDb binds ? parameters by position, so the three AddWithValue calls must follow
            ' the column order of the insert.
            Dim aCMD As OleDbCommand = New OleDbCommand("Insert into Shifts(ShiftFName,ShiftSName,ShiftType) values(?,?,?)")
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarFullName))
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarShortName))
            ' ShiftType comes from the object and is not forced to 'ShiftCalendar'. However, the
            ' listing and the duplicate check only see rows of that type.
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftType))
            DatabaseConnection.MyExecuteNonQuery(aCMD)

            ' The new id is taken as the largest ShiftId in Shifts after the insert, and written
            ' back into the ByRef object. If no row is read, the id is left unchanged.
            Dim _SelectCMD As OleDbCommand = New OleDbCommand("Select max(ShiftId) From Shifts")
            objDataReader = DatabaseConnection.MyExecuteReader(_SelectCMD)
            If objDataReader.Read() Then
                objShiftCalendar.ShiftCalendarId = objDataReader(0)
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    '
    'UpdateShiftCalendar
    '

    Public Shared Sub UpdateShiftCalendar(ByRef objShiftCalendar As eTimeTrackLiteLibrary.Data.Master.ShiftCalendar, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)

        objError.Message = ValidateShiftCalendar(objShiftCalendar)
        If objError.Message <> ("") Then Exit Sub

        Try

            DatabaseConnection.setupDB()

            ' The id is appended to the SQL as text, while the three values are bound positionally
            ' to the ? marks in the same order as the SET list.
            Dim aCMD As OleDbCommand = New OleDbCommand("Update Shifts set ShiftFName=?,ShiftSName=?,ShiftType=? where ShiftId=" & objShiftCalendar.ShiftCalendarId.ToString)
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarFullName))
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarShortName))
            aCMD.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftType))
            DatabaseConnection.MyExecuteNonQuery(aCMD)

        Catch ex As Exception

            objError.Message = ex.Message

        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    '
    'DeleteShiftCalendarbyId
    '

    Public Shared Sub DeleteShiftCalendarbyId(ByRef ShiftCalendarId As Integer, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim _objDataReader As OleDbDataReader
            ' Deletion is refused when any CompanyDepartmentShifts row refers to this id. Exit Sub
            ' inside Try still runs Finally, so the database is unloaded either way.
            Dim _Cmd As OleDbCommand = New OleDbCommand("select 1 as DepartmentShiftStatus From CompanyDepartmentShifts where ShiftId= " & ShiftCalendarId & "")
            _objDataReader = DatabaseConnection.MyExecuteReader(_Cmd)
            If _objDataReader.Read() Then
                objError.Message = "You Can't delete.Department Shift exists for selected ShiftCalendar."
                Exit Sub
            End If
            ' A second guard: a matching EmployeeShift row also blocks the delete, with its own
            ' message.
            _Cmd = New OleDbCommand("select 2 as EmployeeShiftStatus From EmployeeShift where ShiftId= " & ShiftCalendarId & "")
            _objDataReader = DatabaseConnection.MyExecuteReader(_Cmd)
            If _objDataReader.Read() Then
                objError.Message = "You Can't delete as EmployeeShift exists for  selected Shift."
                Exit Sub
            End If

            ' The calendar row is only marked RecordStatus=0, which hides it from every read
            ' filtered on RecordStatus=1. Its date assignments, by contrast, are removed outright
            ' by the next command.
            Dim aCMD As OleDbCommand = New OleDbCommand("Update Shifts set RecordStatus=0 where ShiftId= " & ShiftCalendarId & "")

            DatabaseConnection.MyExecuteNonQuery(aCMD)

            aCMD = New OleDbCommand("Delete From ShiftCalendarShifts where ShiftCalendarId= " & ShiftCalendarId & "")
            DatabaseConnection.MyExecuteNonQuery(aCMD)


        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub DeleteShiftCalendarShiftsbyId(ByVal objShiftCalendar As ShiftCalendar, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim _Dates As String
            ' Shiftdatelist is split on commas, and the loop stops at Length - 1, so text after
            ' the last comma is never used. For example, "d1,d2," splits into three pieces and
            ' handles d1 and d2, while "d1,d2" handles only d1.
            _Dates = objShiftCalendar.Shiftdatelist
            Dim ShiftDate As DateTime
            Dim i As Integer = 0
            While (i < _Dates.Split(",").Length - 1)
                ' Each piece is converted with CType, so it must parse as a date. A bad piece
                ' throws and stops the loop, but deletions already made stay done.
                ShiftDate = CType(_Dates.Split(",")(i), Date)
                Dim aCMD1 As OleDbCommand
                ' The date is rewritten as yyyy-MM-dd inside # delimiters, which is the Access
                ' date literal form. Matching therefore does not depend on how the input list
                ' formatted it.
                aCMD1 = New OleDbCommand("Delete  From ShiftCalendarShifts where ShiftCalendarId= " & objShiftCalendar.ShiftCalendarId.ToString & " and Shiftdate= #" & ShiftDate.ToString("yyyy-MM-dd") & "# ")
                DatabaseConnection.MyExecuteNonQuery(aCMD1)
                i = i + 1
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    '
    'GetShiftCalendarDetails
    '

    Public Shared Sub GetShiftCalendarDetails(ByRef ObjDataview As DataView, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try

            DatabaseConnection.setupDB()
            Dim _sCMD As OleDbCommand

            _sCMD = New OleDbCommand
            ' Only active calendar rows are returned, ordered by short name. The caller receives
            ' the default view of the first filled table.
            _sCMD.CommandText = "select * from Shifts where RecordStatus=1 and  ShiftType= 'ShiftCalendar' order by ShiftSName "

            Dim ods As DataSet
            ods = New DataSet

            DatabaseConnection.MyFill(_sCMD, ods)
            ObjDataview = ods.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    '
    'GetShiftCalendarDetailsById
    '

    Public Shared Sub GetShiftCalendarDetailsById(ByRef objShiftCalendar As ShiftCalendar, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try

            DatabaseConnection.setupDB()
            Dim _sCMD As OleDbCommand

            _sCMD = New OleDbCommand
            ' If no active row matches the id, the names on the object are left as they were and
            ' no error is set.
            _sCMD.CommandText = "select * from Shifts where RecordStatus = 1 and ShiftId= " & objShiftCalendar.ShiftCalendarId & " "

            Dim objDataReader As OleDbDataReader
            objDataReader = DatabaseConnection.MyExecuteReader(_sCMD)
            If objDataReader.Read Then
                objShiftCalendar.ShiftCalendarFullName = objDataReader("ShiftFName")
                objShiftCalendar.ShiftCalendarShortName = objDataReader("ShiftSName")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub AddShiftCalendarShifts(ByVal objShiftCalendar As eTimeTrackLiteLibrary.Data.Master.ShiftCalendar, ByRef objError As ErrorObj)
        Try

            DatabaseConnection.setupDB()
            Dim ShiftDate As DateTime
            Dim i As Integer = 0
            Dim _Dates As String
            Dim _objDataReader As OleDbDataReader
            _Dates = objShiftCalendar.Shiftdatelist
            ' Uses the same comma splitting as DeleteShiftCalendarShiftsbyId: the piece after the
            ' last comma is skipped.
            While (i < _Dates.Split(",").Length - 1)
                ShiftDate = CType(_Dates.Split(",")(i), Date)

                Dim aCMD As OleDbCommand
                aCMD = New OleDbCommand("select 1 as CheckStatus from ShiftCalendarShifts where ShiftCalendarId=" & objShiftCalendar.ShiftCalendarId.ToString & " and  ShiftDate=#" & ShiftDate.ToString("yyyy-MM-dd") & "#")
                _objDataReader = DatabaseConnection.MyExecuteReader(aCMD)

                Dim aCMD1 As OleDbCommand
                ' Any existing assignment for the date is deleted before the insert, so
                ' re-assigning replaces it. For example, a date held by ShiftId 3 and then given
                ' ShiftId 5 ends with a single row for 5.
                aCMD1 = New OleDbCommand("Delete  From ShiftCalendarShifts where ShiftCalendarId= " & objShiftCalendar.ShiftCalendarId.ToString & " and Shiftdate= #" & ShiftDate.ToString("yyyy-MM-dd") & "# ")
                DatabaseConnection.MyExecuteNonQuery(aCMD1)

                ' Every date in the list receives the same objShiftCalendar.ShiftId. The ids are
                ' written as quoted text values.
                aCMD = New OleDbCommand("Insert into ShiftCalendarShifts(ShiftCalendarId,ShiftId,ShiftDate) values('" & objShiftCalendar.ShiftCalendarId.ToString & "','" & objShiftCalendar.ShiftId.ToString & "','" & ShiftDate.ToString("yyyy-MM-dd") & "')")
                DatabaseConnection.MyExecuteNonQuery(aCMD)
                i = i + 1
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetShiftCalendarshifts(ByVal ShiftcalendarId As Integer, ByRef dsSet As DataSet, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim _sCMD As OleDbCommand = New OleDbCommand
            Dim _da As OleDbDataAdapter = New OleDbDataAdapter
            _sCMD.CommandType = System.Data.CommandType.Text

            ' vw_ShiftCalendarShifts is SQL text taken from DatabaseConnection and used as a
            ' derived table named a. It is then filtered to one calendar id.
            _sCMD.CommandText = "select * from  ( " + DatabaseConnection.vw_ShiftCalendarShifts + " )  a  where  ShiftCalendarId= " + ShiftcalendarId.ToString
            _da.SelectCommand = _sCMD
            ' The caller must create dsSet. When it is Nothing, nothing is filled and no error is
            ' reported.
            If Not dsSet Is Nothing Then
                DatabaseConnection.MyFill(_sCMD, dsSet)
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetShiftCalendarshiftsWithFilterExpression(ByRef ShiftId As Integer, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader
            Dim objCmd As OleDbCommand = New OleDbCommand
            ' FilterExpression is inserted after "where" as raw SQL, so it must be a complete
            ' condition over the view's columns. Only the first row's ShiftId is returned; with no
            ' row, ShiftId keeps its incoming value.
            objCmd.CommandText = "select * from  ( " + DatabaseConnection.vw_ShiftCalendarShifts + " )  a  where  " + FilterExpression
            objDataReader = DatabaseConnection.MyExecuteReader(objCmd)
            If objDataReader.Read Then
                ShiftId = objDataReader("ShiftId")
            End If
            objDataReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    '
    'ValidateShiftCalendar
    '

    Public Shared Function ValidateShiftCalendar(ByVal objShiftCalendar As eTimeTrackLiteLibrary.Data.Master.ShiftCalendar) As String

        ' Checks run in order and the first failure is returned. The empty checks trim the value
        ' but the length checks do not, so a 48-character name with three trailing spaces is
        ' rejected as too long.
        If (Trim(objShiftCalendar.ShiftCalendarFullName) = "") Then
            Return "Please enter Shift Calendar  Name."

        ElseIf (Len(objShiftCalendar.ShiftCalendarFullName) > 50) Then
            Return "Please enter Shift Calendar Name with less than 50 characters."

        ElseIf (Trim(objShiftCalendar.ShiftCalendarShortName) = "") Then
            Return "Please enter Short Name."

        ElseIf (Len(objShiftCalendar.ShiftCalendarShortName) > 50) Then
            Return "Please enter Short Name with less than 50 characters."

        ElseIf (CommonFunctions.CheckSpecialCharacters(objShiftCalendar.ShiftCalendarFullName)) Then
            Return "Special characters are not allowed. [  ] ' ! @ % #"
        ElseIf (CommonFunctions.CheckSpecialCharacters(objShiftCalendar.ShiftCalendarShortName)) Then
            Return "Special characters are not allowed. [  ] ' ! @ % #"

        Else
            Try
                DatabaseConnection.setupDB()
                Dim objDataReader As OleDbDataReader
                ' Any other active calendar with the same full or short name counts as a
                ' duplicate. Excluding the current ShiftCalendarId means an update that keeps its
                ' own names still passes.
                Dim _cmd As OleDbCommand = New OleDbCommand("Select ShiftId From Shifts Where  RecordStatus=1  and ShiftType='ShiftCalendar' and (ShiftFName=  ? or ShiftSName=  ?) and ShiftId <> " & objShiftCalendar.ShiftCalendarId & "")
                _cmd.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarFullName))
                _cmd.Parameters.AddWithValue("?", Trim(objShiftCalendar.ShiftCalendarShortName))

                objDataReader = DatabaseConnection.MyExecuteReader(_cmd)

                If objDataReader.Read Then
                    Return "Shift Calendar Name or Short Name already exists"
                End If

            Catch ex As Exception
                ' A database error is returned as the validation message, so Add and Update stop
                ' just as they would for invalid input.
                Return ex.Message
            Finally
                DatabaseConnection.UnloadDB(False)
            End Try
        End If

        ' An empty string means the calendar passed every check; callers compare against it to
        ' decide whether to continue.
        Return ""
    End Function

End Class
