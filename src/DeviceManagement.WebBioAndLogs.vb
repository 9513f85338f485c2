Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities
Imports System.Web
Partial Public Class DeviceManagement
    Inherits DatabaseConnection
    ''' <summary>
    ''' Every parameter value in this class passes through here: Convert.ToString turns Nothing or
    ''' DBNull into an empty string, so the OleDb parameters below are always bound to a String and
    ''' never to Nothing.
    ''' </summary>
    Private Shared Function AsText(ByVal value As Object) As String
        Return Convert.ToString(value)
    End Function
    ''' <summary>
    ''' Writes one employee's device details and biometric templates into Employees and EmployeesBio
    ''' on one connection. Each Employees column is changed by its own UPDATE, and only when its
    ''' argument is not a blank marker. No transaction is opened, so updates that ran before a
    ''' failure stay written. Failures are only reported by setting Message on the caller's
    ''' ErrorObj, so that object must already exist when this is called.
    ''' </summary>
    Public Shared Sub SaveEmployeeBioForWeb(ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal Card As String, ByVal Group As Integer, ByVal arrFP As ArrayList, ByVal Face As String, ByVal BioVer As String, ByRef objErrorObj As ErrorObj, Optional ByVal FromSensorId As Integer = -1)
        Dim oOleDbConnection As New OleDbConnection
        Try
            setupDB1(oOleDbConnection)
            oOleDbConnection.Open()
            Dim oOleDbCommand As OleDbCommand
            ' An empty name leaves the stored name unchanged rather than blanking it.
            If Not EmployeeName = "" Then
                oOleDbCommand = New OleDbCommand("Update Employees set EmployeeName=? where EmployeeId=" & EmployeeId)
                oOleDbCommand.Parameters.AddWithValue("?", AsText(EmployeeName))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
            End If
            ' An empty string or "0" means no password was sent, so the stored one is kept.
            If Not (Password = "" Or Password = "0") Then
                oOleDbCommand = New OleDbCommand("Update Employees set EmployeeDevicePassword=? where EmployeeId=" & EmployeeId)
                oOleDbCommand.Parameters.AddWithValue("?", AsText(Password))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
            End If
            ' An empty string, "0" or "[0000000000]" counts as no card, and the stored card number
            ' is kept.
            If Not (Card = "" Or Card = "0" Or Card = "[0000000000]") Then
                oOleDbCommand = New OleDbCommand("Update Employees set EmployeeRFIDNumber=? where EmployeeId=" & EmployeeId)
                oOleDbCommand.Parameters.AddWithValue("?", AsText(Card))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
            End If
            ' A group of 0 leaves EmployeeDeviceGroup as it is. The number is written inside
            ' quotes as a literal, not as a parameter.
            If Not Group = 0 Then
                oOleDbCommand = New OleDbCommand("Update Employees set EmployeeDeviceGroup='" & Group & "' where EmployeeId=" & EmployeeId)
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
            End If
            ' Each fingerprint is stored as a delete followed by an insert keyed on employee,
            ' BioVersion and BioId, so a slot is replaced rather than duplicated. With
            ' FromSensorId left at -1, item i goes to BioId i; for example, three items become
            ' BioIds 0, 1 and 2. With any other FromSensorId, only arrFP(0) is stored, under that
            ' id, and the loop stops after one pass. A Nothing list throws here and ends up in the
            ' error message.
            If arrFP.Count > 0 Then
                Dim i As Integer = 0
                Dim TempBioId As Integer = FromSensorId
                Do While i < arrFP.Count
                    If FromSensorId = -1 Then
                        TempBioId = i
                    End If
                    oOleDbCommand = New OleDbCommand("Delete from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Fingerprint' and BioVersion=? and BioId=" & TempBioId)
                    oOleDbCommand.Parameters.AddWithValue("?", AsText(BioVer))
                    oOleDbCommand.CommandType = CommandType.Text
                    oOleDbCommand.Connection = oOleDbConnection
                    oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                    oOleDbCommand.ExecuteNonQuery()
                    oOleDbCommand = New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Fingerprint',?," & TempBioId & ",?)")
                    oOleDbCommand.Parameters.AddWithValue("?", AsText(BioVer))
                    oOleDbCommand.Parameters.AddWithValue("?", AsText(arrFP.Item((i))))
                    oOleDbCommand.CommandType = CommandType.Text
                    oOleDbCommand.Connection = oOleDbConnection
                    oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                    oOleDbCommand.ExecuteNonQuery()
                    oOleDbCommand.Dispose()
                    i = i + 1
                    ' Only one template is written when a specific sensor slot was given.
                    If FromSensorId <> -1 Then
                        Exit Do
                    End If
                Loop
            End If
            ' Unlike fingerprints, every Face row for this employee and version is deleted
            ' whatever its BioId, and the single new face is always stored as BioId 0.
            If Not Face = "" Then
                oOleDbCommand = New OleDbCommand("Delete  from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Face' and BioVersion=?")
                oOleDbCommand.Parameters.AddWithValue("?", AsText(BioVer))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
                oOleDbCommand = New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Face',?,0,?)")
                oOleDbCommand.Parameters.AddWithValue("?", AsText(BioVer))
                oOleDbCommand.Parameters.AddWithValue("?", AsText(Face))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()
            End If
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            ' The connection is closed and disposed on both the success path and the error path.
            If oOleDbConnection.State <> ConnectionState.Closed Then
                oOleDbConnection.Close()
            End If
            oOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Stores a single punch in the DeviceLogs table unless a row for the same UserId and LogDate
    ''' already exists. Afterwards objError is always a fresh ErrorObj: an empty Message means the
    ''' row was inserted, "duplicate" means it was skipped, and any other text is the exception
    ''' message.
    ''' </summary>
    Public Shared Sub AddDeviceLogsForWeb(ByVal objDeviceLogs As DeviceLogs, ByRef objError As ErrorObj)
        Dim oOleDbConnection As New OleDbConnection
        Dim InOutIO As String
        Try
            setupDB1(oOleDbConnection)
            oOleDbConnection.Open()
            Dim oOleDbDataReader As OleDbDataReader
            Dim objCmd As OleDbCommand
            ' The device's configured direction decides what goes into the Direction column. "in"
            ' and "out" are fixed, "altinout" stores an empty string, and "inout" takes the
            ' direction carried by the punch. For an unknown device or any other value, InOutIO
            ' stays unset, and AsText stores it as an empty string.
            objCmd = New OleDbCommand("Select DeviceDirection from Devices where DeviceId=" & objDeviceLogs.DeviceId)
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = oOleDbConnection
            objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, oOleDbConnection)
            oOleDbDataReader = objCmd.ExecuteReader
            If oOleDbDataReader.Read Then
                Dim Direction As Object
                Direction = oOleDbDataReader("DeviceDirection")
                If (Direction = "in") Then
                    InOutIO = "in"
                ElseIf (Direction = "out") Then
                    InOutIO = "out"
                ElseIf (Direction = "altinout") Then
                    InOutIO = ""
                ElseIf (Direction = "inout") Then
                    InOutIO = objDeviceLogs.DeviceDirection
                End If
            End If
            objCmd.Dispose()
            oOleDbDataReader.Close()
            Dim oOleDbCommand As OleDbCommand
            ' This duplicate check matches on employee code and timestamp only, so the same punch
            ' arriving from a different device still counts as a duplicate.
            oOleDbCommand = New OleDbCommand("Select 1 from DeviceLogs where UserId=? and LogDate='" & objDeviceLogs.LogDateInString & "'")
            oOleDbCommand.Parameters.AddWithValue("?", AsText(Trim(objDeviceLogs.DeviceEmpCode)))
            oOleDbCommand.CommandType = CommandType.Text
            oOleDbCommand.Connection = oOleDbConnection
            oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
            Dim dr As OleDbDataReader
            dr = oOleDbCommand.ExecuteReader
            If dr.Read = False Then
                oOleDbCommand.Dispose()
                dr.Close()
                oOleDbCommand = New OleDbCommand("Insert into DeviceLogs(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode,c1) values(" & objDeviceLogs.DeviceId & ",'" & objDeviceLogs.LogDateInString & "',?,?,'" & objDeviceLogs.DownloadDate & "',?,?)")
                oOleDbCommand.Parameters.AddWithValue("?", AsText(Trim(objDeviceLogs.DeviceEmpCode)))
                oOleDbCommand.Parameters.AddWithValue("?", AsText(InOutIO))
                oOleDbCommand.Parameters.AddWithValue("?", AsText(objDeviceLogs.WorkCode))
                oOleDbCommand.Parameters.AddWithValue("?", AsText(objDeviceLogs.DeviceDirection))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                oOleDbCommand.ExecuteNonQuery()
                oOleDbCommand.Dispose()

                ' The rows are read newest first. The bare Read below skips the highest
                ' DeviceLogId, and the loop deletes every older row for the same user and time.
                ' This way exactly one row is left even if another copy was written between the
                ' check and the insert.
                oOleDbCommand = New OleDbCommand("Select DeviceLogId from DeviceLogs where UserId=? and LogDate='" & objDeviceLogs.LogDateInString & "'  order by DeviceLogId desc")
                oOleDbCommand.Parameters.AddWithValue("?", AsText(Trim(objDeviceLogs.DeviceEmpCode)))
                oOleDbCommand.CommandType = CommandType.Text
                oOleDbCommand.Connection = oOleDbConnection
                oOleDbCommand.CommandText = RefineQueryForWeb(oOleDbCommand.CommandText, oOleDbConnection)
                dr = oOleDbCommand.ExecuteReader
                dr.Read()
                While dr.Read
                    Dim oOleDbCommandDelete As OleDbCommand
                    oOleDbCommandDelete = New OleDbCommand("delete  from DeviceLogs where DeviceLogId=" & dr.Item("DeviceLogId"))
                    oOleDbCommandDelete.CommandType = CommandType.Text
                    oOleDbCommandDelete.Connection = oOleDbConnection
                    oOleDbCommandDelete.CommandText = RefineQueryForWeb(oOleDbCommandDelete.CommandText, oOleDbConnection)
                    oOleDbCommandDelete.ExecuteNonQuery()
                    oOleDbCommandDelete.Dispose()
                End While
                oOleDbCommand.Dispose()
                dr.Close()
                Dim oOleDbCommand2 As OleDbCommand
                ' The device's LastLogDownloadDate is set to this punch's timestamp, not to the
                ' download time.
                oOleDbCommand2 = New OleDbCommand("Update Devices set LastLogDownloadDate='" & objDeviceLogs.LogDateInString & "'  where DeviceId= " & objDeviceLogs.DeviceId & "")
                oOleDbCommand2.CommandType = CommandType.Text
                oOleDbCommand2.Connection = oOleDbConnection
                oOleDbCommand2.CommandText = RefineQueryForWeb(oOleDbCommand2.CommandText, oOleDbConnection)
                Dim objDataReader As OleDbDataReader
                objDataReader = oOleDbCommand2.ExecuteReader
                objDataReader.Close()
                oOleDbCommand2.Dispose()
                objError = New ErrorObj
            Else
                objError = New ErrorObj
                objError.Message = "duplicate"
            End If
        Catch ex As Exception
            objError = New ErrorObj()
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If oOleDbConnection.State <> ConnectionState.Closed Then
                oOleDbConnection.Close()
            End If
            oOleDbConnection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Parses a batch of tab-separated punch lines from a device and inserts each one into a
    ''' per-month table named DeviceLogs_ followed by the month and year. Employees not yet known
    ''' are created along the way. isDirty becomes True once any insert succeeds. On a row error,
    ''' strData is overwritten with that raw line. A primary-key clash is treated as an
    ''' already-stored punch and skipped, while any other insert error ends the batch with
    ''' objErrorObj set.
    ''' </summary>
    Public Shared Sub AddDeviceLogsForWebMonthwise(ByVal DeviceId As Integer, ByRef strData As String, ByRef isDirty As Boolean, ByRef objErrorObj As ErrorObj, ByVal oParallelDatabaseDetails As ParallelDatabaseDetails)
        isDirty = False
        ' Split below is given a String where a Char array is expected, so only its first
        ' character, the carriage return, separates rows. Any line feed left at the start of a row
        ' is stripped from the employee code further down.
        strData = strData.Replace(vbLf, vbCrLf)
        Dim sArray1() As String = strData.Split(vbCrLf)
        Dim sArray() As String
        Dim i As Integer
        Dim oDeviceLogs As DeviceLogs
        Dim oOleDbConnection As New OleDbConnection

        Dim nMonth As Integer = 0
        Dim nYear As Integer = 0
        Dim nsqlStr As String

        Dim sTemp, sTemp3, sDirection, nsqlStr2 As String

        Try
            setupDB1(oOleDbConnection)
            oOleDbConnection.Open()
            Dim oOleDbDataReader As OleDbDataReader
            Dim objCmd As OleDbCommand

            Dim sTempDirection As String = ""
            Dim sMonth As Integer
            Dim sTableName, sTemp2 As String

            ' The loop stops one element short of the end, so the piece after the final line break
            ' is never processed.
            For i = 0 To sArray1.Length - 2
                sArray1(i) = sArray1(i).Replace(vbTab, vbTab)
                ' Expected fields are: 0 employee code, 1 timestamp, 2 punch state, 3 an extra
                ' value, and 4 the work code. Fields 3 and 4 may be missing. A missing field 2 or
                ' a timestamp that CDate cannot parse throws to the outer handler, which closes
                ' the connection and ends the whole batch.
                sArray = sArray1(i).Split(vbTab)
                oDeviceLogs = New DeviceLogs
                objErrorObj = New ErrorObj
                oDeviceLogs.DeviceId = DeviceId
                oDeviceLogs.DeviceDirection = "altinout"
                oDeviceLogs.DeviceEmpCode = Trim(sArray(0))
                oDeviceLogs.DeviceEmpCode = oDeviceLogs.DeviceEmpCode.Replace(vbLf, "")

                ' The timestamp is normalised to yyyy-MM-dd HH:mm:ss text. That text is inlined
                ' into the INSERT and also parsed again below to find the month.
                oDeviceLogs.LogDateInString = CDate(sArray(1)).ToString("yyyy-MM-dd HH:mm:ss")

                sTempDirection = sArray(2)
                oDeviceLogs.PunchDirectionId = sTempDirection
                ' Only a punch state of exactly "0" is treated as in; every other value, such as
                ' "1" or "4", becomes out.
                If (sTempDirection = "0") Then
                    oDeviceLogs.DeviceDirection = "in"
                Else
                    oDeviceLogs.DeviceDirection = "out"
                End If

                sTemp = ""
                sTemp3 = ""
                ' The raw punch state goes into C4 and field 3 into C5. An index error on a short
                ' row just leaves these empty.
                Try
                    sTemp = sArray(2)
                Catch ex As Exception
                    sTemp = ""
                End Try
                Try
                    sTemp3 = sArray(3)
                Catch ex As Exception
                    sTemp3 = ""
                End Try
                Try
                    ' If the row has no fifth field, the work code defaults to "0".
                    oDeviceLogs.WorkCode = Trim(sArray(4))
                Catch ex As Exception
                    oDeviceLogs.WorkCode = "0"
                End Try

                oDeviceLogs.DeviceId = DeviceId
                oDeviceLogs.DownloadDate = Now.ToString("yyyy-MM-dd HH:mm:ss")


                ' This follows the same direction rule as AddDeviceLogsForWeb. sDirection is
                ' declared outside the loop, so for an unmatched device or an unknown setting it
                ' keeps the previous row's value, or stays Nothing on the first row.
                objCmd = New OleDbCommand("Select DeviceDirection from Devices where DeviceId=" & oDeviceLogs.DeviceId)
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = oOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, oOleDbConnection)
                oOleDbDataReader = objCmd.ExecuteReader
                If oOleDbDataReader.Read Then
                    Dim Direction As Object
                    Direction = oOleDbDataReader("DeviceDirection")
                    If (Direction = "in") Then
                        sDirection = "in"
                    ElseIf (Direction = "out") Then
                        sDirection = "out"
                    ElseIf (Direction = "altinout") Then
                        sDirection = ""
                    ElseIf (Direction = "inout") Then
                        sDirection = oDeviceLogs.DeviceDirection
                    End If
                End If
                objCmd.Dispose()
                oOleDbDataReader.Close()



                ' The table is only created when the month or year differs from the previous
                ' row's. Rows from March, then March, then April try to create a table twice: once
                ' for month 3 and once for month 4. Rows that go back and forth between months
                ' retry the creation at each switch.
                If Not (nMonth = CDate(oDeviceLogs.LogDateInString).Month) Or Not (nYear = CDate(oDeviceLogs.LogDateInString).Year) Then
                    nMonth = Convert.ToDateTime(oDeviceLogs.LogDateInString).Month
                    nYear = Convert.ToDateTime(oDeviceLogs.LogDateInString).Year

                    ' The month is not zero-padded, so March gives DeviceLogs_3_ followed by the
                    ' year.
                    sTemp2 = nMonth & "_" & nYear

                    sTableName = "DeviceLogs_" & sTemp2

                    Try
                        Dim oOleDbCommand As OleDbCommand
                        oOleDbCommand = New OleDbCommand
                        ' Each case builds the same columns in a different SQL dialect, with
                        ' (UserId, LogDate) as the primary key. That key is what makes a repeated
                        ' punch fail on insert. For any other DBTypeCode the command text stays
                        ' empty and the execute throws.
                        Select Case DBTypeCode
                            Case "123"
                                nsqlStr = "CREATE TABLE " & sTableName & " (DeviceLogId NUMBER(10,0) NOT NULL ENABLE, DownloadDate DATE, DeviceId NUMBER(10,0), UserId VARCHAR2(50) NOT NULL,LogDate DATE,Direction VARCHAR2(100),AttDirection VARCHAR2(255),C1 VARCHAR2(255),C2 VARCHAR2(255),C3 VARCHAR2(255),C4 VARCHAR2(255),C5 VARCHAR2(255),C6 VARCHAR2(255),C7 VARCHAR2(255),WorkCode VARCHAR2(100),Constraint " & sTableName & "_PK Primary Key (UserId, LogDate))"
                                oOleDbCommand.CommandText = nsqlStr
                            Case "789"
                                nsqlStr = "CREATE TABLE " & sTableName & " (DeviceLogId int IDENTITY(1,1) NOT NULL, DownloadDate datetime NULL, DeviceId int NULL, UserId nvarchar(50) NOT NULL,LogDate datetime NOT NULL,Direction nvarchar(100),AttDirection nvarchar(255),C1 nvarchar(255),C2 nvarchar(255),C3 nvarchar(255),C4 nvarchar(255),C5 nvarchar(255),C6 nvarchar(255),C7 nvarchar(255),WorkCode nvarchar(100),CONSTRAINT [PK_" & sTableName & "_1] PRIMARY KEY CLUSTERED ([UserId] ASC,[LogDate] ASC)WITH (PAD_INDEX = OFF, IGNORE_DUP_KEY = OFF) ON [PRIMARY]) ON [PRIMARY] "
                                oOleDbCommand.CommandText = nsqlStr
                            Case "319"
                                nsqlStr = "CREATE TABLE " & sTableName & " (DeviceLogId AUTOINCREMENT Not Null, DownloadDate Datetime, DeviceId Number, UserId Text(50) Not Null,LogDate Datetime Not Null,Direction Text(100),AttDirection Text(255),C1 Text(255),C2 Text(255),C3 Text(255),C4 Text(255),C5 Text(255),C6 Text(255),C7 Text(255),WorkCode Text(100),Constraint " & sTableName & "_PK Primary Key (UserId, LogDate))"
                                oOleDbCommand.CommandText = nsqlStr
                        End Select

                        oOleDbCommand.CommandType = CommandType.Text
                        oOleDbCommand.Connection = oOleDbConnection
                        ' A failure here is swallowed, so a table that already exists, or an
                        ' unsupported database type, does not stop the insert from being tried.
                        oOleDbCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        sMonth = 0
                    End Try
                End If

                nMonth = CDate(oDeviceLogs.LogDateInString).Month
                nYear = CDate(oDeviceLogs.LogDateInString).Year

                Try
                    ' Column mapping: Direction gets the device-derived direction, C1 the in/out
                    ' decided from the punch state, C4 the raw state, and C5 field 3. DeviceId,
                    ' LogDate and DownloadDate are inlined as text; the other values are
                    ' parameters.
                    nsqlStr2 = "Insert into " & sTableName & "(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode,C1,C4,C5) values(" & oDeviceLogs.DeviceId & ",'" & oDeviceLogs.LogDateInString & "',?,?,'" & oDeviceLogs.DownloadDate & "',?,?,?,?)"
                    objCmd = New OleDbCommand(nsqlStr2)
                    objCmd.Parameters.AddWithValue("?", AsText(Trim(oDeviceLogs.DeviceEmpCode)))
                    objCmd.Parameters.AddWithValue("?", AsText(sDirection))
                    objCmd.Parameters.AddWithValue("?", AsText(oDeviceLogs.WorkCode))
                    objCmd.Parameters.AddWithValue("?", AsText(oDeviceLogs.DeviceDirection))
                    objCmd.Parameters.AddWithValue("?", AsText(sTemp))
                    objCmd.Parameters.AddWithValue("?", AsText(sTemp3))
                    objCmd.CommandType = CommandType.Text
                    objCmd.Connection = oOleDbConnection
                    objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, oOleDbConnection)
                    objCmd.ExecuteNonQuery()
                    objCmd.Dispose()
                    isDirty = True

                    ' Each code that matches no EmployeeCodeInDevice gets a placeholder employee.
                    ' The device code is used as the name, the employee code and the device code.
                    ' It is filed under id 1 for company, department and category, with fixed
                    ' defaults for the rest. Dates and location come from whatever a new Employee
                    ' object holds.
                    objCmd = New OleDbCommand("Select EmployeeId From Employees Where EmployeeCodeInDevice=? ")
                    objCmd.Parameters.AddWithValue("?", AsText(Trim(oDeviceLogs.DeviceEmpCode)))
                    objCmd.CommandType = CommandType.Text
                    objCmd.Connection = oOleDbConnection
                    objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, oOleDbConnection)
                    oOleDbDataReader = objCmd.ExecuteReader
                    If oOleDbDataReader.Read = False Then
                        Dim objEmployee As New Employee
                        objEmployee.EmployeeCode = Trim(Trim(oDeviceLogs.DeviceEmpCode))
                        objEmployee.EmployeeName = Trim(Trim(oDeviceLogs.DeviceEmpCode))
                        objEmployee.DeviceCode = Trim(Trim(oDeviceLogs.DeviceEmpCode))
                        ' StringCode and NumericCode are filled from the employee code by this
                        ' helper before they are bound as the last two parameters.
                        CommonFunctions.BreakStringIntoStringandNumber(objEmployee.EmployeeCode, objEmployee.StringCode, objEmployee.NumericCode)
                        objEmployee.CompanySName = "Default"
                        objEmployee.CompanyId = 1
                        objEmployee.DepartmentSName = "Default"
                        objEmployee.DepartmentId = 1
                        objEmployee.CategorySName = "Default"
                        objEmployee.CategoryId = 1
                        objEmployee.EmployementType = "Permanent"
                        objEmployee.Gender = "Male"
                        objEmployee.Status = "Working"
                        objEmployee.Designation = ""
                        objEmployee.HolidayGroup = -1
                        objEmployee.Grade = ""
                        objEmployee.ShiftGroupId = 0
                        objEmployee.Team = ""
                        ' The five ? markers bind in this order: name, code, device code,
                        ' StringCode, NumericCode. This is why the AddWithValue calls below follow
                        ' that sequence.
                        Dim Query As String = "Insert into Employees(EmployeeName,EmployeeCode,Gender,CompanyId,DepartmentId,Designation,CategoryId,EmployementType,Status,DOJ,DOR,DOC,EmployeeCodeInDevice,StringCode,NumericCode,Location,Grade,Team,HolidayGroup,ShiftGroupId,ShiftRosterId,RecordStatus) values(?,?,'" & Trim(objEmployee.Gender) & "','" & objEmployee.CompanyId & "','" & objEmployee.DepartmentId & "','" & objEmployee.Designation & "','" & objEmployee.CategoryId & "','" & objEmployee.EmployementType & "','" & objEmployee.Status & "','" & objEmployee.DOJ.ToString("yyyy-MM-dd") & "','" & objEmployee.DOR.ToString("yyyy-MM-dd") & "','" & objEmployee.DOC.ToString("yyyy-MM-dd") & "',?,?,?,'" & objEmployee.Location & "','" & objEmployee.Grade & "','" & objEmployee.Team & "'," & objEmployee.HolidayGroup & "," & objEmployee.ShiftGroupId & "," & objEmployee.ShiftRosterId & ",1)"
                        Dim SaveQuery As OleDbCommand
                        SaveQuery = New OleDbCommand
                        SaveQuery.Parameters.AddWithValue("?", AsText(Trim(objEmployee.EmployeeName)))
                        SaveQuery.Parameters.AddWithValue("?", AsText(Trim(objEmployee.EmployeeCode)))
                        SaveQuery.Parameters.AddWithValue("?", AsText(Trim(objEmployee.DeviceCode)))
                        SaveQuery.Parameters.AddWithValue("?", AsText(objEmployee.StringCode))
                        SaveQuery.Parameters.AddWithValue("?", AsText(objEmployee.NumericCode))
                        SaveQuery.Connection = oOleDbConnection
                        SaveQuery.CommandText = RefineQueryForWeb(Query, oOleDbConnection)
                        SaveQuery.ExecuteNonQuery()
                        SaveQuery.Dispose()
                    End If
                    oOleDbDataReader.Close()
                    objCmd.Dispose()
                Catch ex As Exception
                    ' On any failure in the insert block, strData is set to the raw failing line,
                    ' which is the caller's only sign of which row was involved.
                    strData = sArray1(i)
                    ' The error text is matched case-insensitively. A primary-key clash clears the
                    ' message and moves on to the next row. Every other error keeps the prefixed
                    ' message and stops the loop, so the remaining rows are not processed.
                    If ex.Message.ToUpper.Contains("PRIMARY KEY") = True Then
                        objErrorObj = New ErrorObj
                        objErrorObj.Message = "PRIMARY KEY"
                        objErrorObj.Message = "" 'If duplicate then no need to upload it. we have to just ignore
                    Else
                        objErrorObj = New ErrorObj
                        objErrorObj.Message = "AddDeviceLogsToDB Web: " + ex.Message
                        Exit For
                    End If
                End Try

                ' Any nonzero flag also sends each punch to the parallel database, including rows
                ' skipped as duplicates. It is not reached for a row that ended the loop.
                If Not oParallelDatabaseDetails.IsParallelDatabaseDowload = 0 Then
                    DeviceManagement.UploadLogsToParallelDatabase(oDeviceLogs, oParallelDatabaseDetails, objErrorObj)
                End If
            Next
        Catch ex As Exception
            ' The error path cleans up and exits here, so the close below runs only when the loop
            ' finished or was left by Exit For.
            If oOleDbConnection.State <> ConnectionState.Closed Then
                oOleDbConnection.Close()
            End If
            oOleDbConnection.Dispose()
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddDeviceLogsToDB Web: " + ex.Message
            Exit Sub
        End Try

        If Not oOleDbConnection.State = ConnectionState.Closed Then
            oOleDbConnection.Close()
        End If
        oOleDbConnection.Dispose()
    End Sub
End Class
