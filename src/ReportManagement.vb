Option Strict Off
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports System.Data.OleDb
Imports System.Web
Imports System.Management
Imports System.Globalization
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Common

''' <summary>
''' Shared report queries over attendance, device, canteen, leave, payroll and shift data. Most
''' methods follow one pattern: open the connection with setupDB, build an OleDb SQL string around a
''' view text or table, and fill a DataSet through the inherited helpers. Failures are not thrown;
''' the exception text goes into the passed error object, so callers must check its Message after
''' each call. Most filter parameters are raw SQL fragments placed after WHERE, so they must already
''' be valid SQL for the provider.
''' </summary>
Public Class ReportManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Returns the full attendance view for the rows matching FilterExpression, newest date first,
    ''' then by employee string and numeric code. SourceDataSet is replaced with a new DataSet, so
    ''' any DataSet the caller passed in is discarded rather than filled.
    ''' </summary>
    Public Shared Sub LoadReportData(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim cmdFill As OleDbCommand = New OleDbCommand
            ' The view text is wrapped as the derived table "a", so FilterExpression and the ORDER
            ' BY may use any column the view exposes, not only the ones selected here.
            cmdFill.CommandText = "SELECT AttendanceLogId, AttendanceDate, EmployeeId, InTime, InDeviceId, OutTime, OutDeviceId, Duration, LateBy, EarlyBy, IsOnLeave, LeaveType, LeaveDuration, WeeklyOff, Holiday, LeaveRemarks, PunchRecords, ShiftId, Present, Absent, Status, StatusCode,P1Status,P2Status,P3Status, LeaveRemarks, PunchRecords,  StatusCode, IsonSpecialOff, SpecialOffType, SpecialOffRemark, SpecialOffDuration, OverTime, EmployeeName, EmployeeCode, CompanyId, CompanySName, CompanyAddress, CategoryId, CategorySName, DepartmentId, DepartmentSName, Designation, EmployementType, CompanyIsVisible, ShiftFName, ShiftSName, BeginTime, EndTime,DOB,Gender, Break1BeginTime,Break1EndTime, StringCode, NumericCode, ShiftDuration, PermanentAddress, RecordStatus ,MissedOutPunch,Remarks,ShiftSName,ContactNo,Break1Duration,Break2Duration,IsPartialDayApplicable,PartialDay,PartialDayBeginTime,PartialDayEndTime,InDeviceId,OutDeviceId,LeaveTypeId FROM  ( " & vw_AttendanceLogs & " )  a  where " & FilterExpression & " order by AttendanceDate desc,StringCode,NumericCode "
            SourceDataSet = New DataSet
            MyFill(cmdFill, SourceDataSet)
        Catch ex As Exception
            ' Only the message is kept here; the stack trace is dropped, unlike the leave and
            ' shift methods that store ex.ToString.
            varErrorObj.Message = ex.Message

        End Try
    End Sub

    ''' <summary>
    ''' Loads a reduced column set for matrix-style reports. The query has no ORDER BY, so rows come
    ''' back in whatever order the provider returns them, and any grouping or sorting is left to the
    ''' caller.
    ''' </summary>
    Public Shared Sub LoadReportDataForMatrix(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim cmdFill As OleDbCommand = New OleDbCommand
            cmdFill.CommandText = "SELECT AttendanceDate, Duration, Present, Absent,  Status, StatusCode, OverTime, LateBy, EarlyBy , IsOnLeave, LeaveType, LeaveDuration, WeeklyOff, Holiday, EmployeeName, EmployeeCode,EmployementType, EmployeeId,CompanySName,DepartmentSName FROM  ( " & vw_AttendanceLogs & " )  a  where " & FilterExpression
            SourceDataSet = New DataSet
            MyFill(cmdFill, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the caller's existing DataSet with device log rows, so SourceDataSet must not be
    ''' Nothing. AscDesc is appended directly after the column names, so it needs a leading space:
    ''' the default " asc" gives "StringCode asc", and a value of "desc" without a space would
    ''' produce "StringCodedesc".
    ''' </summary>
    Public Shared Sub GetEmployeeLogDetailsByDatasset(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim cmdFillEmployeeList As OleDbCommand = New OleDbCommand
            ' Employees are sorted by code in the requested direction, while each employee's logs
            ' always come newest first, whatever AscDesc is.
            cmdFillEmployeeList.CommandText = "select * from  ( " & vw_DeviceLogList & " )  a  where " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc & ",LogDate Desc"
            MyFill(cmdFillEmployeeList, SourceDataSet)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same ordering and AscDesc rules as the device log query, but reads from the canteen
    ''' item-code view.
    ''' </summary>
    Public Shared Sub GetEmployeeCanteenLogsInDatasset(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim cmdFillEmployeeList As OleDbCommand = New OleDbCommand
            cmdFillEmployeeList.CommandText = "select * from  ( " & vw_DevicelogsCanteenItemcodeWise & " )  a  where " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc & ",LogDate Desc"
            MyFill(cmdFillEmployeeList, SourceDataSet)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns every log with a non-empty AttDirection at or before CheckTime, newest first, into
    ''' the caller's DataSet.
    ''' </summary>
    Public Shared Sub LoadRandomCheckReportData(ByRef SourceDataSet As DataSet, ByVal CheckTime As DateTime, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim cmdFill As OleDbCommand = New OleDbCommand

            ' CheckTime is formatted to the minute inside #...# date delimiters, the Access SQL
            ' form of a date literal. Seconds are dropped, so a CheckTime of 09:30:45 compares as
            ' 09:30 and excludes a log taken at 09:30:20.
            cmdFill.CommandText = "select LogDate,  EmployeeId, AttDirection,  EmployeeCode,  EmployeeName, CompanySName, DepartmentSName from  ( " & vw_DeviceLogList & " )  a  where AttDirection <> '' and Logdate <= #" & CheckTime.ToString("yyyy-MM-dd HH:mm") & "# order by Logdate Desc"

            MyFill(cmdFill, SourceDataSet)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one RecordList per saved field of ReportName to ExportedList, in FieldOrder, without
    ''' clearing the list first. This reads back what SaveExportedList writes, so calling it twice
    ''' on the same list duplicates the entries.
    ''' </summary>
    Public Shared Sub GetCustomReportField(ByVal ReportName As String, ByVal objError As Common.ErrorObj, ByVal ExportedList As ArrayList)
        Dim recs As OleDbDataReader
        Dim objRec As RecordList
        Try
            setupDB()
            Dim cmdSelect As OleDbCommand = New OleDbCommand
            ' Single quotes in ReportName are doubled so a name such as O'Neil stays inside the
            ' SQL string literal.
            cmdSelect.CommandText = "select * from ReportCustom where ReportName='" & Replace(ReportName, "'", "''") & "' order by FieldOrder asc "
            recs = MyExecuteReader(cmdSelect)
            While recs.Read
                objRec = New RecordList
                ' CStr on a database null raises an exception, which the catch turns into an error
                ' message; any items added before that row stay in the list.
                objRec.Valuename = CStr(recs("ReportFieldValueName"))
                objRec.Name = CStr(recs("ReportFieldDisplayName"))

                ExportedList.Add(objRec)
                objRec = Nothing
            End While
            ' Exit Sub inside Try still runs the Finally block, so the connection is unloaded on
            ' this path too.
            Exit Sub
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the stored field layout of ReportName: it deletes every existing row for that name,
    ''' then inserts one row per list item. The delete and the inserts run as separate commands, so
    ''' if an insert fails the catch records the error and the items before it remain saved while
    ''' the rest are missing.
    ''' </summary>
    Public Shared Sub SaveExportedList(ByVal ReportName As String, _
                                            ByVal ExportedList As ArrayList, _
                                            ByRef objError As Common.ErrorObj)

        Try
            setupDB()
            Dim objComm As OleDbCommand
            objComm = New OleDbCommand
            objComm.CommandText = "Delete From ReportCustom Where ReportName='" & Replace(ReportName, "'", "''") & "'"
            MyExecuteNonQuery(objComm)
            Dim cnt As Integer
            For cnt = 0 To ExportedList.Count - 1
                objComm = New OleDbCommand
                ' FieldOrder is the list position plus one, so three items are stored with orders
                ' 1, 2 and 3, and GetCustomReportField returns them in that same order. Every item
                ' must be a RecordList, or CType throws and the loop stops.
                objComm.CommandText = "Insert into ReportCustom(ReportName,ReportFieldDisplayName,ReportFieldValueName,FieldOrder) " & "values('" & Replace(ReportName, "'", "''") & "','" & Replace(CType(ExportedList(cnt), RecordList).Name, "'", "''") & "','" & Replace(CType(ExportedList(cnt), RecordList).Valuename, "'", "''") & "'," & cnt + 1 & ")"
                MyExecuteNonQuery(objComm)
            Next

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the yearly summary from the base tables instead of a view. Because every join is an
    ''' INNER JOIN, an attendance row is dropped when its employee has no matching company,
    ''' department or category.
    ''' </summary>
    Public Shared Sub LoadReportDataForYearlySummary(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim cmdFill As OleDbCommand = New OleDbCommand
            cmdFill.CommandText = " select * from (SELECT Employees.EmployementType,Employees.EmployeeId, Employees.Designation,Employees.EmployeeName, Employees.EmployeeCode,Employees.Location ,Departments.DepartmentSName, Departments.DepartmentId, Companies.CompanyId, Companies.CompanySName, Companies.CompanyIsVisible, Categories.CategoryId, AttendanceLogs.AttendanceDate, AttendanceLogs.Duration, AttendanceLogs.Present, AttendanceLogs.Absent,  AttendanceLogs.Status, AttendanceLogs.StatusCode, AttendanceLogs.OverTime, AttendanceLogs.LateBy, AttendanceLogs.EarlyBy , AttendanceLogs.IsOnLeave, AttendanceLogs.LeaveType, AttendanceLogs.LeaveDuration, AttendanceLogs.WeeklyOff, AttendanceLogs.Holiday FROM (Categories INNER JOIN (Departments INNER JOIN (Companies INNER JOIN (AttendanceLogs INNER JOIN Employees ON AttendanceLogs.EmployeeId = Employees.EmployeeId) ON Companies.CompanyId = Employees.CompanyId) ON Departments.DepartmentId = Employees.DepartmentId) ON Categories.CategoryId = Employees.CategoryId))  a   where " & FilterExpression
            SourceDataSet = New DataSet
            MyFill(cmdFill, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Lists leave entries joined to employees and leave types, restricted to active employees
    ''' (RecordStatus=1), with the latest FromDate first and ToDate breaking ties.
    ''' </summary>
    Public Shared Sub GetLeaveEntryDetailsWithFilterExperession(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim objComm As OleDbCommand = New OleDbCommand

            ' LeaveEntries.Remarks is renamed LeaveRemarks so that it does not collide with any
            ' Remarks column pulled in by Employees.*.
            objComm.CommandText = "select * from (select LeaveTypes.LeaveTypeSName, LeaveEntries.LeaveStatus, LeaveEntries.FromDate, LeaveEntries.ToDate, LeaveEntries.Remarks as LeaveRemarks,LeaveEntries.IsApproved,LeaveEntries.ApprovedBy,Employees.* " & "FROM ((Employees INNER JOIN LeaveEntries ON Employees.EmployeeId = LeaveEntries.EmployeeId) INNER JOIN LeaveTypes ON LeaveEntries.LeaveTypeId = LeaveTypes.LeaveTypeId) )  a  where RecordStatus=1 and " & FilterExpression & " order by FromDate DESC,ToDate DESC"
            MyFill(objComm, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub


    ''' <summary>
    ''' Same shape as the leave query, but over SpecialEntries limited to SpecialType 'OD', with the
    ''' entry remarks exposed as SpecialEntriesRemarks.
    ''' </summary>
    Public Shared Sub GetOutDoorEntryDetailsWithFilterExperession(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim objComm As OleDbCommand = New OleDbCommand
            objComm.CommandText = "Select * from (select SpecialEntries.FromDate, SpecialEntries.ToDate, SpecialEntries.SpecialType, SpecialEntries.SpecialEntryStatus,SpecialEntries.Duration,SpecialEntries.IsApproved,SpecialEntries.ApprovedBy, SpecialEntries.Remarks as SpecialEntriesRemarks,Employees.* from  (SpecialEntries INNER JOIN Employees ON SpecialEntries.EmployeeId=Employees.EmployeeId) )  a where RecordStatus=1 and SpecialType='OD' and " & FilterExpression & " order by FromDate DESC,ToDate DESC"
            MyFill(objComm, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Adds six named tables to the caller's DataSet: shifts, holidays, employee shifts, department
    ''' shifts, the shift calendar and employee details. SourceDataSet must exist and must not
    ''' already hold any of these table names, because Tables.Add throws on a duplicate name.
    ''' FromDate and ToDate must be strings that CDate can parse.
    ''' </summary>
    Public Shared Sub GetEmployeeShiftSchedulerDetails(ByVal FilterExpression As String, ByVal FromDate As String, ByVal ToDate As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()

            Dim objComm As OleDbCommand
            objComm = New OleDbCommand
            ' One command object is reused for all six queries; only its CommandText changes
            ' between fills.
            objComm.CommandText = "select * from Shifts where RecordStatus=1  "
            SourceDataSet.Tables.Add("ShiftDetails")
            MyTableFill(objComm, SourceDataSet.Tables("ShiftDetails"))
            objComm.CommandText = "select * from Holidays where HolidayDate  >= #" & ToDateLiteral(FromDate) & " # and HolidayDate  <= #" & ToDateLiteral(ToDate) & " # "
            SourceDataSet.Tables.Add("HolidayDetails")
            MyTableFill(objComm, SourceDataSet.Tables("HolidayDetails"))

            ' FilterExpression is applied here and to the employee details query, but not to
            ' department shifts, holidays or the calendar, which cover every department and
            ' employee within the date range.
            objComm.CommandText = "Select EmployeeId,ShiftId,FromDate,ToDate from  ( " & vw_EmployeeShiftDetails & " ) a where " & DatewiseFilterExpressionwithFromDateAndTodate(FilterExpression, FromDate, ToDate)
            SourceDataSet.Tables.Add("EmployeeShift")
            MyTableFill(objComm, SourceDataSet.Tables("EmployeeShift"))

            ' "DepartmentId>0" serves as the base condition so that the date-overlap clause, which
            ' always starts with " and", can be appended to it.
            objComm.CommandText = "Select DepartmentId,ShiftId,FromDate,ToDate,CompanyId from CompanyDepartmentShifts where " & DatewiseFilterExpressionwithFromDateAndTodate("DepartmentId>0", FromDate, ToDate)
            SourceDataSet.Tables.Add("Departmentshift")
            MyTableFill(objComm, SourceDataSet.Tables("Departmentshift"))

            ' The calendar range is widened by one day on each side: for a range of day 10 to day
            ' 20, the rows from day 9 to day 21 are read.
            objComm.CommandText = "Select * from  ShiftCalendarShifts  where ShiftDate  >= #" & DateAdd(DateInterval.Day, -1, CDate(FromDate)).ToString("yyyy-MM-dd") & " # and ShiftDate <= #" & DateAdd(DateInterval.Day, 1, CDate(ToDate)).ToString("yyyy-MM-dd") & "#"

            SourceDataSet.Tables.Add("ShiftCalendershift")
            MyTableFill(objComm, SourceDataSet.Tables("ShiftCalendershift"))
            objComm.CommandText = "select * from  ( " & vw_EmployeeAndCategoryDetails & " )  a  where " & FilterExpression & " and RecordStatus=1"
            SourceDataSet.Tables.Add("Employee&CategoryDetails")
            MyTableFill(objComm, SourceDataSet.Tables("Employee&CategoryDetails"))


        Catch ex As Exception
            varErrorObj.Message = ex.ToString
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' Parses Value with CDate, which uses the current culture, and writes it back in an invariant
    ''' year-month-day 24-hour form. The SQL literal therefore does not depend on how the current
    ''' culture orders day and month. An unparsable string throws to the caller.
    ''' </summary>
    Private Shared Function ToDateLiteral(ByVal Value As String) As String
        Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Appends an overlap test so a row matches when its FromDate..ToDate period touches the
    ''' requested range. The three alternatives cover a row that starts inside the range, a row that
    ''' ends inside it, and a row that spans all of it. For a range of day 10 to day 20, periods of
    ''' 12 to 25, 5 to 11 and 1 to 30 all match, while 1 to 9 does not. FilterExpression must be
    ''' non-empty, because the clause begins with "and".
    ''' </summary>
    Public Shared Function DatewiseFilterExpressionwithFromDateAndTodate(ByVal FilterExpression As String, ByVal FromDate As String, ByVal ToDate As String) As String
        FromDate = ToDateLiteral(FromDate)
        ToDate = ToDateLiteral(ToDate)
        FilterExpression = FilterExpression + " and (" & _
                                            "(FromDate >= #" & FromDate & _
                                            "# and " & _
                                             " FromDate <= #" & ToDate & "#) or " & _
                                            " (ToDate >= #" & FromDate & _
                                            "# and " & _
                                             " ToDate <= #" & ToDate & "# ) or " & _
                                            " (FromDate <= #" & FromDate & _
                                            "# and " & _
                                             " ToDate >= #" & ToDate & "# ))"
        Return FilterExpression
    End Function

    ''' <summary>
    ''' Returns the default view of the first result table for active employees in the listed
    ''' companies. ObjCompanyIdList is placed inside IN(...) as written, so it must be a
    ''' comma-separated list of ids, such as "1,4,7". An empty list produces IN(), which fails and
    ''' is reported through objError.
    ''' </summary>
    Public Shared Sub GetGenerateMemoDetails(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal FilterExpression As String, ByRef objError As Common.ErrorObj)
        Dim retDs As DataSet
        Dim objComm As OleDbCommand
        Try
            setupDB()
            objComm = New OleDbCommand
            objComm.CommandText = "select * from ( " & vw_AttendanceLogs & " )  a  where RecordStatus =1 and CompanyId In(" & ObjCompanyIdList & ") And " & FilterExpression & " order By StringCode,NumericCode"
            retDs = New DataSet
            MyFill(objComm, retDs)
            objdataview = retDs.Tables(0).DefaultView

            Exit Sub
        Catch ex As Exception
            objError.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the other queries, vw_VehicleLogs is used as the start of the statement rather than
    ''' wrapped as a derived table, so its text must end where a WHERE clause can follow. Rows come
    ''' back with the latest entry time first.
    ''' </summary>
    Public Shared Sub LoadReportDataForVehicleLogs(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim cmdFill As OleDbCommand = New OleDbCommand
            cmdFill.CommandText = vw_VehicleLogs & " where " & FilterExpression & " order by VehicleIntime desc,VehicleoutTime desc "
            SourceDataSet = New DataSet
            MyFill(cmdFill, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.Message

        End Try
    End Sub

    ''' <summary>
    ''' Payslip, loan and reimbursement queries share one pattern: fill the caller's DataSet from
    ''' the named view and order by employee code in the AscDesc direction, which needs the same
    ''' leading space as in the log query.
    ''' </summary>
    Public Shared Sub GetEmployeePaySlipRecordInDatasset(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim cmdFillEmployeeList As OleDbCommand = New OleDbCommand
            cmdFillEmployeeList.CommandText = "select * from  ( " & vw_Payslip & " )  a  where " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc & ""
            MyFill(cmdFillEmployeeList, SourceDataSet)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetEmployeeLoanRecordInDatasset(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim cmdFillEmployeeList As OleDbCommand = New OleDbCommand
            cmdFillEmployeeList.CommandText = "select * from  ( " & vw_LoanDetails & " )  a  where " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc & ""
            MyFill(cmdFillEmployeeList, SourceDataSet)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    Public Shared Sub GetEmployeeReimbursementRecordInDatasset(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim cmdFillEmployeeList As OleDbCommand = New OleDbCommand
            cmdFillEmployeeList.CommandText = "select * from  ( " & vw_Reimbursement & " )  a  where " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc & ""
            MyFill(cmdFillEmployeeList, SourceDataSet)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the StatusCode of the first attendance row for the employee on that date, or an
    ''' empty string when there is none. On an exception the Integer 0 is returned; with Option
    ''' Strict Off it reaches the caller as the string "0". A null StatusCode makes CStr throw,
    ''' which leads to that same return.
    ''' </summary>
    Public Shared Function GetDayStatusByEmployeeIdAndAttDate(ByVal EmployeeId As Integer, ByVal AttendanceDate As Date, ByRef objErrorObj As Common.ErrorObj) As String
        Dim objComm As OleDbCommand

        Try
            setupDB()
            Dim recs As OleDbDataReader
            ' Only the date part of AttendanceDate is used in the literal, so any time of day on
            ' the argument is ignored.
            objComm = New OleDbCommand("Select StatusCode from AttendanceLogs Where EmployeeId=" & EmployeeId & " and AttendanceDate= #" & AttendanceDate.ToString("yyyy-MM-dd") & "#")
            recs = MyExecuteReader(objComm)
            If recs.Read Then
                Return CStr(recs("StatusCode"))
            Else
                Return ""

            End If

        Catch ex As Exception
            objErrorObj.Message = ex.Message
            Return 0
        Finally
            UnloadDB()
        End Try
    End Function

    ''' <summary>
    ''' Joins device logs to employees by matching the device user id to EmployeeCodeInDevice,
    ''' keeping only logs whose DeviceId is '1' and active employees, newest first.
    ''' </summary>
    Public Shared Sub GetManualEntryDetailsWithFilterExperession(ByVal FilterExpression As String, ByRef varErrorObj As Common.ErrorObj, ByRef SourceDataSet As DataSet)
        Try
            setupDB()
            Dim objComm As OleDbCommand = New OleDbCommand
            objComm.CommandText = "Select * from (select DeviceLogs.LogDate,DeviceLogs.DeviceId,DeviceLogs.C2 as DC2,DeviceLogs.C3 as DC3,Employees.* from  (DeviceLogs INNER JOIN Employees ON DeviceLogs.UserId=Employees.EmployeeCodeInDevice) )  a where RecordStatus=1 and DeviceId='1' and " & FilterExpression & " order by LogDate Desc"
            MyFill(objComm, SourceDataSet)
        Catch ex As Exception
            varErrorObj.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
