' Calculates and stores one employee's daily attendance over a date range from raw device punches,
' shift assignments, holidays, leave and approved special-off entries. CalculateEmployeeAttendance
' loads a shared DataSet once, narrows it to the employee, and then narrows it again to each date.
' For every date it runs IntialializeAttendanceLogs, ProcessAttendanceLogs and SaveAttendanceLog,
' in that order, on one attendance log object. SaveAttendanceLog writes the day to the
' AttendanceLogs table and also back into the employee DataSet, which is how the next date sees
' its previous day. A class-wide late counter, reset on each call, carries state across dates.
Imports System.Data.OleDb

Public Class CalculateAttendenceManagement
    Inherits DatabaseConnection
    ''' <summary>
    ''' Counts late days seen so far in the current run. IntialializeAttendanceLogs adds one
    ''' whenever the previous day's LateBy is above zero. SaveAttendanceLog subtracts
    ''' ContiousLateDays when it applies the continuous-late penalty. CalculateEmployeeAttendance
    ''' resets it to zero. An on-time day leaves it unchanged, so it counts late days in the run
    ''' rather than only consecutive ones.
    ''' </summary>
    Private Shared ContinousLateCount As Integer = 0
    Public Shared DiffLoadEmployeedataset As Integer = 0
    ''' <summary>
    ''' Returns an empty string when every date was processed, otherwise the message of the first
    ''' failure. If GlobalDataSet is already filled, the duplicate purge and the database load are
    ''' skipped, so several employees can share one load; FilterExpression and the dates then do not
    ''' change what is loaded. With Recalculate False, dates that already have a row in the
    ''' employee's AttendanceLogs copy are skipped. With RandomCheckPurpose True, SaveAttendanceLog
    ''' only rewrites punch directions in the device log tables and does not save attendance rows.
    ''' </summary>
    Public Shared Function CalculateEmployeeAttendance(ByVal EmployeeId As Integer, ByVal FromDate As Date, ByVal ToDate As Date, ByRef GlobalDataSet As DataSet, ByVal FilterExpression As String, Optional ByVal Recalculate As Boolean = True, Optional ByVal RandomCheckPurpose As Boolean = False) As String
        Dim CalculateAttendanceMessage As String = ""
        ' Reset on each call so that late days counted for a previous call or employee cannot
        ' trigger the continuous-late penalty in this run.
        ContinousLateCount = 0
        Try

            Dim dateOfAttendance As Date
            Dim EmployeeDeviceCode As String
            Dim EmployeeDataSet As DataSet

            'code for deleting duplicate device log and duplicate attendance logs . 


            If GlobalDataSet Is Nothing Then

                Dim errorMessage As String = ""
                Dim objEerror As New eTimeTrackLiteLibrary.Data.Common.ErrorObj

                ' The attendance purge covers one day before FromDate through one day after
                ' ToDate, the same window later read into the AttendanceLogs table.
                ' DatewiseFilterExpressionwithAttdate returns a clause that begins with " and ",
                ' so it is appended after the "AttendanceLogId > 0 " prefix to form a valid
                ' condition.
                DeleteDuplicateAttendanceLogs("AttendanceLogId > 0 " + DatewiseFilterExpressionwithAttdate(errorMessage, FromDate.AddDays(-1), ToDate.AddDays(1)), objEerror)
                ' Device logs are purged through the day after ToDate because punches from the
                ' following day are read for overnight shifts. FromDate and ToDate+1 also bound
                ' the monthly DeviceLogs_M_YYYY tables that DeleteDuplicateDeviceLogs walks
                ' through.
                DeleteDuplicateDeviceLogs("DeviceLogId > 0 " + DatewiseFilterExpressionwithLogdate(errorMessage, FromDate, ToDate.AddDays(1)), objEerror, FromDate, ToDate.AddDays(1))

                ' Both purges run before this check and write to the same error object, so the
                ' message returned is whichever failure was recorded last. No date is calculated
                ' after a failed purge.
                If objEerror.Message <> "" Then
                    Return objEerror.Message
                End If


            End If

            ' LoadGlobalDataSet fills the DataSet only when it is Nothing, so on reuse this call
            ' returns immediately and the earlier load stays in effect.
            LoadGlobalDataSet(GlobalDataSet, FromDate.ToString("yyyy-MM-dd"), ToDate.ToString("yyyy-MM-dd"), FilterExpression, FromDate, ToDate)
            EmployeeDataSet = New DataSet
            ' Copies this employee's rows into EmployeeDataSet and returns the employee's device
            ' code through the ByRef argument. If the employee is missing from the loaded employee
            ' table, reading Rows(0) throws, and the Catch below returns that message before any
            ' date is processed.
            LoadEmployeeDataSet(EmployeeId, GlobalDataSet, EmployeeDataSet, EmployeeDeviceCode)

            'Main processing starts here
            dateOfAttendance = FromDate
            ' Both ends are inclusive: FromDate equal to ToDate processes one day, and a ToDate
            ' earlier than FromDate processes none and returns an empty string.
            Do While dateOfAttendance <= ToDate
                Dim AttDate As String = dateOfAttendance.ToString("yyyy-MM-dd")
                Dim LocalDataSet As DataSet

                'if Attendace exists and Recalculate flag is false then no need to calculate attendance
                'if Attendace exists and Recalculate flag is True then calculate attendance and resave the same
                If (CheckAttendanceLogExists(AttDate, EmployeeDataSet) = False) Or Recalculate = True Then
                    ' A new log object is made for each date. Only EmployeeId, AttendanceDate and
                    ' EmployeeCode are set here; everything else is filled by the three calls
                    ' below. AttendanceDate is parsed back from the yyyy-MM-dd string, so it
                    ' carries no time part.
                    Dim objAttendanceLogs As New eTimeTrackLiteLibrary.Data.Master.AttendenceLogs
                    objAttendanceLogs.EmployeeId = EmployeeId
                    objAttendanceLogs.AttendanceDate = CDate(AttDate)
                    objAttendanceLogs.EmployeeCode = EmployeeDeviceCode
                    ' The per-day DataSet must be built before IntialializeAttendanceLogs runs,
                    ' because initialization reads only from it and from GlobalDataSet. The save
                    ' must come last, because it writes this day's result into EmployeeDataSet,
                    ' where the next iteration's LoadLocalDataSet finds it as the previous day.
                    LocalDataSet = New DataSet
                    'preparing local dataset for better search performance for dataset values.
                    LoadLocalDataSet(AttDate, GlobalDataSet, EmployeeDataSet, LocalDataSet, EmployeeDeviceCode)
                    'IntialializeAttendanceLogs
                    IntialializeAttendanceLogs(objAttendanceLogs, GlobalDataSet, LocalDataSet)
                    'ProcessAttendanceLogs
                    ProcessAttendanceLogs(objAttendanceLogs, GlobalDataSet, LocalDataSet)
                    'Storing back attendance logs in dataset values.
                    SaveAttendanceLog(objAttendanceLogs, EmployeeDataSet, RandomCheckPurpose)

                End If

                dateOfAttendance = DateAdd(DateInterval.Day, 1, dateOfAttendance)
            Loop
        Catch ex As Exception
            ' An exception ends the whole range at the failing date. Dates already saved stay in
            ' the database, and the message is returned instead of being rethrown.
            CalculateAttendanceMessage = ex.Message
        End Try
        Return CalculateAttendanceMessage
    End Function
    ''' <summary>
    ''' Builds the shared DataSet in one pass. The ten base tables are created up front and each is
    ''' filled by one SELECT; four more shift tables are added only when MasterSettings says shifts
    ''' are not fixed. The string dates are spliced into the SQL as #yyyy-MM-dd# literals, while the
    ''' Date copies drive the walk over the monthly log tables. Primary keys are set on the tables
    ''' that are looked up or merged by key. Nothing happens when GlobalDataSet is already set.
    ''' </summary>
    Public Shared Sub LoadGlobalDataSet(ByRef GlobalDataSet As DataSet, ByVal FromDate As String, ByVal ToDate As String, ByVal FilterExpression As String, ByVal FromDate1 As Date, ByVal ToDate1 As Date)
        Dim objCmd As New OleDbCommand
        Dim strSql As String
        If GlobalDataSet Is Nothing Then

            setupDB()

            GlobalDataSet = New DataSet

            GlobalDataSet.Tables.Add("ShiftDetails")
            GlobalDataSet.Tables.Add("DeviceDetails")
            GlobalDataSet.Tables.Add("MasterSettings")
            GlobalDataSet.Tables.Add("Employee&CategoryDetails")
            GlobalDataSet.Tables.Add("LogRecords")
            GlobalDataSet.Tables.Add("HolidayDetails")
            GlobalDataSet.Tables.Add("LeaveEntriesDetails")
            GlobalDataSet.Tables.Add("SpecialEntriesDetails")
            GlobalDataSet.Tables.Add("AttendanceLogs")
            GlobalDataSet.Tables.Add("EmpShiftFromRosters")
            'Load Shift details into dataset

            objCmd.CommandText = "select * from Shifts where ShiftId not in (1,3,4) and RecordStatus=1 "
            ' Shift ids 1, 3 and 4 are left out of ShiftDetails, so lookups into that table, the
            ' shift-group match and automatic shift selection never return them. Id 3 is instead
            ' assigned directly by ProcessAttendanceLogs when no shift was found.
            MyTableFill(objCmd, GlobalDataSet.Tables("ShiftDetails"))
            'Load Device details into dataset
            objCmd.CommandText = "select * from Devices "
            MyTableFill(objCmd, GlobalDataSet.Tables("DeviceDetails"))
            'Load Settings details into dataset
            objCmd.CommandText = "select * from MasterSettings "
            MyTableFill(objCmd, GlobalDataSet.Tables("MasterSettings"))
            'Load Employee and Category Details into dataset
            objCmd.CommandText = "select * from  ( " + vw_EmployeeAndCategoryDetails + " )  a  where " + FilterExpression + " and RecordStatus=1"
            ' FilterExpression is inserted as raw SQL. When it is empty, the statement is rebuilt
            ' without it, because "where  and RecordStatus=1" would not parse.
            If FilterExpression = "" Then
                objCmd.CommandText = "select * from  ( " + vw_EmployeeAndCategoryDetails + " )  a  where RecordStatus=1"
            End If

            MyTableFill(objCmd, GlobalDataSet.Tables("Employee&CategoryDetails"))
            'Load Log Records into dataset
            objCmd.CommandText = "select * from  ( " + vw_LogRecords + " )  a where DeviceType='Attendance' and  LogDate >= #" + FromDate + " 00:00# and LogDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + " 23:59:59# "
            'if LogRecords viewname contains "DeviceLogs"  it is replaced by string  "DeviceLogs_" & currentMonth and Year
            MyTableFill(objCmd, GlobalDataSet.Tables("LogRecords"))
            ' The composite key (UserId, LogDate) is what GetDuplicateLogDetail searches with
            ' Rows.Find. Setting it requires that no two loaded rows share both values.
            GlobalDataSet.Tables("LogRecords").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("LogRecords").Columns("UserId"), GlobalDataSet.Tables("LogRecords").Columns("LogDate")}


            'Cross Month Logs Handling 
            Dim dtMonth As Date
            Dim rsMonth As Integer
            Dim rsYear As Integer
            Dim Tablename As String
            Dim RowDeviceLogs As DataView
            Dim mydatatable As DataTable
            Dim dr As DataRow
            ' The monthly walk also runs over logs the main view already returned; rows are merged
            ' by key below, so each punch is kept once.
            dtMonth = FromDate1
            ' ToDate1 is pushed one day ahead, so the month containing the day after ToDate is
            ' included. This matches the extra day in the log window.
            ToDate1 = DateAdd(DateInterval.Day, 1, ToDate1)
            ' Months are compared as Year*12+Month. A range that starts in November and ends in
            ' January of the next year gives the keys Y*12+11, Y*12+12 and (Y+1)*12+1, so three
            ' monthly tables are read.
            Do While dtMonth.Year * 12 + dtMonth.Month <= ToDate1.Year * 12 + ToDate1.Month
                strSql = vw_LogRecords
                mydatatable = New DataTable
                rsMonth = dtMonth.Month
                rsYear = dtMonth.Year
                Tablename = rsMonth & "_" & rsYear
                Tablename = "DeviceLogs_" & Tablename
                ' Every "DeviceLogs" in the view SQL is replaced with the month table name, and
                ' the month is not zero-padded: month 3 of year Y gives DeviceLogs_3_Y.
                strSql = strSql.Replace("DeviceLogs", Tablename)
                objCmd.CommandText = "select * from  ( " + strSql + " )  a where DeviceType='Attendance' and  LogDate >= #" + FromDate + " 00:00# and LogDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + " 23:59:59# "
                ' If the main view returned nothing, the first monthly table is filled directly
                ' and the key is set again, since the fill may define the columns. Later months
                ' find rows in the table and take the merge branch.
                If GlobalDataSet.Tables("LogRecords").Rows.Count <= 0 Then
                    MyTableFill(objCmd, GlobalDataSet.Tables("LogRecords"))
                    GlobalDataSet.Tables("LogRecords").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("LogRecords").Columns("UserId"), GlobalDataSet.Tables("LogRecords").Columns("LogDate")}
                Else
                    'remove duplicate record and overwrite data in existing table and import extra row in existing table
                    MyTableFill(objCmd, mydatatable)
                    ' The month's rows go into a separate table first. Each row is imported only
                    ' when Find returns no row with the same UserId and LogDate, so a punch
                    ' already present keeps its existing values.
                    RowDeviceLogs = mydatatable.DefaultView
                    For k As Integer = 0 To RowDeviceLogs.Count - 1
                        dr = GetDuplicateLogDetail(RowDeviceLogs(k)("LogDate"), GlobalDataSet.Tables("LogRecords"), RowDeviceLogs(k)("UserId"))
                        'Check if Record does not exist then import a row to Device table otherwise discard the record
                        If dr Is Nothing Then
                            ' ImportRow copies the row's values and row state into LogRecords,
                            ' whose primary key then covers the new row too.
                            GlobalDataSet.Tables("LogRecords").ImportRow(RowDeviceLogs(k).Row)
                        End If
                    Next
                End If
                ' AddMonths clamps to the end of shorter months, for example the 31st becomes the
                ' 30th. The loop compares only year and month, so the clamping never skips a
                ' month.
                dtMonth = dtMonth.AddMonths(1)
            Loop


            'Load Holiday details into dataset
            objCmd.CommandText = "select * from Holidays where HolidayDate  >= #" + FromDate + " # and HolidayDate  <= #" + ToDate + " # "
            ' Holidays are read for FromDate through ToDate only, with no extra day on either
            ' side.
            MyTableFill(objCmd, GlobalDataSet.Tables("HolidayDetails"))
            'Load Leave details into dataset
            objCmd.CommandText = "select * from  ( " + vw_LeaveEntries + " )  a  where " + DatewiseFilterExpressionwithFromDateAndTodate(FilterExpression, FromDate, ToDate)
            ' Leave rows are loaded when their FromDate..ToDate range overlaps the requested
            ' range, combined with FilterExpression through
            ' DatewiseFilterExpressionwithFromDateAndTodate.
            MyTableFill(objCmd, GlobalDataSet.Tables("LeaveEntriesDetails"))
            'Load Special Off details into dataset
            objCmd.CommandText = "select * from  ( " + vw_SpecialEntries + " )  a  where " + DatewiseFilterExpressionwithFromDateAndTodate(FilterExpression, FromDate, ToDate)
            MyTableFill(objCmd, GlobalDataSet.Tables("SpecialEntriesDetails"))
            'Load Attendance logs into dataset
            ' here the period is decreased by 1 day to ckeck the status pending calculation and P status previous day EG. if user select 1-10 status for 10 days for 1-9 is pending calculation so added decrese 1 day on from date
            ' by this employee attendence is calculate till last day ie 30-09 same as salary report in this report displaye data between 1 to 9 in summary purpose
            objCmd.CommandText = "select AttendanceLogId, OverTimeE,OutTime, ShiftId, EmployeeId, AttendanceDate,Absent,LateBy,WeeklyOff,Holiday,Present  from  ( " + vw_AttendanceLogs + " )  a where AttendanceDate >= #" + DateAdd(DateInterval.Day, -1, CDate(FromDate)).ToString("yyyy-MM-dd") + "# and AttendanceDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + "# and " + FilterExpression
            If FilterExpression = "" Then
                objCmd.CommandText = "select AttendanceLogId, OverTimeE,OutTime, ShiftId, EmployeeId, AttendanceDate,Absent,LateBy,WeeklyOff,Holiday,Present  from  ( " + vw_AttendanceLogs + " )  a where AttendanceDate >= #" + DateAdd(DateInterval.Day, -1, CDate(FromDate)).ToString("yyyy-MM-dd") + "# and AttendanceDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + "#  "
            End If

            ' When FilterExpression is empty, the statement above is replaced, because ending with
            ' "and " would not parse.
            MyTableFill(objCmd, GlobalDataSet.Tables("AttendanceLogs"))

            'Load shift details into dataset
            If CBool(GlobalDataSet.Tables("MasterSettings").Rows(0).Item("IsFixedShift")) = False Then

                ' The employee, department, calendar and group shift tables exist only when
                ' IsFixedShift is false. GetEmployeeAssignedShift returns early for fixed shifts,
                ' and every other reader checks the same flag, so these tables are not read in
                ' fixed mode. MasterSettings must have at least one row, because Rows(0) is read
                ' here and in many places below.
                objCmd.CommandText = "Select EmployeeId,ShiftId,FromDate,ToDate from  ( " + vw_EmployeeShiftDetails + " ) a where " + DatewiseFilterExpressionwithFromDateAndTodate(FilterExpression, FromDate, ToDate)
                GlobalDataSet.Tables.Add("EmployeeShift")
                MyTableFill(objCmd, GlobalDataSet.Tables("EmployeeShift"))
                'Load DepartmentShifts into Dataset
                objCmd.CommandText = "Select DepartmentId,ShiftId,FromDate,ToDate,CompanyId from CompanyDepartmentShifts where " + DatewiseFilterExpressionwithFromDateAndTodate("DepartmentId>0", FromDate, ToDate)
                GlobalDataSet.Tables.Add("Departmentshift")
                MyTableFill(objCmd, GlobalDataSet.Tables("Departmentshift"))
                ' Load shift calendar shifts into dataset
                objCmd.CommandText = "Select * from  ShiftCalendarShifts  where ShiftDate  >= #" + DateAdd(DateInterval.Day, -1, CDate(FromDate)).ToString("yyyy-MM-dd") + " # and ShiftDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + "#"
                GlobalDataSet.Tables.Add("ShiftCalendershift")
                ' Shift calendar rows run from one day before FromDate to one day after ToDate,
                ' because GetDayBeginAndEndTime resolves the next day's shift when it limits the
                ' punch window.
                MyTableFill(objCmd, GlobalDataSet.Tables("ShiftCalendershift"))
                ' Load shiftgroups into dataset
                objCmd.CommandText = "Select * from  ShiftGroupShifts"
                GlobalDataSet.Tables.Add("ShiftGroupShifts")
                ' The whole group table is loaded, because IntialializeAttendanceLogs filters it
                ' by the employee's ShiftGroupId when no shift was assigned.
                MyTableFill(objCmd, GlobalDataSet.Tables("ShiftGroupShifts"))
                ' Making primary key in tables
                GlobalDataSet.Tables("EmployeeShift").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("EmployeeShift").Columns("EmployeeId"), GlobalDataSet.Tables("EmployeeShift").Columns("ShiftId"), GlobalDataSet.Tables("EmployeeShift").Columns("FromDate"), GlobalDataSet.Tables("EmployeeShift").Columns("ToDate")}
                GlobalDataSet.Tables("Departmentshift").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("EmployeeShift").Columns("DepartmentId"), GlobalDataSet.Tables("EmployeeShift").Columns("ShiftId"), GlobalDataSet.Tables("EmployeeShift").Columns("FromDate"), GlobalDataSet.Tables("EmployeeShift").Columns("ToDate")}
            End If

            'EmpShiftFromRosters
            objCmd.CommandText = "Select * from  EmpShiftFromRosters  where ShiftDate  >= #" + DateAdd(DateInterval.Day, -1, CDate(FromDate)).ToString("yyyy-MM-dd") + " # and ShiftDate <= #" + DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") + "#"
            ' Roster rows also cover one extra day on each side, for the same next-day lookup as
            ' the calendar.
            MyTableFill(objCmd, GlobalDataSet.Tables("EmpShiftFromRosters"))

            'Primary keys 
            GlobalDataSet.Tables("EmpShiftFromRosters").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("EmpShiftFromRosters").Columns("EmployeeId"), GlobalDataSet.Tables("EmpShiftFromRosters").Columns("ShiftId"), GlobalDataSet.Tables("EmpShiftFromRosters").Columns("ShiftDate")}
            ' Keys on employee, attendance, leave and special-entry tables make each combination
            ' of key values unique in the loaded data.
            GlobalDataSet.Tables("Employee&CategoryDetails").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("Employee&CategoryDetails").Columns("EmployeeId")}
            GlobalDataSet.Tables("AttendanceLogs").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("AttendanceLogs").Columns("EmployeeId"), GlobalDataSet.Tables("AttendanceLogs").Columns("AttendanceDate")}
            GlobalDataSet.Tables("LeaveEntriesDetails").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("LeaveEntriesDetails").Columns("EmployeeId"), GlobalDataSet.Tables("LeaveEntriesDetails").Columns("FromDate"), GlobalDataSet.Tables("LeaveEntriesDetails").Columns("ToDate")}
            GlobalDataSet.Tables("SpecialEntriesDetails").PrimaryKey = New DataColumn() {GlobalDataSet.Tables("SpecialEntriesDetails").Columns("EmployeeId"), GlobalDataSet.Tables("SpecialEntriesDetails").Columns("FromDate"), GlobalDataSet.Tables("SpecialEntriesDetails").Columns("ToDate")}

            UnloadDB(False)
        End If
    End Sub
    ''' <summary>
    ''' Returns the LogRecords row whose UserId and LogDate match, or Nothing. The argument order
    ''' must follow the primary key order set in LoadGlobalDataSet, and Find needs that key to
    ''' exist.
    ''' </summary>
    Public Shared Function GetDuplicateLogDetail(ByVal LogDate As String, ByVal dt_Logs As DataTable, ByVal UserId As String) As DataRow

        Return dt_Logs.Rows.Find(New Object() {UserId, LogDate})
    End Function
    ''' <summary>
    ''' Copies the rows that belong to one employee out of the global tables into same-named tables
    ''' of EmployeeDataSet, through filtered DataViews and ToTable. Holidays are copied unfiltered,
    ''' because they are matched later by company and holiday group. Logs are matched by device
    ''' code, and department shifts by the employee's company and department. The shift tables are
    ''' copied only when shifts are not fixed.
    ''' </summary>
    Public Shared Sub LoadEmployeeDataSet(ByVal EmployeeId As Integer, ByVal GlobalDataset As DataSet, ByRef EmployeeDataSet As DataSet, ByRef EmployeeDeviceCode As String)
        Dim strCompanyId As String
        Dim strDepartmentId As String
        Dim objDV As New DataView
        Dim objDT As New DataTable
        objDT = New DataTable
        'Load Employee details Into Dataset
        objDV = New DataView(GlobalDataset.Tables("Employee&CategoryDetails"), " EmployeeId = " & EmployeeId & " ", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "Employee&CategoryDetails"
        EmployeeDataSet.Tables.Add(objDT)
        ' The device code links punches to the employee. It is returned ByRef, so the caller can
        ' put it on every day's log object. The first matching employee row is used.
        EmployeeDeviceCode = EmployeeDataSet.Tables("Employee&CategoryDetails").Rows(0).Item("EmployeeCodeInDevice")
        strDepartmentId = EmployeeDataSet.Tables("Employee&CategoryDetails").Rows(0).Item("DepartmentId")
        strCompanyId = EmployeeDataSet.Tables("Employee&CategoryDetails").Rows(0).Item("CompanyId")

        'load holiday details into datset
        objDV = New DataView(GlobalDataset.Tables("HolidayDetails"), "", "", DataViewRowState.CurrentRows)

        ' The holiday view has no filter, so every loaded holiday is copied.
        objDT = objDV.ToTable
        objDT.TableName = "HolidayDetails"
        EmployeeDataSet.Tables.Add(objDT)
        'LoadLogRecords
        objDT = New DataTable
        ' UserId is text, so the device code is quoted in the filter.
        objDV = New DataView(GlobalDataset.Tables("LogRecords"), " UserId = '" & EmployeeDeviceCode & "'  ", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "LogRecords"
        EmployeeDataSet.Tables.Add(objDT)
        'Load Leave details into dataset
        objDT = New DataTable
        objDV = New DataView(GlobalDataset.Tables("LeaveEntriesDetails"), " EmployeeId = " & EmployeeId & " ", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "LeaveEntriesDetails"
        EmployeeDataSet.Tables.Add(objDT)
        'Load special off details into dataset
        objDT = New DataTable
        objDV = New DataView(GlobalDataset.Tables("SpecialEntriesDetails"), " EmployeeId = " & EmployeeId & " ", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "SpecialEntriesDetails"
        EmployeeDataSet.Tables.Add(objDT)

        'Load Attendance Logs
        objDT = New DataTable
        objDV = New DataView(GlobalDataset.Tables("AttendanceLogs"), " EmployeeId = " & EmployeeId & " ", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "AttendanceLogs"
        EmployeeDataSet.Tables.Add(objDT)

        'Load shift details into dataset
        If CBool(GlobalDataset.Tables("MasterSettings").Rows(0).Item("IsFixedShift")) = False Then
            'Load EmployeeShifts into Dataset
            objDT = New DataTable
            ' Roster, employee shift and department shift rows are narrowed here once, so each
            ' date's filter in LoadLocalDataSet scans only this employee's rows.
            objDV = New DataView(GlobalDataset.Tables("EmpShiftFromRosters"), " EmployeeId = " & EmployeeId, "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "EmpShiftFromRosters"
            EmployeeDataSet.Tables.Add(objDT)
            objDT = New DataTable
            objDV = New DataView(GlobalDataset.Tables("EmployeeShift"), " EmployeeId = " & EmployeeId, "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "EmployeeShift"
            EmployeeDataSet.Tables.Add(objDT)
            'Load DepartmentShifts into Dataset
            objDT = New DataTable
            ' CompanyId and DepartmentId come from the employee row read above and are inserted
            ' unquoted, as numbers.
            objDV = New DataView(GlobalDataset.Tables("Departmentshift"), " CompanyId = " & strCompanyId & " and  DepartmentId = " & strDepartmentId, "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "Departmentshift"
            EmployeeDataSet.Tables.Add(objDT)

        End If
    End Sub

    ''' <summary>
    ''' Narrows the employee tables to one date and adds them to LocalDataset, which lives only for
    ''' that date. Logs cover the date and the following day. Leave and special entries are those
    ''' whose range covers the date. Attendance rows are those of the previous day and the date
    ''' itself. Shift rows are the ones valid on the date. An approved special entry also adds
    ''' synthetic in and out punches tagged OD to the day's log table.
    ''' </summary>
    Public Shared Sub LoadLocalDataSet(ByVal AttendanceDate As String, ByVal GlobalDataset As DataSet, ByVal EmployeeDataSet As DataSet, ByRef LocalDataset As DataSet, ByVal EmployeeDeviceCode As String)

        Dim objDV As New DataView
        Dim objDT As New DataTable
        Dim objDR As DataRow
        objDT = New DataTable
        'Load Employee details Into Dataset
        objDV = New DataView(EmployeeDataSet.Tables("Employee&CategoryDetails"), "", "", DataViewRowState.CurrentRows)
        ' The employee row is copied unchanged, so LocalDataset holds exactly the one row read
        ' through Rows(0) later.
        objDT = objDV.ToTable
        objDT.TableName = "Employee&CategoryDetails"
        LocalDataset.Tables.Add(objDT)

        'load holiday details into datset
        objDV = New DataView(EmployeeDataSet.Tables("HolidayDetails"), " HolidayDate=#" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
        ' Only holidays on exactly this date remain; IntialializeAttendanceLogs then checks each
        ' of them against the employee's holiday group or company.
        objDT = objDV.ToTable
        objDT.TableName = "HolidayDetails"
        LocalDataset.Tables.Add(objDT)

        'Load Logs into dataset
        objDT = New DataTable

        ' The window is 48 hours long, from the date's 00:00 to 23:59:59 of the next day. For
        ' example, for a date ending in -05, it covers -05 00:00 through -06 23:59:59. Narrower
        ' windows are cut from it later by first punch and shift times.
        objDV = New DataView(EmployeeDataSet.Tables("LogRecords"), "  LogDate >= #" & AttendanceDate & " 00:00# and LogDate <= #" & DateAdd(DateInterval.Day, 1, CDate(AttendanceDate)).ToString("yyyy-MM-dd") & " 23:59:59#", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "LogRecords"
        LocalDataset.Tables.Add(objDT)
        'Load leave details into local dataset
        objDT = New DataTable
        ' A leave entry is kept when its FromDate is on or before the date and its ToDate is on or
        ' after it, so single-day and multi-day entries both match.
        objDV = New DataView(EmployeeDataSet.Tables("LeaveEntriesDetails"), " FromDate <= #" & AttendanceDate & "# and ToDate >= #" & AttendanceDate & " #", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "LeaveEntriesDetails"
        LocalDataset.Tables.Add(objDT)
        'Load special off details into local dataset
        objDT = New DataTable
        objDV = New DataView(EmployeeDataSet.Tables("SpecialEntriesDetails"), " FromDate <= #" & AttendanceDate & " # and ToDate >= #" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "SpecialEntriesDetails"
        LocalDataset.Tables.Add(objDT)

        ' Add punch whose special OD is approved 
        '------------------------------------------------------------------------------------------------
        If LocalDataset.Tables("SpecialEntriesDetails").Rows.Count > 0 AndAlso CBool(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("IsApproved")) = True Then
            'punch1
            Dim BeginTime As String
            ' When an approved special entry covers the date, its BeginTime and EndTime become
            ' synthetic "in" and "out" punches tagged OD in this day's log table. The punch
            ' pairing and duration logic then treat the approved period like worked time. Only the
            ' first matching entry is used. The rows are added to LocalDataset only, so they are
            ' neither stored nor seen on other dates.
            Dim EndTime As String
            Dim DVPunch As DataView
            'Checking for first punch of special off applied
            BeginTime = CDate(AttendanceDate & " " & LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("BeginTime")).ToString("yyyy-MM-dd HH:mm:ss")
            EndTime = CDate(AttendanceDate & " " & LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("EndTime")).ToString("yyyy-MM-dd HH:mm:ss")

            'If EndTime is earlier than BeginTime then make Endtime for next day
            If CDate(BeginTime) > CDate(EndTime) Then
                ' An end earlier than the begin is taken as crossing midnight: a begin of 22:00
                ' and an end of 06:00 give an end time of 06:00 on the next day.
                EndTime = DateAdd(DateInterval.Day, 1, CDate(EndTime)).ToString("yyyy-MM-dd HH:mm:ss")
            End If

            ' A synthetic punch is added only when no log has exactly the same timestamp. A real
            ' punch one second apart still gets a second record, which the minimum-gap filter in
            ' GetPunchRecords may then drop.
            DVPunch = New DataView(LocalDataset.Tables("LogRecords"), "logDate =#" & BeginTime & "# ", "", DataViewRowState.CurrentRows)
            If DVPunch.Count = 0 Then
                objDR = LocalDataset.Tables("LogRecords").NewRow()
                objDR.BeginEdit()

                objDR("LogDate") = BeginTime
                objDR("Direction") = "in"
                objDR("DeviceSName") = "OD"
                objDR("UserId") = EmployeeDeviceCode
                objDR("DeviceId") = 2
                objDR.EndEdit()
                LocalDataset.Tables("LogRecords").Rows.Add(objDR)
            End If
            'Checking for Second punch of special off applied
            DVPunch = New DataView(LocalDataset.Tables("LogRecords"), "logDate =#" & EndTime & "# ", "", DataViewRowState.CurrentRows)
            If DVPunch.Count = 0 Then
                objDR = LocalDataset.Tables("LogRecords").NewRow()
                objDR.BeginEdit()

                objDR("LogDate") = EndTime
                objDR("Direction") = "out"
                objDR("DeviceSName") = "OD"
                objDR("UserId") = EmployeeDeviceCode
                objDR("DeviceId") = 2
                objDR.EndEdit()
                LocalDataset.Tables("LogRecords").Rows.Add(objDR)
            End If

            'Punch 2 begin
            If IsDBNull(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("BeginTime2")) = True Then
                ' A null second period is replaced with empty strings in the local copy, because
                ' Trim on DBNull below would throw. EndTime2 is blanked together with BeginTime2.
                LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("BeginTime2") = ""
                LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("EndTime2") = ""
            End If

            ' The second period goes through the same rules as the first: overnight end, and
            ' duplicate-timestamp check before each synthetic punch.
            If Trim(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("BeginTime2")) <> "" Then


                'Checking for first punch of special off applied
                BeginTime = CDate(AttendanceDate & " " & LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("BeginTime2")).ToString("yyyy-MM-dd HH:mm:ss")
                EndTime = CDate(AttendanceDate & " " & LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("EndTime2")).ToString("yyyy-MM-dd HH:mm:ss")

                'If EndTime is earlier than BeginTime then make Endtime for next day
                If CDate(BeginTime) > CDate(EndTime) Then
                    EndTime = DateAdd(DateInterval.Day, 1, CDate(EndTime)).ToString("yyyy-MM-dd HH:mm:ss")
                End If

                DVPunch = New DataView(LocalDataset.Tables("LogRecords"), "logDate =#" & BeginTime & "# ", "", DataViewRowState.CurrentRows)
                If DVPunch.Count = 0 Then
                    objDR = LocalDataset.Tables("LogRecords").NewRow()
                    objDR.BeginEdit()

                    objDR("LogDate") = BeginTime
                    objDR("Direction") = "in"
                    objDR("DeviceSName") = "OD"
                    objDR("UserId") = EmployeeDeviceCode
                    objDR("DeviceId") = 2
                    objDR.EndEdit()
                    LocalDataset.Tables("LogRecords").Rows.Add(objDR)
                End If
                'Checking for Second punch of special off applied
                DVPunch = New DataView(LocalDataset.Tables("LogRecords"), "logDate =#" & EndTime & "# ", "", DataViewRowState.CurrentRows)
                If DVPunch.Count = 0 Then
                    objDR = LocalDataset.Tables("LogRecords").NewRow()
                    objDR.BeginEdit()

                    objDR("LogDate") = EndTime
                    objDR("Direction") = "out"
                    objDR("DeviceSName") = "OD"
                    objDR("UserId") = EmployeeDeviceCode
                    objDR("DeviceId") = 2
                    objDR.EndEdit()
                    LocalDataset.Tables("LogRecords").Rows.Add(objDR)
                End If
            End If


        End If



        objDT = New DataTable
        'Load Attendance Logs
        objDV = New DataView(EmployeeDataSet.Tables("AttendanceLogs"), " AttendanceDate >= #" & DateAdd(DateInterval.Day, -1, CDate(AttendanceDate)).ToString("yyyy-MM-dd") & "# and AttendanceDate <= #" & AttendanceDate & "#", " AttendanceDate asc ", DataViewRowState.CurrentRows)
        objDT = objDV.ToTable
        objDT.TableName = "AttendanceLogs"
        LocalDataset.Tables.Add(objDT)

        'Load shift details into dataset
        If CBool(GlobalDataset.Tables("MasterSettings").Rows(0).Item("IsFixedShift")) = False Then
            'Load EmployeeShifts into Dataset
            objDT = New DataTable
            ' The two bounds are the same date, so only roster rows for exactly this day remain.
            ' GetEmployeeAssignedShift uses a roster row only when exactly one is present.
            objDV = New DataView(EmployeeDataSet.Tables("EmpShiftFromRosters"), " ShiftDate <= #" & AttendanceDate & "# and ShiftDate >= #" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "EmpShiftFromRosters"
            LocalDataset.Tables.Add(objDT)
            objDT = New DataTable
            ' Employee and department shift assignments are kept when their FromDate..ToDate range
            ' covers the date.
            objDV = New DataView(EmployeeDataSet.Tables("EmployeeShift"), " FromDate <= #" & AttendanceDate & "# and ToDate >= #" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "EmployeeShift"
            LocalDataset.Tables.Add(objDT)
            'Load DepartmentShifts into Dataset
            objDT = New DataTable
            objDV = New DataView(EmployeeDataSet.Tables("Departmentshift"), " FromDate <= #" & AttendanceDate & "# and ToDate >= #" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
            objDT = objDV.ToTable
            objDT.TableName = "Departmentshift"
            LocalDataset.Tables.Add(objDT)
        End If
    End Sub

    ''' <summary>
    ''' True when the employee copy already has a row for the date. Because SaveAttendanceLog adds
    ''' rows to that copy, dates processed earlier in the same run also count.
    ''' </summary>
    Public Shared Function CheckAttendanceLogExists(ByVal AttendanceDate As String, ByVal EmployeeDataSet As DataSet) As Boolean
        Dim objDV As New DataView
        objDV = New DataView(EmployeeDataSet.Tables("AttendanceLogs"), " AttendanceDate = #" & AttendanceDate & "#", "", DataViewRowState.CurrentRows)
        If objDV.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Prepares one day's log object before punches are processed. It sets defaults and the DOJ/DOR
    ''' bounds, reads the previous day's row, and finds the first in-punch. It then picks the shift
    ''' in this order: assigned shift, previous day's shift, and finally group or automatic matching
    ''' if still none. Weekly off and holiday are decided between the assignment steps and the
    ''' matching. Last, it loads the existing row's id and manual overtime, and the special-off and
    ''' leave flags. It opens the database connection at the start and releases it at the end.
    ''' </summary>
    Public Shared Sub IntialializeAttendanceLogs(ByRef ObjAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal GlobalDataSet As DataSet, ByVal LocalDataset As DataSet)

        setupDB()

        ' CompanyId is compared with holiday rows that have no group list.
        Dim CompanyId As Integer = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("CompanyId")

        Dim HolidayGroupId As Integer = -1
        Dim ShiftGroupId As Integer
        ' A missing or null ShiftGroupId becomes 0, which turns group matching off and falls back
        ' to automatic selection over all shifts.
        Try
            ShiftGroupId = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ShiftGroupId")
        Catch ex As Exception
            ShiftGroupId = 0
        End Try
        Try
            ' When HolidayGroup cannot be read, the id stays -1, which matches no group listed on
            ' a holiday.
            HolidayGroupId = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HolidayGroup")
        Catch ex As Exception

        End Try

        'load employee detils into object
        ObjAttendanceLog.EmployeeCode = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("EmployeeCodeInDevice")
        ObjAttendanceLog.DOJ = CDate(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("DOJ"))
        ' 3000-01-01 serves as an open end. A null DOR, or one on or before 1900-01-01, becomes
        ' that date, so SaveAttendanceLog's DOJ..DOR check never excludes a later date for such an
        ' employee.
        ObjAttendanceLog.DOR = CDate("3000-01-01")
        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("DOR")) Then
            ObjAttendanceLog.DOR = CDate("3000-01-01")
        Else
            ObjAttendanceLog.DOR = CDate(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("DOR"))
            If ObjAttendanceLog.DOR <= CDate("1900-01-01") Then
                ObjAttendanceLog.DOR = CDate("3000-01-01")
            End If
        End If

        'Initialize time calculated from log details
        ObjAttendanceLog.Duration = 0
        ' 1900-01-01 marks "no punch yet". ProcessAttendanceLogs skips all punch processing while
        ' FirstPunch still holds it.
        ObjAttendanceLog.FirstPunch = CDate("1900-01-01")
        ObjAttendanceLog.InTime = CDate("1900-01-01")
        ObjAttendanceLog.OutTime = CDate("1900-01-01")
        ObjAttendanceLog.lastPunch = CDate("1900-01-01")
        ' IsOnLeave and IsonSpecialOff use 0 for false and -1 for true, the Visual Basic value of
        ' True, so later comparisons with True match -1.
        ObjAttendanceLog.IsOnLeave = 0
        ObjAttendanceLog.IsonSpecialOff = 0
        ObjAttendanceLog.Holiday = 0
        ObjAttendanceLog.WeeklyOff = 0

        'Initialize shift protection
        Dim PrvdayShiftId As Integer = 0

        'Initialize time after which no logs need to be taken
        Dim EndOverNightDate As Date = DateAdd(DateInterval.Day, -1, ObjAttendanceLog.AttendanceDate)
        ' By default, the first punch must come after 23:59:59 of the previous day, which means
        ' anything from the date's midnight. A real out time on the previous day raises this bound
        ' below.
        Dim EndOverNightTime As Date = CDate(EndOverNightDate.ToString("yyyy-MM-dd") & " 23:59:59")

        'Initialize Attendance Log Id to 0
        ObjAttendanceLog.OverTimeE = -1
        ' Overtime -1 means "no manual overtime"; SaveAttendanceLog copies OverTimeE into OverTime
        ' only when it is not -1. AttendanceLogId 0 means the row is not yet known, which leads to
        ' a database lookup and then an insert.
        ObjAttendanceLog.AttendanceLogId = 0

        'IsPreDayMarkAsAbsent is true when All of below condition is true
        ' 1) Prevday status is absent means having one day absent.
        ' 2) Present Day is having weekly off and holiday means Prev day and Present day leave is employee as absent day.
        'Eg. Employee leave on 27 jan , daysattendance are weeklyoff, holiday, absent, holiday, weekly off on 23,24,25,26 jan,27 jan,28 jan,29 jan,30 jan 2012 then 23 jan is absent.
        ObjAttendanceLog.PrevdayIsAbsent = False
        ' Both flags start false and are set only when the previous day's row exists in
        ' LocalDataset.
        ObjAttendanceLog.IsPreDayMarkAsAbsent = False
        'check for prevday attendance exists


        Dim objdv As DataView
        ' The previous day comes from LocalDataset. For the first date of the range, that row was
        ' loaded through the one-day-early window in LoadGlobalDataSet. For later dates, it was
        ' written back by SaveAttendanceLog.
        objdv = New DataView(LocalDataset.Tables("AttendanceLogs"), "AttendanceDate = #" & DateAdd(DateInterval.Day, -1, ObjAttendanceLog.AttendanceDate).ToString("yyyy-MM-dd") & "#", "", DataViewRowState.CurrentRows)
        If objdv.Count > 0 Then
            ' The previous day's shift is kept as a fallback for when no shift is assigned today
            ' and automatic shifts are off.
            PrvdayShiftId = objdv.Item(0).Item("ShiftId")
            'Check for prev day out punch is aleady calculated so using it for calculating intime
            ' When prev day outtime is UNknown (1900-01-01) and present day next day pertial not appicable (due te any issue in difference of 10 second(punch begin duration of shift))
            'ie like if begin time and end time both are same 10:00:30 and in macahh crossday crosslog
            'at this condition in logdate clause "LogDate >#If prev day out punch is same as presen day first log this logs is should be included"
            'if outtime is 1900-01-01 and find qury find record of 1900-01-01 with date
            'so added condition check only if data is not equal to 1900-01-01
            If CDate(objdv.Item(0).Item("OutTime")).ToString("yyyy-MM-dd") <> "1900-01-01" Then
                ' With a real previous-day out time, today's first punch must come after it. For
                ' example, a night shift closed at 06:10 today means a 06:05 punch belongs to
                ' yesterday, and the first in-punch is looked for after 06:10.
                EndOverNightTime = objdv.Item(0).Item("OutTime")
            End If
            If CInt(objdv.Item(0).Item("Absent")) = 1 Then
                ' PrevdayIsAbsent feeds SaveAttendanceLog's rule that turns a weekly off or
                ' holiday after an absent day into an absence.
                ObjAttendanceLog.PrevdayIsAbsent = True
            Else
                ObjAttendanceLog.PrevdayIsAbsent = False
            End If
            'COntinous Late Count
            If CInt(objdv.Item(0).Item("LateBY")) > 0 Then
                ' Each date whose previous day was late adds one, so by the time a date is saved
                ' the counter reflects the late days before it in this run.
                ContinousLateCount = ContinousLateCount + 1
            End If
            'CHeck for perviousday markas absent
            If (CInt(objdv.Item(0).Item("Weeklyoff")) = 1 Or CInt(objdv.Item(0).Item("Holiday")) = 1) And CDbl(objdv.Item(0).Item("present")) = 0 Then
                ' A previous day that was a weekly off or holiday with zero presence is flagged.
                ' SaveAttendanceLog may then walk back and turn such days into absences if today
                ' is absent.
                ObjAttendanceLog.IsPreDayMarkAsAbsent = True
            Else
                ObjAttendanceLog.IsPreDayMarkAsAbsent = False
            End If
        End If

        Dim DVLogs As DataView
        'Initializing first punch, present punch is STATUS='P'   STRUCTURE1
        'and present day log records is both present day and after prev day out punch
        ' previously prev day's first punch is same of present day its not consider as present punch for present day that is not valid so added additional condtion "logdate >" and logdate <= " 2012-03-01 23:59:59"
        DVLogs = New DataView(LocalDataset.Tables("LogRecords"), "(logDate > #" & EndOverNightTime.ToString("yyyy-MM-dd HH:mm:ss") & "# and logDate <= #" & CDate(ObjAttendanceLog.AttendanceDate & " 23:59:59 ").ToString("yyyy-MM-dd HH:mm") & "#) and (Direction='in' or Direction='' )", "LogDate asc", DataViewRowState.CurrentRows)
        ' Only "in" or blank-direction logs between the lower bound and the end of the date count.
        ' The upper bound is formatted to minutes, so it is 23:59:00 and a punch at 23:59:30 is
        ' not taken. The earliest match in ascending order becomes FirstPunch.
        If DVLogs.Count > 0 Then
            ObjAttendanceLog.FirstPunch = DVLogs(0).Item("Logdate")
        End If
        'Check for shift Id for current date
        ObjAttendanceLog.ShiftId = GetEmployeeAssignedShift(GlobalDataSet, LocalDataset, ObjAttendanceLog.AttendanceDate, ObjAttendanceLog.EmployeeId)


        ' if Autoassigned shift = "No"
        ' if logo record (() ) is not avilble of that teminal shift is asgned to that day is only assigedn only when Autoassighed shidt = "No"
        ' so re arrange program like primarty shift is change as per autoassingshift="Yes"
        ' otherwise if shift id = 0 then assigned privious shift
        If CBool(GlobalDataSet.Tables("MasterSettings").Rows(0).Item("IsAutoShift")) = False Then
            ' With automatic shifts off and nothing assigned for today, the previous day's shift
            ' is reused, but only when its id is above 4.
            If ObjAttendanceLog.ShiftId = 0 And PrvdayShiftId > 4 Then
                ObjAttendanceLog.ShiftId = PrvdayShiftId
            End If
        End If

        'Purpouse : Weekly Off check for specified week in month on selected weekday for Employee , specified week is stored in 1,2,3,or 4 as Comma Delimeated , sunday=1 , monday=2 like that  

        If ObjAttendanceLog.ShiftId = 1 Then
            'check for weekly off
            ObjAttendanceLog.WeeklyOff = 1
        Else

            'check for weekly off
            Dim bIsSundayWeeklyOff As Boolean
            ' Apart from shift 1, which marks the day as a weekly off directly, the weekly off
            ' comes from the employee's WeeklyOff1 and WeeklyOff2 days, each gated by its own
            ' flag.
            Dim bIsSaturdayWeeklyOff As Boolean
            Dim whichSaturday As String
            Dim weekNumberinMonth As String

            ' DayOfWeek counts Sunday as 0, so WeeklyOff1 and WeeklyOff2 must use that numbering.
            ' If both columns hold the same day, only the first branch is tested.
            If ObjAttendanceLog.AttendanceDate.DayOfWeek = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("WeeklyOff1") Then
                bIsSundayWeeklyOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("SundayWeeklyOff"))
                If bIsSundayWeeklyOff = True Then
                    ObjAttendanceLog.WeeklyOff = 1
                End If
            ElseIf ObjAttendanceLog.AttendanceDate.DayOfWeek = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("WeeklyOff2") Then
                bIsSaturdayWeeklyOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("SaturdayWeeklyOff"))
                If bIsSaturdayWeeklyOff = True Then
                    whichSaturday = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("whichSaturday")
                    ' The second weekly-off day applies only in the listed weeks of the month. The
                    ' week number is looked for followed by a comma, so each entry in
                    ' WhichSaturday needs a trailing comma: "2,4," matches weeks 2 and 4, but
                    ' "2,4" matches only week 2.
                    weekNumberinMonth = eTimeTrackLiteLibrary.Utilities.CommonFunctions.CalculateWeekNumberForAtt(ObjAttendanceLog.AttendanceDate)
                    If whichSaturday.Contains(weekNumberinMonth + ",") Then
                        ObjAttendanceLog.WeeklyOff = 1
                    End If
                End If
            End If
        End If

        ' Holidays are checked only when the day is not already a weekly off, so a weekly off
        ' takes precedence and a day is never both.
        If ObjAttendanceLog.WeeklyOff = 0 Then
            'check for holiday
            If LocalDataset.Tables("HolidayDetails").Rows.Count > 0 Then
                Dim i As Integer
                Dim strmsg As String = ""
                For i = 0 To LocalDataset.Tables("HolidayDetails").Rows.Count - 1
                    strmsg = ""
                    Try
                        ' Trim on a null HolidayGroups throws, and the empty Catch leaves strmsg
                        ' empty, so such a row falls to the company rule below.
                        strmsg = Trim(LocalDataset.Tables("HolidayDetails").Rows(i).Item("HolidayGroups"))

                    Catch ex As Exception

                    End Try
                    ' Spaces are removed before matching, so a list " 1, 5" becomes ",1,5," and
                    ' group 5 matches.
                    If strmsg <> "" Then
                        ' HolidayGroups is a comma list; whole ids are matched, so group 1 does not
                        ' match 12.
                        If ("," & strmsg.Replace(" ", "") & ",").Contains("," & HolidayGroupId & ",") Then
                            ObjAttendanceLog.Holiday = 1
                            Exit For
                        End If

                    Else
                        ' A holiday without a group list applies when its CompanyId equals the
                        ' employee's company, or when it is 0, which the code treats as every
                        ' company. The first matching row ends the loop.
                        If LocalDataset.Tables("HolidayDetails").Rows(i).Item("CompanyId") = CompanyId Or CInt(LocalDataset.Tables("HolidayDetails").Rows(i).Item("CompanyId")) = 0 Then
                            ObjAttendanceLog.Holiday = 1
                            Exit For
                        End If

                    End If
                Next
            End If
        End If
        'Check for Shift
        If ObjAttendanceLog.ShiftId = 0 Then
            ' No shift was assigned, so one is chosen from the first punch. When there is no first
            ' punch, 1900-01-01 is decades from any shift time. That is far more than the starting
            ' gap of 1,000,000 minutes (about 694 days), so no shift is chosen and the id stays 0.
            Dim TotalShifts As Integer = 0
            Dim MinShiftDiffInminutes As Integer = 1000000
            Dim ShiftGroupShifts As New DataView
            If ShiftGroupId <> 0 Then
                ShiftGroupShifts = New DataView(GlobalDataSet.Tables("ShiftGroupShifts"), "ShiftGroupId = " & ShiftGroupId, "", DataViewRowState.CurrentRows)
            End If


            ' With a shift group, only its shifts are candidates, and the one whose begin time is
            ' nearest to the first punch wins, early or late. For example, a first punch at 08:50
            ' against begins of 09:00 and 08:00 gives gaps of 10 and 50 minutes, so the 09:00
            ' shift is chosen. Ties keep the earlier candidate.
            If ShiftGroupShifts.Count > 0 Then
                Do While TotalShifts <> ShiftGroupShifts.Count
                    Dim CurrentShiftId As Integer = 0
                    Try
                        CurrentShiftId = ShiftGroupShifts.Item(TotalShifts)("ShiftId")
                    Catch ex As Exception
                    End Try
                    Dim DVGroupShift As DataView

                    DVGroupShift = New DataView(GlobalDataSet.Tables("ShiftDetails"), "ShiftId = " & CurrentShiftId, "", DataViewRowState.CurrentRows)
                    ' A group shift missing from ShiftDetails, for example an excluded id, is
                    ' skipped.
                    If DVGroupShift.Count = 1 Then
                        Dim ShiftBeginTime As Date = ObjAttendanceLog.FirstPunch
                        Dim ExpectedShiftbeginTime As Date = CDate(ObjAttendanceLog.AttendanceDate.ToString("yyyy-MM-dd") + " " + DVGroupShift.Item(0).Item("BeginTime"))
                        Dim CurrentShiftDifference As Integer = Math.Abs(DateDiff(DateInterval.Minute, ShiftBeginTime, ExpectedShiftbeginTime))
                        If CurrentShiftDifference < MinShiftDiffInminutes Then
                            ObjAttendanceLog.ShiftId = DVGroupShift.Item(0).Item("ShiftId")
                            MinShiftDiffInminutes = CurrentShiftDifference
                        End If
                    End If
                    TotalShifts = TotalShifts + 1
                Loop
            Else
                'Auto shift: nearest shift whose punch begin time is before the first punch
                Do While TotalShifts <> GlobalDataSet.Tables("ShiftDetails").Rows.Count
                    Dim ShiftPunchBeginDuration As Integer = 0
                    If Not IsDBNull(GlobalDataSet.Tables("ShiftDetails").Rows(TotalShifts).Item("PunchBeginDuration")) Then
                        ShiftPunchBeginDuration = GlobalDataSet.Tables("ShiftDetails").Rows(TotalShifts).Item("PunchBeginDuration")
                    End If
                    If ShiftPunchBeginDuration = 0 Then
                        ShiftPunchBeginDuration = GlobalDataSet.Tables("MasterSettings").Rows(0).Item("PunchBeginDuration")
                    End If
                    Dim ShiftPunchBeginTime As Date = CDate(ObjAttendanceLog.AttendanceDate.ToString("yyyy-MM-dd") + " " + GlobalDataSet.Tables("ShiftDetails").Rows(TotalShifts).Item("BeginTime"))
                    ShiftPunchBeginTime = ShiftPunchBeginTime.AddMinutes(-1 * ShiftPunchBeginDuration)
                    Dim PunchBeginDifference As Integer = Math.Abs(DateDiff(DateInterval.Minute, ObjAttendanceLog.FirstPunch, ShiftPunchBeginTime))
                    ' Shift 2 is never chosen here. Worked example: begins of 09:00 and 14:00,
                    ' each with 60 minutes, give earliest punches of 08:00 and 13:00. A first
                    ' punch at 08:40 qualifies only for the first shift, with a gap of 40, so that
                    ' shift is chosen.
                    If PunchBeginDifference < MinShiftDiffInminutes And ObjAttendanceLog.FirstPunch >= ShiftPunchBeginTime AndAlso Not GlobalDataSet.Tables("ShiftDetails").Rows(TotalShifts).Item("ShiftId") = 2 Then
                        ObjAttendanceLog.ShiftId = GlobalDataSet.Tables("ShiftDetails").Rows(TotalShifts).Item("ShiftId")
                        MinShiftDiffInminutes = PunchBeginDifference
                    End If
                    TotalShifts = TotalShifts + 1
                Loop
            End If
        End If

        'Check for if any details needs to be loaded from AttendanceLog Details if it already exists other wise load default values
        Dim objExistingDV As DataView = New DataView(LocalDataset.Tables("AttendanceLogs"), "AttendanceDate = #" & ObjAttendanceLog.AttendanceDate.ToString("yyyy-MM-dd") & "#", "", DataViewRowState.CurrentRows)
        ' An existing row for the date keeps its id, so the save updates instead of inserting. It
        ' also keeps its manual overtime, which replaces the -1 set above.
        If objExistingDV.Count > 0 Then
            ObjAttendanceLog.OverTimeE = objExistingDV.Item(0).Item("OverTimeE")
            ObjAttendanceLog.AttendanceLogId = objExistingDV.Item(0).Item("AttendanceLogId")
        End If

        If LocalDataset.Tables("SpecialEntriesDetails").Rows.Count > 0 Then
            'check for special off
            If CBool(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("IsApproved")) = True Then
                ' Only an approved entry sets the special-off fields; a null remark becomes empty
                ' and a null duration becomes "0".
                ObjAttendanceLog.IsonSpecialOff = -1
                ObjAttendanceLog.SpecialOffType = LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("SpecialType")
                If IsDBNull(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("Remarks")) Then
                    ObjAttendanceLog.SpecialOffRemark = ""
                Else
                    ObjAttendanceLog.SpecialOffRemark = LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("Remarks")
                End If
                If IsDBNull(LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("Duration")) Then
                    ObjAttendanceLog.SpecialOffDuration = "0"
                Else
                    ObjAttendanceLog.SpecialOffDuration = LocalDataset.Tables("SpecialEntriesDetails").Rows(0).Item("Duration")
                End If

            End If
        End If
        Dim LeaveStatus As String
        If LocalDataset.Tables("LeaveEntriesDetails").Rows.Count > 0 Then
            'check for leave
            If CBool(LocalDataset.Tables("LeaveEntriesDetails").DefaultView().Item(0).Item("IsApproved")) = True Then
                ' Only the first leave row is used. Its LeaveStatus text maps to a fraction of a
                ' day; any other text leaves LeaveDuration at its initial value.
                ObjAttendanceLog.IsOnLeave = -1
                ObjAttendanceLog.LeaveType = LocalDataset.Tables("LeaveEntriesDetails").Rows(0).Item("LeaveTypeSName")
                ObjAttendanceLog.LeaveRemarks = LocalDataset.Tables("LeaveEntriesDetails").Rows(0).Item("Remarks")
                ObjAttendanceLog.LeaveTypeId = LocalDataset.Tables("LeaveEntriesDetails").Rows(0).Item("LeaveTypeId")

                LeaveStatus = LocalDataset.Tables("LeaveEntriesDetails").Rows(0).Item("LeaveStatus")
                Select Case LeaveStatus
                    Case "FullDay"
                        ObjAttendanceLog.LeaveDuration = 1
                    Case "HalfDay"
                        ObjAttendanceLog.LeaveDuration = 0.5
                    Case "QuarterDay"
                        ObjAttendanceLog.LeaveDuration = 0.25
                    Case "3/4Day"
                        ObjAttendanceLog.LeaveDuration = 0.75
                End Select
            Else
                ' An unapproved leave row clears the leave flag and duration, so it affects
                ' neither status nor absence.
                ObjAttendanceLog.IsOnLeave = 0
                ObjAttendanceLog.LeaveDuration = 0
            End If
        End If
        UnloadDB(False)

    End Sub
    ''' <summary>
    ''' Runs the day's calculation in a fixed order. First it loads the category and shift. When
    ''' there is a first punch, it applies any partial-day override, fixes the punch window,
    ''' collects punches and period statuses. It adjusts duration and overtime only on working days
    ''' that have punches. It then sets the status, applies the half-day late and early rules, moves
    ''' weekly-off or holiday time into overtime, assigns the unknown shift, and extends the out
    ''' time to the last log.
    ''' </summary>
    Public Shared Sub ProcessAttendanceLogs(ByRef ObjAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal GlobalDataSet As DataSet, ByVal LocalDataset As DataSet)

        Dim ObjCategory As New eTimeTrackLiteLibrary.Data.Master.Category
        Dim ObjShift As New eTimeTrackLiteLibrary.Data.Master.Shift

        ' ShiftId here comes from IntialializeAttendanceLogs and may still be 0.
        ObjShift.ShiftId = ObjAttendanceLog.ShiftId
        LoadCategoryDetails(LocalDataset, ObjCategory)

        ' These category settings are copied onto the log so SaveAttendanceLog can apply its
        ' absence rules without the category object.
        ObjAttendanceLog.IsMarkAsAbsentIfBothPreAndSuffixDayAbsent = ObjCategory.MarkWOandHAsBothDayAbsent
        ObjAttendanceLog.MarkWOandHAsAbsent = ObjCategory.MarkWOandHAsAbsent
        ObjAttendanceLog.MarkAsAbsentForContiousdays = ObjCategory.MarkAsAbsentForLate
        ' The previous-day flag from initialization survives only when the category enables that
        ' rule.
        If ObjCategory.MarkWOandHAsPreDayAbsent = False Then
            ObjAttendanceLog.IsPreDayMarkAsAbsent = False
        End If
        If ObjCategory.MarkAsAbsentForLate = True Then
            ObjAttendanceLog.ContiousLateDays = ObjCategory.ContiousLateDay
            ObjAttendanceLog.AbsentDayType = ObjCategory.AbsentDayType
        End If

        'Load Shift Details into object
        If ObjAttendanceLog.FirstPunch <> CDate("1900-01-01") Then

            ' If the shift id has no row in ShiftDetails, reading Item(0) throws inside
            ' GetShiftDetails. The empty Catch then leaves ObjShift with whatever it held, and
            ' processing continues.
            Try
                'Load Partial shift details into shift details
                GetShiftDetails(GlobalDataSet, ObjAttendanceLog, ObjShift)
                If ObjShift.IsPartialDayApplicable Then
                    ' On the shift's partial day, the partial thresholds replace the normal
                    ' half-day and absent settings, break deduction is turned off, and the partial
                    ' begin and end times replace the shift times. A partial day of 20:00 to 02:00
                    ' ends at 02:00 on the next day. PartialDay uses the same 0-based DayOfWeek
                    ' numbering as the weekly-off check.
                    If CInt(ObjAttendanceLog.AttendanceDate.DayOfWeek) = ObjShift.PartialDay Then
                        ObjCategory.CalculateHalfDay = ObjCategory.PCalculateHalfDay
                        ObjCategory.CalculateAbsentDay = ObjCategory.PCalculateAbsentDay
                        ObjCategory.DeductBreakHours = False
                        ObjCategory.AbsentDayMins = ObjCategory.PAbsentDayMins
                        ObjCategory.HalfDayMins = ObjCategory.PHalfDayMins

                        ObjShift.ShiftBeginDateTime = CDate(ObjAttendanceLog.AttendanceDate & " " & ObjShift.PartialDayBeginTime)
                        If ObjShift.PartialDayBeginTime > ObjShift.PartialDayEndTime Then
                            ObjShift.ShiftEndDateTime = CDate(DateAdd(DateInterval.Day, 1, ObjAttendanceLog.AttendanceDate) & " " & ObjShift.PartialDayEndTime)
                        Else
                            ObjShift.ShiftEndDateTime = CDate(ObjAttendanceLog.AttendanceDate & " " & ObjShift.PartialDayEndTime)
                        End If
                    End If
                End If
            Catch ex As Exception
                Dim objcode As Int32 = 0
            End Try

            'Intializing Status of Attendance for the day
            ObjAttendanceLog.Present = 1

            Dim BeginTime As Date
            Dim EndTime As Date
            Dim PunchBeginDuration As Integer
            Dim MinDiffBetweenTwoPunch As Integer

            ' The shift's own PunchBeginDuration is used when it is nonzero, otherwise the
            ' MasterSettings default. This value shapes the end of the punch window in
            ' GetDayBeginAndEndTime.
            If ObjShift.PunchBeginDuration <> 0 Then
                PunchBeginDuration = ObjShift.PunchBeginDuration
            Else
                PunchBeginDuration = GlobalDataSet.Tables("MasterSettings").Rows(0).Item("PunchBeginDuration")
            End If

            'Get DayBeginAndEndTime
            GetDayBeginAndEndTime(GlobalDataSet, LocalDataset, ObjAttendanceLog, BeginTime, EndTime, PunchBeginDuration, ObjShift)
            ' A nonzero punchEndDuration replaces the next-shift limit with a fixed margin after
            ' shift end: an 18:00 end with 240 minutes closes the window at 22:00. After this,
            ' punches are collected from FirstPunch to EndTime, period statuses are set, and on
            ' working days with punches, duration and overtime are adjusted.
            If ObjShift.punchEndDuration <> 0 Then
                EndTime = DateAdd(DateInterval.Minute, ObjShift.punchEndDuration, ObjShift.ShiftEndDateTime)
            End If
            'Update punch record and get shift begin and end time
            MinDiffBetweenTwoPunch = GlobalDataSet.Tables("MasterSettings").Rows(0).Item("MinDiffBetweenTwoPunch")
            'Load Punch records
            GetPunchRecords(LocalDataset, ObjAttendanceLog, BeginTime, EndTime, MinDiffBetweenTwoPunch, ObjCategory, ObjShift)

            'Calculate period status
            CalcultatePeriodStatus(ObjAttendanceLog, ObjShift, ObjCategory)

            'Calculate present and absent based on duration
            If ObjAttendanceLog.LogRecords.Count > 0 AndAlso (ObjAttendanceLog.Holiday = 1 Or ObjAttendanceLog.WeeklyOff = 1) = False Then

                'Adjust Duration based on various criteria in shift details and checks
                AdjustDurationAccordingToShiftDetails(ObjAttendanceLog, ObjShift, ObjCategory)
                'Calculate OT based on various criteria 
                CalculateOT(ObjAttendanceLog, ObjShift, ObjCategory)

            End If
        End If
        'calculate status of attendance
        CalculateStatus(ObjAttendanceLog, ObjCategory)
        ' "Present " with its trailing space is the exact text CalculateStatus sets for a plain
        ' full-day present. Days with OD, weekly-off, holiday, leave or half-day text never match.
        ' A LateBy above MarkHalfDayLateMins moves half a day from Present to Absent.
        If ObjAttendanceLog.Status = "Present " Then
            If ObjCategory.ChkMarkHalfDayLate = True Then
                If Convert.ToInt16(ObjAttendanceLog.LateBy) > Convert.ToInt16(ObjCategory.MarkHalfDayLateMins) Then
                    ObjAttendanceLog.Absent += 0.5
                    ObjAttendanceLog.Present -= 0.5
                    ObjAttendanceLog.Status = "½Present"
                    ObjAttendanceLog.StatusCode = "½P"
                End If
            End If
        End If
        'calculate Half day status
        If ObjAttendanceLog.Status = "Present " Then
            ' The early-going check runs only if the status is still "Present ", so a day that was
            ' both late and early loses half a day once, not twice.
            If ObjCategory.ChkMarkEarlyGoing = True Then
                If Convert.ToInt16(ObjAttendanceLog.EarlyBy) > Convert.ToInt16(ObjCategory.MarkHalfDayEarlyGoingMins) Then
                    ObjAttendanceLog.Absent += 0.5
                    ObjAttendanceLog.Present -= 0.5
                    ObjAttendanceLog.Status = "½Present"
                    ObjAttendanceLog.StatusCode = "½P"
                End If
            End If
        End If

        ' On weekly offs and holidays, CalculateOT was skipped, so all worked minutes become
        ' overtime here and Duration becomes 0, unless the category has no overtime.
        If ObjAttendanceLog.Holiday = 1 Or ObjAttendanceLog.WeeklyOff = 1 Then
            If ObjCategory.OvertimeFormula = "OT Not Applicable" Then
                ObjAttendanceLog.OverTime = 0
            Else
                'Here this statement is done bcoz on holiday and weekly off all duration is added in Over over time and duration becomes zero.
                ObjAttendanceLog.OverTime = ObjAttendanceLog.Duration
                ObjAttendanceLog.Duration = 0
            End If
        End If
        ' if log is not their this shift id still null so change shiftid as 3 this id assign for Unknown
        If ObjAttendanceLog.ShiftId = 0 Then
            ObjAttendanceLog.ShiftId = 3 '"Unknown"
        End If

        ' by is last logs record of autolive where that is greter that is first log so assighn lstlogs as outtime and last device asgn as out device
        If ObjAttendanceLog.OutTime < ObjAttendanceLog.LastLogRecord Then
            ' LastLogRecord is the latest log in the punch window, or the synthetic shift-end
            ' record. When punch pairing dropped or trimmed later logs, OutTime is moved forward
            ' to it, together with its device name.
            ObjAttendanceLog.OutTime = ObjAttendanceLog.LastLogRecord
            ObjAttendanceLog.OutDeviceId = ObjAttendanceLog.LastLogRecordDevice
        End If
    End Sub
    ''' <summary>
    ''' Stores one calculated day. With RandomCheckPurpose True, it only writes each kept punch's
    ''' direction to DeviceLogs and to the month table. Otherwise it applies the weekly-off/holiday
    ''' absence rule, the continuous-late penalty and the leave adjustment, and then inserts,
    ''' updates or deletes the AttendanceLogs row. In both modes it may then rewrite earlier
    ''' weekly-off or holiday days as absent, and it finishes by writing the day into
    ''' EmployeeDataSet for the next date.
    ''' </summary>
    Private Shared Sub SaveAttendanceLog(ByVal objAttendenceLogs As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByRef EmployeeDataSet As DataSet, ByVal RandomCheckPurpose As Boolean)
        setupDB()
        Dim objDV As DataView
        Dim objDR As DataRowView
        Dim objCmd As OleDbCommand = New OleDbCommand
        'Save Attendance Logs
        If objAttendenceLogs.Duration < 0 Then
            ' Break deduction and overtime subtraction can push Duration below zero, so it is
            ' clamped at 0 before saving.
            objAttendenceLogs.Duration = 0
        End If
        ' A manual overtime value loaded from the existing row replaces the calculated overtime.
        If objAttendenceLogs.OverTimeE <> -1 Then
            objAttendenceLogs.OverTime = objAttendenceLogs.OverTimeE
        End If

        If RandomCheckPurpose = True Then

            'Code for updating attdirection in Log records
            Dim RecNo As Integer = 0
            If Not objAttendenceLogs.LogRecords Is Nothing AndAlso objAttendenceLogs.LogRecords.Count > 0 Then
                Dim EmpDeviceCode As String = objAttendenceLogs.EmployeeCode
                Do While objAttendenceLogs.LogRecords.Count > RecNo
                    ' The direction is written to the main DeviceLogs table and to the month table
                    ' named after the punch's own month, for example DeviceLogs_3_Y for a punch in
                    ' month 3 of year Y. OleDb binds "?" by position, so the direction parameter
                    ' must be added before the device code.
                    objCmd.CommandText = "update DeviceLogs set AttDirection =? where UserId= ? and LogDate= #" & CDate(objAttendenceLogs.LogRecords(RecNo).LogDate).ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    objCmd.Parameters.Clear()
                    AddTextParameter(objCmd, objAttendenceLogs.LogRecords(RecNo).direction)
                    AddTextParameter(objCmd, EmpDeviceCode)
                    MyExecuteNonQuery(objCmd)
                    objCmd.Parameters.Clear()

                    Dim rsMonth As Integer = Convert.ToDateTime(objAttendenceLogs.LogRecords(RecNo).LogDate).Month
                    Dim rsYear As Integer = Convert.ToDateTime(objAttendenceLogs.LogRecords(RecNo).LogDate).Year
                    Dim Tablename As String = rsMonth & "_" & rsYear
                    Tablename = "DeviceLogs_" & Tablename
                    objCmd.CommandText = "update " + Tablename + " set AttDirection =? where UserId= ? and LogDate= #" & CDate(objAttendenceLogs.LogRecords(RecNo).LogDate).ToString("yyyy-MM-dd HH:mm:ss") & "#"
                    objCmd.Parameters.Clear()
                    AddTextParameter(objCmd, objAttendenceLogs.LogRecords(RecNo).direction)
                    AddTextParameter(objCmd, EmpDeviceCode)
                    MyExecuteNonQuery(objCmd)
                    objCmd.Parameters.Clear()

                    RecNo = RecNo + 1
                Loop
            End If

        Else

            ' Holds the result of the bitwise And below; any nonzero value means every condition
            ' held.
            Dim IsPreDayStatusChangeToAbsent As Integer
            'If prevday markwoandhasabsent is true and present day having Holiday and weekly off and and Present day has no leave then needs to mark as absent
            If (objAttendenceLogs.MarkWOandHAsAbsent = True) Then
                ' Booleans and 0/1 flags are combined with bitwise And. Traced: PrevdayIsAbsent
                ' True (-1), Holiday 1 Or WeeklyOff 0 gives 1; -1 And 1 is 1; Present = 0 gives -1
                ' and keeps 1; with IsOnLeave 0, Not gives -1 and keeps 1, so the day becomes
                ' absent. With IsOnLeave -1, Not gives 0 and the result is 0.
                IsPreDayStatusChangeToAbsent = objAttendenceLogs.PrevdayIsAbsent And (objAttendenceLogs.Holiday Or objAttendenceLogs.WeeklyOff) And (objAttendenceLogs.Present = 0) And Not objAttendenceLogs.IsOnLeave
                If IsPreDayStatusChangeToAbsent <> 0 Then
                    objAttendenceLogs.Absent = 1
                    objAttendenceLogs.Status = "Absent"
                    objAttendenceLogs.StatusCode = "A"
                    objAttendenceLogs.Holiday = 0
                    objAttendenceLogs.WeeklyOff = 0

                End If
            End If

            'If present day is marked absent by continous late day logic then half or full day is marked as absent
            If objAttendenceLogs.MarkAsAbsentForContiousdays = True And (objAttendenceLogs.Holiday = 0 And objAttendenceLogs.WeeklyOff = 0 And Not objAttendenceLogs.IsOnLeave And ContinousLateCount >= objAttendenceLogs.ContiousLateDays And objAttendenceLogs.Present = 1) Then
                ' The penalty applies on a working day with full presence and no leave, once the
                ' late counter reaches ContiousLateDays. It then removes half a day or the whole
                ' day according to AbsentDayType. For example, with a threshold of 3, the third
                ' counted late day triggers it and the counter drops back by 3.
                If (objAttendenceLogs.AbsentDayType = "Half Day") Then
                    objAttendenceLogs.Absent = objAttendenceLogs.Absent + 0.5
                    objAttendenceLogs.Present = objAttendenceLogs.Present - 0.5
                    objAttendenceLogs.Status = "½Present"
                    objAttendenceLogs.StatusCode = "½P"
                ElseIf (objAttendenceLogs.AbsentDayType = "Full Day") Then
                    objAttendenceLogs.Absent = 1
                    objAttendenceLogs.Present = 0
                    objAttendenceLogs.StatusCode = "A"
                    objAttendenceLogs.Status = "Absent"
                End If
                ' IsonSpecialOff holds -1 when on OD, which equals True here, so the OD marker is
                ' appended to the penalised status.
                If objAttendenceLogs.IsonSpecialOff = True Then
                    objAttendenceLogs.Status = objAttendenceLogs.Status + "(On OD)"
                    objAttendenceLogs.StatusCode = objAttendenceLogs.StatusCode + "(OD)"
                End If
                objAttendenceLogs.Status = objAttendenceLogs.Status + "(Due to Continous Late)"
                ContinousLateCount = ContinousLateCount - objAttendenceLogs.ContiousLateDays
            End If

            'If employee is on leave -1 and as per calculation he will absent
            ' then no need to consider status as early or late as his reason will be on leave 
            If objAttendenceLogs.IsOnLeave = True Then
                ' An approved leave clears late and early minutes, so a leave day shows neither.
                objAttendenceLogs.EarlyBy = 0
                objAttendenceLogs.LateBy = 0
            End If

            'get attendance Log id
            'in this code only spacial case is executed when there is change is last punch out and that record have already attendancelogid
            ' not need to again fire does attendncelogid until save functionality save it
            If objAttendenceLogs.AttendanceLogId = 0 Then
                ' The id is looked up in the database by employee and date through
                ' AttendenceManagement. The error object is not read afterwards, so a failed
                ' lookup behaves like "not found".
                Dim objError As New eTimeTrackLiteLibrary.Data.Common.ErrorObj
                objAttendenceLogs.AttendanceLogId = AttendenceManagement.GetAttLogIdByEmployeeIdAndAttDate(objAttendenceLogs.EmployeeId, objAttendenceLogs.AttendanceDate, objError)
            End If

            'Insert or update records accordingly
            If objAttendenceLogs.AttendanceLogId = 0 Then
                ' An insert happens only between DOJ and DOR inclusive. Numbers are placed inline,
                ' and the 15 text values are bound through "?" in the order produced by
                ' AddAttendanceLogTextParameters.
                If objAttendenceLogs.AttendanceDate >= objAttendenceLogs.DOJ And objAttendenceLogs.AttendanceDate <= objAttendenceLogs.DOR Then
                    objCmd.CommandText = "Insert into AttendanceLogs(AttendanceDate,EmployeeId,InTime,InDeviceId,OutTime,OutDeviceId,Duration,LateBy,EarlyBy,IsOnLeave,LeaveTypeId, LeaveType,LeaveDuration,LeaveRemarks,PunchRecords,ShiftId,Status,StatusCode,P1Status,P2Status,P3Status,IsonSpecialOff,SpecialOffType,SpecialOffRemark,SpecialOffDuration,OverTime,OverTimeE,Holiday,WeeklyOff,Absent,Present,MissedOutPunch) values( ?," & objAttendenceLogs.EmployeeId & ",?,?,?,?," & objAttendenceLogs.Duration & "," & objAttendenceLogs.LateBy & "," & objAttendenceLogs.EarlyBy & "," & CInt(objAttendenceLogs.IsOnLeave) & "," & objAttendenceLogs.LeaveTypeId & ",?," & objAttendenceLogs.LeaveDuration & ",?,?," & objAttendenceLogs.ShiftId & ",?,?,?,?,?," & CInt(objAttendenceLogs.IsonSpecialOff) & ",?,?," & objAttendenceLogs.SpecialOffDuration & "," & objAttendenceLogs.OverTime & "," & objAttendenceLogs.OverTimeE & "," & objAttendenceLogs.Holiday & "," & objAttendenceLogs.WeeklyOff & "," & objAttendenceLogs.Absent & "," & objAttendenceLogs.Present & "," & CInt(objAttendenceLogs.IsMissedOutPunch) & ")"
                    AddAttendanceLogTextParameters(objCmd, objAttendenceLogs)
                    MyExecuteNonQuery(objCmd)
                    objCmd.Parameters.Clear()
                End If
            Else
                ' The update uses the same placeholder order as the insert, so both statements
                ' share AddAttendanceLogTextParameters.
                If objAttendenceLogs.AttendanceDate >= objAttendenceLogs.DOJ And objAttendenceLogs.AttendanceDate <= objAttendenceLogs.DOR Then
                    objCmd.CommandText = "Update AttendanceLogs set AttendanceDate=?,EmployeeId=" & objAttendenceLogs.EmployeeId & ",InTime=?,InDeviceId= ?,OutTime=?,OutDeviceId=?,Duration= " & objAttendenceLogs.Duration & ",LateBy=" & objAttendenceLogs.LateBy & ",EarlyBy=" & objAttendenceLogs.EarlyBy & ",IsOnLeave=" & CInt(objAttendenceLogs.IsOnLeave) & ", LeaveTypeId=" & objAttendenceLogs.LeaveTypeId & ",LeaveType=?,LeaveDuration=" & objAttendenceLogs.LeaveDuration & ",LeaveRemarks=?,PunchRecords=?,ShiftId=" & objAttendenceLogs.ShiftId & ",Status=?,StatusCode=?,P1Status=?,P2Status=?,P3Status=?,IsonSpecialOff=" & CInt(objAttendenceLogs.IsonSpecialOff) & ",SpecialOffType=?,SpecialOffRemark=?,SpecialOffDuration=" & objAttendenceLogs.SpecialOffDuration & ",OverTime=" & objAttendenceLogs.OverTime & ",OverTimeE= " & objAttendenceLogs.OverTimeE & ",Holiday=" & objAttendenceLogs.Holiday & ",WeeklyOff=" & objAttendenceLogs.WeeklyOff & ",Absent=" & objAttendenceLogs.Absent & ",Present=" & objAttendenceLogs.Present & ",MissedOutPunch=" & CInt(objAttendenceLogs.IsMissedOutPunch) & "  where AttendanceLogId=" & objAttendenceLogs.AttendanceLogId
                    AddAttendanceLogTextParameters(objCmd, objAttendenceLogs)
                    MyExecuteNonQuery(objCmd)
                    objCmd.Parameters.Clear()
                Else
                    ' An existing row for a date outside DOJ..DOR is deleted, so moving the
                    ' joining or relieving date removes rows that are now outside it.
                    objCmd.CommandText = "Delete From AttendanceLogs  where AttendanceLogId=" & objAttendenceLogs.AttendanceLogId
                    MyExecuteNonQuery(objCmd)
                End If
            End If

        End If

        'if current day is absent and preday is having asuffix of holiday or week off then prmarkasadbsent is calculate.
        If objAttendenceLogs.IsPreDayMarkAsAbsent = True And objAttendenceLogs.Absent > 0 And objAttendenceLogs.IsOnLeave = False And objAttendenceLogs.WeeklyOff = 0 And objAttendenceLogs.Holiday = 0 Then
            ' Today is absent, not on leave and not a weekly off or holiday, and the previous day
            ' was a weekly off or holiday with no presence. The loop walks backwards through the
            ' database and rewrites each such day as Absent, stopping at the first day that is not
            ' one or has no row. For example, two preceding off days with Present 0 both become
            ' Absent.
            Dim PreDayAttendanceFound As Boolean
            Dim PreDayAttendanceDate As Date

            PreDayAttendanceFound = True
            PreDayAttendanceDate = DateAdd(DateInterval.Day, -1, objAttendenceLogs.AttendanceDate)

            Do While (PreDayAttendanceFound)
                objCmd.CommandText = "select AttendanceLogId,Weeklyoff,Present,Holiday From AttendanceLogs where AttendanceDate=#" & PreDayAttendanceDate.ToString("yyyy-MM-dd") & "# and EmployeeId=" & objAttendenceLogs.EmployeeId

                Dim dr As OleDbDataReader = MyExecuteReader(objCmd)
                If dr.Read() = True Then
                    ' The reader is closed before the update runs on the same command object; the
                    ' second Close after the If only repeats it on an already closed reader.
                    If (CInt(dr.Item("Weeklyoff")) = 1 Or CInt(dr.Item("Holiday")) = 1) And CDbl(dr.Item("Present")) = 0 Then
                        objCmd.CommandText = "Update AttendanceLogs set  Status='Absent' , StatusCode='A' , Absent=1 , Weeklyoff=0, Holiday=0 where AttendanceLogId=" & CInt(dr.Item("AttendanceLogId"))
                        dr.Close()
                        MyExecuteNonQuery(objCmd)
                        PreDayAttendanceDate = DateAdd(DateInterval.Day, -1, PreDayAttendanceDate)
                    Else
                        PreDayAttendanceFound = False
                    End If
                Else
                    PreDayAttendanceFound = False
                End If
                dr.Close()
            Loop
        End If

        ' The both-sides rule applies only when the two other weekly-off rules are off. From a
        ' fully absent working day, it walks back over weekly-off and holiday days with zero
        ' presence and collects their ids. It rewrites them as Absent only if the working day
        ' reached behind them was absent and not on leave. Example: absent Monday, Sunday and
        ' Saturday off with no presence, absent Friday: Saturday and Sunday become Absent.
        If objAttendenceLogs.IsMarkAsAbsentIfBothPreAndSuffixDayAbsent = True And objAttendenceLogs.IsPreDayMarkAsAbsent = False And objAttendenceLogs.MarkWOandHAsAbsent = False Then
            'Code for Marking as Absent if both prevd & Next Day as Absent
            If objAttendenceLogs.Absent = 1 And objAttendenceLogs.IsOnLeave = False And objAttendenceLogs.WeeklyOff = 0 And objAttendenceLogs.Holiday = 0 Then
                Dim PreDayAttendanceFound As Boolean
                Dim PreDayAttendanceDate As Date

                PreDayAttendanceFound = True
                PreDayAttendanceDate = DateAdd(DateInterval.Day, -1, objAttendenceLogs.AttendanceDate)
                Dim StrPreDayAttendanceLogIds As String = ""
                Dim blnPreDayIsAbsent As Boolean = False

                Do While (PreDayAttendanceFound)
                    objCmd.CommandText = "select AttendanceLogId,Weeklyoff,Present,Holiday,IsOnLeave From AttendanceLogs where AttendanceDate=#" & PreDayAttendanceDate.ToString("yyyy-MM-dd") & "# and EmployeeId=" & objAttendenceLogs.EmployeeId

                    Dim dr As OleDbDataReader = MyExecuteReader(objCmd)
                    If dr.Read() = True Then
                        ' An off day with any presence stops the walk, and nothing is rewritten
                        ' because blnPreDayIsAbsent stays false.
                        If CInt(dr.Item("Weeklyoff")) = 1 Or CInt(dr.Item("Holiday")) = 1 Then
                            If CDbl(dr.Item("Present")) = 0 Then
                                StrPreDayAttendanceLogIds = StrPreDayAttendanceLogIds & CInt(dr.Item("AttendanceLogId")) & ","
                                PreDayAttendanceDate = DateAdd(DateInterval.Day, -1, PreDayAttendanceDate)
                            Else
                                PreDayAttendanceFound = False
                            End If
                        Else
                            PreDayAttendanceFound = False
                            ' Reaching a working day ends the walk. That day decides the result:
                            ' absent and not on leave allows the rewrite.
                            If CDbl(dr.Item("Present")) = 0 And CBool(dr.Item("IsOnLeave")) = False Then
                                blnPreDayIsAbsent = True
                            End If
                        End If
                    Else
                        PreDayAttendanceFound = False
                    End If
                    dr.Close()
                Loop

                If StrPreDayAttendanceLogIds <> "" And blnPreDayIsAbsent = True Then
                    'delete last comma value from variable
                    StrPreDayAttendanceLogIds = StrPreDayAttendanceLogIds.Substring(0, StrPreDayAttendanceLogIds.Length - 1)
                    objCmd.CommandText = "Update AttendanceLogs set  Status='Absent' , StatusCode='A' , Absent=1 , Weeklyoff=0, Holiday=0 where AttendanceLogId in ( " & StrPreDayAttendanceLogIds & " )"
                    MyExecuteNonQuery(objCmd)
                End If
            End If
        End If

        ' The day is written into the employee copy, not the global DataSet. Only the columns
        ' loaded for AttendanceLogs are set. This is the row the next date's LoadLocalDataSet
        ' reads as its previous day, and that CheckAttendanceLogExists finds on later checks.
        objDV = New DataView(EmployeeDataSet.Tables("AttendanceLogs"), " AttendanceDate =#" & objAttendenceLogs.AttendanceDate.ToString("yyyy-MM-dd") & "#", "", DataViewRowState.CurrentRows)
        If objDV.Count = 0 Then
            ' AddNew on the view creates a row in the underlying table; EndEdit below commits it,
            ' for new and existing rows alike.
            objDR = objDV.AddNew
        Else
            objDR = objDV.Item(0)
        End If
        objDR.BeginEdit()
        objDR.Item("OutTime") = objAttendenceLogs.OutTime
        objDR.Item("ShiftId") = objAttendenceLogs.ShiftId
        objDR.Item("AttendanceDate") = objAttendenceLogs.AttendanceDate
        objDR.Item("EmployeeId") = objAttendenceLogs.EmployeeId
        objDR.Item("Absent") = objAttendenceLogs.Absent
        objDR.Item("LateBy") = objAttendenceLogs.LateBy
        objDR.Item("Holiday") = objAttendenceLogs.Holiday
        objDR.Item("WeeklyOff") = objAttendenceLogs.WeeklyOff
        objDR.Item("Present") = objAttendenceLogs.Present
        objDR.EndEdit()
    End Sub
    ''' <summary>
    ''' Binds the text values in the exact order of the "?" markers in both the insert and the
    ''' update: date, in time and device, out time and device, leave type and remarks, punch text,
    ''' status and code, three period statuses, and the special-off type and remark. Reordering
    ''' either side shifts every value into the wrong column.
    ''' </summary>
    Private Shared Sub AddAttendanceLogTextParameters(ByVal objCmd As OleDbCommand, ByVal objAttendenceLogs As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs)
        objCmd.Parameters.Clear()
        AddTextParameter(objCmd, objAttendenceLogs.AttendanceDate.ToString("yyyy-MM-dd"))
        AddTextParameter(objCmd, objAttendenceLogs.InTime.ToString("yyyy-MM-dd HH:mm:ss"))
        AddTextParameter(objCmd, objAttendenceLogs.InDeviceId)
        AddTextParameter(objCmd, objAttendenceLogs.OutTime.ToString("yyyy-MM-dd HH:mm:ss"))
        AddTextParameter(objCmd, objAttendenceLogs.OutDeviceId)
        AddTextParameter(objCmd, objAttendenceLogs.LeaveType)
        AddTextParameter(objCmd, objAttendenceLogs.LeaveRemarks)
        AddTextParameter(objCmd, objAttendenceLogs.PunchRecords)
        AddTextParameter(objCmd, objAttendenceLogs.Status)
        AddTextParameter(objCmd, objAttendenceLogs.StatusCode)
        AddTextParameter(objCmd, objAttendenceLogs.P1Status)
        AddTextParameter(objCmd, objAttendenceLogs.P2Status)
        AddTextParameter(objCmd, objAttendenceLogs.P3Status)
        AddTextParameter(objCmd, objAttendenceLogs.SpecialOffType)
        AddTextParameter(objCmd, objAttendenceLogs.SpecialOffRemark)
    End Sub
    ''' <summary>
    ''' Every value is sent as text, so dates must already be formatted by the caller. The "?" name
    ''' has no effect, because OleDb binds by position.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal objCmd As OleDbCommand, ByVal Value As Object)
        objCmd.Parameters.AddWithValue("?", Convert.ToString(Value))
    End Sub
    ''' <summary>
    ''' Resolves the assigned shift for a date, or 0 when none applies. Fixed mode returns 2.
    ''' Otherwise the first source holding exactly one row wins: roster, then employee shift, then
    ''' department shift. Zero rows or several rows in a source pass to the next. Two checks follow,
    ''' and either can turn the result back into 0. These first lookups read LocalDataset, which
    ''' holds the current day's rows even when a later date is passed in.
    ''' </summary>
    Public Shared Function GetEmployeeAssignedShift(ByVal GlobalDataSet As DataSet, ByVal LocalDataset As DataSet, ByVal AttendanceDate As String, ByVal EmployeeId As Integer) As Integer

        'Here shift Id is checked from shift & Roster or Shift Calender and returns shift Id
        Dim Objcmd As New OleDbCommand
        Dim Shiftid As Integer = 0

        If CBool(GlobalDataSet.Tables("MasterSettings").Rows(0).Item("IsFixedShift")) = True Then
            Return 2
        End If

        ' Table names are looked up without regard to case when only one table matches, so
        ' "DepartmentShift" finds the Departmentshift table.
        If LocalDataset.Tables("EmpShiftFromRosters").Rows.Count = 1 Then
            Shiftid = LocalDataset.Tables("EmpShiftFromRosters").Rows(0).Item("ShiftId")
        ElseIf LocalDataset.Tables("EmployeeShift").Rows.Count = 1 Then
            Shiftid = LocalDataset.Tables("EmployeeShift").Rows(0).Item("ShiftId")
        ElseIf LocalDataset.Tables("DepartmentShift").Rows.Count = 1 Then
            Shiftid = LocalDataset.Tables("DepartmentShift").Rows(0).Item("ShiftId")
        End If


        If Shiftid <> 0 Then
            'check getempshiftfroemrosters
            Dim DVEmpRoster As DataView
            ' A shift id that appears anywhere in the roster table counts as roster-managed. It is
            ' kept only if this employee has a roster entry with that id on the exact date;
            ' otherwise the result becomes 0.
            DVEmpRoster = New DataView(GlobalDataSet.Tables("EmpShiftFromRosters"), "ShiftId = " & Shiftid, "", DataViewRowState.CurrentRows)
            If DVEmpRoster.Count > 0 Then

                Dim DVEmpRosterShift As DataView = New DataView(GlobalDataSet.Tables("EmpShiftFromRosters"), "ShiftDate = #" & CDate(AttendanceDate).ToString("yyyy-MM-dd") & "# and ShiftId=" & Shiftid & " and EmployeeId=" & EmployeeId, "", DataViewRowState.CurrentRows)
                If DVEmpRosterShift.Count = 1 Then
                    Shiftid = DVEmpRosterShift(0).Item("ShiftId")
                Else
                    Shiftid = 0
                End If
            End If
        End If


        If Shiftid <> 0 Then
            'Check GetEmployeeAssignedShift
            Dim DVShift As DataView
            Dim DVShiftCalenderShift As DataView
            ' A shift of type ShiftCalendar works as a calendar id. The actual shift is the one
            ' the calendar lists for the date, and a missing or duplicate calendar entry gives 0.
            DVShift = New DataView(GlobalDataSet.Tables("ShiftDetails"), "ShiftId = " & Shiftid & " and ShiftType='ShiftCalendar'", "", DataViewRowState.CurrentRows)
            If DVShift.Count > 0 Then
                DVShiftCalenderShift = New DataView(GlobalDataSet.Tables("ShiftCalendershift"), "ShiftDate = #" & CDate(AttendanceDate).ToString("yyyy-MM-dd") & "# and ShiftCalendarId=" & Shiftid, "", DataViewRowState.CurrentRows)
                If DVShiftCalenderShift.Count = 1 Then
                    Shiftid = DVShiftCalenderShift.Item(0).Item("ShiftId")
                Else
                    Shiftid = 0
                End If
            End If
        End If

        Return Shiftid

    End Function
    'only fills category properties in the object passed.
    Private Shared Sub LoadCategoryDetails(ByVal LocalDataset As DataSet, ByRef objCategory As eTimeTrackLiteLibrary.Data.Master.Category)


        ' All values come from the single employee row. Columns read with a bare CBool or CInt
        ' must be non-null, because converting DBNull throws. The optional columns further down
        ' are guarded by IsDBNull checks or Try blocks.
        objCategory.CategoryFName = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("CategoryFName")
        objCategory.CategorySName = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("CategorySName")
        objCategory.ConsiderEarlyPunch = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ConsiderEarlyPunch"))
        objCategory.ConsiderFirstLastPunch = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ConsiderFirstLastPunch"))
        objCategory.ConsiderLatePunch = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ConsiderLatePunch"))
        objCategory.DeductBreakHours = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("DeductBreakHours"))
        objCategory.GraceTime = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("GraceTime"))
        objCategory.HalfDayMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HalfDayMins"))
        objCategory.AbsentDayMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("AbsentDayMins").ToString)
        objCategory.MinOT = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MinOT"))
        objCategory.SaturdayWeeklyOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("SaturdayWeeklyOff"))
        objCategory.OvertimeFormula = CStr(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("OTFormula"))
        objCategory.SundayWeeklyOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("SundayWeeklyOff"))
        objCategory.WhichSaturday = LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("WhichSaturday")
        objCategory.CalculateHalfDay = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("CalculateHalfDay"))
        objCategory.CalculateAbsentDay = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("CalculateAbsentDay"))
        objCategory.TransferHPintoCompOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("TransferHPintoCompOff"))
        objCategory.TransferWOPintoCompOff = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("TransferWOPintoCompOff"))
        objCategory.ForMissedPunch = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ForMissedPunch"))
        objCategory.MarkWOandHAsAbsent = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkWOandHAsAbsent"))
        objCategory.MarkWOandHAsPreDayAbsent = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkWOandHAsPreDayAbsent"))

        ' Null half-day-for-late and early-going flags turn those rules off in
        ' ProcessAttendanceLogs.
        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkHalfDayForLate")) Then
            objCategory.ChkMarkHalfDayLate = False
        Else
            objCategory.ChkMarkHalfDayLate = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkHalfDayForLate"))
        End If

        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkHalfDayForEarlyGoing")) Then
            objCategory.ChkMarkEarlyGoing = False
        Else
            objCategory.ChkMarkEarlyGoing = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkHalfDayForEarlyGoing"))
        End If

        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HalfDayLateByMins")) Then
            objCategory.ChkMarkHalfDayLate = 0
        Else
            objCategory.MarkHalfDayLateMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HalfDayLateByMins"))
        End If

        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HalfDayEarlyGoingMins")) Then
            objCategory.ChkMarkEarlyGoing = 0
        Else
            objCategory.MarkHalfDayEarlyGoingMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("HalfDayEarlyGoingMins"))
        End If

        ' A null flag turns the both-sides absence rule off.
        If IsDBNull(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkWOandHAsBothDayAbsent")) Then
            ' If column does not exists set to blank to avoid error in the case when category add row in before this columns are add
            objCategory.MarkWOandHAsBothDayAbsent = False
        Else
            objCategory.MarkWOandHAsBothDayAbsent = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkWOandHAsBothDayAbsent"))
        End If

        ' The continuous-late threshold and absent type are read only when the rule is on, so they
        ' may be null otherwise.
        objCategory.MarkAsAbsentForLate = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MarkAsAbsentForLate"))
        If objCategory.MarkAsAbsentForLate = True Then
            objCategory.ContiousLateDay = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("ContiousLateDay"))
            objCategory.AbsentDayType = CStr(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("AbsentDayType"))
        End If

        ' The P values are the partial-day replacements that ProcessAttendanceLogs swaps in on the
        ' shift's partial day.
        objCategory.PCalculateHalfDay = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("PCalculateHalfDay"))
        objCategory.PCalculateAbsentDay = CBool(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("PCalculateAbsentDay"))

        ' A missing or null partial threshold becomes 0.
        Try
            objCategory.PHalfDayMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("PHalfDayMins"))
        Catch ex As Exception
            objCategory.PHalfDayMins = 0
        End Try
        Try
            objCategory.PAbsentDayMins = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("PAbsentDayMins").ToString)
        Catch ex As Exception
            objCategory.PAbsentDayMins = 0
        End Try
        ' Without its own early-going grace, the late grace is used for early going as well.
        Try
            objCategory.EarlyGoingGraceTime = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("EarlyGoingGraceTime"))
        Catch ex As Exception
            objCategory.EarlyGoingGraceTime = objCategory.GraceTime
        End Try

        ' A MaxOT of 0 means no cap in CalculateOT.
        Try
            objCategory.MaxOT = CInt(LocalDataset.Tables("Employee&CategoryDetails").Rows(0).Item("MaxOT"))
        Catch ex As Exception
            objCategory.MaxOT = 0
        End Try
    End Sub


    'only fills shift properties in the object passed.
    Private Shared Sub GetShiftDetails(ByVal GlobalDataset As DataSet, ByVal objAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByRef objShift As eTimeTrackLiteLibrary.Data.Master.Shift)
        Dim dvShiftTimes As New DataView

        ' Shift times are stored as zero-padded 24-hour "HH:mm" strings, so plain string
        ' comparison orders them correctly. "22:00" > "06:00" is how overnight shifts and breaks
        ' are detected below. Item(0) throws when the shift id has no row.
        dvShiftTimes = New DataView(GlobalDataset.Tables("ShiftDetails"), "shiftId = " & objShift.ShiftId, "", DataViewRowState.CurrentRows)
        objShift.ShiftBeginTime = CDate(dvShiftTimes.Item(0).Item("BeginTime")).ToString("HH:mm")
        objShift.ShiftEndTime = CDate(dvShiftTimes.Item(0).Item("EndTime")).ToString("HH:mm")
        objShift.Break1 = dvShiftTimes.Item(0).Item("Break1")
        objShift.Break2 = dvShiftTimes.Item(0).Item("Break2")
        objShift.punchEndDuration = CInt(dvShiftTimes.Item(0).Item("punchEndDuration"))
        objShift.PunchBeginDuration = CInt(dvShiftTimes.Item(0).Item("PunchBeginDuration"))

        ' The shift begins on the attendance date at its begin time. The end is placed below, on
        ' the same or the next day.
        objShift.ShiftBeginDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.ShiftBeginTime)
        objShift.IsGraceTimeApplicable = CBool(dvShiftTimes.Item(0).Item("IsGraceTimeApplicable"))
        ' The shift's grace time is stored only when the shift enables it.
        ' AdjustDurationAccordingToShiftDetails then uses it for both late and early going.
        If objShift.IsGraceTimeApplicable = True Then
            objShift.GraceTime = CInt(dvShiftTimes.Item(0).Item("GraceTime"))
        End If
        objShift.IsPartialDayApplicable = CBool(dvShiftTimes.Item(0).Item("IsPartialDayApplicable"))
        If objShift.IsPartialDayApplicable = True Then
            objShift.PartialDay = CInt(dvShiftTimes.Item(0).Item("PartialDay"))
            objShift.PartialDayBeginTime = dvShiftTimes.Item(0).Item("PartialDayBeginTime")
            objShift.PartialDayEndTime = dvShiftTimes.Item(0).Item("PartialDayEndTime")
        End If

        ' A begin after the end means the shift crosses midnight: 22:00 to 06:00 ends at 06:00 on
        ' the next day. Equal times end on the same day.
        If objShift.ShiftBeginTime > objShift.ShiftEndTime Then
            objShift.ShiftEndDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.ShiftEndTime)
        Else
            objShift.ShiftEndDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.ShiftEndTime)
        End If

        ' An unreadable break time becomes "00:00".
        If objShift.Break1 = True Then
            Try
                objShift.Break1BeginTime = CDate(dvShiftTimes.Item(0).Item("Break1BeginTime")).ToString("HH:mm")
            Catch ex As Exception
                objShift.Break1BeginTime = "00:00"
            End Try
            Try
                objShift.Break1EndTime = CDate(dvShiftTimes.Item(0).Item("Break1EndTime")).ToString("HH:mm")
            Catch ex As Exception
                objShift.Break1EndTime = "00:00"
            End Try

            ' A break starting after the shift begin falls on the attendance date, with its end
            ' moved to the next day if the break crosses midnight. Otherwise the whole break is on
            ' the next day. For example, a 22:00 shift with a 02:00–02:30 break gives a break on
            ' the following day.
            If objShift.Break1BeginTime > objShift.ShiftBeginTime Then
                If objShift.Break1BeginTime < objShift.Break1EndTime Then
                    objShift.Break1BeginDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break1BeginTime)
                    objShift.Break1EndDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break1EndTime)
                Else
                    objShift.Break1BeginDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break1BeginTime)
                    objShift.Break1EndDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break1EndTime)
                End If
            Else
                objShift.Break1BeginDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break1BeginTime)
                objShift.Break1EndDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break1EndTime)
            End If
        End If
        ' The second break is placed by the same rules as the first.
        If objShift.Break2 = True Then
            Try
                objShift.Break2BeginTime = CDate(dvShiftTimes.Item(0).Item("Break2BeginTime")).ToString("HH:mm")
            Catch ex As Exception
                objShift.Break2BeginTime = "00:00"
            End Try
            Try
                objShift.Break2EndTime = CDate(dvShiftTimes.Item(0).Item("Break2EndTime")).ToString("HH:mm")
            Catch ex As Exception
                objShift.Break2EndTime = "00:00"
            End Try
            If objShift.Break2BeginTime > objShift.ShiftBeginTime Then
                If objShift.Break2BeginTime < objShift.Break2EndTime Then
                    objShift.Break2BeginDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break2BeginTime)
                    objShift.Break2EndDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break2EndTime)
                Else
                    objShift.Break2BeginDateTime = CDate(objAttendanceLog.AttendanceDate & " " & objShift.Break2BeginTime)
                    objShift.Break2EndDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break2EndTime)
                End If
            Else
                objShift.Break2BeginDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break2BeginTime)
                objShift.Break2EndDateTime = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate) & " " & objShift.Break2EndTime)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds the day's punch list from logs between begintime and Endtime. The first pass keeps
    ''' every log for the PunchRecords text. The second pass keeps punches more than
    ''' MinDiffBetweenTwoPunch minutes after the last kept one, and fills blank directions by
    ''' alternation. A trailing "in" is then closed or removed, InTime and OutTime are set, and the
    ''' worked minutes are added to Duration.
    ''' </summary>
    Private Shared Sub GetPunchRecords(ByRef LocalDataset As DataSet, ByRef objAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal begintime As Date, ByVal Endtime As Date, ByVal MinDiffBetweenTwoPunch As Integer, ByVal objCategory As eTimeTrackLiteLibrary.Data.Master.Category, ByVal objShift As eTimeTrackLiteLibrary.Data.Master.Shift)

        Dim LastDirection As String
        Dim LastPunchTime As Date
        Dim DVLogs As DataView
        Dim i As Integer
        Dim j As Integer
        Dim PunchDirection As String
        Dim MinDiffbetweentwoPunchmultiplyby60 As Integer
        Dim EmployeeDeviceCode As String

        'Reintializing LogRecords to Program FirstPunch
        objAttendanceLog.LogRecords = New ArrayList

        ' LogRecords was replaced with a new list on the line above, so a repeated call starts
        ' from an empty list instead of appending.
        EmployeeDeviceCode = ""
        LastDirection = "out"
        ' The setting is in minutes and is multiplied by 60 below to compare seconds: with 5,
        ' punches at 09:00:00 and 09:04:00 are 240 seconds apart, so the second is dropped.
        MinDiffbetweentwoPunchmultiplyby60 = MinDiffBetweenTwoPunch
        LastPunchTime = CDate("1900-01-01")
        i = 0
        PunchDirection = "out"

        Dim arrKeepAllLogs As New ArrayList
        ' begintime is the day's first in-punch, so earlier logs, including the previous day's,
        ' are excluded. The bounds are cut to whole minutes.
        DVLogs = New DataView(LocalDataset.Tables("LogRecords"), " logDate >=#" & begintime.ToString("yyyy-MM-dd HH:mm") & "# and logDate <= #" & Endtime.ToString("yyyy-MM-dd HH:mm") & "#", "Logdate asc", DataViewRowState.CurrentRows)
        Do While i < DVLogs.Count
            ' A null direction is replaced with "" in the local row itself, so later comparisons
            ' and string building never meet DBNull.
            If IsDBNull(DVLogs.Item(i).Item("Direction")) Then
                DVLogs.Item(i).Row.Item("Direction") = ""
            End If
            Dim objLog As New eTimeTrackLiteLibrary.Data.Master.logs
            objLog.LogDate = CDate(DVLogs.Item(i).Item("Logdate"))
            objLog.DeviceId = DVLogs.Item(i).Item("DeviceId")
            objLog.Direction = DVLogs.Item(i).Item("Direction")

            objLog.DeviceSName = DVLogs.Item(i).Item("DeviceSName")

            ' The text keeps at most 251 entries (indexes 0 to 250).
            If i <= 250 Then
                objAttendanceLog.PunchRecords = objAttendanceLog.PunchRecords & objLog.LogDate.ToString("HH:mm") & ":" & objLog.Direction & "(" & objLog.DeviceSName & "),"
            End If
            arrKeepAllLogs.Add(objLog)
            ' Logs are sorted ascending, so after the loop LastLogRecord holds the latest log in
            ' the window.
            objAttendanceLog.LastLogRecord = DVLogs.Item(i).Item("Logdate")
            objAttendanceLog.LastLogRecordDevice = DVLogs.Item(i).Item("DeviceSName")
            i = i + 1
        Loop

        i = 0
        LastPunchTime = CDate("1900-01-01")
        Do While i < DVLogs.Count

            ' Only a leading "out" at index 0 is skipped. It does not update LastPunchTime, so the
            ' next punch is compared with 1900-01-01 and is always kept.
            If (Not (i = 0 And DVLogs.Item(i).Item("Direction") = "out")) Then
                If Math.Abs(DateDiff(DateInterval.Second, LastPunchTime, CDate(DVLogs.Item(i).Item("Logdate")))) > (MinDiffbetweentwoPunchmultiplyby60 * 60) Then
                    Dim objLog As New eTimeTrackLiteLibrary.Data.Master.logs
                    objLog.LogDate = CDate(DVLogs.Item(i).Item("Logdate"))
                    objLog.DeviceId = DVLogs.Item(i).Item("DeviceId")
                    objLog.Direction = DVLogs.Item(i).Item("Direction")
                    objLog.DeviceSName = DVLogs.Item(i).Item("DeviceSName")
                    LastPunchTime = DVLogs.Item(i).Item("Logdate")
                    ' A blank direction becomes the opposite of the last kept punch. LastDirection
                    ' starts as "out", so three blank punches become in, out, in.
                    If Trim(objLog.Direction) = "" Then
                        If LastDirection = "in" Then
                            objLog.Direction = "out"
                        Else
                            objLog.Direction = "in"
                        End If
                    End If
                    LastDirection = objLog.Direction
                    objAttendanceLog.LogRecords.Add(objLog)
                    j = 0
                    ' The inferred direction is copied to the matching entry in the full list,
                    ' found by device and time, so the rebuilt text shows it.
                    Do While arrKeepAllLogs.Count > j

                        If arrKeepAllLogs.Item(j).DeviceId = objLog.DeviceId And arrKeepAllLogs.Item(j).LogDate = objLog.LogDate Then
                            arrKeepAllLogs.Item(j).Direction = objLog.Direction
                        End If
                        j = j + 1
                    Loop
                End If

            End If

            i = i + 1
        Loop

        i = 0
        ' The text from the first pass is discarded and rebuilt from the full list with inferred
        ' directions, again capped at 251 entries.
        objAttendanceLog.PunchRecords = ""
        Do While arrKeepAllLogs.Count > i
            If i > 250 Then
                Exit Do
            End If
            objAttendanceLog.PunchRecords = objAttendanceLog.PunchRecords & CDate(arrKeepAllLogs.Item(i).LogDate).ToString("HH:mm") & ":" & arrKeepAllLogs.Item(i).Direction & "(" & arrKeepAllLogs.Item(i).DeviceSName & "),"
            i = i + 1
        Loop
        'Code for stripping firstin punch and last out Punch

        Dim change_status As Boolean = True
        ' ForMissedPunch chooses how a trailing "in" is handled: with it on, the open punch is
        ' removed; with it off, a shift-end punch is added.
        Dim IsPunchCheck As Boolean = objCategory.ForMissedPunch

        'Load Firstin punch in attendance logs
        If objAttendanceLog.LogRecords.Count > 0 Then
            ' InTime is the first kept punch, which may differ from FirstPunch when the first log
            ' was dropped by the minimum gap.
            objAttendanceLog.InTime = CDate(objAttendanceLog.LogRecords(0).LogDate)
            objAttendanceLog.InDeviceId = objAttendanceLog.LogRecords(0).DeviceSName
        End If
        objAttendanceLog.IsMissedOutPunch = False
        ' This repeats while the list ends with "in". When ConsiderFirstLastPunch is on and more
        ' than two records remain, the second-to-last record is removed, the last becomes "out",
        ' and the loop checks again. Otherwise, with ForMissedPunch off, a synthetic "SE" out
        ' record is added and the loop stops. With it on, the trailing in is removed and the new
        ' last record is checked.
        Do While change_status = True And objAttendanceLog.LogRecords.Count > 0
            If CType(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "in" Then
                'Marking the record as missed punched.
                objAttendanceLog.IsMissedOutPunch = True
                'check if the "MissedPunch" option is checked
                If IsPunchCheck = False Then
                    'for not missed punch case, add record for shift end time. Add a new out record with datetime = Shift end time
                    Dim NewLogRecord As New eTimeTrackLiteLibrary.Data.Master.logs
                    ' The synthetic out is placed at shift end, unless the open in-punch is at or
                    ' after shift end, in which case it goes to the window end. For an 18:00 end,
                    ' an in at 12:00 closes at 18:00, while an in at 19:30 closes at Endtime.
                    If CType(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1), eTimeTrackLiteLibrary.Data.Master.logs).LogDate >= objShift.ShiftEndDateTime Then
                        NewLogRecord.LogDate = Endtime
                    Else
                        NewLogRecord.LogDate = objShift.ShiftEndDateTime
                    End If

                    If objCategory.ConsiderFirstLastPunch = True And objAttendanceLog.LogRecords.Count > 2 Then
                        objAttendanceLog.LogRecords.RemoveAt(objAttendanceLog.LogRecords.Count - 2)
                        CType(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "out"
                        objAttendanceLog.IsMissedOutPunch = False
                    Else
                        NewLogRecord.Direction = "out"
                        NewLogRecord.DeviceSName = "SE"
                        objAttendanceLog.LastLogRecord = NewLogRecord.LogDate
                        objAttendanceLog.LastLogRecordDevice = NewLogRecord.DeviceSName
                        objAttendanceLog.LogRecords.Add(NewLogRecord)
                        objAttendanceLog.PunchRecords = objAttendanceLog.PunchRecords & NewLogRecord.LogDate.ToString("HH:mm") & ":" & NewLogRecord.Direction & "(SE)" & ","
                        change_status = False
                    End If
                Else
                    If objCategory.ConsiderFirstLastPunch = True And objAttendanceLog.LogRecords.Count > 2 Then
                        objAttendanceLog.LogRecords.RemoveAt(objAttendanceLog.LogRecords.Count - 2)
                        CType(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "out"
                        objAttendanceLog.IsMissedOutPunch = False
                    Else
                        objAttendanceLog.LogRecords.RemoveAt(objAttendanceLog.LogRecords.Count - 1)
                    End If

                End If
            Else
                change_status = False
            End If

        Loop

        ' OutTime and lastPunch take the last record after the trailing-in handling, so they may
        ' be a synthetic shift-end time.
        If objAttendanceLog.LogRecords.Count > 0 Then
            objAttendanceLog.OutTime = CDate(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1).LogDate)
            objAttendanceLog.OutDeviceId = CStr(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1).DeviceSName)
            objAttendanceLog.lastPunch = objAttendanceLog.OutTime
        End If

        'Calculation for Duration

        Dim TotalDuration As Integer
        TotalDuration = objAttendanceLog.Duration
        If objAttendanceLog.LogRecords.Count > 0 Then
            ' In first-last mode, the whole span is counted and times are cut to minutes first:
            ' 09:05:40 to 18:02:10 becomes 09:05 to 18:02, which gives 537 minutes.
            If objCategory.ConsiderFirstLastPunch = True Then
                TotalDuration = TotalDuration + Math.Abs(DateDiff(DateInterval.Minute, CDate(CType(objAttendanceLog.LogRecords(0), eTimeTrackLiteLibrary.Data.Master.logs).LogDate.ToString("yyyy-MM-dd HH:mm")), CDate(CType(objAttendanceLog.LogRecords(objAttendanceLog.LogRecords.Count - 1), eTimeTrackLiteLibrary.Data.Master.logs).LogDate.ToString("yyyy-MM-dd HH:mm")), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            Else
                ' Otherwise each "in" is paired with the last "out" of the run of outs that
                ' follows it, and extra ins in a row are absorbed. Traced: in 09:00, out 13:00, in
                ' 14:00, out 18:00 gives 240 + 240 = 480 minutes. In 09:00, out 12:00, out 13:00
                ' counts 09:00 to 13:00.
                i = 0
                Do While i < objAttendanceLog.LogRecords.Count

                    If objAttendanceLog.LogRecords(i).direction = "in" Then
                        j = i + 1
                        Do While j < objAttendanceLog.LogRecords.Count - 1
                            If objAttendanceLog.LogRecords(j).direction <> "in" Then
                                Exit Do
                            End If
                            j = j + 1
                        Loop
SearchNextPunchout:
                        Do While j < objAttendanceLog.LogRecords.Count - 1
                            If objAttendanceLog.LogRecords(j).direction <> "out" Then
                                j = j - 1
                                Exit Do
                            End If
                            j = j + 1
                        Loop
                        ' This keeps j inside the list when the scan ran off the end, so the pair
                        ' ends on the last record.
                        If j = objAttendanceLog.LogRecords.Count Then
                            j = j - 1
                        End If
                        TotalDuration = TotalDuration + Math.Abs(DateDiff(DateInterval.Minute, CDate(CType(objAttendanceLog.LogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate.ToString("yyyy-MM-dd HH:mm")), CDate(CType(objAttendanceLog.LogRecords(j), eTimeTrackLiteLibrary.Data.Master.logs).LogDate.ToString("yyyy-MM-dd HH:mm")), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                        i = j
                    End If
                    i = i + 1
                Loop
            End If
        End If
        objAttendanceLog.Duration = TotalDuration
    End Sub


    ''' <summary>
    ''' Computes shift length, the minutes worked before shift begin and after shift end, break
    ''' deduction, and late and early minutes, all stored on the log for CalculateOT and
    ''' CalculateStatus. It is called only on working days with at least one punch record, so
    ''' LogRecords(0) exists. Its return value is not set.
    ''' </summary>
    Private Shared Function AdjustDurationAccordingToShiftDetails(ByRef objAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByRef objshift As eTimeTrackLiteLibrary.Data.Master.Shift, ByRef objCategory As eTimeTrackLiteLibrary.Data.Master.Category) As Integer


        objAttendanceLog.ShiftId = objshift.ShiftId
        ' The shift length in minutes is the span between begin and end: 09:00–18:00 gives 540.
        objAttendanceLog.ShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objshift.ShiftBeginDateTime, objshift.ShiftEndDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
        'PunchBefore ShiftBegin time
        Dim BeforeShiftDuration As Integer = 0
        Dim AfterShiftDuration As Integer = 0

        ' In first-last mode, time before shift begin runs from the first punch to the begin, or
        ' to the last punch if the whole day ended before the begin. Time after shift end mirrors
        ' this.
        If objCategory.ConsiderFirstLastPunch = True Then
            If objshift.ShiftBeginDateTime > objAttendanceLog.FirstPunch Then
                BeforeShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objshift.ShiftBeginDateTime, objAttendanceLog.FirstPunch, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                If objAttendanceLog.lastPunch < objshift.ShiftBeginDateTime Then  ' attendance whether lastlogrecored can not strpped
                    BeforeShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objAttendanceLog.lastPunch, objAttendanceLog.FirstPunch, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                End If
            End If
            'Pnch After shift end time
            If objshift.ShiftEndDateTime < objAttendanceLog.lastPunch Then
                AfterShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objshift.ShiftEndDateTime, objAttendanceLog.lastPunch, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                If objAttendanceLog.FirstPunch > objshift.ShiftEndDateTime Then ' attendance whether lastlogrecored can not strpped
                    AfterShiftDuration = Math.Abs(DateDiff(DateInterval.Minute, objAttendanceLog.FirstPunch, objAttendanceLog.lastPunch, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                End If
            End If
        Else
            Dim i As Integer = 0
            Dim j As Integer
            Dim arrBeforeShiftBeginLogs As New ArrayList
            Dim arrAfterShiftEndLogs As New ArrayList
            ' Records before shift begin are collected. If they end with an "in", a synthetic out
            ' at shift begin closes them: an in at 08:30 with a 09:00 begin counts 30 minutes.
            Do While i < objAttendanceLog.LogRecords.Count
                If objAttendanceLog.LogRecords(i).Logdate >= objshift.ShiftBeginDateTime Then
                    Exit Do
                End If
                arrBeforeShiftBeginLogs.Add(objAttendanceLog.LogRecords(i))
                i = i + 1
            Loop
            If arrBeforeShiftBeginLogs.Count > 0 Then
                If arrBeforeShiftBeginLogs.Item(arrBeforeShiftBeginLogs.Count - 1).direction = "in" Then
                    Dim NewLogRecord As New eTimeTrackLiteLibrary.Data.Master.logs
                    NewLogRecord.LogDate = objshift.ShiftBeginDateTime
                    NewLogRecord.DeviceId = 2
                    NewLogRecord.Direction = "out"
                    NewLogRecord.DeviceSName = "SE"
                    arrBeforeShiftBeginLogs.Add(NewLogRecord)
                End If
            End If
            ' j becomes the index of the first record after shift end, or Count when there is
            ' none, which leaves the after-end list empty.
            j = 0
            Do While j < objAttendanceLog.LogRecords.Count
                If objAttendanceLog.LogRecords(j).Logdate > objshift.ShiftEndDateTime Then
                    Exit Do
                End If

                j = j + 1
            Loop
            'If the first punch time is after the shift end time then add a out record at the shift end time
            '---------------------------------------
            i = j
            ' When the first record is already after shift end, it is added here because the loop
            ' adds nothing at index j = 0.
            If i = 0 Then
                arrAfterShiftEndLogs.Add(objAttendanceLog.LogRecords(i))
            End If
            ' When the person was in across shift end, a synthetic "in" at shift end opens the
            ' after-end list. For example, in 09:00 and out 19:00 with an 18:00 end gives in 18:00
            ' and out 19:00, which counts 60 minutes.
            Do While i < objAttendanceLog.LogRecords.Count
                If i = j Then
                    If i > 0 Then
                        If objAttendanceLog.LogRecords(i - 1).direction = "in" Then
                            Dim NewLogRecord As New eTimeTrackLiteLibrary.Data.Master.logs
                            NewLogRecord.LogDate = objshift.ShiftEndDateTime
                            NewLogRecord.DeviceId = 2
                            NewLogRecord.Direction = "in"
                            NewLogRecord.DeviceSName = "SE"
                            arrAfterShiftEndLogs.Add(NewLogRecord)
                        End If
                        arrAfterShiftEndLogs.Add(objAttendanceLog.LogRecords(i))
                    End If
                Else
                    arrAfterShiftEndLogs.Add(objAttendanceLog.LogRecords(i))
                End If

                i = i + 1
            Loop

            '-----------------------------------------

            'Duration of logs before shift begin time
            Dim LastLogIndex As Integer = 0
            ' Pre-begin minutes use the same in-to-last-out pairing as in GetPunchRecords.
            If arrBeforeShiftBeginLogs.Count > 0 Then
                i = 0
                Do While i < arrBeforeShiftBeginLogs.Count
                    If arrBeforeShiftBeginLogs.Item(i).direction = "in" Then
                        LastLogIndex = i + 1
                        Do While LastLogIndex < arrBeforeShiftBeginLogs.Count - 1
                            If arrBeforeShiftBeginLogs.Item(LastLogIndex).direction <> "in" Then
                                Exit Do
                            End If
                            LastLogIndex = LastLogIndex + 1
                        Loop
SearchNextPunchout:
                        Do While LastLogIndex < arrBeforeShiftBeginLogs.Count - 1
                            If arrBeforeShiftBeginLogs.Item(LastLogIndex).direction <> "out" Then
                                LastLogIndex = LastLogIndex - 1
                                Exit Do
                            End If
                            LastLogIndex = LastLogIndex + 1
                        Loop
                        If LastLogIndex = arrBeforeShiftBeginLogs.Count Then
                            LastLogIndex = LastLogIndex - 1
                        End If
                        BeforeShiftDuration = BeforeShiftDuration + Math.Abs(DateDiff(DateInterval.Minute, CDate(arrBeforeShiftBeginLogs.Item(i).logdate), CDate(arrBeforeShiftBeginLogs.Item(LastLogIndex).logdate), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                        i = LastLogIndex
                    End If
                    i = i + 1
                Loop
            End If

            'Duration of logs after shift end time
            If arrAfterShiftEndLogs.Count > 0 Then
                ' Post-end minutes use that pairing too.
                i = 0
                Do While i < arrAfterShiftEndLogs.Count
                    If arrAfterShiftEndLogs.Item(i).direction = "in" Then
                        LastLogIndex = i + 1
                        Do While LastLogIndex < arrAfterShiftEndLogs.Count - 1
                            If arrAfterShiftEndLogs.Item(LastLogIndex).direction <> "in" Then
                                Exit Do
                            End If
                            LastLogIndex = LastLogIndex + 1
                        Loop
SearchNextPunchout1:
                        Do While LastLogIndex < arrAfterShiftEndLogs.Count - 1
                            If arrAfterShiftEndLogs.Item(LastLogIndex).direction <> "out" Then
                                LastLogIndex = LastLogIndex - 1
                                Exit Do
                            End If
                            LastLogIndex = LastLogIndex + 1
                        Loop
                        If LastLogIndex = arrAfterShiftEndLogs.Count Then
                            LastLogIndex = LastLogIndex - 1
                        End If

                        AfterShiftDuration = AfterShiftDuration + Math.Abs(DateDiff(DateInterval.Minute, CDate(arrAfterShiftEndLogs.Item(i).logdate), CDate(arrAfterShiftEndLogs.Item(LastLogIndex).logdate), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                        i = LastLogIndex
                    End If
                    i = i + 1
                Loop
            End If

        End If
        ' Assign to object variable for calulation ot to add df first after shift durtaiomn
        objAttendanceLog.DurationBeforeShiftBegintime = BeforeShiftDuration
        ' These two values are what CalculateOT adds to or removes from duration and overtime.
        objAttendanceLog.DurationAfterShiftEndtime = AfterShiftDuration

        'Calulcate DeductBreekHours
        If objCategory.DeductBreakHours = True Then
            ' A break is deducted in full when the last punch is after its end, whether or not the
            ' person punched out during it: a 13:00–13:30 break removes 30 minutes.
            If objshift.Break1 = True Then
                If objAttendanceLog.lastPunch > objshift.Break1EndDateTime Then
                    objAttendanceLog.Duration = objAttendanceLog.Duration - Math.Abs(DateDiff(DateInterval.Minute, objshift.Break1BeginDateTime, objshift.Break1EndDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                End If
            End If
            If objshift.Break2 = True Then
                If objAttendanceLog.lastPunch > objshift.Break2EndDateTime Then
                    objAttendanceLog.Duration = objAttendanceLog.Duration - Math.Abs(DateDiff(DateInterval.Minute, objshift.Break2BeginDateTime, objshift.Break2EndDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                End If
            End If
        End If
        ' Calculate Late and early going 
        objAttendanceLog.LateBy = 0
        objAttendanceLog.EarlyBy = 0
        ' A shift with its own grace replaces the category's late and early grace for this
        ' calculation only.
        If objshift.IsGraceTimeApplicable = True Then
            objCategory.GraceTime = objshift.GraceTime
            objCategory.EarlyGoingGraceTime = objshift.GraceTime
        End If

        ' LateBy counts the full minutes from shift begin, and grace only decides whether it is
        ' zeroed: a 09:00 begin and a first punch at 09:12 give 12 with grace 10, and 0 with grace
        ' 15.
        If objAttendanceLog.FirstPunch > objshift.ShiftBeginDateTime Then
            objAttendanceLog.LateBy = Math.Abs(DateDiff(DateInterval.Minute, objAttendanceLog.FirstPunch, objshift.ShiftBeginDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            If objCategory.GraceTime >= objAttendanceLog.LateBy Then
                objAttendanceLog.LateBy = 0
            End If
        End If
        ' EarlyBy mirrors LateBy, measured from the last punch to shift end and using the
        ' early-going grace.
        If objAttendanceLog.lastPunch < objshift.ShiftEndDateTime Then
            objAttendanceLog.EarlyBy = Math.Abs(DateDiff(DateInterval.Minute, objAttendanceLog.lastPunch, objshift.ShiftEndDateTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
            If objCategory.EarlyGoingGraceTime >= objAttendanceLog.EarlyBy Then
                objAttendanceLog.EarlyBy = 0
            End If
        End If
    End Function


    ''' <summary>
    ''' Sets the punch window for the day. It begins at the first in-punch. It ends
    ''' PunchBeginDuration minutes before the next day's shift begins, so the next day's early
    ''' punches are not taken.
    ''' </summary>
    Private Shared Sub GetDayBeginAndEndTime(ByVal GlobalDataset As DataSet, ByVal LocalDataset As DataSet, ByVal objAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByRef BeginTime As Date, ByRef EndTime As Date, ByVal PunchBeginDuration As Integer, ByVal ObjShift As eTimeTrackLiteLibrary.Data.Master.Shift)

        Dim dvShiftTimes As DataView
        Dim NewShiftCalandershiftID As Integer

        BeginTime = objAttendanceLog.FirstPunch
        ' By default, the end is one day after this shift's begin minus the punch-begin margin: a
        ' 09:00 begin with 60 minutes ends at 08:00 on the next day.
        EndTime = DateAdd(DateInterval.Minute, 1440 - PunchBeginDuration, ObjShift.ShiftBeginDateTime)
        ' This lookup for the next date reads the current day's LocalDataset, so only the roster
        ' and calendar checks inside it use the next date.
        NewShiftCalandershiftID = GetEmployeeAssignedShift(GlobalDataset, LocalDataset, DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate), objAttendanceLog.EmployeeId)
        'End time is limited by the begin time of next day's shift
        If Not (NewShiftCalandershiftID = 0 Or NewShiftCalandershiftID = 1) Then
            ' A resolved next-day shift other than 1 sets the end to its begin time on the next
            ' day, minus this day's margin: a next-day 07:00 begin with 60 minutes ends the window
            ' at 06:00.
            dvShiftTimes = New DataView(GlobalDataset.Tables("ShiftDetails"), "ShiftId= " & NewShiftCalandershiftID, "", DataViewRowState.CurrentRows)
            If dvShiftTimes.Count > 0 Then
                Dim CurrentDateShiftDateTime As Date = CDate(DateAdd(DateInterval.Day, 1, objAttendanceLog.AttendanceDate).ToString("yyyy-MM-dd") + " " + dvShiftTimes.Item(0).Item("BeginTime"))
                EndTime = DateAdd(DateInterval.Minute, (-1 * PunchBeginDuration), CurrentDateShiftDateTime)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Computes overtime by the category's formula. It then removes from Duration any early or late
    ''' time the category does not count, and moves qualifying overtime out of Duration. Overtime
    ''' below MinOT is dropped and leaves Duration as it is; above MaxOT it is capped. An
    ''' unrecognised formula text yields 0.
    ''' </summary>
    Private Shared Sub CalculateOT(ByRef objAttendanceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal objshift As eTimeTrackLiteLibrary.Data.Master.Shift, ByVal objCategory As eTimeTrackLiteLibrary.Data.Master.Category)

        Dim OverTime As Integer = 0
        Dim OTFormula As String = objCategory.OvertimeFormula
        ' "Out Punch - Shift End Time" counts time after shift end, and only when late punches are
        ' considered.
        If OTFormula = "OT Not Applicable" Then
            OverTime = 0
        ElseIf OTFormula = "Out Punch - Shift End Time" Then
            If objCategory.ConsiderLatePunch = True Then
                OverTime = objAttendanceLog.DurationAfterShiftEndtime
            Else
                OverTime = 0
            End If
        ElseIf OTFormula = "Total Duration - Shift Hours" Then
            ' Overtime is duration over shift length, minus early or late time the category does
            ' not count: 600 worked on a 540 shift is 60, and 40 if 20 early minutes are excluded.
            OverTime = objAttendanceLog.Duration - objAttendanceLog.ShiftDuration
            If Not objCategory.ConsiderEarlyPunch = True Then
                OverTime = OverTime - objAttendanceLog.DurationBeforeShiftBegintime
            End If
            If Not objCategory.ConsiderLatePunch = True Then
                OverTime = OverTime - objAttendanceLog.DurationAfterShiftEndtime
            End If
        ElseIf OTFormula = "Early Coming + Late Going" Then
            'Early coming and late going are each added when they are considered
            If objCategory.ConsiderEarlyPunch = True Then
                OverTime = objAttendanceLog.DurationBeforeShiftBegintime
            End If
            If objCategory.ConsiderLatePunch = True Then
                OverTime = OverTime + objAttendanceLog.DurationAfterShiftEndtime
            End If
        End If

        ' Early or late time that is not considered is taken out of Duration whatever the formula,
        ' so it counts neither as work nor as overtime.
        If Not objCategory.ConsiderEarlyPunch = True Then
            objAttendanceLog.Duration = objAttendanceLog.Duration - objAttendanceLog.DurationBeforeShiftBegintime
        End If
        If Not objCategory.ConsiderLatePunch = True Then
            objAttendanceLog.Duration = objAttendanceLog.Duration - objAttendanceLog.DurationAfterShiftEndtime
        End If


        'Check for min OT
        If OverTime < objCategory.MinOT Then
            ' Overtime under the minimum, including a negative result on a short day, becomes 0
            ' and stays in Duration. With MinOT 30, an overtime of 20 is dropped.
            objAttendanceLog.OverTime = 0
        Else
            objAttendanceLog.OverTime = OverTime
            objAttendanceLog.Duration = objAttendanceLog.Duration - OverTime

        End If
        'check for max ot
        If objCategory.MaxOT <> 0 Then
            ' The cap lowers OverTime only; the minutes already taken out of Duration are not put
            ' back.
            If objAttendanceLog.OverTime > CDbl(objCategory.MaxOT) Then
                objAttendanceLog.OverTime = objCategory.MaxOT
            End If

        End If

    End Sub

    ''' <summary>
    ''' Turns Duration, leave, special-off, weekly-off and holiday flags into Status, StatusCode,
    ''' Present and Absent. Status texts carry spaces that later exact comparisons rely on, for
    ''' example "Present ".
    ''' </summary>
    Private Shared Sub CalculateStatus(ByRef objAttendenceLog As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal objCateogry As eTimeTrackLiteLibrary.Data.Master.Category)

        Dim OD_Status As String
        Dim LeaveCode As String
        Dim ShiftCode As String
        objAttendenceLog.StatusCode = ""
        objAttendenceLog.Status = ""
        ShiftCode = "P"
        ' Any positive duration starts as a full present. The absent threshold is checked after
        ' the half-day one, so it wins: with 240 and 120, 200 minutes gives ½P and 100 gives A.
        If objAttendenceLog.Duration > 0 Then
            objAttendenceLog.Status = "Present "
            objAttendenceLog.Present = 1
            If objCateogry.CalculateHalfDay = True Then
                If objAttendenceLog.Duration < objCateogry.HalfDayMins Then
                    ShiftCode = "½P"
                    objAttendenceLog.Present = 0.5
                    objAttendenceLog.Status = " ½Present "
                End If
            End If
            If objCateogry.CalculateAbsentDay = True Then
                If objAttendenceLog.Duration < objCateogry.AbsentDayMins Then
                    ShiftCode = "A"
                    objAttendenceLog.Status = "Absent "
                    objAttendenceLog.Present = 0
                End If
            End If

        Else
            ' No duration means absent, with Status still empty until the code is composed below.
            ShiftCode = "A"
            objAttendenceLog.Present = 0
        End If

        OD_Status = ""
        ' IsonSpecialOff holds -1 when on OD, which equals True.
        If objAttendenceLog.IsonSpecialOff = True Then
            OD_Status = "(" & objAttendenceLog.SpecialOffType & ")"
            objAttendenceLog.Status = objAttendenceLog.Status + " On OD"
        End If
        LeaveCode = ""
        ' Weekly off is checked before holiday, so the leave code takes only one of them.
        If objAttendenceLog.WeeklyOff = 1 Then
            LeaveCode = "WO"
            objAttendenceLog.Status = "WeeklyOff " + objAttendenceLog.Status
        ElseIf objAttendenceLog.Holiday = 1 Then
            LeaveCode = "H"
            objAttendenceLog.Status = "Holiday " + objAttendenceLog.Status
        End If

        ' A full-day leave replaces the weekly-off or holiday code with the leave type and clears
        ' both flags. Fractional leave adds "½", "¼" or "¾" plus the type to the code.
        If objAttendenceLog.IsOnLeave = True And objAttendenceLog.LeaveDuration = 1 Then
            LeaveCode = objAttendenceLog.LeaveType
            objAttendenceLog.Status = objAttendenceLog.Status + " On Leave(" & objAttendenceLog.LeaveType & ")"
            objAttendenceLog.WeeklyOff = 0
            objAttendenceLog.Holiday = 0

        ElseIf objAttendenceLog.LeaveDuration = 0.5 Then
            objAttendenceLog.Status = objAttendenceLog.Status + " On Leave(½" & objAttendenceLog.LeaveType & ")"
            LeaveCode = LeaveCode & "½" & objAttendenceLog.LeaveType
        ElseIf objAttendenceLog.LeaveDuration = 0.25 Then
            objAttendenceLog.Status = objAttendenceLog.Status + " On Leave(¼" & objAttendenceLog.LeaveType & ")"
            LeaveCode = LeaveCode & "¼" & objAttendenceLog.LeaveType
        ElseIf objAttendenceLog.LeaveDuration = 0.75 Then
            objAttendenceLog.Status = objAttendenceLog.Status + " On Leave(¾" & objAttendenceLog.LeaveType & ")"
            LeaveCode = LeaveCode & "¾" & objAttendenceLog.LeaveType
        End If
        'has to handled for half leave or other leave than full day.

        'Here leave has three conditions FullLeave , HalfDayLeave and HalfDayPhysicalAbsence ,HandDayPhysicalAbsence means tht employee not applied for leve but he is marking as absence.

        If ShiftCode = "A" Then
            'For HalfDayPhysicalAbsence condition
            'Not on Leave and shiftcode is A
            ' then show status for shiftcode.
            'For FullLeave on LeaveCode
            If LeaveCode = "" Then
                ' An absence with no leave, weekly-off or holiday code shows as plain "Absent".
                ' With any such code, the code alone is used. For a present day, the code is the
                ' leave code, then the presence code, then OD: a half leave of type X with half
                ' presence gives "½X½P", and a weekly off with presence gives "WOP".
                objAttendenceLog.StatusCode = ShiftCode & OD_Status
                objAttendenceLog.Status = "Absent"
                If OD_Status <> "" Then
                    objAttendenceLog.Status = objAttendenceLog.Status & " On OD"
                End If
            Else
                objAttendenceLog.StatusCode = LeaveCode & OD_Status
            End If
        Else

            'Combination of full leave and shiftcode P, A
            'HalfDayLeave  
            objAttendenceLog.StatusCode = LeaveCode & ShiftCode & OD_Status
        End If

        'Absent duration from present and leave duration
        If Not (objAttendenceLog.WeeklyOff = 1 Or objAttendenceLog.Holiday = 1) Then
            ' On working days, Absent is what presence and leave leave unfilled: 0.5 present with
            ' 0.5 leave gives 0, and a result below 0 is clamped. On weekly offs and holidays it
            ' is not recomputed here.
            objAttendenceLog.Absent = 1 - objAttendenceLog.Present - objAttendenceLog.LeaveDuration
        End If

        ' Clamping also covers a present day with leave, for example 1 present with 0.5 leave
        ' gives -0.5, which becomes 0.
        If objAttendenceLog.Absent <= 0 Then
            objAttendenceLog.Absent = 0
        End If

    End Sub

    ''' <summary>
    ''' Splits the shift into up to three periods at the breaks and stores "A", "P" or "Lt" for
    ''' each. The first period ends one second before break 1. Break 2 is used only when break 1 is
    ''' on. A period left at 1900-01-01 is not evaluated, so its status keeps its previous value.
    ''' </summary>
    Private Shared Sub CalcultatePeriodStatus(ByRef objAttendenceLogs As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal objShift As eTimeTrackLiteLibrary.Data.Master.Shift, ByVal objCategory As eTimeTrackLiteLibrary.Data.Master.Category)

        Dim P1BeginTime As Date = CDate("1900-01-01")
        Dim P1EndTime As Date = CDate("1900-01-01")
        Dim P2BeginTime As Date = CDate("1900-01-01")
        Dim P2Endtime As Date = CDate("1900-01-01")
        Dim P3BeginTime As Date = CDate("1900-01-01")
        Dim P3Endtime As Date = CDate("1900-01-01")
        P1BeginTime = objShift.ShiftBeginDateTime
        P1EndTime = objShift.ShiftEndDateTime
        If objShift.Break1 = True Then
            P1EndTime = DateAdd(DateInterval.Second, -1, objShift.Break1BeginDateTime)
            P2BeginTime = objShift.Break1EndDateTime
            P2Endtime = objShift.ShiftEndDateTime
            If objShift.Break2 = True Then
                P2Endtime = DateAdd(DateInterval.Second, -1, objShift.Break2BeginDateTime)
                P3BeginTime = objShift.Break2EndDateTime
                P3Endtime = objShift.ShiftEndDateTime
            End If
        End If
        ' This runs before AdjustDurationAccordingToShiftDetails, so the grace used inside is
        ' still the category's, not the shift's.
        If P1BeginTime <> CDate("1900-01-01") And P1EndTime <> CDate("1900-01-01") Then
            objAttendenceLogs.P1Status = GetPeriodStatus(objAttendenceLogs, P1BeginTime, P1EndTime, objCategory)
        End If

        If P2BeginTime <> CDate("1900-01-01") And P2Endtime <> CDate("1900-01-01") Then
            objAttendenceLogs.P2Status = GetPeriodStatus(objAttendenceLogs, P2BeginTime, P2Endtime, objCategory)
        End If
        If P3BeginTime <> CDate("1900-01-01") And P3Endtime <> CDate("1900-01-01") Then
            objAttendenceLogs.P3Status = GetPeriodStatus(objAttendenceLogs, P3BeginTime, P3Endtime, objCategory)
        End If

    End Sub


    ''' <summary>
    ''' Decides one period's status from the punch list. If the last punch at or before the period
    ''' start is an "in", the person counts as in from that moment. Otherwise, the first "in" inside
    ''' the period is used. No in-punch gives "A". An in-punch more than GraceTime minutes after the
    ''' start gives "Lt", otherwise "P": for a 09:00 start and grace 15, an in at 09:20 gives Lt,
    ''' and 08:55 gives P.
    ''' </summary>
    Private Shared Function GetPeriodStatus(ByVal objAttendenceLogs As eTimeTrackLiteLibrary.Data.Master.AttendenceLogs, ByVal PeriodStartTime As Date, ByVal PeriodEndTime As Date, ByVal objCategory As eTimeTrackLiteLibrary.Data.Master.Category) As String
        Dim P1Status As String = "A"
        Dim i As Integer
        Dim InTime As Date = CDate("1900-01-01")
        Dim OutTime As Date
        Dim arrLogRecords As ArrayList = objAttendenceLogs.LogRecords
        OutTime = PeriodEndTime
        i = 0
        'Checking if the first punch in the day is before the first period start time.
        Do While i < arrLogRecords.Count
            ' Every punch at or before the start overwrites InTime, so only the latest one
            ' decides; a later "out" resets it to the marker.
            If CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate <= PeriodStartTime Then
                If CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "in" Then
                    InTime = CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate
                Else
                    InTime = CDate("1900-01-01")
                End If
            End If
            i = i + 1
        Loop
        'FirstPunch is after first period start time
        If InTime = CDate("1900-01-01") Then
            i = 0
            Do While i < arrLogRecords.Count
                If CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate > PeriodStartTime And CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate <= PeriodEndTime And CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "in" Then
                    InTime = CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate
                    Exit Do
                End If
                i = i + 1
            Loop
        End If
        'Assigning Outtime
        i = 0
        Do While i < arrLogRecords.Count
            If CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate > PeriodStartTime And CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate <= PeriodEndTime And CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).Direction = "out" Then
                OutTime = CType(arrLogRecords(i), eTimeTrackLiteLibrary.Data.Master.logs).LogDate
            End If
            i = i + 1
        Loop
        'Period Status is P if Intime is found
        If InTime <> CDate("1900-01-01") Then
            P1Status = "P"
            If InTime > PeriodStartTime Then
                If Math.Abs(DateDiff(DateInterval.Minute, InTime, PeriodStartTime, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)) > objCategory.GraceTime Then
                    P1Status = "Lt"
                End If
            End If
        End If

        Return P1Status
    End Function
    ''' <summary>
    ''' Builds a condition for records whose FromDate..ToDate range overlaps the given range. It
    ''' covers ranges starting inside, ending inside, or spanning the whole range. For a range of 5
    ''' to 10, an entry from 1 to 6, 8 to 15, or 1 to 20 matches. A non-empty FilterExpression is
    ''' joined in front with "and".
    ''' </summary>
    Public Shared Function DatewiseFilterExpressionwithFromDateAndTodate(ByVal FilterExpression As String, ByVal FromDate As String, ByVal ToDate As String) As String

        If FilterExpression = "" Then

            FilterExpression = "  ((FromDate >= #" + FromDate + "# and "
        Else
            FilterExpression = FilterExpression + " and ((FromDate >= #" + FromDate + "# and "
        End If

        FilterExpression = FilterExpression + " FromDate <= #" + ToDate + "#) or "
        FilterExpression = FilterExpression + " (ToDate >= #" + FromDate + "# and "
        FilterExpression = FilterExpression + " ToDate <= #" + ToDate + "# ) or "
        FilterExpression = FilterExpression + " (FromDate <= #" + FromDate + "# and "
        FilterExpression = FilterExpression + " ToDate >= #" + ToDate + "# ))"


        Return FilterExpression

    End Function
    ''' <summary>
    ''' Appends a LogDate range from FromDate 00:00 to ToDate 23:59:59. The result begins with "
    ''' and", so the caller must supply a prefix that makes it a valid condition.
    ''' </summary>
    Public Shared Function DatewiseFilterExpressionwithLogdate(ByVal FilterExpression As String, ByVal FromDate As Date, ByVal ToDate As Date) As String

        FilterExpression = FilterExpression + " and LogDate >= #" + FromDate.ToString("yyyy-MM-dd") + " 00:00# and "
        FilterExpression = FilterExpression + " LogDate <= #" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59# "
        Return FilterExpression

    End Function

    ''' <summary>
    ''' Appends an AttendanceDate range in the same form; it also needs a prefix from the caller.
    ''' </summary>
    Public Shared Function DatewiseFilterExpressionwithAttdate(ByVal FilterExpression As String, ByVal FromDate As Date, ByVal ToDate As Date) As String

        FilterExpression = FilterExpression + " and AttendanceDate >= #" + FromDate.ToString("yyyy-MM-dd") + " 00:00# and "
        FilterExpression = FilterExpression + " AttendanceDate <= #" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59# "
        Return FilterExpression

    End Function

    ''' <summary>
    ''' Removes duplicate device log rows that share UserId and LogDate. Each pass deletes the
    ''' lowest DeviceLogId of every duplicated pair, in DeviceLogs and in each monthly table from
    ''' FromDate's month to ToDate's month. Passes repeat until one deletes nothing, so one row per
    ''' pair survives, the one with the highest id: three copies need two deleting passes and a
    ''' final empty one. Errors go into objError, and the connection is released in Finally.
    ''' </summary>
    Public Shared Sub DeleteDuplicateDeviceLogs(ByVal FilterExpression As String, ByVal objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj, ByVal FromDate As Date, ByVal ToDate As Date)
        Try
            setupDB()
            Dim contLoop As Boolean = True
            While contLoop
                Dim Objcmd As New OleDbCommand("delete FROM DeviceLogs WHERE DeviceLogId   in (SELECT     Min(b.DeviceLogId) FROM   (SELECT     UserId, LogDate FROM(SELECT     COUNT(1) AS S, UserId, LogDate FROM          DeviceLogs where " + FilterExpression + "  GROUP BY UserId, LogDate  ) a WHERE      S <> 1) a LEFT OUTER JOIN DeviceLogs b ON a.UserId = b.UserId AND a.LogDate = b.LogDate GROUP BY b.UserId,b.LogDate)")
                Dim result As OleDbDataReader = MyExecuteReader(Objcmd)
                ' Deletions are summed over the main and monthly tables, so the loop continues
                ' while any table still changed.
                Dim Affected As Integer = result.RecordsAffected

                'comman device log for all month
                Dim dtMonth As Date = FromDate
                Do While dtMonth.Year * 12 + dtMonth.Month <= ToDate.Year * 12 + ToDate.Month
                    Dim rsMonth As Integer = dtMonth.Month
                    Dim rsYear As Integer = dtMonth.Year
                    Dim Tablename As String = rsMonth & "_" & rsYear
                    Tablename = "DeviceLogs_" & Tablename
                    Objcmd = New OleDbCommand("delete FROM " + Tablename + " WHERE DeviceLogId   in (SELECT     Min(b.DeviceLogId) FROM   (SELECT     UserId, LogDate FROM(SELECT     COUNT(1) AS S, UserId, LogDate FROM          " + Tablename + " where " + FilterExpression + "  GROUP BY UserId, LogDate  ) a WHERE      S <> 1) a LEFT OUTER JOIN " + Tablename + " b ON a.UserId = b.UserId AND a.LogDate = b.LogDate GROUP BY b.UserId,b.LogDate)")
                    result = MyExecuteReader(Objcmd)
                    Affected += result.RecordsAffected
                    dtMonth = dtMonth.AddMonths(1)
                Loop

                'If No Records afftected then exit the loop
                If (Affected = 0) Then
                    contLoop = False
                End If
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Removes duplicate attendance rows that share EmployeeId and AttendanceDate, one per
    ''' duplicated pair per pass, repeating until a pass deletes nothing. The row with the highest
    ''' AttendanceLogId is kept. Errors are recorded in objError, and the connection is released in
    ''' Finally.
    ''' </summary>
    Public Shared Sub DeleteDuplicateAttendanceLogs(ByVal FilterExpression As String, ByVal objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim contLoop As Boolean = True
            While contLoop
                Dim Objcmd As New OleDbCommand("delete  FROM AttendanceLogs WHERE AttendanceLogId   in (SELECT     Min(b.AttendanceLogId) FROM   (SELECT     EmployeeId, AttendanceDate FROM(SELECT     COUNT(1) AS S, EmployeeId, AttendanceDate FROM          AttendanceLogs  where " + FilterExpression + " GROUP BY EmployeeId, AttendanceDate  ) a WHERE      S <> 1) a LEFT OUTER JOIN AttendanceLogs b ON a.EmployeeId = b.EmployeeId AND a.AttendanceDate = b.AttendanceDate GROUP BY b.EmployeeId,b.AttendanceDate)")
                Dim result As OleDbDataReader = MyExecuteReader(Objcmd)
                'If no records affected then exit the loop 
                If (result.RecordsAffected = 0) Then contLoop = False
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


End Class
