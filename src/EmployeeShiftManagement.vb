Option Strict Off
Option Explicit On
Imports eTimeTrackLiteLibrary.DatabaseConnection
Public Class EmployeeShiftManagement
    Inherits DatabaseConnection
    ''' <summary>
    ''' Inserts one EmployeeShift row per id in EmployeeList, all sharing the ShiftId, date range,
    ''' ShiftType and LastModifiedBy of the passed object. Before each insert, CheckEmployeeShift
    ''' trims, splits or deletes that employee's existing rows that overlap the new range. Errors
    ''' come back through objErrorObj.Message, and an empty message means success. After the loop,
    ''' EmployeeShiftId is set from the table.
    ''' </summary>
    Public Shared Sub AddEmployeeShift(ByVal objEmployeeShift As eTimeTrackLiteLibrary.Data.Master.EmployeeShift, ByRef objErrorObj As Data.Common.ErrorObj)
        Try
            ' Validation runs before any connection is opened, so a reversed date range returns
            ' without touching the database.
            objErrorObj.Message = ValidateEmployeeShift(objEmployeeShift)
            If objErrorObj.Message <> "" Then Exit Sub
            setupDB()
            Dim i As Integer

            ' The bound runs to Count, one past the last index, and the next line exits there.
            ' With 3 ids, i = 0, 1 and 2 insert and i = 3 exits. An empty list inserts nothing but
            ' still reaches the max-id lookup.
            For i = 0 To objEmployeeShift.EmployeeList.Count
                If i = objEmployeeShift.EmployeeList.Count Then Exit For
                ' At i = 0, 100, 200 and so on, the connection is closed with UnloadDB(True) and
                ' reopened. At i = 0 this replaces the connection opened just before the loop.
                If i Mod 100 = 0 Then
                    UnloadDB(True)
                    setupDB()
                End If
                ' EmployeeId is overwritten on the shared object so that CheckEmployeeShift and
                ' the insert see the current employee. After the loop the object holds the last
                ' processed employee's id.
                objEmployeeShift.EmployeeId = CInt(objEmployeeShift.EmployeeList.Item(i))
                ' The check itself writes to the database, editing this employee's overlapping
                ' rows before the new row is inserted.
                objErrorObj.Message = CheckEmployeeShift(objEmployeeShift)
                If objErrorObj.Message = "" Then

                    Dim cmdEmployeeShift As New OleDb.OleDbCommand("Insert into EmployeeShift(ShiftId,EmployeeId,FromDate,ToDate,ShiftType,LastModifiedBy) " & _
                                                                    "values('" & objEmployeeShift.ShiftId & "','" & objEmployeeShift.EmployeeList.Item(i) & _
                                                                         "','" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "','" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "','" & _
                                                                         Replace(objEmployeeShift.ShiftType, "'", "''") & "','" & Replace(objEmployeeShift.LastModifiedBy, "'", "''") & "')")
                    MyExecuteNonQuery(cmdEmployeeShift)
                Else
                    ' A failed check stops the batch. Rows already inserted for earlier employees
                    ' stay, later employees are skipped, the max-id lookup is not run, and Finally
                    ' still closes the connection.
                    Exit Sub
                End If
            Next

            ' Reads the largest EmployeeShiftId in the whole table, not an id tied to a particular
            ' row written by this call.
            Dim cmdGetEmployeeShiftId As New OleDb.OleDbCommand("Select max(EmployeeShiftId) From EmployeeShift")
            Dim objdatareader As OleDb.OleDbDataReader

            objdatareader = MyExecuteReader(cmdGetEmployeeShiftId)
            If objdatareader.Read Then
                objEmployeeShift.EmployeeShiftId = objdatareader(0)
            End If
        Catch Ex As Exception
            ' The exception text replaces any message. No transaction is used, so rows written
            ' before the failure remain.
            objErrorObj.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the range, lets CheckEmployeeShift clear overlaps, then overwrites every column of
    ''' the row identified by EmployeeShiftId. Because that id is excluded inside
    ''' CheckEmployeeShift, the row being updated is not trimmed or deleted by its own new range.
    ''' </summary>
    Public Shared Sub UpdateEmployeeShiftById(ByVal objEmployeeShift As eTimeTrackLiteLibrary.Data.Master.EmployeeShift, ByRef objErrorObj As Data.Common.ErrorObj)
        Try
            objErrorObj.Message = ValidateEmployeeShift(objEmployeeShift)
            If objErrorObj.Message <> "" Then Exit Sub
            setupDB()
            objErrorObj.Message = CheckEmployeeShift(objEmployeeShift)
            ' Exiting here still runs Finally, so the connection opened above is released.
            If objErrorObj.Message <> "" Then Exit Sub
            Dim cmdEmployeeShift As New OleDb.OleDbCommand("Update EmployeeShift set ShiftId='" & objEmployeeShift.ShiftId & "',EmployeeId='" & objEmployeeShift.EmployeeId & "',FromDate='" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "',ToDate='" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "',ShiftType='" & Replace(objEmployeeShift.ShiftType, "'", "''") & "',LastModifiedBy='" & Replace(objEmployeeShift.LastModifiedBy, "'", "''") & "'" & _
            " where EmployeeShiftId=" & objEmployeeShift.EmployeeShiftId)
            MyExecuteNonQuery(cmdEmployeeShift)
        Catch Ex As Exception
            objErrorObj.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes each id in the list in order. CInt raises on a value that is not numeric, which ends
    ''' the loop with earlier deletes kept. On failure objError is replaced by a new ErrorObj, so
    ''' the caller's reference changes; on success it is left as passed.
    ''' </summary>
    Public Shared Sub DeleteEmployeeShiftById(ByVal arrEmployeeShiftId As ArrayList, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim i As Integer
            ' Same Count-plus-one bound and early exit as in AddEmployeeShift; an empty list
            ' deletes nothing.
            For i = 0 To arrEmployeeShiftId.Count
                If arrEmployeeShiftId.Count <= i Then Exit For
                Dim cmdDeleteEmployeeShift As New OleDb.OleDbCommand("Delete  From EmployeeShift where EmployeeShiftId= " & CInt(arrEmployeeShiftId(i)) & "")
                MyExecuteNonQuery(cmdDeleteEmployeeShift)
            Next
        Catch Ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' The caller sets EmployeeShiftId and this fills the other fields from the first matching row.
    ''' If no row matches, the object is left unchanged and no error message is set. LastModifiedBy
    ''' is not read.
    ''' </summary>
    Public Shared Sub GetEmployeeShiftDetailsById(ByRef objEmployeeShift As eTimeTrackLiteLibrary.Data.Master.EmployeeShift, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim cmdGetEmployeeShift As New OleDb.OleDbCommand
            cmdGetEmployeeShift.CommandText = "select * from EmployeeShift where EmployeeShiftId= " & objEmployeeShift.EmployeeShiftId & ""
            Dim objdatareader As OleDb.OleDbDataReader
            objdatareader = MyExecuteReader(cmdGetEmployeeShift)
            If objdatareader.Read Then
                objEmployeeShift.EmployeeId = objdatareader("EmployeeId")
                objEmployeeShift.FromDate = objdatareader("FromDate")
                objEmployeeShift.ToDate = objdatareader("ToDate")
                objEmployeeShift.ShiftId = objdatareader("ShiftId")
                objEmployeeShift.ShiftType = objdatareader("ShiftType")
            End If
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the query text held in vw_EmployeeShiftDetails as derived table "a". ObjCompanyIdList
    ''' is placed verbatim inside In(...), so it must already be a comma-separated list such as
    ''' "1,2,3". A query the database rejects surfaces through objError.Message.
    ''' </summary>
    Public Shared Sub GetEmployeeShiftDetails(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim cmdGetEmployeeShift As New OleDb.OleDbCommand
            cmdGetEmployeeShift.CommandText = "select * from  ( " & _
                                              vw_EmployeeShiftDetails & _
                                              " )  a  where CompanyId In(" & ObjCompanyIdList & ")" & " order By FromDate,ToDate,EmployeeCode"

            Dim ds As New DataSet
            MyFill(cmdGetEmployeeShift, ds)
            ' The caller receives the DefaultView of the first result table, in FromDate, ToDate,
            ' EmployeeCode order.
            objdataview = ds.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' With AccessI False, the query adds CompanyIsVisible&lt;&gt;0, since CInt(False) is 0,
    ''' keeping rows whose flag is nonzero; with True, no visibility condition is added.
    ''' FilterExperession is appended as raw SQL and must be a complete condition. AscDesc orders
    ''' only StringCode and NumericCode, while dates are always newest first.
    ''' </summary>
    Public Shared Sub GetEmployeeShiftDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal AccessI As Boolean, ByVal FilterExperession As String, ByRef objError As Data.Common.ErrorObj, Optional ByVal AscDesc As String = " ASC")
        Try
            setupDB()
            Dim cmdGetEmployeeShift As New OleDb.OleDbCommand
            If AccessI = False Then
                ' AscDesc defaults to " ASC" with a leading space because it is concatenated
                ' directly after StringCode with no separator.
                cmdGetEmployeeShift.CommandText = "select * from  ( " &
                                               vw_EmployeeShiftDetails &
                                              " )  a  where CompanyId In(" & ObjCompanyIdList & ")" & " and CompanyIsVisible<>" & CInt(AccessI) & " and " & FilterExperession & " order by  FromDate Desc, Todate Desc,StringCode" & AscDesc & " ,NumericCode " & AscDesc
            Else
                cmdGetEmployeeShift.CommandText = "select * from  ( " &
                                               vw_EmployeeShiftDetails &
                                              " )  a  where CompanyId In(" & ObjCompanyIdList & ")" & " and " & FilterExperession & " order by FromDate Desc, Todate Desc,StringCode" & AscDesc & " ,NumericCode " & AscDesc
            End If
            Dim ds As New DataSet
            MyFill(cmdGetEmployeeShift, ds)
            objdataview = ds.Tables(0).DefaultView
        Catch Ex As Exception
            objError.Message = Ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Equal dates pass, so a one-day range is accepted; this is the only rule checked.
    ''' </summary>
    Public Shared Function ValidateEmployeeShift(ByVal objEmployeeShift As eTimeTrackLiteLibrary.Data.Master.EmployeeShift) As String
        If objEmployeeShift.ToDate < objEmployeeShift.FromDate Then
            Return "ToDate Should be greater than FromDate."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Clears space for FromDate..ToDate in the object's employee's other rows, in four passes that
    ''' write immediately: delete rows lying inside the range, end earlier rows the day before
    ''' FromDate, start later rows the day after ToDate, and split rows that enclose the range. For
    ''' a new range of days 10–20: 12–15 is deleted, 5–14 becomes 5–9, 18–25 becomes 21–25, and 1–30
    ''' becomes 1–9 plus a new 21–30. It opens no connection itself and returns "" or the exception
    ''' text.
    ''' </summary>
    Public Shared Function CheckEmployeeShift(ByVal objEmployeeShift As eTimeTrackLiteLibrary.Data.Master.EmployeeShift) As String
        Try
            Dim cmdEmployeeEmployeeShift As New OleDb.OleDbCommand("Select EmployeeShiftId From EmployeeShift Where FromDate  >= #" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "# and ToDate  <=#" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "# and EmployeeId=" & objEmployeeShift.EmployeeId & " and EmployeeShiftId<>" & objEmployeeShift.EmployeeShiftId & "")
            Dim objdatareader, objDatareaderTodate, objDatareaderFromDate, Objdatareadermiddle As OleDb.OleDbDataReader
            objdatareader = MyExecuteReader(cmdEmployeeEmployeeShift)
            While objdatareader.Read
                Dim cmdDelete As New OleDb.OleDbCommand("Delete From EmployeeShift Where EmployeeShiftId=" & CInt(objdatareader("EmployeeShiftId")))
                MyExecuteNonQuery(cmdDelete)
            End While
            ' This pass runs after the deletions and before the split, so a row ending exactly on
            ' ToDate is trimmed here. Once its ToDate is moved before FromDate, it no longer
            ' matches the enclosing-row query.
            Dim cmdEmployeeEmployeeShiftTodate As New OleDb.OleDbCommand("Select EmployeeShiftId From EmployeeShift Where ToDate  >= #" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "# and FromDate  <=#" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "# and ToDate  <= #" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "# and EmployeeId=" & objEmployeeShift.EmployeeId & " and EmployeeShiftId<>" & objEmployeeShift.EmployeeShiftId & "")
            objDatareaderTodate = MyExecuteReader(cmdEmployeeEmployeeShiftTodate)
            While objDatareaderTodate.Read
                Dim cmdUpdateTodate As New OleDb.OleDbCommand("Update EmployeeShift set ToDate= '" & DateAdd(DateInterval.Day, -1, objEmployeeShift.FromDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & CInt(objDatareaderTodate("EmployeeShiftId")))
                MyExecuteNonQuery(cmdUpdateTodate)
            End While

            ' A row starting exactly on FromDate and running past ToDate is moved here to ToDate +
            ' 1. After that it fails the split pass's FromDate test, so it is not split as well.
            Dim cmdEmployeeEmployeeShiftFromdate As New OleDb.OleDbCommand("Select EmployeeShiftId From EmployeeShift Where FromDate  >= #" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "# and FromDate  <=#" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "#  and EmployeeId=" & objEmployeeShift.EmployeeId & " and EmployeeShiftId<>" & objEmployeeShift.EmployeeShiftId & "")
            objDatareaderFromDate = MyExecuteReader(cmdEmployeeEmployeeShiftFromdate)
            While objDatareaderFromDate.Read
                Dim cmdUpdateFromdate As New OleDb.OleDbCommand("Update EmployeeShift set FromDate= '" & DateAdd(DateInterval.Day, 1, objEmployeeShift.ToDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & CInt(objDatareaderFromDate("EmployeeShiftId")))
                MyExecuteNonQuery(cmdUpdateFromdate)
            End While


            ' Rows that start on or before FromDate and end on or after ToDate are split. The
            ' inserted tail copies the old row's ShiftId, ShiftType and original ToDate, starting
            ' the day after the new range; then the old row is cut to end the day before FromDate.
            ' LastModifiedBy is not set on the inserted row.
            Dim cmdEmployeeEmployeeShiftMiddle As New OleDb.OleDbCommand("Select EmployeeShiftId,ToDate,ShiftId,ShiftType From EmployeeShift Where FromDate  <= #" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "# and ToDate  >=#" & objEmployeeShift.ToDate.ToString("yyyy-MM-dd") & "#  and EmployeeId=" & objEmployeeShift.EmployeeId & " and EmployeeShiftId<>" & objEmployeeShift.EmployeeShiftId & "")
            Dim StrDate As String
            Objdatareadermiddle = MyExecuteReader(cmdEmployeeEmployeeShiftMiddle)
            While Objdatareadermiddle.Read
                StrDate = CDate(Objdatareadermiddle("ToDate")).ToString("yyyy-MM-dd")
                Dim cmdInsert As New OleDb.OleDbCommand("Insert into EmployeeShift(ShiftId,EmployeeId,FromDate,ToDate,ShiftType) " _
                                           & "values('" & Objdatareadermiddle("ShiftId") & "','" & objEmployeeShift.EmployeeId _
                                                & "','" & DateAdd(DateInterval.Day, 1, objEmployeeShift.ToDate).ToString("yyyy-MM-dd") & "','" _
                                                & StrDate & "','" & Replace(Objdatareadermiddle("ShiftType").ToString(), "'", "''") & "')")

                MyExecuteNonQuery(cmdInsert)
                Dim cmdUpdateTodate As New OleDb.OleDbCommand("Update EmployeeShift set ToDate= '" & DateAdd(DateInterval.Day, -1, objEmployeeShift.FromDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & CInt(Objdatareadermiddle("EmployeeShiftId")))
                MyExecuteNonQuery(cmdUpdateTodate)
            End While

        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Removes the single day ShiftDate from the first row of this employee that covers it. It
    ''' opens and closes no connection itself, so the caller must have one open. If no row covers
    ''' the date, only the message is set.
    ''' </summary>
    Public Shared Sub DeleteEmployeeShiftByEmployeeIdandDate(ByVal EmployeeId As Integer, ByVal ShiftDate As Date, ByRef objError As Data.Common.ErrorObj)
        Dim cmdGetEmployeeShift As New OleDb.OleDbCommand
        cmdGetEmployeeShift.CommandText = "select * from EmployeeShift where EmployeeId= " & EmployeeId & " and FromDate <= #" + ShiftDate.ToString("yyyy-MM-dd") + "# and ToDate >= # " + ShiftDate.ToString("yyyy-MM-dd") + "#"
        Dim objdatareader As OleDb.OleDbDataReader
        objdatareader = MyExecuteReader(cmdGetEmployeeShift)
        Dim objEmployeeShift As New Data.Master.EmployeeShift
        If objdatareader.Read Then
            objEmployeeShift.EmployeeShiftId = objdatareader("EmployeeShiftId")
            objEmployeeShift.FromDate = objdatareader("FromDate")
            objEmployeeShift.ToDate = objdatareader("ToDate")
            objEmployeeShift.ShiftId = objdatareader("ShiftId")
            objEmployeeShift.ShiftType = objdatareader("ShiftType")
            objEmployeeShift.EmployeeId = EmployeeId
            ' Formatting to yyyy-MM-dd and converting back with CDate compares by calendar day,
            ' ignoring any time part. A row whose FromDate and ToDate both equal ShiftDate is
            ' deleted outright.
            If CDate(objEmployeeShift.ToDate.ToString("yyyy-MM-dd")) = CDate(ShiftDate.ToString("yyyy-MM-dd")) And CDate(objEmployeeShift.FromDate.ToString("yyyy-MM-dd")) = CDate(ShiftDate.ToString("yyyy-MM-dd")) Then
                Dim cmdDeleteEmployeeShift As New OleDb.OleDbCommand("Delete  From EmployeeShift where EmployeeShiftId= " & objEmployeeShift.EmployeeShiftId & "")
                MyExecuteNonQuery(cmdDeleteEmployeeShift)
            ElseIf CDate(objEmployeeShift.FromDate.ToString("yyyy-MM-dd")) = CDate(ShiftDate.ToString("yyyy-MM-dd")) Then
                Dim cmdUpdateFromdate As New OleDb.OleDbCommand("Update EmployeeShift set FromDate= '" & DateAdd(DateInterval.Day, 1, ShiftDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & objEmployeeShift.EmployeeShiftId)
                MyExecuteNonQuery(cmdUpdateFromdate)
            ElseIf CDate(objEmployeeShift.ToDate.ToString("yyyy-MM-dd")) = CDate(ShiftDate.ToString("yyyy-MM-dd")) Then
                Dim cmdUpdateTodate As New OleDb.OleDbCommand("Update EmployeeShift set ToDate= '" & DateAdd(DateInterval.Day, -1, ShiftDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & objEmployeeShift.EmployeeShiftId)
                MyExecuteNonQuery(cmdUpdateTodate)
            ElseIf CDate(objEmployeeShift.FromDate.ToString("yyyy-MM-dd")) < CDate(ShiftDate.ToString("yyyy-MM-dd")) Then
                Dim cmdUpdateFromdate As New OleDb.OleDbCommand("Update EmployeeShift set FromDate= '" & DateAdd(DateInterval.Day, 1, ShiftDate).ToString("yyyy-MM-dd") & "' Where EmployeeShiftId=" & objEmployeeShift.EmployeeShiftId)
                MyExecuteNonQuery(cmdUpdateFromdate)
                Dim cmdInsert As New OleDb.OleDbCommand("Insert into EmployeeShift(ShiftId,EmployeeId,FromDate,ToDate,ShiftType) " _
                                            & "values('" & objEmployeeShift.ShiftId & "','" & objEmployeeShift.EmployeeId _
                                                 & "','" & objEmployeeShift.FromDate.ToString("yyyy-MM-dd") & "','" & DateAdd(DateInterval.Day, -1, ShiftDate).ToString("yyyy-MM-dd") & "','" & Replace(objEmployeeShift.ShiftType, "'", "''") & "')")
                MyExecuteNonQuery(cmdInsert)
            End If
        Else
            ' Set only when no row for this employee covers ShiftDate; the reason given in the
            ' text is not checked here.
            objError.Message = "You can't Delete this Shift because either it's belong to department or shift Calendar."
        End If
    End Sub
End Class
