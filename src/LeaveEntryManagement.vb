Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
''' <summary>
''' Shared routines that read and write the LeaveEntries table through the inherited helpers
''' setupDB, MyExecuteReader, MyExecuteNonQuery, MyFill and UnloadDB. Most public methods catch
''' exceptions and put the text in the passed ErrorObj instead of throwing, so callers must check
''' objError.Message after each call.
''' </summary>
Public Class LeaveEntryManagement
    Inherits eTimeTrackLiteLibrary.DatabaseConnection

    ''' <summary>
    ''' Applies one template entry (type, status, dates, approval and remarks) to every id in
    ''' EmployeeList, one inserted row per employee. Employees whose yearly balance would be
    ''' exceeded are skipped and appended to NegativeBalanceEmployeeList, which the caller must
    ''' supply already created.
    ''' </summary>
    Public Shared Sub AddLeaveEntry(ByVal objLeaveEntry As Data.Master.LeaveEntry, ByRef NegativeBalanceEmployeeList As ArrayList, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            ' A reversed date range stops the whole batch before any connection is opened or any
            ' row is written.
            objError.Message = ValidateLeaveEntry(objLeaveEntry)
            If (objError.Message <> "") Then
                Exit Sub
            End If
            setupDB()
            Dim sqlCommand As OleDb.OleDbCommand
            Dim sqlDataReader As OleDb.OleDbDataReader
            Dim i As Integer
            ' i starts at 0 (the Integer default), so the loop visits EmployeeList(0) to
            ' EmployeeList(Count - 1); an empty list skips straight to the max-id query.
            While (objLeaveEntry.EmployeeList.Count <> i)
                ' At i = 0, 100, 200 and so on, the connection is unloaded with True and set up
                ' again. At i = 0 this replaces the connection opened just above.
                If (i Mod 100 = 0) Then
                    UnloadDB(True)
                    setupDB()

                End If
                Dim LeaveLimit, LeaveEntered, LeaveApplied As Double
                Dim EmpLeaves1, LeaveListTable1 As DataView
                ' EmployeeId is overwritten on the shared object for each pass because
                ' CheckLeaveEntry and the limit lookups read the current employee from it.
                objLeaveEntry.EmployeeId = objLeaveEntry.EmployeeList(i)
                Dim leaveTypeObj As New LeaveType
                leaveTypeObj.LeaveTypeId = objLeaveEntry.LeaveTypeId
                ' The leave type is reloaded for every employee even though LeaveTypeId never
                ' changes in the loop. Its Gender, YearlyLimit and IsAllowNegativeBalance drive
                ' the checks below.
                LeaveTypeManagement.GetLeaveTypeDetailsById(leaveTypeObj, objError)
                'Get Employee Total Leave Limit

                LeaveListTable1 = New DataView

                ' The limit is taken for the calendar year of FromDate. A range that crosses a
                ' year end is counted wholly against the starting year.
                LeaveLimit = EmployeeLeaveManagement.GetEmployeeLeaveLimitByLeaveTypeID(objLeaveEntry.EmployeeId, objLeaveEntry.LeaveTypeId, objLeaveEntry.FromDate.Year, objError)
                ' A result of -1 makes the limit fall back to the leave type's YearlyLimit. When
                ' the type is tied to one gender, an employee of the other gender gets a limit of
                ' 0, so any request from them fails the balance check.
                If LeaveLimit = -1 Then

                    If leaveTypeObj.Gender <> "All" Then

                        Dim empobj As New Employee
                        empobj.EmployeeId = objLeaveEntry.EmployeeId

                        EmployeeManagement.GetEmployeeDetailsById(empobj, objError)

                        If leaveTypeObj.Gender = empobj.Gender Then

                            LeaveLimit = leaveTypeObj.YearlyLimit
                        Else
                            LeaveLimit = 0
                        End If
                    Else

                        LeaveLimit = leaveTypeObj.YearlyLimit

                    End If

                End If

                EmpLeaves1 = New DataView

                'Get Employee Leave Summary

                LeaveEntered = 0
                ' Only types with IsAllowNegativeBalance = 0 are checked against the limit. Any
                ' other value takes the Else branch and inserts without counting earlier leave.
                If leaveTypeObj.IsAllowNegativeBalance = 0 Then

                    ' The summary rows are filtered by LeaveTypeId in the loop below, so leave of
                    ' other types does not use up this type's balance.
                    EmployeeLeaveManagement.GetLeaveSummary(objLeaveEntry.EmployeeId, objLeaveEntry.FromDate.Year, EmpLeaves1, objError)
                    Dim LeaveApplied1 As Double, j As Integer
                    For j = 0 To EmpLeaves1.Count - 1 Step +1

                        If (leaveTypeObj.LeaveTypeId = EmpLeaves1(j).Item("LeaveTypeId")) Then

                            ' The length of each existing entry is counted inclusively. For
                            ' example, a HalfDay entry spanning 3 days is 2 + 1 = 3 days, halved
                            ' to 1.5. A 3/4Day entry over 4 days counts as 3.
                            LeaveApplied1 = DateDiff(DateInterval.Day, EmpLeaves1(j).Item("FromDate"), EmpLeaves1(j).Item("ToDate")) + 1
                            If (EmpLeaves1(j).Item("LeaveStatus") = "HalfDay") Then
                                LeaveApplied1 /= 2

                            ElseIf (EmpLeaves1(j).Item("LeaveStatus") = "QuarterDay") Then
                                LeaveApplied1 /= 4

                            ElseIf (EmpLeaves1(j).Item("LeaveStatus") = "3/4Day") Then
                                LeaveApplied1 = LeaveApplied1 * (3 / 4)

                            End If
                            LeaveEntered = LeaveApplied1 + LeaveEntered
                        End If

                    Next j

                    'To Get Leave Limit

                    LeaveApplied = Math.Abs(DateDiff(DateInterval.Day, (objLeaveEntry.FromDate), (objLeaveEntry.ToDate))) + 1
                    ' The new request is weighted the same way as the existing rows. Math.Abs
                    ' above guards the day count, although ValidateLeaveEntry has already rejected
                    ' ToDate < FromDate.
                    If (objLeaveEntry.LeaveStatus = "HalfDay") Then
                        LeaveApplied /= 2

                    ElseIf (objLeaveEntry.LeaveStatus = "QuarterDay") Then
                        LeaveApplied /= 4

                    ElseIf (objLeaveEntry.LeaveStatus = "3/4Day") Then
                        LeaveApplied = LeaveApplied * (3 / 4)

                    End If
                    ' The check is inclusive. With a limit of 12, 10 days already taken and a
                    ' 2-day request, 12 <= 12 inserts. A 3-day request gives 13 and lists the
                    ' employee instead.
                    If (LeaveEntered + LeaveApplied <= LeaveLimit) Then
                        ' Overlapping entries of this employee are trimmed, split or deleted
                        ' before the insert, so the new range ends up alone on those days. An
                        ' error message here ends the whole batch, and later employees are not
                        ' processed.
                        objError.Message = CheckLeaveEntry(objLeaveEntry)
                        If (objError.Message <> "") Then
                            Exit Sub
                        End If
                        ' The four ? markers are positional OleDb parameters. They are bound in
                        ' the order LeaveStatus, ApprovedBy, Remarks, LastModifiedBy, and must
                        ' keep that order to match the column list.
                        sqlCommand = New OleDb.OleDbCommand("Insert into LeaveEntries(LeaveTypeId,LeaveStatus,EmployeeId,FromDate,ToDate,IsApproved,ApprovedBy,Remarks,LastModifiedBy) values('" & objLeaveEntry.LeaveTypeId & "',?,'" & objLeaveEntry.EmployeeList(i) & "','" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "','" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "','" & objLeaveEntry.IsApproved & "',?,?,?)")
                        ' If() swaps a Nothing string for "" so that no null is passed as a
                        ' parameter value.
                        sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LeaveStatus, ""))
                        sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.ApprovedBy, ""))
                        sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.Remarks, ""))
                        sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LastModifiedBy, ""))

                        MyExecuteNonQuery(sqlCommand)
                    Else
                        ' No row is written for this employee. The caller can read the list to
                        ' report who lacked balance.
                        NegativeBalanceEmployeeList.Add(objLeaveEntry.EmployeeId)
                    End If
                Else
                    ' The insert path without a limit check still clears overlapping entries
                    ' first, as in the checked path.
                    objError.Message = CheckLeaveEntry(objLeaveEntry)
                    If (objError.Message <> "") Then
                        Exit Sub
                    End If
                    sqlCommand = New OleDb.OleDbCommand("Insert into LeaveEntries(LeaveTypeId,LeaveStatus,EmployeeId,FromDate,ToDate,IsApproved,ApprovedBy,Remarks,LastModifiedBy) values('" & objLeaveEntry.LeaveTypeId & "',?,'" & objLeaveEntry.EmployeeList(i) & "','" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "','" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "','" & objLeaveEntry.IsApproved & "',?,?,?)")
                    sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LeaveStatus, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.ApprovedBy, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.Remarks, ""))
                    sqlCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LastModifiedBy, ""))

                    MyExecuteNonQuery(sqlCommand)
                End If
                i += 1
            End While
            ' The largest LeaveEntryId in the whole table is stored back into the template object.
            ' It is 0 when the table is empty and max returns NULL. This step is skipped if the
            ' batch ended early through Exit Sub.
            sqlCommand = New OleDb.OleDbCommand("Select max(LeaveEntryId) From LeaveEntries")
            sqlDataReader = MyExecuteReader(sqlCommand)
            If (sqlDataReader.Read()) Then
                If (IsDBNull(sqlDataReader.Item(0))) Then
                    objLeaveEntry.LeaveEntryId = 0
                Else
                    objLeaveEntry.LeaveEntryId = sqlDataReader.Item(0)
                End If
            End If

        Catch ex As Exception
            ' objError must already be instantiated by the caller, because only its Message is set
            ' here.
            objError.Message = ex.Message
        Finally
            ' Runs on every exit, including the early Exit Sub paths taken after setupDB, so the
            ' connection is always released.
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites every column of the row identified by LeaveEntryId. It first clears other
    ''' overlapping entries of the same employee, so the updated range does not share days with
    ''' them.
    ''' </summary>
    Public Shared Sub UpdateLeaveEntryById(ByVal objLeaveEntry As Data.Master.LeaveEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            objError.Message = ValidateLeaveEntry(objLeaveEntry)

            If (objError.Message <> "") Then
                Exit Sub
            End If
            setupDB()
            ' CheckLeaveEntry excludes rows with this entry's own LeaveEntryId, so the row being
            ' edited is never trimmed or deleted by that pass.
            objError.Message = CheckLeaveEntry(objLeaveEntry)

            If (objError.Message <> "") Then
                Exit Sub
            End If
            ' The parameter order LeaveStatus, ApprovedBy, Remarks, LastModifiedBy follows the
            ' order of the ? markers in the SET list.
            Dim MyCommand As New OleDb.OleDbCommand("Update LeaveEntries set LeaveTypeId='" & objLeaveEntry.LeaveTypeId & "',LeaveStatus=?,EmployeeId='" & objLeaveEntry.EmployeeId & "',FromDate='" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "',ToDate='" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "',IsApproved='" & objLeaveEntry.IsApproved & "',ApprovedBy=?,Remarks=?,LastModifiedBy=? where LeaveEntryId=" & objLeaveEntry.LeaveEntryId)
            MyCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LeaveStatus, ""))
            MyCommand.Parameters.AddWithValue("?", If(objLeaveEntry.ApprovedBy, ""))
            MyCommand.Parameters.AddWithValue("?", If(objLeaveEntry.Remarks, ""))
            MyCommand.Parameters.AddWithValue("?", If(objLeaveEntry.LastModifiedBy, ""))

            MyExecuteNonQuery(MyCommand)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes each id in the list with a separate statement on one connection. An exception stops
    ''' the loop, so ids before the failing one stay deleted.
    ''' </summary>
    Public Shared Sub DeleteLeaveEntryById(ByVal arrLeaveEntryId As ArrayList, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim i As Integer
            For i = 0 To (arrLeaveEntryId.Count - 1) Step +1
                Dim MyCommand As New OleDb.OleDbCommand("Delete From LeaveEntries where LeaveEntryId= " & arrLeaveEntryId(i) & "")

                MyExecuteNonQuery(MyCommand)
            Next

        Catch ex As Exception
            ' Unlike the other methods, a fresh ErrorObj is created here. Because it is ByRef, a
            ' caller that passed Nothing still receives the message.
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the passed object from the row whose LeaveEntryId it already holds. When no row
    ''' matches, the object is left unchanged and no error is reported.
    ''' </summary>
    Public Shared Sub GetLeaveEntryDetailsById(ByRef objLeaveEntry As Data.Master.LeaveEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim MyCommand As New OleDb.OleDbCommand
            MyCommand.CommandText = "select * from LeaveEntries where LeaveEntryId= " & objLeaveEntry.LeaveEntryId & ""
            Dim MyDataReader As OleDb.OleDbDataReader
            MyDataReader = MyExecuteReader(MyCommand)
            If (MyDataReader.Read()) Then
                objLeaveEntry.LeaveTypeId = MyDataReader.Item("LeaveTypeId")
                objLeaveEntry.EmployeeId = MyDataReader.Item("EmployeeId")
                objLeaveEntry.ApprovedBy = MyDataReader.Item("ApprovedBy")
                ' IsApproved is converted with CBool, so any non-zero stored value reads as True.
                objLeaveEntry.IsApproved = CBool(MyDataReader.Item("IsApproved"))
                objLeaveEntry.Remarks = MyDataReader.Item("Remarks")
                objLeaveEntry.FromDate = MyDataReader.Item("FromDate")
                objLeaveEntry.ToDate = MyDataReader.Item("ToDate")
                objLeaveEntry.LeaveStatus = MyDataReader.Item("LeaveStatus")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' ObjCompanyIdList is placed directly inside In(...), so it must be a comma-separated list of
    ''' ids; an empty string makes the SQL invalid. The caller gets the DefaultView of the single
    ''' table filled.
    ''' </summary>
    Public Shared Sub GetLeaveEntryDetails(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim MyDataSet As DataSet
            Dim MyCommand As New OleDb.OleDbCommand

            ' vw_LeaveEntries is a query text from the base class, wrapped as a derived table
            ' aliased a, so its columns such as CompanyId can be filtered.
            MyCommand.CommandText = "select * from  ( " & DatabaseConnection.vw_LeaveEntries & " )  a  where CompanyId In(" & ObjCompanyIdList & ")"
            MyDataSet = New DataSet
            MyFill(MyCommand, MyDataSet)
            objdataview = MyDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns active rows (RecordStatus = 1) of the listed companies that match a caller-supplied
    ''' SQL condition. The condition is joined with "and", so it must be a complete, non-empty
    ''' predicate.
    ''' </summary>
    Public Shared Sub GetLeaveEntryDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal AccessI As Boolean, ByVal FilterExperession As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj, Optional ByVal AscDesc As String = " asc")
        Try
            setupDB()
            Dim MyDataSet As DataSet
            Dim MyCommand As New OleDb.OleDbCommand

            ' With AccessI False, CInt(False) is 0, so only rows whose CompanyIsVisible is not 0
            ' are returned. With AccessI True, visibility is not filtered.
            If AccessI = False Then
                ' Dates always sort newest first; AscDesc applies only to StringCode and
                ' NumericCode and needs a leading space, as in the default " asc".
                MyCommand.CommandText = "select * from  ( " & DatabaseConnection.vw_LeaveEntries & " )  a  where RecordStatus =1 and  CompanyId In(" & ObjCompanyIdList & ") And CompanyIsVisible<>" & CInt(AccessI) & " and " & FilterExperession & " order by FromDate Desc, Todate Desc, StringCode" & AscDesc & " ,NumericCode " & AscDesc
            Else
                MyCommand.CommandText = "select * from  ( " & DatabaseConnection.vw_LeaveEntries & " )  a  where RecordStatus =1 and CompanyId In(" & ObjCompanyIdList & ") And " & FilterExperession & " order by  FromDate Desc, Todate Desc,StringCode" & AscDesc & " ,NumericCode " & AscDesc
            End If

            MyDataSet = New DataSet
            MyFill(MyCommand, MyDataSet)
            objdataview = MyDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" when the entry is valid. Equal FromDate and ToDate, a one-day leave, pass.
    ''' </summary>
    Public Shared Function ValidateLeaveEntry(ByVal objLeaveEntry As Data.Master.LeaveEntry) As String
        If (objLeaveEntry.ToDate < objLeaveEntry.FromDate) Then
            Return ("ToDate Should be Greater Than FromDate.")
        End If
        Return ("")
    End Function

    ''' <summary>
    ''' Makes room for the entry's date range by changing this employee's other rows in four passes,
    ''' and returns "" or the exception text. It calls setupDB but has no Finally of its own; the
    ''' calling methods release the connection. Rows whose id equals objLeaveEntry.LeaveEntryId are
    ''' never touched.
    ''' </summary>
    Public Shared Function CheckLeaveEntry(ByVal objLeaveEntry As Data.Master.LeaveEntry) As String
        Dim sqlDataReader, MyDataReader, MyDataReader1, MyDataReader2 As OleDb.OleDbDataReader
        Dim sqlCommand, sqlCommand1, sqlCommand2, sqlCommand3, sqlCommand4, sqlCommand5, sqlCommand6, sqlCommand7, sqlCommand8 As OleDb.OleDbCommand
        Try
            Dim ToDate As String
            setupDB()

            Dim i As Integer = 0
            ' Pass 1 deletes rows lying wholly inside the new range. For example, with a new range
            ' of 10 to 15, a row from 11 to 14 is removed.
            sqlCommand = New OleDb.OleDbCommand("Select LeaveEntryId From LeaveEntries Where FromDate  >= #" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "# and ToDate  <=#" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "# and EmployeeId=" & objLeaveEntry.EmployeeId & " and LeaveEntryId<>" & objLeaveEntry.LeaveEntryId & "")
            sqlDataReader = MyExecuteReader(sqlCommand)
            While (sqlDataReader.Read())
                sqlCommand4 = New OleDb.OleDbCommand("Delete From LeaveEntries Where LeaveEntryId=" & (sqlDataReader.Item("LeaveEntryId")))
                MyExecuteNonQuery(sqlCommand4)
            End While
            ' Pass 2 ends rows that start on or before FromDate and end inside the range on the
            ' day before FromDate. With a new range of 10 to 15, a row from 5 to 12 becomes 5 to
            ' 9.
            sqlCommand1 = New OleDb.OleDbCommand("Select LeaveEntryId From LeaveEntries Where ToDate  >= #" & objLeaveEntry.FromDate.ToString("yyyy-MM-dd") & "# and FromDate  <=#" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "# and ToDate  <= #" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "# and EmployeeId=" & objLeaveEntry.EmployeeId & " and LeaveEntryId<>" & objLeaveEntry.LeaveEntryId & "")
            MyDataReader = MyExecuteReader(sqlCommand1)
            While (MyDataReader.Read())
                sqlCommand5 = New OleDb.OleDbCommand("Update LeaveEntries set ToDate= '" & DateAdd(DateInterval.Day, -1, objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & (MyDataReader.Item("LeaveEntryId")))
                MyExecuteNonQuery(sqlCommand5)
            End While
            ' Pass 3 moves rows that start inside the range to the day after ToDate. With a new
            ' range of 10 to 15, a row from 13 to 20 becomes 16 to 20. A row running past ToDate
            ' that starts on FromDate is caught here too.
            sqlCommand2 = New OleDb.OleDbCommand("Select LeaveEntryId From LeaveEntries Where FromDate  >= #" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "# and FromDate  <=#" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "#  and EmployeeId=" & objLeaveEntry.EmployeeId & " and LeaveEntryId<>" & objLeaveEntry.LeaveEntryId & "")
            MyDataReader1 = MyExecuteReader(sqlCommand2)
            While (MyDataReader1.Read())
                sqlCommand6 = New OleDb.OleDbCommand("Update LeaveEntries set FromDate= '" & DateAdd(DateInterval.Day, 1, objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & (MyDataReader1.Item("LeaveEntryId")))
                MyExecuteNonQuery(sqlCommand6)
            End While
            '   For Insert  
            sqlCommand3 = New OleDb.OleDbCommand("Select LeaveEntryId,ToDate,LeaveTypeId,LeaveStatus,IsApproved,ApprovedBy,Remarks From LeaveEntries Where FromDate  <= #" & (objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "# and ToDate  >=#" & (objLeaveEntry.ToDate).ToString("yyyy-MM-dd") & "#  and EmployeeId=" & objLeaveEntry.EmployeeId & " and LeaveEntryId<>" & objLeaveEntry.LeaveEntryId & "")
            ' Pass 4 splits rows that cover the whole range. A row from 1 to 30 around a new range
            ' of 10 to 15 becomes 1 to 9, plus a new copy from 16 to 30. Rows already trimmed in
            ' pass 2 no longer reach ToDate, so they are not split again.
            MyDataReader2 = MyExecuteReader(sqlCommand3)
            While (MyDataReader2.Read())
                ' The original end date is kept before the update below shortens the row, so the
                ' inserted copy can run to it.
                ToDate = CDate(MyDataReader2.Item("ToDate")).ToString("yyyy-MM-dd")

                ' The copy keeps the old row's type, status, approval, approver and remarks. Its
                ' three ? parameters are bound in that status, approver, remarks order.
                sqlCommand7 = New OleDb.OleDbCommand("Insert into LeaveEntries(LeaveTypeId,LeaveStatus,EmployeeId,FromDate,ToDate,IsApproved,ApprovedBy,Remarks) values('" & (MyDataReader2.Item("LeaveTypeId")) & "',?,'" & objLeaveEntry.EmployeeId & "','" & (DateAdd(DateInterval.Day, 1, objLeaveEntry.ToDate)).ToString("yyyy-MM-dd") & "','" & ToDate & "','" & CInt(MyDataReader2.Item("IsApproved")) & "',?,?)")
                sqlCommand7.Parameters.AddWithValue("?", MyDataReader2.Item("LeaveStatus").ToString())
                sqlCommand7.Parameters.AddWithValue("?", MyDataReader2.Item("ApprovedBy").ToString())
                sqlCommand7.Parameters.AddWithValue("?", MyDataReader2.Item("Remarks").ToString())
                MyExecuteNonQuery(sqlCommand7)
                ' This shortening must follow the insert above, which has already taken its end
                ' date from the reader value saved in ToDate.
                sqlCommand8 = New OleDb.OleDbCommand("Update LeaveEntries set ToDate= '" & DateAdd(DateInterval.Day, -1, objLeaveEntry.FromDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & (MyDataReader2.Item("LeaveEntryId")))
                MyExecuteNonQuery(sqlCommand8)
            End While

        Catch ex As Exception
            ' The error is returned as text, not thrown. AddLeaveEntry and UpdateLeaveEntryById
            ' stop as soon as this is non-empty.
            Return ex.Message

        Finally

        End Try
        Return ("")
    End Function

    ''' <summary>
    ''' Lists approved leave (IsApproved = -1) that overlaps the attendance year beginning in Year,
    ''' with each row's dates clipped to that year in the returned view.
    ''' </summary>
    Public Shared Sub GetLeaveSummary(ByVal Year As String, ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal FilterExpression As String, ByVal AccessI As Boolean, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim sqlCommand As OleDb.OleDbCommand
            Dim sqlDataReader As OleDb.OleDbDataReader
            Dim EndDate As DateTime
            Dim StartDate As DateTime
            ' Only the first MasterSettings row is read. If it has none, StartDate and EndDate
            ' keep the DateTime default.
            sqlCommand = New OleDb.OleDbCommand("Select AttendanceYearStartMonth,AttendanceYearStartDate From MasterSettings")
            sqlDataReader = MyExecuteReader(sqlCommand)
            Dim i, j As Integer
            i = 0
            j = 0
            Dim objLeave As New Data.Master.LeaveEntry
            If (sqlDataReader.Read()) Then
                ' The year start is built from text such as Year-4-1 and converted implicitly to a
                ' date. EndDate is one year later minus a day. A start of month 4, day 1 gives an
                ' end of the last day of March in the following year.
                StartDate = Year & "-" & sqlDataReader.Item("AttendanceYearStartMonth") & "-" & sqlDataReader.Item("AttendanceYearStartDate")
                EndDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, StartDate))
                EndDate = EndDate.ToString("yyyy-MM-dd")
            End If

            ' The caller's filter is extended, not replaced. A row qualifies when its FromDate or
            ' its ToDate falls inside the year.
            FilterExpression = FilterExpression & " and IsApproved=-1 and (FromDate Between #" & StartDate.ToString("yyyy-MM-dd") & "# And #" & EndDate.ToString("yyyy-MM-dd") & "# or ToDate  between #" & StartDate.ToString("yyyy-MM-dd") & "# And #" & EndDate.ToString("yyyy-MM-dd") & "#)"
            GetLeaveEntryDetailsWithFilterExperession(objdataview, ObjCompanyIdList, AccessI, FilterExpression, objError)
            ' Only the DataView rows are changed here, nothing is written back to the table. A
            ' leave crossing the year start or end is cut at that boundary, so later day counts
            ' cover only this year.
            While (objdataview.Count <> i)
                If (objdataview(i).Item("FromDate") < StartDate) Then
                    objdataview(i).Item("FromDate") = StartDate
                End If
                If (objdataview(i).Item("ToDate") > EndDate) Then
                    objdataview(i).Item("ToDate") = EndDate
                End If
                i += 1
            End While

        Catch ex As Exception
            ' ex.ToString() puts the full exception text, stack included, into the message, unlike
            ' ex.Message elsewhere in this class.
            objError.Message = ex.ToString()
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Removes one day, LeaveDate, from the employee's leave that covers it. There is no setupDB,
    ''' UnloadDB or Try here, so it runs on a connection the caller has opened, and failures
    ''' propagate instead of reaching objError.
    ''' </summary>
    Public Shared Sub DeleteEmployeeLeaveByEmployeeIdandDate(ByVal EmployeeId As Integer, ByVal LeaveDate As Date, ByRef objError As ErrorObj)

        Dim MyCommand1 As New OleDb.OleDbCommand

        ' Matches rows whose range includes LeaveDate; only the first row read is handled.
        MyCommand1.CommandText = "select * from LeaveEntries where EmployeeId= " & EmployeeId & " and FromDate <= #" & LeaveDate.ToString("yyyy-MM-dd") & "# and ToDate >= # " & LeaveDate.ToString("yyyy-MM-dd") & "#"

        Dim MyDataReader1 As OleDb.OleDbDataReader

        MyDataReader1 = MyExecuteReader(MyCommand1)
        Dim LeaveEntryObj As New LeaveEntry
        If (MyDataReader1.Read()) Then
            LeaveEntryObj.LeaveEntryId = MyDataReader1.Item("LeaveEntryId")
            LeaveEntryObj.FromDate = MyDataReader1.Item("FromDate")
            LeaveEntryObj.ToDate = MyDataReader1.Item("ToDate")
            LeaveEntryObj.LeaveTypeId = MyDataReader1.Item("LeaveTypeId")
            LeaveEntryObj.LeaveStatus = MyDataReader1.Item("LeaveStatus")
            LeaveEntryObj.IsApproved = CInt(MyDataReader1.Item("IsApproved"))
            LeaveEntryObj.ApprovedBy = MyDataReader1.Item("ApprovedBy")
            LeaveEntryObj.Remarks = MyDataReader1.Item("Remarks")
            LeaveEntryObj.EmployeeId = EmployeeId
            ' A one-day row equal to LeaveDate is deleted outright.
            If (LeaveEntryObj.ToDate.ToString("yyyy-MM-dd") = LeaveDate.ToString("yyyy-MM-dd") And LeaveEntryObj.FromDate.ToString("yyyy-MM-dd") = LeaveDate.ToString("yyyy-MM-dd")) Then

                Dim MyCommand As New OleDb.OleDbCommand("Delete  From LeaveEntries where LeaveEntryId= " & LeaveEntryObj.LeaveEntryId & "")

                MyExecuteNonQuery(MyCommand)

            ElseIf (LeaveEntryObj.FromDate.ToString("yyyy-MM-dd") = LeaveDate.ToString("yyyy-MM-dd")) Then
                ' The leave starts on LeaveDate, so its start moves one day later.
                Dim MyCommand10 As New OleDb.OleDbCommand("Update LeaveEntries set FromDate= '" & DateAdd(DateInterval.Day, 1, LeaveDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & LeaveEntryObj.LeaveEntryId)
                MyExecuteNonQuery(MyCommand10)
            ElseIf (LeaveEntryObj.ToDate.ToString("yyyy-MM-dd") = LeaveDate.ToString("yyyy-MM-dd")) Then
                ' The leave ends on LeaveDate, so its end moves one day earlier.
                Dim MyCommand11 As New OleDb.OleDbCommand("Update LeaveEntries set ToDate= '" & DateAdd(DateInterval.Day, -1, LeaveDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & LeaveEntryObj.LeaveEntryId)
                MyExecuteNonQuery(MyCommand11)
            ElseIf (LeaveEntryObj.FromDate.ToString("yyyy-MM-dd") < LeaveDate.ToString("yyyy-MM-dd")) Then
                ' LeaveDate falls strictly inside the leave, so it is split. The yyyy-MM-dd
                ' strings compare in date order. For a leave from 1 to 10 with LeaveDate 4, the
                ' row becomes 5 to 10 and a new row 1 to 3 is inserted.
                Dim MyCommand12 As New OleDb.OleDbCommand("Update LeaveEntries set FromDate= '" & DateAdd(DateInterval.Day, 1, LeaveDate).ToString("yyyy-MM-dd") & "' Where LeaveEntryId=" & LeaveEntryObj.LeaveEntryId)
                MyExecuteNonQuery(MyCommand12)
                ' The inserted part reuses the original start date, type, status, approval and
                ' remarks captured before the update above.
                Dim MyCommand13 As New OleDb.OleDbCommand("Insert into LeaveEntries(LeaveTypeId,LeaveStatus,EmployeeId,FromDate,ToDate,IsApproved,ApprovedBy,Remarks) values('" & LeaveEntryObj.LeaveTypeId & "',?,'" & LeaveEntryObj.EmployeeId & "','" & LeaveEntryObj.FromDate.ToString("yyyy-MM-dd") & "','" & DateAdd(DateInterval.Day, -1, LeaveDate).ToString("yyyy-MM-dd") & "','" & LeaveEntryObj.IsApproved & "',?,?)")
                MyCommand13.Parameters.AddWithValue("?", LeaveEntryObj.LeaveStatus)
                MyCommand13.Parameters.AddWithValue("?", LeaveEntryObj.ApprovedBy)
                MyCommand13.Parameters.AddWithValue("?", LeaveEntryObj.Remarks)
                MyExecuteNonQuery(MyCommand13)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns the approved leave of one employee, oldest first. strEmployeeId is placed into the
    ''' SQL as it is, so it must be a numeric id.
    ''' </summary>
    Public Shared Sub GetLeaveEntryDetailsByEmployee(ByRef objdataview As DataView, ByVal strEmployeeId As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            setupDB()
            Dim MyDataSet As DataSet
            Dim MyCommand As New OleDb.OleDbCommand

            MyCommand.CommandText = "select * from  ( " & DatabaseConnection.vw_LeaveEntries & " )  a  where EmployeeId =" & strEmployeeId & " and IsApproved='-1' " & "  order by   FromDate,ToDate"
            MyDataSet = New DataSet
            MyFill(MyCommand, MyDataSet)
            objdataview = MyDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub


End Class
