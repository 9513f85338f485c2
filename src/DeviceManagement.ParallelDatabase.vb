' Stores and reads the settings for mirroring data into a separate external database. The settings
' live in two tables: ParallelDatabaseDetails holds punch-log export settings and
' ParallelAttLogExportDetails holds attendance export settings. Every routine follows the same
' order: open the connection with setupDB, run parameterised OleDb commands through the inherited
' MyExecuteReader and MyExecuteNonQuery helpers, and call UnloadDB(False) in a Finally block.
' Errors are never thrown to the caller; the exception text is copied into the ByRef ErrorObj, so
' callers must check objError.Message after each call. Option Strict Off lets the reader's Object
' values go straight into typed properties.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary
Imports System.Net.NetworkInformation

Partial Public Class DeviceManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Saves the full punch-log export settings, including log date and time formats and the In/Out
    ''' direction values, after validating them. The ParallelDatabaseDetails table is treated as one
    ''' settings row: an empty table gets an insert, and otherwise the existing row is overwritten.
    ''' On success objError.Message is left untouched, so the caller must clear it before the call
    ''' if it is reused.
    ''' </summary>
    Public Shared Sub UpdateParallelDatabaseDetails(ByRef ObjParallelDatabaseDetails As eTimeTrackLiteLibrary.Data.Master.ParallelDatabaseDetails, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            ' Validation runs before any database work. A non-empty message means the caller's
            ' input is rejected, and nothing is written.
            objError.Message = ValidateParallelDatabaseDetails(ObjParallelDatabaseDetails)
            If objError.Message <> "" Then
                ' Exit Sub inside Try still runs the Finally block, so UnloadDB(False) is called
                ' even though setupDB never ran on this path.
                Exit Sub
            End If
            ' The connection must be opened before either command below is built and executed.
            setupDB()
            Dim cmdR As OleDb.OleDbCommand
            Dim cmd As OleDbCommand
            ' COUNT(*) decides between insert and update. Example: a fresh install returns 0 and
            ' takes the insert branch; any later save returns 1 or more and takes the update
            ' branch.
            cmdR = New OleDb.OleDbCommand("select count(*) from ParallelDatabaseDetails")
            Dim DR As OleDbDataReader = MyExecuteReader(cmdR)

            If DR.Read Then
                ' The count is converted through its string form to Double, so any numeric
                ' provider type compares correctly with 0.
                If CDbl(DR(0).ToString) = 0 Then
                    ' OleDb ignores parameter names and binds values to the "?" placeholders
                    ' strictly by position. The 26 AddWithValue calls below must stay in exactly
                    ' the column order listed here; reordering either one silently stores values
                    ' in the wrong columns.
                    cmd = New OleDb.OleDbCommand("Insert Into ParallelDatabaseDetails(DatabaseName,DatabasePassword,DatabaseType,DatabaseUserName,Direction,EmployeeCode,IsReservedField1,IsReservedField2,LogDate,Port,ReservedField1,ReservedField1Value,ReservedField2,ReservedField2Value,Service,ServerName,TableName,WorkCode,IsParallelDatabaseDowload,LogTime,LogDateTime,LogTimeFormat,LogDateTimeFormat,LogDateFormat,InValue,OutValue) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)")
                    ' If(x, "") turns a Nothing string into an empty string, so an unset property
                    ' is stored as "" and not passed as a null parameter.
                    cmd.Parameters.AddWithValue("@DatabaseName", If(ObjParallelDatabaseDetails.DatabaseName, ""))
                    cmd.Parameters.AddWithValue("@DatabasePassword", If(ObjParallelDatabaseDetails.DatabasePassword, ""))
                    cmd.Parameters.AddWithValue("@DatabaseType", If(ObjParallelDatabaseDetails.DatabaseType, ""))
                    cmd.Parameters.AddWithValue("@DatabaseUserName", If(ObjParallelDatabaseDetails.DatabaseUserName, ""))
                    cmd.Parameters.AddWithValue("@Direction", If(ObjParallelDatabaseDetails.Direction, ""))
                    cmd.Parameters.AddWithValue("@EmployeeCode", If(ObjParallelDatabaseDetails.EmployeeCode, ""))
                    ' The Boolean flags are passed as their own type with no null fallback, unlike
                    ' the string fields around them.
                    cmd.Parameters.AddWithValue("@IsReservedField1", ObjParallelDatabaseDetails.IsReservedField1)
                    cmd.Parameters.AddWithValue("@IsReservedField2", ObjParallelDatabaseDetails.IsReservedField2)
                    cmd.Parameters.AddWithValue("@LogDate", If(ObjParallelDatabaseDetails.LogDate, ""))
                    cmd.Parameters.AddWithValue("@Port", If(ObjParallelDatabaseDetails.Port, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1", If(ObjParallelDatabaseDetails.ReservedField1, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1Value", If(ObjParallelDatabaseDetails.ReservedField1Value, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2", If(ObjParallelDatabaseDetails.ReservedField2, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2Value", If(ObjParallelDatabaseDetails.ReservedField2Value, ""))
                    cmd.Parameters.AddWithValue("@Service", If(ObjParallelDatabaseDetails.Service, ""))
                    cmd.Parameters.AddWithValue("@ServerName", If(ObjParallelDatabaseDetails.ServerName, ""))
                    cmd.Parameters.AddWithValue("@TableName", If(ObjParallelDatabaseDetails.TableName, ""))
                    cmd.Parameters.AddWithValue("@WorkCode", If(ObjParallelDatabaseDetails.WorkCode, ""))
                    cmd.Parameters.AddWithValue("@IsParallelDatabaseDowload", ObjParallelDatabaseDetails.IsParallelDatabaseDowload)
                    cmd.Parameters.AddWithValue("@LogTime", If(ObjParallelDatabaseDetails.LogTime, ""))
                    cmd.Parameters.AddWithValue("@LogDateTime", If(ObjParallelDatabaseDetails.LogDateTime, ""))
                    cmd.Parameters.AddWithValue("@LogTimeFormat", If(ObjParallelDatabaseDetails.LogTimeFormat, ""))
                    cmd.Parameters.AddWithValue("@LogDateTimeFormat", If(ObjParallelDatabaseDetails.LogDateTimeFormat, ""))
                    cmd.Parameters.AddWithValue("@LogDateFormat", If(ObjParallelDatabaseDetails.LogDateFormat, ""))
                    cmd.Parameters.AddWithValue("@InValue", If(ObjParallelDatabaseDetails.InValue, ""))
                    cmd.Parameters.AddWithValue("@OutValue", If(ObjParallelDatabaseDetails.OutValue, ""))
                    ' Executes the insert through the shared helper, which runs it on the
                    ' connection opened by setupDB.
                    MyExecuteNonQuery(cmd)
                Else
                    ' The statement has no WHERE clause, so it rewrites every row in the table.
                    ' This matches the single-row rule kept by the insert branch. Here ServerName
                    ' comes before Service, the reverse of the insert column list.
                    cmd = New OleDb.OleDbCommand("Update ParallelDatabaseDetails set DatabaseName = ?, DatabasePassword=?,DatabaseType=?,DatabaseUserName=?,Direction=?,EmployeeCode=?,IsReservedField1=?,IsReservedField2= ?,LogDate= ?,Port = ?,ReservedField1=?,ReservedField1Value=?, ReservedField2=?,ReservedField2Value=?,ServerName=?,Service=?,TableName=?,WorkCode=?,IsParallelDatabaseDowload=?,LogTime=?,LogDateTime=?,LogTimeFormat=?,LogDateTimeFormat=?,LogDateFormat=?,InValue=?,OutValue=?")
                    ' These parameters follow the update's SET order, not the insert's order. For
                    ' this reason ServerName is added before Service further down.
                    cmd.Parameters.AddWithValue("@DatabaseName", If(ObjParallelDatabaseDetails.DatabaseName, ""))
                    cmd.Parameters.AddWithValue("@DatabasePassword", If(ObjParallelDatabaseDetails.DatabasePassword, ""))
                    cmd.Parameters.AddWithValue("@DatabaseType", If(ObjParallelDatabaseDetails.DatabaseType, ""))
                    cmd.Parameters.AddWithValue("@DatabaseUserName", If(ObjParallelDatabaseDetails.DatabaseUserName, ""))
                    cmd.Parameters.AddWithValue("@Direction", If(ObjParallelDatabaseDetails.Direction, ""))
                    cmd.Parameters.AddWithValue("@EmployeeCode", If(ObjParallelDatabaseDetails.EmployeeCode, ""))
                    cmd.Parameters.AddWithValue("@IsReservedField1", ObjParallelDatabaseDetails.IsReservedField1)
                    cmd.Parameters.AddWithValue("@IsReservedField2", ObjParallelDatabaseDetails.IsReservedField2)
                    cmd.Parameters.AddWithValue("@LogDate", If(ObjParallelDatabaseDetails.LogDate, ""))
                    cmd.Parameters.AddWithValue("@Port", If(ObjParallelDatabaseDetails.Port, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1", If(ObjParallelDatabaseDetails.ReservedField1, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1Value", If(ObjParallelDatabaseDetails.ReservedField1Value, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2", If(ObjParallelDatabaseDetails.ReservedField2, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2Value", If(ObjParallelDatabaseDetails.ReservedField2Value, ""))
                    ' Swapped relative to the insert branch on purpose, to match
                    ' "ServerName=?,Service=?" in the SET list.
                    cmd.Parameters.AddWithValue("@ServerName", If(ObjParallelDatabaseDetails.ServerName, ""))
                    cmd.Parameters.AddWithValue("@Service", If(ObjParallelDatabaseDetails.Service, ""))
                    cmd.Parameters.AddWithValue("@TableName", If(ObjParallelDatabaseDetails.TableName, ""))
                    cmd.Parameters.AddWithValue("@WorkCode", If(ObjParallelDatabaseDetails.WorkCode, ""))
                    cmd.Parameters.AddWithValue("@IsParallelDatabaseDowload", ObjParallelDatabaseDetails.IsParallelDatabaseDowload)
                    cmd.Parameters.AddWithValue("@LogTime", If(ObjParallelDatabaseDetails.LogTime, ""))
                    cmd.Parameters.AddWithValue("@LogDateTime", If(ObjParallelDatabaseDetails.LogDateTime, ""))
                    cmd.Parameters.AddWithValue("@LogTimeFormat", If(ObjParallelDatabaseDetails.LogTimeFormat, ""))
                    cmd.Parameters.AddWithValue("@LogDateTimeFormat", If(ObjParallelDatabaseDetails.LogDateTimeFormat, ""))
                    cmd.Parameters.AddWithValue("@LogDateFormat", If(ObjParallelDatabaseDetails.LogDateFormat, ""))
                    cmd.Parameters.AddWithValue("@InValue", If(ObjParallelDatabaseDetails.InValue, ""))
                    cmd.Parameters.AddWithValue("@OutValue", If(ObjParallelDatabaseDetails.OutValue, ""))
                    MyExecuteNonQuery(cmd)
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a database or conversion error, is reported only through the
            ' message; nothing is rethrown.
            objError.Message = ex.Message
        Finally
            ' Runs on every path, including the early validation exit and the error path. This
            ' keeps the open/close calls balanced around each public routine.
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites the attendance export settings in ParallelAttLogExportDetails with all 51 values
    ''' from the passed object. Unlike the punch-log routines, it does no validation and no
    ''' row-count check. If the table has no row, the update matches nothing, nothing is stored, and
    ''' no error is reported.
    ''' </summary>
    Public Shared Sub UpdateParallelAttendanceLogsDatabaseDetails(ByRef ObjParallelAttLogExportDetails As eTimeTrackLiteLibrary.Data.Master.ParallelAttLogExportDetails, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try

            ' Opens the connection whose shared object is passed explicitly to the command below.
            setupDB()
            Dim cmd As OleDbCommand
            Dim strSQL As String

            ' The SQL is split across two string literals. The second part starts with the comma
            ' that separates OutDateFormat from OutTime, so removing it breaks the statement. The
            ' 51 placeholders map by position to the 51 AddWithValue calls that follow. As with
            ' the other update, no WHERE clause is used, so every row is rewritten.
            strSQL = "update ParallelAttLogExportDetails set  IsParallelDatabaseDowload=?,DatabaseType=?, Service=?, Port=?, ServerName=?, DatabaseName=?, DatabaseUserName=?, DatabasePassword=?, TableName=?, DBPath=?, AttendanceDate=?, AttendanceDateFormat=?, EmployeeCode=?, Company=?, Category=?, Department=?, Designation=?, EmployementType=?, InDate=?, InDateFormat=?, InTime=?, InTimeFormat=?, InDevice=?, InLocation=?, OutDate=?, OutDateFormat=?" & _
                                                                         ",OutTime=?, OutTimeFormat=?, OutDevice=?, OutLocation=?,Status=?, StatusCode=?, Duration=?, LateBy=?, EarlyBy=?, OverTime=?, IsOnLeave=?, LeaveType=?, IsOnOD=?, ODDuration=?,PunchRecords=?, ShiftName=?, IsReservedField1=?, IsReservedField2=?, IsReservedField3=?, ReservedField1=?,ReservedField1Value=?, ReservedField2=?,ReservedField2Value=?, ReservedField3=?, ReservedField3Value=?"
            ' The command is bound to objOLEConnection here, while the other routines build
            ' connection-less commands and leave that to the execute helpers.
            cmd = New OleDb.OleDbCommand(strSQL, objOLEConnection)
            ' The Boolean flags are stored as text through CStr, giving "True" or "False". The
            ' punch-log table instead receives them as Booleans.
            cmd.Parameters.AddWithValue("@IsParallelDatabaseDowload", CStr(ObjParallelAttLogExportDetails.IsParallelDatabaseDowload))
            cmd.Parameters.AddWithValue("@DatabaseType", If(ObjParallelAttLogExportDetails.DatabaseType, ""))
            cmd.Parameters.AddWithValue("@Service", If(ObjParallelAttLogExportDetails.Service, ""))
            cmd.Parameters.AddWithValue("@Port", If(ObjParallelAttLogExportDetails.Port, ""))
            cmd.Parameters.AddWithValue("@ServerName", If(ObjParallelAttLogExportDetails.ServerName, ""))
            cmd.Parameters.AddWithValue("@DatabaseName", If(ObjParallelAttLogExportDetails.DatabaseName, ""))
            cmd.Parameters.AddWithValue("@DatabaseUserName", If(ObjParallelAttLogExportDetails.DatabaseUserName, ""))
            cmd.Parameters.AddWithValue("@DatabasePassword", If(ObjParallelAttLogExportDetails.DatabasePassword, ""))
            cmd.Parameters.AddWithValue("@TableName", If(ObjParallelAttLogExportDetails.TableName, ""))
            cmd.Parameters.AddWithValue("@DBPath", If(ObjParallelAttLogExportDetails.DBPath, ""))
            cmd.Parameters.AddWithValue("@AttendanceDate", If(ObjParallelAttLogExportDetails.AttendanceDate, ""))
            cmd.Parameters.AddWithValue("@AttendanceDateFormat", If(ObjParallelAttLogExportDetails.AttendanceDateFormat, ""))
            cmd.Parameters.AddWithValue("@EmployeeCode", If(ObjParallelAttLogExportDetails.EmployeeCode, ""))
            cmd.Parameters.AddWithValue("@Company", If(ObjParallelAttLogExportDetails.Company, ""))
            cmd.Parameters.AddWithValue("@Category", If(ObjParallelAttLogExportDetails.Category, ""))
            cmd.Parameters.AddWithValue("@Department", If(ObjParallelAttLogExportDetails.Department, ""))
            cmd.Parameters.AddWithValue("@Designation", If(ObjParallelAttLogExportDetails.Designation, ""))
            cmd.Parameters.AddWithValue("@EmployementType", If(ObjParallelAttLogExportDetails.EmployementType, ""))
            cmd.Parameters.AddWithValue("@InDate", If(ObjParallelAttLogExportDetails.InDate, ""))
            cmd.Parameters.AddWithValue("@InDateFormat", If(ObjParallelAttLogExportDetails.InDateFormat, ""))
            cmd.Parameters.AddWithValue("@InTime", If(ObjParallelAttLogExportDetails.InTime, ""))
            cmd.Parameters.AddWithValue("@InTimeFormat", If(ObjParallelAttLogExportDetails.InTimeFormat, ""))
            cmd.Parameters.AddWithValue("@InDevice", If(ObjParallelAttLogExportDetails.InDevice, ""))
            cmd.Parameters.AddWithValue("@InLocation", If(ObjParallelAttLogExportDetails.InLocation, ""))
            ' The Out* values come from lower-case-prefixed properties (outDate, outTime and so
            ' on). They still fill the OutDate through OutLocation placeholders in order.
            cmd.Parameters.AddWithValue("@OutDate", If(ObjParallelAttLogExportDetails.outDate, ""))
            cmd.Parameters.AddWithValue("@OutDateFormat", If(ObjParallelAttLogExportDetails.outDateFormat, ""))
            cmd.Parameters.AddWithValue("@OutTime", If(ObjParallelAttLogExportDetails.outTime, ""))
            cmd.Parameters.AddWithValue("@OutTimeFormat", If(ObjParallelAttLogExportDetails.outTimeFormat, ""))
            cmd.Parameters.AddWithValue("@OutDevice", If(ObjParallelAttLogExportDetails.outDevice, ""))
            cmd.Parameters.AddWithValue("@OutLocation", If(ObjParallelAttLogExportDetails.outLocation, ""))
            cmd.Parameters.AddWithValue("@Status", If(ObjParallelAttLogExportDetails.Status, ""))
            cmd.Parameters.AddWithValue("@StatusCode", If(ObjParallelAttLogExportDetails.StatusCode, ""))
            cmd.Parameters.AddWithValue("@Duration", If(ObjParallelAttLogExportDetails.Duration, ""))
            cmd.Parameters.AddWithValue("@LateBy", If(ObjParallelAttLogExportDetails.LateBy, ""))
            cmd.Parameters.AddWithValue("@EarlyBy", If(ObjParallelAttLogExportDetails.EarlyBy, ""))
            cmd.Parameters.AddWithValue("@OverTime", If(ObjParallelAttLogExportDetails.OverTime, ""))
            cmd.Parameters.AddWithValue("@IsOnLeave", If(ObjParallelAttLogExportDetails.IsOnLeave, ""))
            cmd.Parameters.AddWithValue("@LeaveType", If(ObjParallelAttLogExportDetails.LeaveType, ""))
            cmd.Parameters.AddWithValue("@IsOnOD", If(ObjParallelAttLogExportDetails.IsOnOD, ""))
            cmd.Parameters.AddWithValue("@ODDuration", If(ObjParallelAttLogExportDetails.ODDuration, ""))
            cmd.Parameters.AddWithValue("@PunchRecords", If(ObjParallelAttLogExportDetails.PunchRecords, ""))
            cmd.Parameters.AddWithValue("@ShiftName", If(ObjParallelAttLogExportDetails.ShiftName, ""))
            ' All three reserved-field flags are converted with CStr, like the download flag
            ' above, so these columns hold the strings "True"/"False".
            cmd.Parameters.AddWithValue("@IsReservedField1", CStr(ObjParallelAttLogExportDetails.IsReservedField1))
            cmd.Parameters.AddWithValue("@IsReservedField2", CStr(ObjParallelAttLogExportDetails.IsReservedField2))
            cmd.Parameters.AddWithValue("@IsReservedField3", CStr(ObjParallelAttLogExportDetails.IsReservedField3))
            cmd.Parameters.AddWithValue("@ReservedField1", If(ObjParallelAttLogExportDetails.ReservedField1, ""))
            cmd.Parameters.AddWithValue("@ReservedField1Value", If(ObjParallelAttLogExportDetails.ReservedField1Value, ""))
            cmd.Parameters.AddWithValue("@ReservedField2", If(ObjParallelAttLogExportDetails.ReservedField2, ""))
            cmd.Parameters.AddWithValue("@ReservedField2Value", If(ObjParallelAttLogExportDetails.ReservedField2Value, ""))
            cmd.Parameters.AddWithValue("@ReservedField3", If(ObjParallelAttLogExportDetails.ReservedField3, ""))
            cmd.Parameters.AddWithValue("@ReservedField3Value", If(ObjParallelAttLogExportDetails.ReservedField3Value, ""))
            ' The number of affected rows is not checked, so a missing settings row cannot be told
            ' apart from a successful save.
            MyExecuteNonQuery(cmd)

        Catch ex As Exception
            ' The exception text is written into the caller's existing ErrorObj. That object must
            ' already exist for this assignment to work.
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the punch-log export settings without validation, writing only 19 columns. The log
    ''' time, log date-time, the three format columns, InValue and OutValue are left out. On update
    ''' those columns keep their stored values. On insert they receive whatever the table supplies
    ''' for omitted columns. It follows the same count-then-insert-or-update path as
    ''' UpdateParallelDatabaseDetails.
    ''' </summary>
    Public Shared Sub UpdateIsParrelDatabaseDownloadEnabled(ByRef ObjParallelDatabaseDetails As eTimeTrackLiteLibrary.Data.Master.ParallelDatabaseDetails, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()

            Dim cmdR As OleDb.OleDbCommand
            Dim cmd As OleDbCommand
            ' The same existence check as the full save: a count of 0 means no settings row has
            ' been stored yet.
            cmdR = New OleDb.OleDbCommand("select count(*) from ParallelDatabaseDetails")
            Dim DR As OleDbDataReader = MyExecuteReader(cmdR)

            If DR.Read Then
                ' The count's string form is converted to Double and compared with 0, the same as
                ' in the full save.
                If CDbl(DR(0).ToString) = 0 Then
                    ' Nineteen columns and nineteen placeholders. The parameter list below must
                    ' match this order position by position, because OleDb ignores the names.
                    cmd = New OleDb.OleDbCommand("Insert Into ParallelDatabaseDetails(DatabaseName,DatabasePassword,DatabaseType,DatabaseUserName,Direction,EmployeeCode,IsReservedField1,IsReservedField2,LogDate,Port,ReservedField1,ReservedField1Value,ReservedField2,ReservedField2Value,Service,ServerName,TableName,WorkCode,IsParallelDatabaseDowload) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)")
                    cmd.Parameters.AddWithValue("@DatabaseName", If(ObjParallelDatabaseDetails.DatabaseName, ""))
                    cmd.Parameters.AddWithValue("@DatabasePassword", If(ObjParallelDatabaseDetails.DatabasePassword, ""))
                    cmd.Parameters.AddWithValue("@DatabaseType", If(ObjParallelDatabaseDetails.DatabaseType, ""))
                    cmd.Parameters.AddWithValue("@DatabaseUserName", If(ObjParallelDatabaseDetails.DatabaseUserName, ""))
                    cmd.Parameters.AddWithValue("@Direction", If(ObjParallelDatabaseDetails.Direction, ""))
                    cmd.Parameters.AddWithValue("@EmployeeCode", If(ObjParallelDatabaseDetails.EmployeeCode, ""))
                    cmd.Parameters.AddWithValue("@IsReservedField1", ObjParallelDatabaseDetails.IsReservedField1)
                    cmd.Parameters.AddWithValue("@IsReservedField2", ObjParallelDatabaseDetails.IsReservedField2)
                    cmd.Parameters.AddWithValue("@LogDate", If(ObjParallelDatabaseDetails.LogDate, ""))
                    cmd.Parameters.AddWithValue("@Port", If(ObjParallelDatabaseDetails.Port, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1", If(ObjParallelDatabaseDetails.ReservedField1, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1Value", If(ObjParallelDatabaseDetails.ReservedField1Value, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2", If(ObjParallelDatabaseDetails.ReservedField2, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2Value", If(ObjParallelDatabaseDetails.ReservedField2Value, ""))
                    cmd.Parameters.AddWithValue("@Service", If(ObjParallelDatabaseDetails.Service, ""))
                    cmd.Parameters.AddWithValue("@ServerName", If(ObjParallelDatabaseDetails.ServerName, ""))
                    cmd.Parameters.AddWithValue("@TableName", If(ObjParallelDatabaseDetails.TableName, ""))
                    cmd.Parameters.AddWithValue("@WorkCode", If(ObjParallelDatabaseDetails.WorkCode, ""))
                    ' The download flag, the last column here, is passed as a Boolean like the two
                    ' reserved flags.
                    cmd.Parameters.AddWithValue("@IsParallelDatabaseDowload", ObjParallelDatabaseDetails.IsParallelDatabaseDowload)
                    MyExecuteNonQuery(cmd)
                Else
                    ' Updates every row, because there is no WHERE clause. It leaves the columns
                    ' left out of this routine as they are, and again lists ServerName before
                    ' Service.
                    cmd = New OleDb.OleDbCommand("Update ParallelDatabaseDetails set DatabaseName = ?, DatabasePassword=?,DatabaseType=?,DatabaseUserName=?,Direction=?,EmployeeCode=?,IsReservedField1=?,IsReservedField2= ?,LogDate= ?,Port = ?,ReservedField1=?,ReservedField1Value=?, ReservedField2=?,ReservedField2Value=?,ServerName=?,Service=?,TableName=?,WorkCode=?,IsParallelDatabaseDowload=?")
                    cmd.Parameters.AddWithValue("@DatabaseName", If(ObjParallelDatabaseDetails.DatabaseName, ""))
                    cmd.Parameters.AddWithValue("@DatabasePassword", If(ObjParallelDatabaseDetails.DatabasePassword, ""))
                    cmd.Parameters.AddWithValue("@DatabaseType", If(ObjParallelDatabaseDetails.DatabaseType, ""))
                    cmd.Parameters.AddWithValue("@DatabaseUserName", If(ObjParallelDatabaseDetails.DatabaseUserName, ""))
                    cmd.Parameters.AddWithValue("@Direction", If(ObjParallelDatabaseDetails.Direction, ""))
                    cmd.Parameters.AddWithValue("@EmployeeCode", If(ObjParallelDatabaseDetails.EmployeeCode, ""))
                    cmd.Parameters.AddWithValue("@IsReservedField1", ObjParallelDatabaseDetails.IsReservedField1)
                    cmd.Parameters.AddWithValue("@IsReservedField2", ObjParallelDatabaseDetails.IsReservedField2)
                    cmd.Parameters.AddWithValue("@LogDate", If(ObjParallelDatabaseDetails.LogDate, ""))
                    cmd.Parameters.AddWithValue("@Port", If(ObjParallelDatabaseDetails.Port, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1", If(ObjParallelDatabaseDetails.ReservedField1, ""))
                    cmd.Parameters.AddWithValue("@ReservedField1Value", If(ObjParallelDatabaseDetails.ReservedField1Value, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2", If(ObjParallelDatabaseDetails.ReservedField2, ""))
                    cmd.Parameters.AddWithValue("@ReservedField2Value", If(ObjParallelDatabaseDetails.ReservedField2Value, ""))
                    cmd.Parameters.AddWithValue("@ServerName", If(ObjParallelDatabaseDetails.ServerName, ""))
                    cmd.Parameters.AddWithValue("@Service", If(ObjParallelDatabaseDetails.Service, ""))
                    cmd.Parameters.AddWithValue("@TableName", If(ObjParallelDatabaseDetails.TableName, ""))
                    cmd.Parameters.AddWithValue("@WorkCode", If(ObjParallelDatabaseDetails.WorkCode, ""))
                    ' The last of the 19 positional values. It matches
                    ' "IsParallelDatabaseDowload=?" at the end of the SET list.
                    cmd.Parameters.AddWithValue("@IsParallelDatabaseDowload", ObjParallelDatabaseDetails.IsParallelDatabaseDowload)
                    MyExecuteNonQuery(cmd)
                End If
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the caller's existing object from the first row of ParallelDatabaseDetails. If the
    ''' table is empty, the object is returned unchanged with an empty error message. A caller can
    ''' therefore not tell an empty table from stored settings without checking the fields.
    ''' </summary>
    Public Shared Sub GetParallelDatabaseDetails(ByRef objParallelDatabaseDetails As eTimeTrackLiteLibrary.Data.Master.ParallelDatabaseDetails, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        ' The message is cleared first, so a leftover message from an earlier call is not mistaken
        ' for a failure here. This needs objError to be non-Nothing on entry.
        objError.Message = ""
        Try
            setupDB()

            Dim cmd As OleDbCommand
            Dim DR As OleDbDataReader
            cmd = New OleDbCommand
            cmd.CommandText = "select * from ParallelDatabaseDetails"
            DR = MyExecuteReader(cmd)
            ' Only the first row is read, which is consistent with the save routines keeping the
            ' table to a single settings row.
            If DR.Read Then
                ' Values are assigned as Object under Option Strict Off and converted at run time.
                ' A DBNull column fails that conversion and jumps to the Catch. Any fields after
                ' the failing one keep their previous values.
                objParallelDatabaseDetails.DatabaseName = DR.Item("DatabaseName")
                objParallelDatabaseDetails.DatabasePassword = DR.Item("DatabasePassword")
                objParallelDatabaseDetails.DatabaseType = DR.Item("DatabaseType")
                ' Only the user name is trimmed. Every other column is copied as stored.
                objParallelDatabaseDetails.DatabaseUserName = Trim(DR.Item("DatabaseUserName"))
                objParallelDatabaseDetails.EmployeeCode = DR.Item("EmployeeCode")
                ' The reserved flags and the download flag are converted from the stored column
                ' values into the object's property types.
                objParallelDatabaseDetails.IsReservedField1 = DR.Item("IsReservedField1")
                objParallelDatabaseDetails.IsReservedField2 = DR.Item("IsReservedField2")
                objParallelDatabaseDetails.Port = DR.Item("Port")
                objParallelDatabaseDetails.ReservedField1 = DR.Item("ReservedField1")
                objParallelDatabaseDetails.ReservedField1Value = DR.Item("ReservedField1Value")
                objParallelDatabaseDetails.ReservedField2 = DR.Item("ReservedField2")
                objParallelDatabaseDetails.ReservedField2Value = DR.Item("ReservedField2Value")
                objParallelDatabaseDetails.ServerName = DR.Item("ServerName")
                objParallelDatabaseDetails.Service = DR.Item("Service")
                objParallelDatabaseDetails.TableName = DR.Item("TableName")
                objParallelDatabaseDetails.WorkCode = DR.Item("WorkCode")
                ' Reads the flag that the save routines write as a Boolean parameter.
                objParallelDatabaseDetails.IsParallelDatabaseDowload = DR.Item("IsParallelDatabaseDowload")
                objParallelDatabaseDetails.LogTime = DR.Item("LogTime")
                objParallelDatabaseDetails.LogTimeFormat = DR.Item("LogTimeFormat")
                objParallelDatabaseDetails.LogDateTime = DR.Item("LogDateTime")
                objParallelDatabaseDetails.LogDateTimeFormat = DR.Item("LogDateTimeFormat")
                objParallelDatabaseDetails.LogDate = DR.Item("LogDate")
                objParallelDatabaseDetails.LogDateFormat = DR.Item("LogDateFormat")
                objParallelDatabaseDetails.Direction = DR.Item("Direction")
                objParallelDatabaseDetails.InValue = DR.Item("InValue")
                objParallelDatabaseDetails.OutValue = DR.Item("OutValue")
            End If
        Catch ex As Exception
            ' Unlike the save routines, the error path replaces the caller's ErrorObj with a new
            ' instance through ByRef before setting the message. It does not reuse the passed
            ' object.
            objError = New eTimeTrackLiteLibrary.Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            ' Called on both the success and error paths, after the object has been filled as far
            ' as the read got.
            UnloadDB(False)
        End Try
    End Sub

End Class
