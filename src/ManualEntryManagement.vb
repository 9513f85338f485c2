Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb

''' <summary>
''' Shared methods for reading and changing DeviceLogs rows and device lists. Every public method
''' opens with DatabaseConnection.setupDB and calls UnloadDB(False) in its Finally block, so the
''' connection is released even when a step throws.
''' </summary>
Public Class ManualEntryManagement
    Inherits DatabaseConnection
    Dim objError As New Common.ErrorObj


    ''' <summary>
    ''' Inserts one punch for each entry in EmployeeList, all at ManualEntryDate. An employee who
    ''' already has a row at that exact second is skipped. Because the check runs right before each
    ''' insert, a UserId that appears twice in the list is inserted once; the second pass finds the
    ''' first row and skips. Errors leave any earlier inserts in place.
    ''' </summary>
    Public Shared Sub AddManualEntry(ByVal objManualEntry As ManualEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()

            Dim i As Integer
            Dim Verifyreader As OleDbDataReader
            Dim Verifycmd As OleDbCommand
            Dim verifyInsertcmd As OleDbCommand
            For i = 0 To objManualEntry.EmployeeList.Count - 1
                ' LogDate is matched as an exact #...# date literal including seconds, so a punch
                ' one second apart counts as new. If(CStr(...), "") sends an empty string when the
                ' list item converts to Nothing.
                Verifycmd = New OleDbCommand("Select 1 from DeviceLogs where UserId=? and LogDate=#" + objManualEntry.ManualEntryDate.ToString("yyyy-MM-dd HH:mm:ss") + "#")
                Verifycmd.Parameters.AddWithValue("@UserId", If(CStr(objManualEntry.EmployeeList(i)), ""))
                Verifyreader = DatabaseConnection.MyExecuteReader(Verifycmd)
                ' HasRows is read before Close, and the reader is closed before the insert runs.
                Dim IsNewPunch As Boolean = Not Verifyreader.HasRows
                Verifyreader.Close()
                If IsNewPunch Then
                    ' DeviceId is joined into the text, LogDate is quoted text, and DownloadDate
                    ' is the current time to the minute. The five ? markers are filled in order:
                    ' UserId, Direction, WorkCode, EntryBy into C2, and EntryStatus into C3.
                    verifyInsertcmd = New OleDbCommand("Insert into DeviceLogs(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode,C2,C3) values(" + CStr(objManualEntry.DeviceId) + _
                    ",'" + objManualEntry.ManualEntryDate.ToString("yyyy-MM-dd HH:mm:ss") + "',?,?,'" + Now.ToString("yyyy-MM-dd HH:mm") + "',?" + _
                    ",?,?)")
                    verifyInsertcmd.Parameters.AddWithValue("@UserId", If(CStr(objManualEntry.EmployeeList(i)), ""))
                    verifyInsertcmd.Parameters.AddWithValue("@Direction", If(objManualEntry.Direction, ""))
                    verifyInsertcmd.Parameters.AddWithValue("@WorkCode", If(objManualEntry.WorkCode, ""))
                    verifyInsertcmd.Parameters.AddWithValue("@C2", If(objManualEntry.EntryBy, ""))
                    verifyInsertcmd.Parameters.AddWithValue("@C3", If(objManualEntry.EntryStatus, ""))
                    DatabaseConnection.MyExecuteNonQuery(verifyInsertcmd)
                End If
            Next
            Dim Myobjcmd As OleDbCommand
            Dim Reader As OleDbDataReader
            ' ManualEntryId is set to the highest DeviceLogId in the table, which may not belong
            ' to a row inserted here, for example when every employee was skipped. If the table is
            ' empty, MAX returns NULL, CInt throws, and the message goes to objError.
            Myobjcmd = New OleDbCommand("Select max(DeviceLogId) From DeviceLogs")
            Reader = DatabaseConnection.MyExecuteReader(Myobjcmd)

            If Reader.Read Then
                objManualEntry.ManualEntryId = CInt(Reader.Item(0))
            End If
            Reader.Close()

        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    ''' <summary>
    ''' Fails with "Duplicate entry" when another row with a different DeviceLogId has the same
    ''' UserId and LogDate. UserId itself is not updated; only DeviceId, LogDate, Direction,
    ''' WorkCode, C2 and C3 change. DeviceId is written as quoted text.
    ''' </summary>
    Public Shared Sub UpdateManualEntryById(ByVal objManualEntry As ManualEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try

            If ValidateManualEntry(objManualEntry) = False Then
                objError = New Data.Common.ErrorObj
                objError.Message = "Duplicate entry"
                Exit Sub
            End If


            ' ValidateManualEntry ends by calling UnloadDB, so the connection is set up again here
            ' before the update.
            DatabaseConnection.setupDB()
            Dim Myobjcmd As OleDbCommand
            Myobjcmd = New OleDbCommand("update  DeviceLogs set DeviceId='" + CStr(objManualEntry.DeviceId) + "',LogDate='" & _
                                        objManualEntry.ManualEntryDate.ToString("yyyy-MM-dd HH:mm:ss") + "',Direction=?,WorkCode=?" + _
                                        ",C2=?,C3=? where DeviceLogId= " + CStr(objManualEntry.ManualEntryId))
            Myobjcmd.Parameters.AddWithValue("@Direction", If(objManualEntry.Direction, ""))
            Myobjcmd.Parameters.AddWithValue("@WorkCode", If(objManualEntry.WorkCode, ""))
            Myobjcmd.Parameters.AddWithValue("@C2", If(objManualEntry.EntryBy, ""))
            Myobjcmd.Parameters.AddWithValue("@C3", If(objManualEntry.EntryStatus, ""))

            DatabaseConnection.MyExecuteNonQuery(Myobjcmd)

        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub

    ''' <summary>
    ''' An id that matches no row deletes nothing, and this code raises no error for it.
    ''' </summary>
    Public Shared Sub DeleteManualEntryById(ByVal ManualEntryId As Integer, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Myobjcmd As OleDbCommand
            Myobjcmd = New OleDbCommand("Delete From DeviceLogs where DeviceLogId= " + CStr(ManualEntryId) + "")
            DatabaseConnection.MyExecuteNonQuery(Myobjcmd)
        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one RecordList (Id, Name) per device, ordered by DeviceSName. The list is not
    ''' cleared first and must be non-Nothing.
    ''' </summary>
    Public Shared Sub GetDeviceList(ByRef objEmployeeList As ArrayList, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Reader As OleDbDataReader
            Dim Myobjcmd As New OleDbCommand
            Myobjcmd.CommandText = "select * from Devices order By DeviceSName"
            Reader = DatabaseConnection.MyExecuteReader(Myobjcmd)
            While Reader.Read
                Dim objRecordList As New Data.Common.RecordList
                objRecordList.Id = CInt(Reader.Item("DeviceId"))
                objRecordList.Name = CStr(Reader.Item("DeviceSName"))
                objEmployeeList.Add(objRecordList)
                objRecordList = Nothing
            End While
        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as GetDeviceList, but only devices with DeviceId 1 or 2 are returned.
    ''' </summary>
    Public Shared Sub GetManualEntriersDeviceList(ByRef objEmployeeList As ArrayList, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Reader As OleDbDataReader
            Dim Myobjcmd As New OleDbCommand
            Myobjcmd.CommandText = "select * from Devices where DeviceId in (1,2) order By DeviceSName"
            Reader = DatabaseConnection.MyExecuteReader(Myobjcmd)
            While Reader.Read
                Dim objRecordList As New Data.Common.RecordList
                objRecordList.Id = CInt(Reader.Item("DeviceId"))
                objRecordList.Name = CStr(Reader.Item("DeviceSName"))
                objEmployeeList.Add(objRecordList)
                objRecordList = Nothing
            End While
        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' FromDate and ToDate are placed inside # date literals, so they must be date text the
    ''' database can parse. The range runs from 00:00 on FromDate through 23:59:59 on ToDate, so
    ''' equal dates select one day. The result is the DefaultView of the first table.
    ''' </summary>
    Public Shared Sub GetDeviceLogEntryDetailsByFromAndTodate(ByRef objdataview As DataView, ByVal FromDate As String, ByVal ToDate As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Mydscmd As OleDbCommand
            Dim ds As DataSet
            Mydscmd = New OleDbCommand
            Mydscmd.CommandText = "select * from  devicelogs where Logdate>=#" + FromDate + " 00:00# and Logdate<=#" + ToDate + " 23:59:59# order by Logdate"
            ds = New DataSet()
            DatabaseConnection.MyFill(Mydscmd, ds)
            objdataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the row by ManualEntryId through the vw_DeviceLogList subquery, which supplies
    ''' EmployeeName and EmployeeId. If no row matches, objManualEntry is left unchanged.
    ''' </summary>
    Public Shared Sub GetManualEntryDetailsById(ByRef objManualEntry As ManualEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim Reader As OleDbDataReader
            Dim Myobjcmd As OleDbCommand
            Myobjcmd = New OleDbCommand()
            Myobjcmd.CommandText = "select * from  ( " + DatabaseConnection.vw_DeviceLogList + " )  a  where DeviceLogId= " + CStr(objManualEntry.ManualEntryId) + ""
            Reader = DatabaseConnection.MyExecuteReader(Myobjcmd)
            If Reader.Read Then
                objManualEntry.EmployeeName = CStr(Reader("EmployeeName"))
                objManualEntry.EmployeeId = CInt(Reader("EmployeeId"))
                objManualEntry.ManualEntryDate = CDate(Reader("LogDate"))
                objManualEntry.DeviceId = CInt(Reader("DeviceId"))
                objManualEntry.Direction = CStr(Reader("Direction"))
                objManualEntry.UserId = CStr(Reader("UserId"))
                objManualEntry.WorkCode = CStr(Reader("WorkCode"))
                ' C2 and C3 use ToString, so NULL becomes "". The CStr/CInt/CDate conversions
                ' above throw on NULL instead.
                objManualEntry.EntryBy = Reader("C2").ToString()
                objManualEntry.EntryStatus = Reader("C3").ToString()

            End If

        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' CompanyIdList goes inside IN ( ) and must be a comma-separated list; if it is empty, the SQL
    ''' fails. FilterExperession is joined after "and" as raw SQL and must be a complete condition.
    ''' Rows come back newest first.
    ''' </summary>
    Public Shared Sub GetEmployeeLogDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal CompanyIdList As String, ByVal FilterExperession As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)

        Try
            DatabaseConnection.setupDB()
            Dim Mydscmd As OleDbCommand
            Dim ds As DataSet
            Mydscmd = New OleDbCommand
            Mydscmd.CommandText = "select * from  ( " + DatabaseConnection.vw_DeviceLogList + " )  a  where CompanyId in (" + CompanyIdList + " ) and " + FilterExperession + " order by Logdate desc"
            ds = New DataSet()
            DatabaseConnection.MyFill(Mydscmd, ds)
            objdataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            ' This Catch writes to the existing objError, so the caller must pass a non-Nothing
            ' ErrorObj.
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when some other DeviceLogId has the same UserId at the exact same LogDate,
    ''' including seconds. Excluding the entry's own id lets an update keep its own time. Exceptions
    ''' are rethrown, so the calling method's Catch turns them into objError.
    ''' </summary>
    Private Shared Function ValidateManualEntry(ByVal objManualEntry As ManualEntry) As Boolean
        'Check Duplicate

        Dim reader As OleDbDataReader
        Dim Verifycmd As OleDbCommand
        ValidateManualEntry = True
        Try
            Verifycmd = New OleDbCommand("Select 1 from DeviceLogs  where  DeviceLogId <>" + CStr(objManualEntry.ManualEntryId) + " and UserId=? and LogDate=#" + objManualEntry.ManualEntryDate.ToString("yyyy-MM-dd HH:mm:ss") + "#")
            Verifycmd.Parameters.AddWithValue("@UserId", If(objManualEntry.UserId, ""))
            reader = DatabaseConnection.MyExecuteReader(Verifycmd)
            If reader.HasRows Then
                ValidateManualEntry = False
            End If
            reader.Close()

        Catch ex As Exception
            Throw
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Function

    ''' <summary>
    ''' When a duplicate exists, the method returns without inserting and without setting objError,
    ''' unlike UpdateManualEntryById. The insert does not set C2 or C3.
    ''' </summary>
    Public Shared Sub RestoreDeviceLogs(ByVal objManualEntry As ManualEntry, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)
        Try
            If ValidateManualEntry(objManualEntry) = False Then
                Exit Sub
            End If

            DatabaseConnection.setupDB()
            Dim Myobjcmd As OleDbCommand
            ' The three ? markers are filled in order: UserId, Direction, WorkCode. DownloadDate
            ' is the current time to the minute.
            Myobjcmd = New OleDbCommand("Insert into DeviceLogs(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode) values(" + CStr(objManualEntry.DeviceId) + _
            ",'" + objManualEntry.ManualEntryDate.ToString("yyyy-MM-dd HH:mm:ss") + "',?,?,'" + Now.ToString("yyyy-MM-dd HH:mm") + "',?)")
            Myobjcmd.Parameters.AddWithValue("@UserId", If(objManualEntry.UserId, ""))
            Myobjcmd.Parameters.AddWithValue("@Direction", If(objManualEntry.Direction, ""))
            Myobjcmd.Parameters.AddWithValue("@WorkCode", If(objManualEntry.WorkCode, ""))
            DatabaseConnection.MyExecuteNonQuery(Myobjcmd)
        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub


    ''' <summary>
    ''' Same query shape as GetEmployeeLogDetailsWithFilterExperession, with the same rules for
    ''' CompanyIdList and FilterExperession. Rows are sorted oldest first, then by StringCode and
    ''' NumericCode.
    ''' </summary>
    Public Shared Sub GetEmployeeLogsForCustomExport(ByRef objdataview As DataView, ByVal CompanyIdList As String, ByVal FilterExperession As String, ByRef objError As eTimeTrackLiteLibrary.Data.Common.ErrorObj)

        Try
            DatabaseConnection.setupDB()
            Dim Mydscmd As OleDbCommand
            Dim ds As DataSet
            Mydscmd = New OleDbCommand
            Mydscmd.CommandText = "select * from  ( " + DatabaseConnection.vw_DeviceLogList + " )  a  where CompanyId in (" + CompanyIdList + " ) and " + FilterExperession + " order by Logdate asc,StringCode,NumericCode"
            ds = New DataSet()
            DatabaseConnection.MyFill(Mydscmd, ds)
            objdataview = ds.Tables(0).DefaultView
        Catch ex As Exception
            ' objError must be non-Nothing, because only its Message is assigned.
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub


End Class
