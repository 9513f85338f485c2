' Records attendance-device data through OLE DB: raw punches, device definitions, connectivity and
' status history, and employee biometric templates. Most shared methods call setupDB, run
' positional "?" commands through MyExecuteReader or MyExecuteNonQuery with values bound by
' AddCommandParameter, and release the connection in Finally, either with UnloadDB(True) or by
' closing, disposing and clearing the shared objOLEConnection. Most public methods catch
' exceptions and report them through a ByRef ErrorObj instead of throwing. AddDeviceLogs is the
' main punch path: it resolves the stored direction, inserts the log if it is new, keeps one row
' per user and time, stamps the device's last download date, and then, except under an Oracle
' provider, mirrors the punch into PunchTimeDetails. The parallel-database methods copy a punch
' into a second database over OLE DB or ODBC using their own connection.
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary
Imports eTimeTrackLiteLibrary.Data.Master



Partial Public Class DeviceManagement
    Inherits DatabaseConnection

    Dim objErrorObj As New ErrorObj

    ''' <summary>
    ''' Stores one downloaded punch and mirrors it into PunchTimeDetails. On success objError is
    ''' replaced with a fresh ErrorObj; an existing punch sets its Message to "duplicate". The
    ''' mirror step runs in both cases, and any exception it raises is swallowed.
    ''' </summary>
    Public Shared Sub AddDeviceLogs(ByVal objDeviceLogs As Data.Master.DeviceLogs, ByRef objError As ErrorObj)

        Try

            setupDB()

            Dim objOLEDBDIDeviceLogs As OleDbDataReader
            Dim objOLEDBCommandDeviceLogs As OleDbCommand


            Dim objOLEDBCommandDeviceLogsSelect As OleDbCommand

            Dim objOLEDBCommandDeviceLogsDelete As OleDbCommand
            Dim objOLEDBDIDeviceLogsDelete As OleDbDataReader


            Dim OLEDBCommandUpdateDeviceLastLogDownloadDate As OleDbCommand
            Dim OLEDBDIUpdateDeviceLastLogDownloadDate As OleDbDataReader

            Dim ObjDirection As String
            Dim objdr As OleDbDataReader
            Dim cmdget As OleDbCommand
            Dim DeviceDirection As Object

            cmdget = New OleDbCommand("Select DeviceDirection from Devices where DeviceId=?")
            AddCommandParameter(cmdget, objDeviceLogs.DeviceId)
            objdr = MyExecuteReader(cmdget)

            ' If the device row is missing, or its DeviceDirection matches none of the four
            ' values, ObjDirection stays Nothing. AddCommandParameter then stores it as an empty
            ' string, and VB's string = treats Nothing as equal to "", so the mirror step handles
            ' it the same way as "altinout".
            If objdr.Read Then
                DeviceDirection = objdr("DeviceDirection")
                If DeviceDirection = "in" Then
                    ObjDirection = "in"
                ElseIf DeviceDirection = "out" Then
                    ObjDirection = "out"
                ElseIf DeviceDirection = "altinout" Then
                    ' "altinout" stores no direction here; the mirror step later labels such
                    ' punches "In/Out" when the employee has an earlier punch.
                    ObjDirection = ""
                ElseIf DeviceDirection = "inout" Then
                    ' For "inout" devices the direction reported with the log is used as is.
                    ObjDirection = objDeviceLogs.DeviceDirection
                End If
            End If
            objdr.Close()

            ''''''''''''''''''check if log already exists 


            objOLEDBCommandDeviceLogsSelect = New OleDbCommand("Select 1 from DeviceLogs where UserId=? and LogDate=?")
            ' The trimmed device code and the date string form the duplicate key. The insert and
            ' the cleanup below use the same two values, so they must stay identical.
            AddCommandParameter(objOLEDBCommandDeviceLogsSelect, Trim(objDeviceLogs.DeviceEmpCode))
            AddCommandParameter(objOLEDBCommandDeviceLogsSelect, objDeviceLogs.LogDateInString)
            objOLEDBDIDeviceLogs = MyExecuteReader(objOLEDBCommandDeviceLogsSelect)

            If Not objOLEDBDIDeviceLogs.Read Then
                objOLEDBDIDeviceLogs.Close()

                objOLEDBCommandDeviceLogs = New OleDbCommand("Insert into DeviceLogs(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode,c1) values(?,?,?,?,?,?,?)")
                AddCommandParameter(objOLEDBCommandDeviceLogs, objDeviceLogs.DeviceId)
                AddCommandParameter(objOLEDBCommandDeviceLogs, objDeviceLogs.LogDateInString)
                AddCommandParameter(objOLEDBCommandDeviceLogs, Trim(objDeviceLogs.DeviceEmpCode))
                AddCommandParameter(objOLEDBCommandDeviceLogs, ObjDirection)
                AddCommandParameter(objOLEDBCommandDeviceLogs, objDeviceLogs.DownloadDate)
                AddCommandParameter(objOLEDBCommandDeviceLogs, objDeviceLogs.WorkCode)
                ' c1 keeps the direction the log itself reported, while Direction holds the
                ' resolved one. For example, a device fixed to "in" that sends "out" stores
                ' Direction "in" and c1 "out".
                AddCommandParameter(objOLEDBCommandDeviceLogs, objDeviceLogs.DeviceDirection)
                MyExecuteNonQuery(objOLEDBCommandDeviceLogs)
                '''''''''''''delete duplicate logs from device logs
                objOLEDBCommandDeviceLogsDelete = New OleDbCommand("Select DeviceLogId from DeviceLogs where UserId=? and LogDate=? order by DeviceLogId desc")
                AddCommandParameter(objOLEDBCommandDeviceLogsDelete, Trim(objDeviceLogs.DeviceEmpCode))
                AddCommandParameter(objOLEDBCommandDeviceLogsDelete, objDeviceLogs.LogDateInString)
                objOLEDBDIDeviceLogsDelete = MyExecuteReader(objOLEDBCommandDeviceLogsDelete)

                ' Rows come newest first, so this first Read skips the highest DeviceLogId and the
                ' loop deletes every older row with the same key. For example, ids 10, 15 and 22
                ' leave only 22.
                objOLEDBDIDeviceLogsDelete.Read()

                While objOLEDBDIDeviceLogsDelete.Read()
                    Dim objOLEDBCommandDeviceLogsDeleteduplicate = New OleDbCommand("delete  from DeviceLogs where DeviceLogId=" & objOLEDBDIDeviceLogsDelete.Item("DeviceLogId"))
                    MyExecuteNonQuery(objOLEDBCommandDeviceLogsDeleteduplicate)
                End While
                objOLEDBDIDeviceLogsDelete.Close()






                ' The stamp is this log's date rather than the maximum, so when logs are sent out
                ' of chronological order the device keeps the date of whichever log was processed
                ' last.
                OLEDBCommandUpdateDeviceLastLogDownloadDate = New OleDbCommand("Update Devices set LastLogDownloadDate=?  where DeviceId= ?")
                AddCommandParameter(OLEDBCommandUpdateDeviceLastLogDownloadDate, objDeviceLogs.LogDateInString)
                AddCommandParameter(OLEDBCommandUpdateDeviceLastLogDownloadDate, objDeviceLogs.DeviceId)
                OLEDBDIUpdateDeviceLastLogDownloadDate = MyExecuteReader(OLEDBCommandUpdateDeviceLastLogDownloadDate)
                OLEDBDIUpdateDeviceLastLogDownloadDate.Close()
                objError = New ErrorObj
            Else
                objError = New ErrorObj
                objError.Message = "duplicate"
            End If

            '*****************************************Code to Insert punch time Details   
            Try
                ' Runs only for non-Oracle providers. Because the call sits outside the duplicate
                ' check, the duplicate case relies on the exact-time check inside the called
                ' method to avoid a second PunchTimeDetails row.
                If objOLEConnection.Provider <> "OraOLEDB.Oracle" Then
                    UploadLogsToPunchTimeDetailsTable(objDeviceLogs, ObjDirection, objError)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
            UnloadDB(True)
        Finally
            UnloadDB(True)

        End Try
    End Sub
    ''' <summary>
    ''' Writes one PunchTimeDetails row for a punch. It calls no setupDB, so it works on the
    ''' connection the caller has already set up, and it throws rather than reporting through
    ''' objError. A punch whose direction equals the employee's previous punch is dropped, so
    ''' repeated "in" or "out" entries are suppressed.
    ''' </summary>
    Public Shared Sub UploadLogsToPunchTimeDetailsTable(ByVal objDeviceLogs As Data.Master.DeviceLogs, ByVal PunchDirection As String, ByRef objError As ErrorObj)
        ' Ticket numbers are the trimmed device code left-padded with zeros to six characters, e.g.
        ' "123" becomes "000123"; longer codes are left unchanged.
        Dim TktNo As String = Trim(objDeviceLogs.DeviceEmpCode).PadLeft(6, "0")
        Dim DeviceSname As String = ""
        Dim DateString As String = objDeviceLogs.LogDateInString
        ' CDate parses the log's date string with the current culture. The resulting yyyy-MM-dd
        ' value is matched against a day, while DateString keeps the full timestamp for the
        ' exact-time checks.
        Dim DateStringYYYYMMDD As String = CDate(objDeviceLogs.LogDateInString).ToString("yyyy-MM-dd")
        Dim objLastPunch As OleDbCommand
        Dim objLastPunchDR As OleDbDataReader
        ' The earlier punch is taken with a strict "date<?", so a punch at the same instant is not
        ' its own predecessor.
        objLastPunch = New OleDbCommand("select top 1 INOUT from  PunchTimeDetails where  tktno=? and date<? order by date desc")
        AddCommandParameter(objLastPunch, TktNo)
        AddCommandParameter(objLastPunch, objDeviceLogs.LogDateInString)
        objLastPunchDR = MyExecuteReader(objLastPunch)
        If objLastPunchDR.Read Then 'If LogIn datema punch is there
            ' With no earlier punch, an empty direction stays empty rather than becoming "In/Out".
            If PunchDirection = "" Then
                PunchDirection = "In/Out"
            Else
                If objLastPunchDR("INOUT") = PunchDirection Then
                    Exit Sub
                End If
            End If
        End If
        objLastPunchDR.Close()
        Dim SnoNext As String = ""
        Dim objCheckSno As OleDbCommand
        Dim objCheckSnoDR As OleDbDataReader
        ' Convert with style 120 is SQL Server syntax. Cut to 11 characters it yields the date
        ' followed by a space, which SQL Server's equality ignores, so it matches the yyyy-MM-dd
        ' string.
        objCheckSno = New OleDbCommand("Select max(sno) from PunchTimeDetails where tktno=? and Convert(varchar(11), date, 120)=?")
        AddCommandParameter(objCheckSno, TktNo)
        AddCommandParameter(objCheckSno, DateStringYYYYMMDD)
        objCheckSnoDR = MyExecuteReader(objCheckSno)
        ' An aggregate query always returns one row. Max(sno) is NULL when the employee has no
        ' punch that day, which gives sno 1; otherwise it is the next number, so existing sno
        ' values 1, 2 and 3 give 4.
        If objCheckSnoDR.Read Then
            'Sno passes from Login Time
            If IsDBNull(objCheckSnoDR(0)) Then
                SnoNext = 1
            Else
                SnoNext = CInt(objCheckSnoDR(0)) + 1
            End If
            objCheckSnoDR.Close()
            Dim objCheckDevice As OleDbCommand
            Dim objCheckDeviceDR As OleDbDataReader
            objCheckDevice = New OleDbCommand("Select DeviceSName from Devices where DeviceId=?")
            AddCommandParameter(objCheckDevice, objDeviceLogs.DeviceId)
            objCheckDeviceDR = MyExecuteReader(objCheckDevice)
            ' If the device is not found, DeviceSname stays empty and an empty flag is stored.
            If objCheckDeviceDR.Read Then
                DeviceSname = objCheckDeviceDR(0)
            End If
            objCheckDeviceDR.Close()
            Dim objCheckPunchTime As OleDbCommand
            Dim objCheckPunchTimeDR As OleDbDataReader
            ' An exact tktno and timestamp match stops a resent log from producing a second row.
            objCheckPunchTime = New OleDbCommand("Select 1 from PunchTimeDetails where tktno=? and date=?")
            AddCommandParameter(objCheckPunchTime, TktNo)
            AddCommandParameter(objCheckPunchTime, objDeviceLogs.LogDateInString)

            objCheckPunchTimeDR = MyExecuteReader(objCheckPunchTime)
            If Not objCheckPunchTimeDR.Read Then
                Dim objInsertPunch As OleDbCommand

                ' hhmm, tmmm and hh_mm are fixed at 0. The remaining placeholders are bound in
                ' order: tktno, flag (the device short name), date, sno and INOUT.
                objInsertPunch = New OleDbCommand("Insert into PunchTimeDetails(tktno,hhmm,tmmm,hh_mm,flag,date,sno,INOUT) values(?," & 0 & "," & 0 & "," & 0 & ",?,?,?,?)")
                AddCommandParameter(objInsertPunch, TktNo)
                AddCommandParameter(objInsertPunch, DeviceSname)
                AddCommandParameter(objInsertPunch, DateString)
                AddCommandParameter(objInsertPunch, SnoNext)
                AddCommandParameter(objInsertPunch, PunchDirection)


                MyExecuteNonQuery(objInsertPunch)
            End If
            objCheckPunchTimeDR.Close()

        End If

    End Sub
    ''' <summary>
    ''' Reads a device's LastLogDownloadDate into the ByRef string, leaving it unchanged when no
    ''' device matches. A NULL column cannot convert to String, so it ends up as an error message.
    ''' Finally closes, disposes and clears the shared objOLEConnection, so the next caller must set
    ''' the connection up again.
    ''' </summary>
    Public Shared Sub GetLastLogDownloadDate(ByVal DeviceId As Integer, ByRef LastDownloadLogDate As String, ByRef objError As ErrorObj)
        Dim objOLEDBCommand As New OleDbCommand
        Try
            setupDB()
            Dim objOLEDBDR As OleDbDataReader

            objOLEDBCommand = New OleDbCommand("Select LastLogDownloadDate from Devices where DeviceId=" & DeviceId)
            objOLEDBDR = MyExecuteReader(objOLEDBCommand)

            If objOLEDBDR.Read Then
                LastDownloadLogDate = objOLEDBDR("LastLogDownloadDate")
            End If
        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objOLEConnection.State <> ConnectionState.Closed Then
                objOLEConnection.Close()
            End If
            objOLEConnection.Dispose()
            objOLEConnection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ByRef device from its Devices row and leaves it untouched when no row matches. The
    ''' Catch writes to objError.Message directly, so the caller must pass an existing ErrorObj.
    ''' </summary>
    Public Shared Sub GetDeviceDetailsById(ByRef objDevice As Data.Master.Device, ByRef objError As ErrorObj)

        Try
            setupDB()
            Dim objOLEDBDI As OleDbDataReader
            Dim objOLEDBCommand As New OleDbCommand

            objOLEDBCommand.CommandText = "select * from Devices where DeviceId= ?"
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceId)
            objOLEDBDI = MyExecuteReader(objOLEDBCommand)

            If (objOLEDBDI.Read()) Then
                objDevice.DeviceFName = objOLEDBDI("DeviceFName")
                objDevice.DeviceSName = objOLEDBDI("DeviceSName")
                objDevice.ConnectionType = objOLEDBDI("ConnectionType")
                objDevice.DeviceDirection = objOLEDBDI("DeviceDirection")
                objDevice.IpAddress = objOLEDBDI("IpAddress")
                objDevice.BaudRate = objOLEDBDI("BaudRate")
                objDevice.ComPort = objOLEDBDI("ComPort")
                objDevice.SerialNumber = objOLEDBDI("SerialNumber")
                objDevice.CommKey = objOLEDBDI("CommKey")
                objDevice.DeviceType = objOLEDBDI("DeviceType")
                objDevice.DeviceLocation = objOLEDBDI("DeviceLocation")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up a device id by short name on a local connection from setupDB1, executing the
    ''' command directly instead of through the shared helpers. The first matching row wins,
    ''' DeviceId is unchanged when none matches, and the local connection is closed and disposed in
    ''' Finally.
    ''' </summary>
    Public Shared Sub GetDeviceIdByName(ByVal DeviceName As String, ByRef DeviceId As Integer, ByRef objError As ErrorObj)
        Dim objOLEDBConnection As OleDbConnection
        Dim objOLEDBCommand As New OleDbCommand

        Try

            setupDB1(objOLEDBConnection)
            objOLEDBConnection.Open()


            Dim ObjOLEDBDI As OleDbDataReader
            objOLEDBCommand.CommandText = "select * from Devices where DeviceSName= ?"
            AddCommandParameter(objOLEDBCommand, DeviceName)
            objOLEDBCommand.Connection = objOLEDBConnection

            objOLEDBCommand.CommandText = RefineQueryForWeb(objOLEDBCommand.CommandText, objOLEDBConnection)
            ObjOLEDBDI = objOLEDBCommand.ExecuteReader

            If (ObjOLEDBDI.Read()) Then
                DeviceId = CInt(CStr(ObjOLEDBDI("DeviceId")))

            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objOLEDBConnection.State <> ConnectionState.Closed Then
                objOLEDBConnection.Close()
            End If
            objOLEDBConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one connectivity record. The four values are bound in the order of the column list,
    ''' and Status is only read.
    ''' </summary>
    Public Shared Sub AddDeviceConnectivityStatus(ByVal StatusDateTime As String, ByVal DeviceId As String, ByRef Status As String, ByVal ConnectedFrom As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objOLEDBDI As OleDbDataReader
            Dim objOLEDBCommand As New OleDbCommand

            objOLEDBCommand.CommandText = "Insert into DeviceConnectivityLogs(StatusDateTime,DeviceId,Status,ConnectedFrom) Values(?,?,?,?)"
            AddCommandParameter(objOLEDBCommand, StatusDateTime)
            AddCommandParameter(objOLEDBCommand, DeviceId)
            AddCommandParameter(objOLEDBCommand, Status)
            AddCommandParameter(objOLEDBCommand, ConnectedFrom)
            objOLEDBDI = MyExecuteReader(objOLEDBCommand)

            If (objOLEDBDI.Read()) Then
                DeviceId = objOLEDBDI("DeviceId")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub
    '*****************************code for auto upload device tb distribution for FPCount and FaceCount
    Public Shared Sub getFpAndFaceServerCount(ByVal EmployeeCodeInDevice As String, ByRef FpCount As String, ByRef FaceCount As String, ByRef objError As ErrorObj)
        Dim objOLEDBCommand As New OleDbCommand
        Try

            setupDB()
            Dim objOLEDBDI As OleDbDataReader

            objOLEDBCommand = New OleDbCommand(" SELECT top 9999999  EmployeesBio.EmployeeId,(Select Count(1) from EmployeesBio where EmployeesBio.EmployeeId=Employees.EmployeeId and BioType='Fingerprint') AS FPCount, (Select Count(1) from EmployeesBio where EmployeesBio.EmployeeId=Employees.EmployeeId and BioType='Face') AS FaceCount FROM EmployeesBio INNER JOIN Employees ON EmployeesBio.EmployeeId = Employees.EmployeeId where Employees.EmployeeCodeInDevice=? and RecordStatus=1")
            ' The Oracle form drops TOP, which Oracle SQL does not accept.
            If objOLEConnection.Provider = "OraOLEDB.Oracle" Then
                objOLEDBCommand = New OleDbCommand(" SELECT  EmployeesBio.EmployeeId,(Select Count(1) from EmployeesBio where EmployeesBio.EmployeeId=Employees.EmployeeId and BioType='Fingerprint') AS FPCount, (Select Count(1) from EmployeesBio where EmployeesBio.EmployeeId=Employees.EmployeeId and BioType='Face') AS FaceCount FROM EmployeesBio INNER JOIN Employees ON EmployeesBio.EmployeeId = Employees.EmployeeId where Employees.EmployeeCodeInDevice=? and RecordStatus=1")
            End If
            AddCommandParameter(objOLEDBCommand, EmployeeCodeInDevice)

            objOLEDBDI = MyExecuteReader(objOLEDBCommand)

            If objOLEDBDI.Read Then
                FpCount = objOLEDBDI("FPCount")
                FaceCount = objOLEDBDI("FaceCount")
            End If
        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            objOLEDBCommand.Dispose()
            If objOLEConnection.State <> ConnectionState.Closed Then
                objOLEConnection.Close()
            End If
            objOLEConnection.Dispose()
            objOLEConnection = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Saves only the parts that carry data: Password and Card are skipped when they are "" or "0",
    ''' Group when it is 0, fingerprints when the list is empty, and the face when it is empty. Each
    ''' template is replaced by a delete and an insert with the same key, so rows of other
    ''' BioVersion values are untouched.
    ''' </summary>
    Public Shared Sub SaveEmployeeBio(ByVal EmployeeId As Integer, ByVal Password As String, ByVal Card As String, ByVal Group As Integer, ByVal arrFP As ArrayList, ByVal Face As String, ByVal BioVer As String, ByRef objErrorObj As ErrorObj, Optional ByVal FromSensorId As Integer = -1)
        Try
            setupDB()
            Dim objCommand As OleDbCommand
            If Password <> "" And Password <> "0" Then
                objCommand = New OleDbCommand("Update Employees set EmployeeDevicePassword=? where EmployeeId=" & EmployeeId)
                AddCommandParameter(objCommand, Password)
                MyExecuteNonQuery(objCommand)

            End If
            If Card <> "" And Card <> "0" Then
                objCommand = New OleDbCommand("Update Employees set EmployeeRFIDNumber=? where EmployeeId=" & EmployeeId)
                AddCommandParameter(objCommand, Card)
                MyExecuteNonQuery(objCommand)
            End If
            If Group <> 0 Then
                objCommand = New OleDbCommand("Update Employees set EmployeeDeviceGroup='" & Group & "' where EmployeeId=" & EmployeeId)
                MyExecuteNonQuery(objCommand)

            End If
            If arrFP.Count > 0 Then
                Dim x As Integer = 0
                ' With the default FromSensorId of -1, each template is stored under its list
                ' index, so three templates get BioIds 0, 1 and 2. With a sensor id, only arrFP(0)
                ' is stored, under that id, because the loop exits after one pass.
                Dim BioId As Integer = FromSensorId
                While x < arrFP.Count
                    If FromSensorId = -1 Then
                        BioId = x
                    End If
                    objCommand = New OleDbCommand("Delete from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Fingerprint' and BioVersion=? and BioId=" & BioId)
                    AddCommandParameter(objCommand, BioVer)
                    MyExecuteNonQuery(objCommand)
                    Dim objCommandin = New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Fingerprint',?," & BioId & ",?)")
                    AddCommandParameter(objCommandin, BioVer)
                    AddCommandParameter(objCommandin, arrFP(x))
                    MyExecuteNonQuery(objCommandin)
                    x = x + 1
                    If FromSensorId <> -1 Then Exit While
                End While
            End If
            ' All face templates of this version are removed, and the new one is always stored
            ' under BioId 0.
            If Face <> "" Then
                objCommand = New OleDbCommand("Delete  from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Face' and BioVersion=?")
                AddCommandParameter(objCommand, BioVer)
                MyExecuteNonQuery(objCommand)
                objCommand = New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Face',?,0,?)")
                AddCommandParameter(objCommand, BioVer)
                AddCommandParameter(objCommand, Face)
                MyExecuteNonQuery(objCommand)
            End If

        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps a change history per device. The newest row (highest DeviceStatusId) is compared with
    ''' the new status: a different status adds a row, and the same status only refreshes that row's
    ''' LastDeviceStatusOn. For example, "Online" then "Offline" adds a row, and a second "Offline"
    ''' updates its time. The timestamp comes from this process's clock.
    ''' </summary>
    Public Shared Sub AddDeviceStatus(ByVal DeviceId As Integer, ByVal DeviceStatus As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objOLEDBDi As OleDbDataReader
            Dim objcmd As OleDbCommand
            Dim objcmdChange As OleDbCommand
            Dim objcmdAdd As OleDbCommand
            objcmd = New OleDbCommand(" select * from DevicesStatus where DeviceId=" & DeviceId & " order by DeviceStatusId desc")
            objOLEDBDi = MyExecuteReader(objcmd)
            If (objOLEDBDi.Read) Then
                If objOLEDBDi("DeviceStatus") <> DeviceStatus Then
                    objcmdChange = New OleDbCommand(" insert into DevicesStatus(DeviceId,DeviceStatus,LastDeviceStatusOn) values(" & DeviceId & ",?,'" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "')")
                    AddCommandParameter(objcmdChange, DeviceStatus)
                    MyExecuteNonQuery(objcmdChange)
                    objcmdChange.Dispose()
                Else
                    objcmdAdd = New OleDbCommand(" Update DevicesStatus set LastDeviceStatusOn='" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "' where DeviceStatusId=" & objOLEDBDi("DeviceStatusId"))
                    MyExecuteNonQuery(objcmdAdd)
                    objcmdAdd.Dispose()
                End If
            Else
                objcmdAdd = New OleDbCommand(" insert into DevicesStatus(DeviceId,DeviceStatus,LastDeviceStatusOn) values(" & DeviceId & ",?,'" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "')")
                AddCommandParameter(objcmdAdd, DeviceStatus)
                MyExecuteNonQuery(objcmdAdd)
                objcmdAdd.Dispose()
            End If

            objOLEDBDi.Close()
            objcmd.Dispose()

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' Validation runs before any connection is opened, and a non-empty message ends the call. Exit
    ''' Sub inside Try still runs Finally, so UnloadDB runs on that path too. objError must already
    ''' exist, because its Message is assigned directly.
    ''' </summary>
    Public Shared Sub AddDevice(ByRef LastAddedDeviceId As Integer, ByVal objDevice As Data.Master.Device, ByRef objError As ErrorObj)
        Try

            objError.Message = ValidateDevice(objDevice)
            If objError.Message <> "" Then Exit Sub

            setupDB()
            Dim objOLEDBCommand As OleDbCommand
            Dim objOLEDBDI As OleDbDataReader
            ' TransactionStamp and OpStamp start at '0' and LastPing at a fixed early date. The
            ' parameters are added in the order of the remaining placeholders, with DownLoadType
            ' inserted into the text.
            objOLEDBCommand = New OleDbCommand("Insert into Devices(DeviceFName,DeviceSName,SerialNumber,DeviceDirection,ConnectionType,IpAddress,BaudRate,ComPort,CommKey,TransactionStamp,OpStamp,LastPing,DeviceType,DownLoadType,TimeZone,DeviceLocation,TimeOut) values(?,?,?,?,?,?,?,?,?,'0','0','1900-01-01',?," & objDevice.DownLoadType & ",?,?,?)")
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceFName)
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceSName)
            AddCommandParameter(objOLEDBCommand, objDevice.SerialNumber)
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceDirection)
            AddCommandParameter(objOLEDBCommand, objDevice.ConnectionType)
            AddCommandParameter(objOLEDBCommand, objDevice.IpAddress)
            AddCommandParameter(objOLEDBCommand, objDevice.BaudRate)
            AddCommandParameter(objOLEDBCommand, objDevice.ComPort)
            AddCommandParameter(objOLEDBCommand, objDevice.CommKey)
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceType)
            AddCommandParameter(objOLEDBCommand, objDevice.TimeZone)
            AddCommandParameter(objOLEDBCommand, objDevice.DeviceLocation)
            AddCommandParameter(objOLEDBCommand, objDevice.TimeOut)
            MyExecuteNonQuery(objOLEDBCommand)
            ' The new id is taken as the largest DeviceId once the insert has finished.
            objOLEDBCommand = New OleDbCommand("Select max(DeviceId) From Devices")
            objOLEDBDI = MyExecuteReader(objOLEDBCommand)
            If (objOLEDBDI.Read()) Then
                LastAddedDeviceId = objOLEDBDI(0)
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' OLE DB binds parameters by position and ignores the "?" name, so the order of calls must
    ''' match the order of the placeholders. Nothing is stored as an empty string rather than NULL,
    ''' and AddWithValue infers the type from the value's runtime type.
    ''' </summary>
    Private Shared Sub AddCommandParameter(ByVal objCommand As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = String.Empty
        End If
        objCommand.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Copies one punch into a parallel database reached through OLE DB: the insert runs only when
    ''' the check query finds no row. A failure is reported in objError.
    ''' </summary>
    Public Shared Sub AddDeviceLogsToParallelDatabase(ByVal InsertQuery As String, ByVal CheckQuery As String, ByVal ConnectionString As String, ByRef objError As ErrorObj)
        Dim objConnection As New OleDbConnection(ConnectionString)
        ' The lambda creates commands bound to this connection, which lets the shared copy routine
        ' work without knowing the provider type.
        CopyLogToParallelDatabase(objConnection, Function(Sql) New OleDbCommand(Sql, objConnection), InsertQuery, CheckQuery, objError)
    End Sub

    ''' <summary>The same copy for a MySQL parallel database, reached through its ODBC driver.</summary>
    Public Shared Sub AddDeviceLogsToParallelMySqlDatabase(ByVal InsertQuery As String, ByVal CheckQuery As String, ByVal ConnectionString As String, ByRef objError As ErrorObj)
        Dim objConnection As New Odbc.OdbcConnection(ConnectionString)
        CopyLogToParallelDatabase(objConnection, Function(Sql) New Odbc.OdbcCommand(Sql, objConnection), InsertQuery, CheckQuery, objError)
    End Sub

    ''' <summary>
    ''' Works on either provider through late-bound Object calls. Both queries are complete SQL
    ''' supplied by the caller, with no parameters added. If the check query returns any row, the
    ''' punch counts as already copied. The reader is closed before the insert, because both
    ''' providers normally allow only one open reader per connection. The Catch writes to
    ''' objError.Message directly, so objError must exist, and Finally closes the connection whether
    ''' or not the copy succeeded.
    ''' </summary>
    Private Shared Sub CopyLogToParallelDatabase(ByVal objConnection As Object, ByVal NewCommand As Func(Of String, Object), ByVal InsertQuery As String, ByVal CheckQuery As String, ByRef objError As ErrorObj)
        Try
            objConnection.Open()
            Dim objReader As Object = NewCommand(CheckQuery).ExecuteReader()
            Dim IsCopied As Boolean = objReader.Read()
            objReader.Close()
            If Not IsCopied Then NewCommand(InsertQuery).ExecuteNonQuery()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            objConnection.Close()
        End Try
    End Sub

End Class
