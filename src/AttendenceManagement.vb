Imports System.Data
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

Public Class AttendenceManagement
    Inherits DatabaseConnection

    Public Shared Sub GetEmployeeAttendenceDetails(ByVal StartDate As Date, ByVal EndDate As Date, ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal FilterExpression As String, ByVal AccessI As Boolean, ByRef objError As ErrorObj)
        Try

            setupDB()
            ' The caller's FilterExpression is extended with " and (date range)", so it must
            ' already be a complete condition: an empty string would leave the WHERE clause with a
            ' dangling "and". Both dates are written as yyyy-MM-dd inside # delimiters, which is
            ' the Access date-literal form, and the range includes both ends.
            FilterExpression = FilterExpression & " and ( AttendanceDate >=#" & StartDate.ToString("yyyy-MM-dd") & "#  And  AttendanceDate <=#" & EndDate.ToString("yyyy-MM-dd") & "# )"

            Dim varOleDbCommand As New OleDbCommand
            ' When AccessI is False, CInt(AccessI) is 0, so "CompanyIsVisible<>0" keeps only
            ' visible companies. When it is True, the branch below drops that test and returns
            ' rows for hidden companies as well.
            If Not AccessI Then
                ' ObjCompanyIdList goes straight into IN(...), so it must be a non-empty,
                ' comma-separated list of ids. Only rows with RecordStatus = 1 are returned,
                ' newest dates first, then ordered by StringCode and NumericCode.
                varOleDbCommand.CommandText = "select * from ( " & vw_AttendanceLogs & " )  a where RecordStatus =1 and a.CompanyId In(" & ObjCompanyIdList & ") And CompanyIsVisible<>" & CInt(AccessI) & " and " & FilterExpression & " order By AttendanceDate Desc,StringCode,NumericCode"
            Else
                varOleDbCommand.CommandText = "select * from ( " & vw_AttendanceLogs & " )  a  where RecordStatus =1 and a.CompanyId In(" & ObjCompanyIdList & ") And " & FilterExpression & " order By AttendanceDate Desc,StringCode,NumericCode"
            End If
            Dim objDataSet As New DataSet
            MyFill(varOleDbCommand, objDataSet)
            ' The caller receives the default view of the first table. On an exception objdataview
            ' is left as it was, and the message holds ex.ToString(), stack trace included, rather
            ' than ex.Message as the other methods use.
            objdataview = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.ToString()
        Finally
            UnloadDB()
        End Try

    End Sub
    Public Shared Sub UpdateOverTime(ByVal arrAttendanceLogsId As ArrayList, ByVal OverTimeMin As String, ByVal IsPreserved As Boolean, ByRef objErrorObj As ErrorObj)
        Try
            ' A non-numeric minutes value sets the message but does not leave yet; the next check
            ' performs the exit.
            If Not (CommonFunctions.ValidateNumeric(Trim(OverTimeMin))) Then
                objErrorObj.Message = "Please enter OverTime Minutes as a Numeric value only."
            End If
            ' This also exits when the caller passes in an ErrorObj whose message is already set.
            ' The exit happens before setupDB, so no connection is opened.
            If objErrorObj.Message <> "" Then Exit Sub
            setupDB()
            Dim count As Integer = 0
            Dim objOleDbCommand As New OleDbCommand
            ' Each id gets its own UPDATE with no enclosing transaction. If one update throws, the
            ' loop stops, earlier rows stay changed and later ones are skipped.
            While arrAttendanceLogsId.Count > count
                ' When preserved, the same minutes are copied into OverTimeE. Otherwise OverTimeE
                ' is set to -1, the same value DeletePreservedOverTime writes.
                If IsPreserved Then
                    objOleDbCommand = New OleDbCommand("Update AttendanceLogs set OverTime='" + Trim(OverTimeMin) + "',OverTimeE='" & Trim(OverTimeMin) & "'where AttendanceLogId=" & arrAttendanceLogsId(count))
                Else
                    objOleDbCommand = New OleDbCommand("Update AttendanceLogs set OverTime='" + Trim(OverTimeMin) + "',OverTimeE=-1 where AttendanceLogId=" & arrAttendanceLogsId(count))
                End If
                MyExecuteNonQuery(objOleDbCommand)
                count = count + 1
            End While
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub DeletePreservedOverTime(ByVal arrAttendanceLogsId As ArrayList, ByRef objErrorObj As ErrorObj)
        Try
            setupDB()
            Dim count As Integer = 0
            Dim objOleDbCommand As New OleDbCommand
            While arrAttendanceLogsId.Count > count
                ' Only OverTimeE is reset to -1 and OverTime is left untouched. Rows are updated
                ' one by one, so an error part-way leaves earlier ids already reset.
                objOleDbCommand = New OleDbCommand("Update AttendanceLogs set OverTimeE=-1 where AttendanceLogId=" & arrAttendanceLogsId(count))
                MyExecuteNonQuery(objOleDbCommand)
                count = count + 1
            End While
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub UpdateAttRemarks(ByVal arrAttendanceLogsId As ArrayList, ByVal Remarks As String, ByRef objErrorObj As ErrorObj)
        Try
            setupDB()
            Dim count As Integer = 0
            Dim objOleDbCommand As New OleDbCommand
            While arrAttendanceLogsId.Count > count
                ' Single quotes in the trimmed remarks are doubled, so text such as O'Neil stays
                ' inside the SQL literal. The same remark is written to every listed id.
                objOleDbCommand = New OleDbCommand("Update AttendanceLogs set Remarks='" + Replace(Trim(Remarks), "'", "''") + "' where AttendanceLogId=" & arrAttendanceLogsId(count))
                MyExecuteNonQuery(objOleDbCommand)

                count = count + 1
            End While
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Function GetAttLogIdByEmployeeIdAndAttDate(ByVal EmployeeId As Integer, ByVal AttendanceDate As Date, ByRef objErrorObj As ErrorObj) As Integer
        Try
            setupDB()
            ' Matches one employee on one calendar day, with the date written as #yyyy-MM-dd#.
            ' Only the first matching row is read.
            Dim varOleDbCommand As New OleDbCommand("Select AttendanceLogId from AttendanceLogs Where EmployeeId=" & EmployeeId & " and AttendanceDate= #" & AttendanceDate.ToString("yyyy-MM-dd") & "#")
            Dim varDataReader As OleDbDataReader = MyExecuteReader(varOleDbCommand)
            If varDataReader.Read() Then
                Return CInt(varDataReader("AttendanceLogId"))
            Else
                ' Return Nothing in an Integer function yields 0, so a caller gets 0 both when no
                ' row exists and when the query fails; only objErrorObj tells the two apart.
                Return Nothing
            End If
        Catch ex As Exception
            objErrorObj.Message = ex.Message
            Return Nothing
        Finally
            UnloadDB()
        End Try
    End Function
    Public Shared Sub LoadPayrollExportData(ByVal FromDate As String, ByVal ToDate As String, ByRef SourceDataSet As DataSet, ByRef varErrorObj As ErrorObj)
        Try
            setupDB()
            Dim SelectCommand As New OleDbCommand

            ' FromDate and ToDate are placed between # delimiters exactly as passed, unlike the
            ' other methods that format Date values. Callers must therefore supply text the
            ' database can parse as a date. The inner join returns only logs whose EmployeeId
            ' exists in Employees.
            SelectCommand.CommandText = "SELECT " + _
             " AttendanceDate,InDeviceId,OutDeviceId, MissedOutPunch,InTime, OutTime,EmployeeCode" + _
            " FROM " + _
             "  AttendanceLogs INNER JOIN Employees ON AttendanceLogs.EmployeeId = Employees.EmployeeId" + _
            " where AttendanceDate>=#" & FromDate & "# and AttendanceDate<=#" & ToDate & "# order By AttendanceDate Desc,StringCode,NumericCode"

            ' A new DataSet replaces whatever the caller passed by reference, so the results sit
            ' in its first table.
            SourceDataSet = New DataSet
            MyFill(SelectCommand, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetAttendanceLogDetailsByAttDate(ByVal AttDate As String, ByRef objAttendenceLogsList As ArrayList, ByRef varErrorObj As ErrorObj)
        Try
            setupDB()
            Dim SQLCommand As String = ""
            SQLCommand = "SELECT * FROM " + _
                           "  AttendanceLogs " + _
                           " where AttendanceDate=#" & CDate(AttDate).ToString("yyyy-MM-dd") & "#"
            Dim objOleDbCommand As New OleDbCommand(SQLCommand)
            Dim objDataReader As OleDbDataReader = MyExecuteReader(objOleDbCommand)
            Dim objAttendanceLogs As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs
            ' Each row becomes a new AttendenceLogs object appended to the caller's list. The list
            ' is not cleared first and must already exist.
            While objDataReader.Read
                objAttendanceLogs = New eTimeTrackLiteLibrary.Data.Master.AttendenceLogs
                objAttendanceLogs.AttendanceLogId = objDataReader("AttendanceLogId")
                objAttendanceLogs.AttendanceDate = objDataReader("AttendanceDate")
                objAttendanceLogs.EmployeeId = objDataReader("EmployeeId")
                objAttendanceLogs.InTime = objDataReader("InTime")
                objAttendanceLogs.InDeviceId = objDataReader("InDeviceId")
                objAttendanceLogs.OutTime = objDataReader("OutTime")
                objAttendanceLogs.OutDeviceId = objDataReader("OutDeviceId")
                objAttendanceLogs.Duration = objDataReader("Duration")
                objAttendanceLogs.LateBy = objDataReader("LateBy")
                objAttendanceLogs.EarlyBy = objDataReader("EarlyBy")
                objAttendanceLogs.IsOnLeave = objDataReader("IsOnLeave")
                objAttendanceLogs.LeaveType = objDataReader("LeaveType")
                objAttendanceLogs.LeaveDuration = objDataReader("LeaveDuration")
                objAttendanceLogs.OverTime = objDataReader("OverTime")
                objAttendanceLogs.SpecialOffDuration = objDataReader("SpecialOffDuration")
                objAttendanceLogs.SpecialOffRemark = objDataReader("SpecialOffRemark")
                objAttendanceLogs.SpecialOffType = objDataReader("SpecialOffType")
                objAttendanceLogs.IsonSpecialOff = objDataReader("IsonSpecialOff")
                objAttendanceLogs.P1Status = objDataReader("P1Status")
                objAttendanceLogs.P2Status = objDataReader("P2Status")
                objAttendanceLogs.P3Status = objDataReader("P3Status")
                objAttendanceLogs.StatusCode = objDataReader("StatusCode")
                objAttendanceLogs.Status = objDataReader("Status")
                objAttendanceLogs.Absent = objDataReader("Absent")
                objAttendanceLogs.Present = objDataReader("Present")
                objAttendanceLogs.ShiftId = objDataReader("ShiftId")
                objAttendanceLogs.PunchRecords = objDataReader("PunchRecords")
                objAttendanceLogs.LeaveRemarks = objDataReader("LeaveRemarks")
                objAttendanceLogs.Holiday = objDataReader("Holiday")
                objAttendanceLogs.WeeklyOff = objDataReader("WeeklyOff")
                objAttendanceLogs.AttendanceLogId = objDataReader("AttendanceLogId")
                objAttendenceLogsList.Add(objAttendanceLogs)
            End While
            ' The reader is closed only when every row was read without an exception.
            objDataReader.Close()

        Catch ex As Exception
            varErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
