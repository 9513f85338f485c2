' Reads a provider-specific settings file, builds an OLE DB connection for Access, SQL Server or
' Oracle, and runs the device-side data work against it: device lookups, operation and error logs,
' stamp updates, employee and biometric saves, and bulk imports of attendance logs into
' month-named tables. Each data method takes the settings file path, calls setupDB to get a fresh
' unopened connection, opens it, and runs commands. Most command text first passes through
' RefineQueryForWeb, and most text values are bound through AddTextParameter. setupDB also sets
' the shared DBTypeCode, which AddDeviceLogsForWebMonthwise later reads to choose its CREATE TABLE
' dialect. Failures are mostly caught and returned as the message of a ByRef ErrorObj rather than
' thrown.
Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.IO
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

''' <summary>
''' All members are Shared, so the only state kept between calls is the three shared fields below.
''' </summary>
Public Class ServiceManagement
    Public Shared objOleDBCommand As New OleDbCommand
    ''' <summary>
    ''' Serialises setupDB, so reading the settings file, setting DBTypeCode and building the
    ''' connection string happen as one step per caller.
    ''' </summary>
    Public Shared objLock As New Object
    ''' <summary>
    ''' Set by setupDB to "319" for Access, "789" for SQL Server or "123" for Oracle. Because it is
    ''' shared, it holds the value from the most recent setupDB call by any caller.
    ''' </summary>
    Public Shared DBTypeCode As String

    ''' <summary>
    ''' Reads the settings file top-down. The first line names the provider, and the lines after it
    ''' depend on that name. Access files hold the database path, a password flag and, only when the
    ''' flag is true, an encrypted password line. SQL Server files hold server, database,
    ''' authentication mode, user and encrypted password, in that order. Outputs for an unrecognised
    ''' provider are left as the caller passed them.
    ''' </summary>
    Protected Shared Sub GetDBSettings(ByRef Provider As String, ByRef Server As String, ByRef Database As String, ByRef Authentication As String, ByRef IsPasswordProtected As Boolean, ByRef User As String, ByRef password As String, ByRef Port As String, ByRef Service As String, ByVal sSource As String)
        Using sr As StreamReader = File.OpenText(sSource)
            sr.BaseStream.Seek(0, SeekOrigin.Begin)
            Provider = sr.ReadLine()
            If Provider = "MS Access" Then
                Database = sr.ReadLine()
                ' The line is converted to Boolean implicitly, so text such as "True", "False" or
                ' a number is accepted. Any other text throws, and the exception reaches the
                ' caller of setupDB.
                IsPasswordProtected = sr.ReadLine()
                If IsPasswordProtected = True Then
                    Dim objEncryption As New Encryption64
                    ' The stored password line is encrypted, and the shared Encryption64.Decrypt
                    ' turns it back into plain text using a fixed key string.
                    password = Encryption64.Decrypt(sr.ReadLine(), "ENCRYPTION_KEY_PLACEHOLDER")
                    objEncryption = Nothing
                End If
            ElseIf Provider = "MS SQL Server" Then
                ' Unlike the Access branch, this branch always reads a password line, even when
                ' the authentication mode makes it unused.
                Server = sr.ReadLine()
                Database = sr.ReadLine()
                Authentication = sr.ReadLine()
                User = sr.ReadLine()
                Dim objEncryption As New Encryption64
                password = Encryption64.Decrypt(sr.ReadLine(), "ENCRYPTION_KEY_PLACEHOLDER")
                objEncryption = Nothing
            ElseIf Provider = "Oracle" Then
                sr.BaseStream.Seek(0, SeekOrigin.Begin)
                Server = sr.ReadLine()
                Port = sr.ReadLine()
                Service = sr.ReadLine()
                User = sr.ReadLine()
                Dim objEncryption As New Encryption64
                password = Encryption64.Decrypt(sr.ReadLine(), "ENCRYPTION_KEY_PLACEHOLDER")
                objEncryption = Nothing
                sr.Close()
            End If
            sr.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Maps the provider name from the settings file to an OLE DB provider and a DBTypeCode, builds
    ''' the connection string, and replaces the caller's connection object through ByRef with a new,
    ''' unopened one. For an unrecognised provider no case matches, the connection string stays
    ''' unset, and the caller's later Open fails; that failure ends up in the caller's ErrorObj.
    ''' </summary>
    Protected Shared Sub setupDB(ByRef objOleDbConnection As OleDbConnection, ByVal sSource As String)
        Dim Server, Provider As String
        Dim Database As String
        Dim IsPasswordProtected As Boolean
        Dim ConnectionString As String
        Dim Port As String
        Dim Service As String
        Dim ProviderString As String
        Dim User, password, Authentication As String

        SyncLock objLock
            GetDBSettings(Provider, Server, Database, Authentication, IsPasswordProtected, User, password, Port, Service, sSource)
            Select Case Provider
                Case "MS Access"
                    DBTypeCode = "319"
                    ' PROCESSOR_ARCHITECTURE reflects the bitness of the running process. For
                    ' example, "AMD64" gives IndexOf 3, which selects the ACE provider, while
                    ' "x86" gives -1, which selects Jet. The check is "> 0", so only a "64" after
                    ' the first character counts.
                    If Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE").IndexOf("64") > 0 Then
                        Provider = "Microsoft.ACE.OLEDB.12.0"
                    Else
                        Provider = "Microsoft.Jet.OLEDB.4.0"
                    End If
                    ' An empty path in the settings file falls back to a default .mdb file in the
                    ' application's directory.
                    If Database = "" Then Database = My.Application.Info.DirectoryPath & "\eTimeTrackLite1.mdb"

                    If IsPasswordProtected = True Then
                        ' The Access password goes into the provider-specific "Jet OLEDB:Database
                        ' password" property; the unprotected form omits it entirely.
                        ConnectionString = "Provider=" & Provider & ";Data Source=" & Database & ";Jet OLEDB:Database password=" & password
                    Else
                        ConnectionString = "Provider=" & Provider & ";Data Source=" & Database
                    End If

                Case "MS SQL Server"
                    DBTypeCode = "789"
                    Provider = "sqloledb"
                    ' Any mode text other than exactly "Windows Authentication" is treated as SQL
                    ' login and sends uid and password.
                    If Not Authentication = "Windows Authentication" Then
                        ConnectionString = "Provider=" & Provider & ";Server=" & Server & ";database=" & Database & ";uid=" & User & ";password=" & password
                    Else
                        ConnectionString = "Provider=" & Provider & ";Server=" & Server & ";database=" & Database & ";Integrated Security  = true;" & "Integrated Security  = sspi "
                    End If
                    ' The pool size settings are added only for SQL Server. Both authentication
                    ' forms get them because they are appended after the If.
                    ConnectionString &= ";Min Pool Size=20; Max Pool Size=1000;"
                    ConnectionString &= "Incr Pool Size=10; Decr Pool Size=5;"
                Case "Oracle"
                    DBTypeCode = "123"
                    Provider = "OraOLEDB.Oracle"
                    ' The full TNS descriptor is built from the server, port and service values
                    ' and used directly as Data Source, so no local name lookup entry is needed.
                    ProviderString = "(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & Server & ")(PORT=" & Port & ")))(CONNECT_DATA=(SERVICE_NAME=" & Service & ")))"
                    ConnectionString = "Provider=" & Provider & ";User ID= " & User & ";password= " & password & ";Data Source= " & ProviderString

            End Select
            ' The connection is created here but not opened; each caller opens it and closes it in
            ' its own cleanup.
            objOleDbConnection = New OleDbConnection(ConnectionString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the first row of ParallelDatabaseDetails into the caller's object and leaves the
    ''' object untouched when the table is empty. objError must not be Nothing, because its message
    ''' is cleared before the Try. On failure, a new ErrorObj replaces the caller's. A NULL in any
    ''' column fails the conversion partway through, so the fields read before it stay set and the
    ''' error message is returned.
    ''' </summary>
    Public Shared Sub GetParallelDatabaseDetailsForWeb(ByRef objParallelDatabaseDetails As ParallelDatabaseDetails, ByRef objError As ErrorObj, ByVal sSource As String)
        objError.Message = ""
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbDataReader As OleDbDataReader
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandText = "select * from ParallelDatabaseDetails"
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            ' This query has no where clause or empty literals, so the call leaves it unchanged.
            ' It is kept so every query takes the same path.
            objOleDbCmd.CommandText = RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)

            objOleDbDataReader = objOleDbCmd.ExecuteReader()
            If objOleDbDataReader.Read Then
                objParallelDatabaseDetails.DatabaseName = objOleDbDataReader("DatabaseName")
                objParallelDatabaseDetails.DatabasePassword = objOleDbDataReader("DatabasePassword")
                objParallelDatabaseDetails.DatabaseType = objOleDbDataReader("DatabaseType")
                ' Only the user name is trimmed; this is the same value later passed to Trim again
                ' when the second connection string is built.
                objParallelDatabaseDetails.DatabaseUserName = Trim(objOleDbDataReader("DatabaseUserName"))
                objParallelDatabaseDetails.EmployeeCode = objOleDbDataReader("EmployeeCode")
                objParallelDatabaseDetails.IsReservedField1 = objOleDbDataReader("IsReservedField1")
                objParallelDatabaseDetails.IsReservedField2 = objOleDbDataReader("IsReservedField2")
                objParallelDatabaseDetails.Port = objOleDbDataReader("Port")
                objParallelDatabaseDetails.ReservedField1 = objOleDbDataReader("ReservedField1")
                objParallelDatabaseDetails.ReservedField1Value = objOleDbDataReader("ReservedField1Value")
                objParallelDatabaseDetails.ReservedField2 = objOleDbDataReader("ReservedField2")
                objParallelDatabaseDetails.ReservedField2Value = objOleDbDataReader("ReservedField2Value")
                objParallelDatabaseDetails.ServerName = objOleDbDataReader("ServerName")
                objParallelDatabaseDetails.Service = objOleDbDataReader("Service")
                objParallelDatabaseDetails.TableName = objOleDbDataReader("TableName")
                objParallelDatabaseDetails.WorkCode = objOleDbDataReader("WorkCode")
                objParallelDatabaseDetails.IsParallelDatabaseDowload = objOleDbDataReader("IsParallelDatabaseDowload")
                objParallelDatabaseDetails.LogTime = objOleDbDataReader("LogTime")
                objParallelDatabaseDetails.LogTimeFormat = objOleDbDataReader("LogTimeFormat")
                objParallelDatabaseDetails.LogDateTime = objOleDbDataReader("LogDateTime")
                objParallelDatabaseDetails.LogDateTimeFormat = objOleDbDataReader("LogDateTimeFormat")
                objParallelDatabaseDetails.LogDate = objOleDbDataReader("LogDate")
                objParallelDatabaseDetails.LogDateFormat = objOleDbDataReader("LogDateFormat")
                objParallelDatabaseDetails.Direction = objOleDbDataReader("Direction")
                objParallelDatabaseDetails.InValue = objOleDbDataReader("InValue")
                objParallelDatabaseDetails.OutValue = objOleDbDataReader("OutValue")
            End If
            objOleDbDataReader.Close()
            objOleDbCmd.Dispose()

        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            objOLEDBCommand.Dispose()
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' IsExists is only ever set to True, on a matching row, and is never reset to False. The
    ''' caller must therefore initialise it. The caller's ErrorObj must also exist, because the
    ''' Catch writes its message directly.
    ''' </summary>
    Public Shared Sub CheckExistenceOfDevice(ByVal SerialNumber As String, ByRef IsExists As Boolean, ByRef objErrorObj As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbDataReader As OleDbDataReader
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            objOleDbCmd.CommandText = "select * from Devices where SerialNumber= ?"
            objOleDbCmd.CommandText = ServiceManagement.RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)
            ' The serial number is bound to the single placeholder, so the serial text never
            ' becomes part of the SQL text.
            AddTextParameter(objOleDbCmd, SerialNumber, objOleDbConnection)
            objOleDbDataReader = objOleDbCmd.ExecuteReader()
            If objOleDbDataReader.Read Then
                IsExists = True
            End If
            objOleDbDataReader.Close()
            objOleDbCmd.Dispose()
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' DeviceId keeps the caller's value when no device has this serial. A NULL DeviceId fails
    ''' CInt, and that error lands in objError.
    ''' </summary>
    Public Shared Sub GetDeviceIdBySerialNumber(ByVal SerialNumber As String, ByRef DeviceId As Integer, ByRef objError As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbDataReader As OleDbDataReader
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            objOleDbCmd.CommandText = "select * from Devices where SerialNumber= ?"
            objOleDbCmd.CommandText = RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)
            AddTextParameter(objOleDbCmd, SerialNumber, objOleDbConnection)
            objOleDbDataReader = objOleDbCmd.ExecuteReader()
            If objOleDbDataReader.Read Then
                DeviceId = CInt(objOleDbDataReader("DeviceId"))
            End If
            objOleDbDataReader.Close()
            objOleDbCmd.Dispose()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Records an operation log only if no row already has the same serial number and executed-on
    ''' value. This makes repeated reports of the same operation insert once. The check and the
    ''' insert run on the same open connection.
    ''' </summary>
    Public Shared Sub AddDeviceOperationLogs(ByVal DeviceOperationLogCode As Integer, ByVal DeviceOperationLogExecutedOn As String, ByVal SerialNumber As String, ByRef objError As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objDataReader As OleDbDataReader
            Dim objCmd As New OleDbCommand("Select 1 from DeviceOperationLogs where SerialNumber=? and DeviceOperationLogExecutedOn=?")
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = objOleDbConnection
            objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
            AddTextParameter(objCmd, SerialNumber, objOleDbConnection)
            AddTextParameter(objCmd, DeviceOperationLogExecutedOn, objOleDbConnection)
            ' The reader from the existence check stays open until the end of the Try, while the
            ' insert below runs.
            objDataReader = objCmd.ExecuteReader
            objCmd.Dispose()
            If objDataReader.Read = False Then
                ' The code is an Integer, so it is concatenated as a numeric literal. The two
                ' placeholders follow the values list (executed-on, then serial), the reverse of
                ' the select above. OLE DB placeholders are positional, so the Add order below
                ' must match.
                Dim objCmd2 As New OleDbCommand("Insert into DeviceOperationLogs(DeviceOperationLogCode, DeviceOperationLogExecutedOn, SerialNumber) values(" & DeviceOperationLogCode & ",?,?)")
                objCmd2.CommandType = CommandType.Text
                objCmd2.Connection = objOleDbConnection
                objCmd2.CommandText = RefineQueryForWeb(objCmd2.CommandText, objOleDbConnection)
                AddTextParameter(objCmd2, DeviceOperationLogExecutedOn, objOleDbConnection)
                AddTextParameter(objCmd2, SerialNumber, objOleDbConnection)
                objCmd2.ExecuteNonQuery()
            End If
            objDataReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            objOLEDBCommand.Dispose()
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes device-reported employee data field by field, and each field is written only when it
    ''' carries a real value. Fingerprints are replaced per BioId and the face per BioVersion. There
    ''' is no transaction, so a failure partway leaves the earlier updates in place and reports only
    ''' the message.
    ''' </summary>
    Public Shared Sub SaveEmployeeBioForWeb(ByVal sSource As String, ByVal EmployeeId As Integer, ByVal EmployeeName As String, ByVal Password As String, ByVal Card As String, ByVal Group As Integer, ByVal arrFP As ArrayList, ByVal Face As String, ByVal BioVer As String, ByRef objErrorObj As ErrorObj, Optional ByVal FromSensorId As Integer = -1)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()

            If EmployeeName <> "" Then
                Dim objCmd As New OleDbCommand("Update Employees set EmployeeName=? where EmployeeId=" & EmployeeId)
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = objOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                AddTextParameter(objCmd, EmployeeName, objOleDbConnection)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
            End If
            ' "" and "0" both mean the device reported no password, so the stored one is kept.
            If Password <> "" And Password <> "0" Then
                Dim objCmd As New OleDbCommand("Update Employees set EmployeeDevicePassword=? where EmployeeId=" & EmployeeId)
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = objOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                AddTextParameter(objCmd, Password, objOleDbConnection)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
            End If
            ' "[0000000000]" is treated like "" and "0" as an empty card, so a blank card number
            ' never overwrites a stored one.
            If Card <> "" And Card <> "0" And Card <> "[0000000000]" Then
                Dim objCmd As New OleDbCommand("Update Employees set EmployeeRFIDNumber=? where EmployeeId=" & EmployeeId)
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = objOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                AddTextParameter(objCmd, Card, objOleDbConnection)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
            End If
            If Group <> 0 Then
                ' Group is an Integer, so it is written as a quoted literal instead of a
                ' parameter.
                Dim objCmd As New OleDbCommand("Update Employees set EmployeeDeviceGroup='" & Group & "' where EmployeeId=" & EmployeeId)
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = objOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
            End If
            ' With FromSensorId = -1, each template's list index becomes its BioId; for example,
            ' three templates are stored as BioId 0, 1 and 2. With FromSensorId = 5, only arrFP(0)
            ' is stored, as BioId 5, and the loop then exits.
            If arrFP.Count > 0 Then
                Dim i As Integer = 0
                Dim SensorId As Integer = FromSensorId
                While i < arrFP.Count
                    If FromSensorId = -1 Then
                        SensorId = i
                    End If
                    ' Deleting the row with the same employee, version and BioId before inserting
                    ' makes a resent template replace the old one instead of adding a duplicate.
                    Dim objCmd As New OleDbCommand("Delete from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Fingerprint' and BioVersion=? and BioId=" & SensorId)
                    objCmd.CommandType = CommandType.Text
                    objCmd.Connection = objOleDbConnection
                    objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                    AddTextParameter(objCmd, BioVer, objOleDbConnection)
                    objCmd.ExecuteNonQuery()
                    Dim objCmd2 As New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Fingerprint',?," & SensorId & ",?)")
                    objCmd2.CommandType = CommandType.Text
                    objCmd2.Connection = objOleDbConnection
                    objCmd2.CommandText = RefineQueryForWeb(objCmd2.CommandText, objOleDbConnection)
                    AddTextParameter(objCmd2, BioVer, objOleDbConnection)
                    ' Each ArrayList item is converted with CStr, so items must be strings or
                    ' convertible to them.
                    AddTextParameter(objCmd2, CStr(arrFP.Item(i)), objOleDbConnection)
                    objCmd2.ExecuteNonQuery()
                    objCmd2.Dispose()
                    i += 1
                    If FromSensorId <> -1 Then Exit While
                End While

            End If
            ' All face rows for this BioVersion are removed before the single new face is inserted
            ' with BioId 0.
            If Not Face = "" Then
                Dim objCmd As New OleDbCommand("Delete  from EmployeesBio where EmployeeId=" & EmployeeId & " and BioType='Face' and BioVersion=?")
                objCmd.CommandType = CommandType.Text
                objCmd.Connection = objOleDbConnection
                objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                AddTextParameter(objCmd, BioVer, objOleDbConnection)
                objCmd.ExecuteNonQuery()
                objCmd.Dispose()
                Dim objCmdFace As New OleDbCommand("Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" & EmployeeId & ",'Face',?,0,?)")
                objCmdFace.CommandType = CommandType.Text
                objCmdFace.Connection = objOleDbConnection
                objCmdFace.CommandText = RefineQueryForWeb(objCmdFace.CommandText, objOleDbConnection)
                AddTextParameter(objCmdFace, BioVer, objOleDbConnection)
                AddTextParameter(objCmdFace, Face, objOleDbConnection)
                objCmdFace.ExecuteNonQuery()
                objCmdFace.Dispose()
            End If
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the active (RecordStatus=1) employee whose device code matches the trimmed
    ''' DeviceCode, together with name and company. When there is none, it creates a default
    ''' employee named after the code. objError is always replaced with a fresh empty ErrorObj, so
    ''' any message the caller passed in is discarded.
    ''' </summary>
    Public Shared Sub getEmployeeIdbyDeviceCodeForWeb(ByVal sSource As String, ByVal DeviceCode As String, ByVal LoginUserId As Integer, ByRef EmployeeId As Integer, ByRef objError As ErrorObj, Optional ByRef EmployeeName As String = "", Optional ByRef CompanyId As Integer = 0)
        EmployeeId = 0
        objError = New ErrorObj()
        objError.Message = ""
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim cmd As New OleDbCommand("Select EmployeeId,CompanyId, EmployeeName From Employees Where EmployeeCodeInDevice=?  and RecordStatus=1 ")
            cmd.CommandType = CommandType.Text
            cmd.Connection = objOleDbConnection
            cmd.CommandText = RefineQueryForWeb(cmd.CommandText, objOleDbConnection)
            AddTextParameter(cmd, Trim(DeviceCode), objOleDbConnection)
            Dim objDataReader As OleDbDataReader = cmd.ExecuteReader()
            If objDataReader.Read Then
                EmployeeId = objDataReader.Item("EmployeeId")
                EmployeeName = objDataReader.Item("EmployeeName")
                CompanyId = objDataReader.Item("CompanyId")
            End If
            cmd.Dispose()
            ' EmployeeId is still 0 only when no active employee matched, and that is the case
            ' that triggers auto-creation.
            If EmployeeId = 0 Then
                Dim objEmployee As New Employee()
                'Make and save new employee

                objEmployee.EmployeeCode = Trim(DeviceCode)
                objEmployee.EmployeeName = Trim(DeviceCode)
                objEmployee.DeviceCode = Trim(DeviceCode)
                ' The code is passed with the StringCode and NumericCode fields, and the insert
                ' below stores both.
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

                ' This guard checks both EmployeeCode and EmployeeCodeInDevice, so a code already
                ' used as another active employee's EmployeeCode blocks creation. In that case
                ' EmployeeId is taken from the unsaved object, not the database. The placeholders
                ' are bound directly, without RefineQueryForWeb or the Oracle empty-value
                ' handling.
                Dim cmdEmployee As New OleDbCommand("Select EmployeeId From Employees Where ( EmployeeCode=  ? or EmployeeCodeInDevice=? ) and EmployeeId <> " & objEmployee.EmployeeId & " and RecordStatus=1 ", objOleDbConnection)
                cmdEmployee.Parameters.AddWithValue("?", Trim(objEmployee.EmployeeCode))
                cmdEmployee.Parameters.AddWithValue("?", Trim(objEmployee.DeviceCode))
                Dim OleDbDataReaderEmployee As OleDbDataReader
                OleDbDataReaderEmployee = cmdEmployee.ExecuteReader()
                If OleDbDataReaderEmployee.Read = False Then
                    ' Only name, code, device code and StringCode are placeholders, bound in that
                    ' order below. The other values are quoted literals from the object, with the
                    ' dates in yyyy-MM-dd form.
                    Dim strQuery As String = "Insert into Employees(EmployeeName,EmployeeCode,Gender,CompanyId,DepartmentId,Designation,CategoryId,EmployementType,Status,DOJ,DOR,DOC,EmployeeCodeInDevice,StringCode,NumericCode,Location,Grade,Team,HolidayGroup,ShiftGroupId,ShiftRosterId,RecordStatus) values(?,?,'" & Trim(objEmployee.Gender) & "','" & objEmployee.CompanyId & "','" & objEmployee.DepartmentId & "','" & objEmployee.Designation & "','" & objEmployee.CategoryId & "','" & objEmployee.EmployementType & "','" & objEmployee.Status & "','" & objEmployee.DOJ.ToString("yyyy-MM-dd") & "','" & objEmployee.DOR.ToString("yyyy-MM-dd") & "','" & objEmployee.DOC.ToString("yyyy-MM-dd") & "',?,?,'" & objEmployee.NumericCode & "','" & objEmployee.Location & "','" & objEmployee.Grade & "','" & objEmployee.Team & "'," & objEmployee.HolidayGroup & "," & objEmployee.ShiftGroupId & "," & objEmployee.ShiftRosterId & ",1)"
                    Dim cmdInsertEmployee As New OleDbCommand
                    cmdInsertEmployee.Connection = objOleDbConnection
                    cmdInsertEmployee.CommandText = RefineQueryForWeb(strQuery, objOleDbConnection)
                    AddTextParameter(cmdInsertEmployee, Trim(objEmployee.EmployeeName), objOleDbConnection)
                    AddTextParameter(cmdInsertEmployee, Trim(objEmployee.EmployeeCode), objOleDbConnection)
                    AddTextParameter(cmdInsertEmployee, Trim(objEmployee.DeviceCode), objOleDbConnection)
                    AddTextParameter(cmdInsertEmployee, objEmployee.StringCode, objOleDbConnection)
                    cmdInsertEmployee.ExecuteNonQuery()
                    cmdInsertEmployee.Dispose()
                    ' The new row's id is taken as the highest EmployeeId in the table right after
                    ' the insert.
                    Dim EmployeeIdStrQuery As String = "Select max(EmployeeId) From Employees"
                    Dim cmdEmployeeId As New OleDbCommand
                    cmdEmployeeId.Connection = objOleDbConnection
                    cmdEmployeeId.CommandText = RefineQueryForWeb(EmployeeIdStrQuery, objOleDbConnection)
                    Dim OleDbDataReaderEmployeeId As OleDbDataReader = cmdEmployeeId.ExecuteReader()
                    If OleDbDataReaderEmployeeId.Read Then
                        objEmployee.EmployeeId = CInt(OleDbDataReaderEmployeeId.Item(0))
                    End If
                End If
                EmployeeId = objEmployee.EmployeeId
            End If
            ' The lookup reader is closed only here, so it stays open across the auto-creation
            ' queries above.
            objDataReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            objOLEDBCommand.Dispose()
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one error row with all four values bound as text. CreatedDate arrives already as a
    ''' string, so its format is whatever the caller produced.
    ''' </summary>
    Public Shared Sub AddDeviceErrorMessage(ByVal SerialNumber As String, ByVal ErrorMessage As String, ByVal LogStream As String, ByVal CreatedDate As String, ByRef objError As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            objOleDbCmd.CommandText = "insert into DeviceErrorMessages(SerialNumber,ErrorMessage,LogStream,CreatedDate) values(?,?,?,?)"
            objOleDbCmd.CommandText = ServiceManagement.RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)
            AddTextParameter(objOleDbCmd, SerialNumber, objOleDbConnection)
            AddTextParameter(objOleDbCmd, ErrorMessage, objOleDbConnection)
            AddTextParameter(objOleDbCmd, LogStream, objOleDbConnection)
            AddTextParameter(objOleDbCmd, CreatedDate, objOleDbConnection)
            objOleDbCmd.ExecuteNonQuery()
            objOleDbCmd.Dispose()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' OpStamp is only read, despite being ByRef. A serial number with no matching device updates
    ''' nothing and reports no error.
    ''' </summary>
    Public Shared Sub UpdateDeviceOpStampBySerialNumber(ByVal SerialNumber As String, ByRef OpStamp As String, ByRef objErrorObj As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            objOleDbCmd.CommandText = "Update Devices set OpStamp=? where SerialNumber= ?"
            objOleDbCmd.CommandText = ServiceManagement.RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)
            AddTextParameter(objOleDbCmd, OpStamp, objOleDbConnection)
            AddTextParameter(objOleDbCmd, SerialNumber, objOleDbConnection)
            objOleDbCmd.ExecuteNonQuery()
            objOleDbCmd.Dispose()
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Parses a block of tab-separated punch lines and inserts each into a table named after the
    ''' punch's month and year, creating that table whenever the month changes. It auto-creates
    ''' unknown employees and optionally copies each log to a second database. isDirty reports
    ''' whether at least one insert succeeded. On an error, strData returns the raw line that
    ''' failed.
    ''' </summary>
    Public Shared Sub AddDeviceLogsForWebMonthwise(ByVal DeviceId As Integer, ByRef strData As String, ByRef isDirty As Boolean, ByRef objErrorObj As ErrorObj, ByVal oParallelDatabaseDetails As ParallelDatabaseDetails, ByVal sSource As String)

        Dim objOleDbConnection As New OleDbConnection
        Dim sptable As String
        isDirty = False
        ' Bare LFs become CRLF and the text is split on CR, so each piece after the first starts
        ' with an LF. The loop stops one short of the last piece. For example, "A" LF "B" LF
        ' becomes pieces "A", LF+"B" and LF, so A and B are processed. Without the final LF, B is
        ' the last piece and is skipped.
        strData = strData.Replace(Chr(10), vbNewLine)
        Dim sData() As String = strData.Split(vbCr)
        Dim i As Integer
        Dim curMonth As Integer = 0
        Dim curYear As Integer = 0
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim DeviceDirection As String = ""
            For i = 0 To sData.Length - 2
                sData(i) = sData(i).Replace(Chr(9), vbTab)
                Dim arrCells() As String = sData(i).Split(vbTab)
                ' Blank pieces and pieces without a tab split into one cell and are skipped.
                ' Otherwise the cells are: 0 = device employee code, 1 = date-time, 2 = direction
                ' code, 3 = stored as C5, 4 = work code.
                If arrCells.Length > 1 Then
                    Dim myDeviceLogs As New DeviceLogs
                    ' A fresh ErrorObj per row means a message left by an earlier row, or by its
                    ' parallel upload, is cleared by the next row.
                    objErrorObj = New ErrorObj
                    myDeviceLogs.DeviceId = DeviceId
                    myDeviceLogs.DeviceDirection = "altinout"
                    myDeviceLogs.DeviceEmpCode = Trim(arrCells(0))
                    ' The VB Trim above removes only spaces, so the LF carried over from the split
                    ' is stripped here.
                    myDeviceLogs.DeviceEmpCode = myDeviceLogs.DeviceEmpCode.Replace(Chr(10), "")
                    ' CDate parses with the current culture and the result is rewritten as
                    ' yyyy-MM-dd HH:mm:ss. A line with an unparsable date, fewer than three cells,
                    ' or a non-numeric direction throws outside the inner Try, which ends the
                    ' whole import through the outer Catch.
                    myDeviceLogs.LogDateInString = CDate(arrCells(1)).ToString("yyyy-MM-dd HH:mm:ss")

                    DeviceDirection = arrCells(2)

                    myDeviceLogs.PunchDirectionId = CInt(DeviceDirection)
                    ' Only "0" means in; every other code, such as "1" or "4", is stored as out.
                    If DeviceDirection = "0" Then
                        myDeviceLogs.DeviceDirection = "in"
                    Else
                        myDeviceLogs.DeviceDirection = "out"
                    End If

                    Dim C4 As String = ""
                    Dim C5 As String = ""
                    Try
                        C4 = arrCells(2)
                    Catch ex As Exception
                        C4 = ""
                    End Try
                    Try
                        C5 = arrCells(3)
                    Catch ex As Exception
                        C5 = ""
                    End Try
                    ' A missing fifth cell throws IndexOutOfRange, which is turned into work code
                    ' "0".
                    Try
                        myDeviceLogs.WorkCode = Trim(arrCells(4))
                    Catch ex As Exception
                        myDeviceLogs.WorkCode = "0"
                    End Try
                    myDeviceLogs.DeviceId = DeviceId
                    myDeviceLogs.DownloadDate = Now.ToString("yyyy-MM-dd HH:mm:ss")
                    Dim DirectionName As String
                    ' The device's own direction setting decides the Direction column. "in" and
                    ' "out" force that value, "altinout" gives an empty value, and "inout" takes
                    ' the punch's in or out. A missing device or any other setting leaves
                    ' DirectionName Nothing, which concatenates as an empty string.
                    Dim objCmd As New OleDbCommand("Select DeviceDirection from Devices where DeviceId=" & myDeviceLogs.DeviceId)
                    objCmd.CommandType = CommandType.Text
                    objCmd.Connection = objOleDbConnection
                    objCmd.CommandText = RefineQueryForWeb(objCmd.CommandText, objOleDbConnection)
                    Dim objOleDbDataReaderTemp As OleDbDataReader = objCmd.ExecuteReader
                    If objOleDbDataReaderTemp.Read Then
                        Select Case objOleDbDataReaderTemp("DeviceDirection")
                            Case "in"
                                DirectionName = "in"
                            Case "out"
                                DirectionName = "out"
                            Case "altinout"
                                DirectionName = ""
                            Case "inout"
                                DirectionName = myDeviceLogs.DeviceDirection
                        End Select
                    End If
                    objCmd.Dispose()
                    objOleDbDataReaderTemp.Close()
                    ' The table only changes when a row's month or year differs from the previous
                    ' row's, so logs arriving in date order attempt CREATE TABLE once per month.
                    If curMonth <> CDate(myDeviceLogs.LogDateInString).Month Or curYear <> CDate(myDeviceLogs.LogDateInString).Year Then
                        Dim Month As Integer = Convert.ToDateTime(myDeviceLogs.LogDateInString).Month
                        Dim Year As Integer = Convert.ToDateTime(myDeviceLogs.LogDateInString).Year
                        ' The month is not zero-padded, so month 3 of year YYYY gives the table
                        ' DeviceLogs_3_YYYY. The table name is spliced into the SQL text directly.
                        sptable = Month & "_" & Year
                        sptable = "DeviceLogs_" & sptable
                        Try
                            Dim cmd As New OleDbCommand
                            ' DBTypeCode comes from the shared field, that is, from whichever
                            ' setupDB call ran last.
                            Select Case DBTypeCode
                                Case "123"  'Oracle

                                    ' UserId plus LogDate is the primary key in every dialect, so
                                    ' the same employee punching at the same second is rejected as
                                    ' a duplicate by the insert below.
                                    Dim strQuery As String = "CREATE TABLE " & sptable & " (DeviceLogId NUMBER(10,0) NOT NULL ENABLE, DownloadDate DATE, DeviceId NUMBER(10,0), UserId VARCHAR2(50) NOT NULL ENABLE,LogDate DATE NOT NULL ENABLE,Direction VARCHAR2(100),AttDirection VARCHAR2(255),C1 VARCHAR2(255),C2 VARCHAR2(255),C3 VARCHAR2(255),C4 VARCHAR2(255),C5 VARCHAR2(255),C6 VARCHAR2(255),C7 VARCHAR2(255),WorkCode VARCHAR2(100),Constraint " & sptable & "_PK Primary Key (UserId, LogDate))"
                                    cmd.CommandText = strQuery
                                    cmd.CommandType = CommandType.Text
                                    cmd.Connection = objOleDbConnection
                                    cmd.ExecuteNonQuery()

                                    'Execute a query to create the BEFORE INSERT trigger.
                                    cmd.CommandText = "CREATE OR REPLACE TRIGGER TGR_" & sptable.ToUpper & " BEFORE insert on " & sptable.ToUpper & " for each row WHEN (new.DeviceLogId IS NULL) begin SELECT (SELECT NVL(MAX(DeviceLogId),0)+1 FROM " & sptable.ToUpper & ") INTO :new.DeviceLogId FROM dual; end;"
                                    cmd.CommandType = CommandType.Text
                                    cmd.Connection = objOleDbConnection
                                    cmd.ExecuteNonQuery()

                                    cmd.CommandText = "ALTER TRIGGER TGR_" & sptable.ToUpper & " ENABLE"
                                    cmd.CommandType = CommandType.Text
                                    cmd.Connection = objOleDbConnection
                                    cmd.ExecuteNonQuery()
                                Case "789"  'MS SQLServer

                                    Dim strQuery As String = "CREATE TABLE " & sptable & " (DeviceLogId int IDENTITY(1,1) NOT NULL, DownloadDate datetime NULL, DeviceId int NULL, UserId nvarchar(50) NOT NULL,LogDate datetime NOT NULL,Direction nvarchar(100),AttDirection nvarchar(255),C1 nvarchar(255),C2 nvarchar(255),C3 nvarchar(255),C4 nvarchar(255),C5 nvarchar(255),C6 nvarchar(255),C7 nvarchar(255),WorkCode nvarchar(100),CONSTRAINT [PK_" & sptable & "_1] PRIMARY KEY CLUSTERED ([UserId] ASC,[LogDate] ASC)WITH (PAD_INDEX = OFF, IGNORE_DUP_KEY = OFF) ON [PRIMARY]) ON [PRIMARY] "
                                    cmd.CommandText = strQuery
                                    cmd.CommandType = CommandType.Text
                                    cmd.Connection = objOleDbConnection
                                    cmd.ExecuteNonQuery()
                                Case "319"  'MS Access

                                    Dim strQuery As String = "CREATE TABLE " & sptable & " (DeviceLogId AUTOINCREMENT Not Null, DownloadDate Datetime, DeviceId Number, UserId Text(50) Not Null,LogDate Datetime Not Null,Direction Text(100),AttDirection Text(255),C1 Text(255),C2 Text(255),C3 Text(255),C4 Text(255),C5 Text(255),C6 Text(255),C7 Text(255),WorkCode Text(100),Constraint " & sptable & "_PK Primary Key (UserId, LogDate))"
                                    cmd.CommandText = strQuery
                                    cmd.CommandType = CommandType.Text
                                    cmd.Connection = objOleDbConnection
                                    cmd.ExecuteNonQuery()
                            End Select
                        Catch Ex As Exception
                        End Try
                    End If
                    curMonth = CDate(myDeviceLogs.LogDateInString).Month
                    curYear = CDate(myDeviceLogs.LogDateInString).Year
                    Try
                        ' Literals carry the device id, log date, the device-resolved Direction,
                        ' the download time, the punch's own in/out as C1, and the raw direction
                        ' code as C4. UserId, WorkCode and C5 are placeholders, bound in that
                        ' order below.
                        Dim cmdInsertDeviceLogs As New OleDbCommand("Insert into " & sptable & "(DeviceId,LogDate,UserId,Direction,DownloadDate,WorkCode,C1,C4,C5) values(" & myDeviceLogs.DeviceId & ",'" & myDeviceLogs.LogDateInString & "',?,'" & DirectionName & "','" & myDeviceLogs.DownloadDate & "',?,'" & myDeviceLogs.DeviceDirection & "','" & C4 & "',?)")
                        cmdInsertDeviceLogs.CommandType = CommandType.Text
                        cmdInsertDeviceLogs.Connection = objOleDbConnection
                        cmdInsertDeviceLogs.CommandText = RefineQueryForWeb(cmdInsertDeviceLogs.CommandText, objOleDbConnection)
                        AddTextParameter(cmdInsertDeviceLogs, Trim(myDeviceLogs.DeviceEmpCode), objOleDbConnection)
                        AddTextParameter(cmdInsertDeviceLogs, myDeviceLogs.WorkCode, objOleDbConnection)
                        AddTextParameter(cmdInsertDeviceLogs, C5, objOleDbConnection)
                        cmdInsertDeviceLogs.ExecuteNonQuery()
                        cmdInsertDeviceLogs.Dispose()
                        ' isDirty becomes True once any row's insert succeeds and stays True even
                        ' if later rows fail.
                        isDirty = True
                        ' Unknown device codes get a default employee, as in
                        ' getEmployeeIdbyDeviceCodeForWeb. This lookup, however, ignores
                        ' RecordStatus and does not fetch the new id.
                        Dim objEmpCmd As New OleDbCommand("Select EmployeeId From Employees Where EmployeeCodeInDevice=? ")
                        objEmpCmd.CommandType = CommandType.Text
                        objEmpCmd.Connection = objOleDbConnection
                        objEmpCmd.CommandText = RefineQueryForWeb(objEmpCmd.CommandText, objOleDbConnection)
                        AddTextParameter(objEmpCmd, Trim(myDeviceLogs.DeviceEmpCode), objOleDbConnection)
                        Dim objOleDbDataReader As OleDbDataReader = objEmpCmd.ExecuteReader
                        If objOleDbDataReader.Read = False Then
                            Dim objEmployee As New Employee()
                            'Make and save new employee

                            objEmployee.EmployeeCode = Trim(Trim(myDeviceLogs.DeviceEmpCode))
                            objEmployee.EmployeeName = Trim(Trim(myDeviceLogs.DeviceEmpCode))
                            objEmployee.DeviceCode = Trim(Trim(myDeviceLogs.DeviceEmpCode))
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
                            Dim strQuery As String = "Insert into Employees(EmployeeName,EmployeeCode,Gender,CompanyId,DepartmentId,Designation,CategoryId,EmployementType,Status,DOJ,DOR,DOC,EmployeeCodeInDevice,StringCode,NumericCode,Location,Grade,Team,HolidayGroup,ShiftGroupId,ShiftRosterId,RecordStatus) values(?,?,'" & Trim(objEmployee.Gender) & "','" & objEmployee.CompanyId & "','" & objEmployee.DepartmentId & "','" & objEmployee.Designation & "','" & objEmployee.CategoryId & "','" & objEmployee.EmployementType & "','" & objEmployee.Status & "','" & objEmployee.DOJ.ToString("yyyy-MM-dd") & "','" & objEmployee.DOR.ToString("yyyy-MM-dd") & "','" & objEmployee.DOC.ToString("yyyy-MM-dd") & "',?,?,'" & objEmployee.NumericCode & "','" & objEmployee.Location & "','" & objEmployee.Grade & "','" & objEmployee.Team & "'," & objEmployee.HolidayGroup & "," & objEmployee.ShiftGroupId & "," & objEmployee.ShiftRosterId & ",1)"
                            Dim cmdInsertEmployee As New OleDbCommand
                            cmdInsertEmployee.Connection = objOleDbConnection
                            cmdInsertEmployee.CommandText = RefineQueryForWeb(strQuery, objOleDbConnection)
                            AddTextParameter(cmdInsertEmployee, Trim(objEmployee.EmployeeName), objOleDbConnection)
                            AddTextParameter(cmdInsertEmployee, Trim(objEmployee.EmployeeCode), objOleDbConnection)
                            AddTextParameter(cmdInsertEmployee, Trim(objEmployee.DeviceCode), objOleDbConnection)
                            AddTextParameter(cmdInsertEmployee, objEmployee.StringCode, objOleDbConnection)
                            cmdInsertEmployee.ExecuteNonQuery()
                            cmdInsertEmployee.Dispose()
                        End If
                        objOleDbDataReader.Close()
                        objEmpCmd.Dispose()
                    Catch Ex As Exception
                        ' strData is overwritten with the failing raw line, so the caller's batch
                        ' text is lost after any failure.
                        strData = sData(i)
                        ' Primary key or unique constraint messages mark a duplicate punch. The
                        ' message is left empty and the loop goes on to the next line. Any other
                        ' error sets the message and stops processing the remaining lines.
                        If Ex.Message.ToUpper.Contains("PRIMARY KEY") Then

                            objErrorObj = New ErrorObj
                            objErrorObj.Message = "PRIMARY KEY"
                            objErrorObj.Message = ""
                        ElseIf Ex.Message.ToUpper.Contains("UNIQUE CONSTRAINT") Then

                            objErrorObj = New ErrorObj
                            objErrorObj.Message = "PRIMARY KEY"
                            objErrorObj.Message = ""
                        Else
                            objErrorObj = New ErrorObj
                            objErrorObj.Message = "AddDeviceLogsToDB Web: " & Ex.Message
                            Exit For
                        End If
                    End Try

                    ' The copy runs for every parsed row, including duplicates, but not after an
                    ' error that stopped the loop. Its errors go into objErrorObj and are cleared
                    ' by the next row.
                    If oParallelDatabaseDetails.IsParallelDatabaseDowload Then
                        UploadLogsToParallelDatabase(myDeviceLogs, oParallelDatabaseDetails, objErrorObj)
                    End If
                End If
            Next
        Catch ex As Exception
            ' There is no Finally here, so the outer Catch closes and disposes the connection
            ' itself before returning, and the normal path does the same below.
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
            objErrorObj = New ErrorObj
            objErrorObj.Message = "AddDeviceLogsToDB Web: " & ex.Message
            Exit Sub
        End Try
        If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
        objOleDbConnection.Dispose()
    End Sub

    ''' <summary>
    ''' Same pattern as UpdateDeviceOpStampBySerialNumber, applied to TransactionStamp. The value is
    ''' only read, despite being ByRef.
    ''' </summary>
    Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByRef TransactionStamp As String, ByRef objErrorObj As ErrorObj, ByVal sSource As String)
        Dim objOleDbConnection As New OleDbConnection
        Try
            setupDB(objOleDbConnection, sSource)
            objOleDbConnection.Open()
            Dim objOleDbCmd As New OleDbCommand
            objOleDbCmd.CommandType = CommandType.Text
            objOleDbCmd.Connection = objOleDbConnection
            objOleDbCmd.CommandText = "Update Devices set TransactionStamp=? where SerialNumber= ?"
            objOleDbCmd.CommandText = ServiceManagement.RefineQueryForWeb(objOleDbCmd.CommandText, objOleDbConnection)
            AddTextParameter(objOleDbCmd, TransactionStamp, objOleDbConnection)
            AddTextParameter(objOleDbCmd, SerialNumber, objOleDbConnection)
            objOleDbCmd.ExecuteNonQuery()
            objOleDbCmd.Dispose()
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            objOLEDBCommand.Dispose()
            If objOleDbConnection.State <> ConnectionState.Closed Then objOleDbConnection.Close()
            objOleDbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts SQL written for Access to the connected provider, using the provider name taken from
    ''' the connection string. For SQL Server and Oracle, "#" date delimiters after the first
    ''' "where" become single quotes. Oracle additionally turns empty literals '' into ' ', because
    ''' it stores '' as NULL, and turns the + string concatenation after 'del_' into ||.
    ''' </summary>
    Private Shared Function RefineQueryForWeb(ByVal SQLString As String, ByVal objOLEConnection As OleDbConnection) As String
        If objOLEConnection.Provider = "sqloledb" Or objOLEConnection.Provider = "OraOLEDB.Oracle" Then
            SQLString = ReplaceHashAfterWhereForWeb(SQLString)
        End If
        If objOLEConnection.Provider = "OraOLEDB.Oracle" Then
            SQLString = SQLString.Replace("''", "' '")
            SQLString = SQLString.Replace("'del_'+", "'del_' ||")
        End If
        Return SQLString
    End Function

    'Adds a text value as a positional parameter; on Oracle an empty value is stored as a single space, as RefineQueryForWeb does for empty literals.
    Private Shared Sub AddTextParameter(ByVal objCommand As OleDbCommand, ByVal Value As String, ByVal objOLEConnection As OleDbConnection)
        ' Nothing is turned into an empty string so that the parameter always carries a string
        ' value.
        If Value Is Nothing Then Value = ""
        If Value = "" AndAlso objOLEConnection.Provider = "OraOLEDB.Oracle" Then Value = " "
        objCommand.Parameters.AddWithValue("?", Value)
    End Sub

    ''' <summary>
    ''' Replaces every "#" with "'" from the first "where" onward, case-insensitively. For example,
    ''' "select * from T where d=#x#" becomes "select * from T where d='x'". The match also hits
    ''' "where" inside longer names. Text with no "where" is returned unchanged.
    ''' </summary>
    Public Shared Function ReplaceHashAfterWhereForWeb(ByVal str As String) As String
        Dim strAfterWhere As String = ""
        Dim iIndex As Integer = 0

        iIndex = str.ToLower.IndexOf("where")
        Dim added As String = ""
        Dim nonadded As String = ""

        If iIndex > -1 Then
            added = str.Substring(0, iIndex)
            ' The length is the full length minus the prefix length, so the second part runs
            ' exactly to the end of the string.
            nonadded = str.Substring(iIndex, str.Length - added.Length)
            strAfterWhere = added & nonadded.Replace("#", "'")
        Else
            strAfterWhere = str
        End If
        Return strAfterWhere
    End Function

    ''' <summary>
    ''' Builds an insert for the configured second table. Column and value lists are added under the
    ''' same conditions so their positions line up, and a change to one list must be mirrored in the
    ''' other. A failure skips the log and is reported in objError.
    ''' </summary>
    Private Shared Sub UploadLogsToParallelDatabase(ByVal objDeviceLogs As DeviceLogs, ByVal oParallelDatabaseDetails As ParallelDatabaseDetails, ByRef objError As ErrorObj)
        Dim SQLString As String = ""
        ' A nine-character employee code loses its first character, so "012345678" becomes
        ' "12345678" before the digit check and the insert.
        If objDeviceLogs.DeviceEmpCode.Length = 9 Then
            objDeviceLogs.DeviceEmpCode = objDeviceLogs.DeviceEmpCode.Substring(1)
        End If
        ' The employee code and work code are inserted unquoted, so a code that is not all digits
        ' makes the row skip the copy silently, with no error message.
        If oParallelDatabaseDetails.EmployeeCode <> "" AndAlso Not IsDigitsOnly(objDeviceLogs.DeviceEmpCode) Then Exit Sub
        If oParallelDatabaseDetails.WorkCode <> "" AndAlso Not IsDigitsOnly(objDeviceLogs.WorkCode) Then Exit Sub
        With oParallelDatabaseDetails
            Try
                SQLString = "Insert Into " & .TableName & "("
                ' The check query matches on the employee code and the configured date and time
                ' columns only. It uses "where 1=1" when no employee column is set so the later
                ' "and" clauses always follow a where.
                Dim strValueCheck As String = "Select 1 from " & .TableName
                objError = New ErrorObj
                If .EmployeeCode <> "" Then
                    SQLString &= .EmployeeCode & ","
                    strValueCheck &= " where " & .EmployeeCode & "=" & objDeviceLogs.DeviceEmpCode
                End If
                If .EmployeeCode = "" Then strValueCheck &= " where 1=1"
                If .LogDateTime <> "" Then
                    SQLString &= .LogDateTime & ","
                    strValueCheck &= " and " & .LogDateTime & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateTimeFormat) & "'"
                End If
                If .LogDate <> "" Then
                    SQLString &= .LogDate & ","
                    strValueCheck &= " and " & .LogDate & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateFormat) & "'"
                End If
                If .LogTime <> "" Then
                    SQLString &= .LogTime & ","
                    strValueCheck &= " and " & .LogTime & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogTimeFormat) & "'"
                End If
                If .Direction <> "" Then SQLString &= .Direction & ","
                If .WorkCode <> "" Then SQLString &= .WorkCode & ","
                If .IsReservedField1 AndAlso .ReservedField1 <> "" Then SQLString &= .ReservedField1 & ","
                If .IsReservedField2 AndAlso .ReservedField2 <> "" Then SQLString &= .ReservedField2 & ","
                ' This strips the trailing comma. With no column configured, LastIndexOf returns
                ' -1, Remove throws, and the Catch reports it in objError.
                SQLString = SQLString.Remove(SQLString.LastIndexOf(","))
                SQLString &= ") "
                SQLString &= "Values("

                If .EmployeeCode <> "" Then SQLString &= objDeviceLogs.DeviceEmpCode & ","
                If .LogDateTime <> "" Then SQLString &= "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateTimeFormat) & "',"
                If .LogDate <> "" Then SQLString &= "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateFormat) & "',"
                If .LogTime <> "" Then SQLString &= "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogTimeFormat) & "',"
                If .Direction <> "" Then
                    ' The configured InValue is written for an "in" punch and OutValue for
                    ' everything else.
                    SQLString &= "'" & IIf(objDeviceLogs.DeviceDirection = "in", .InValue, .OutValue) & "',"
                End If
                If .WorkCode <> "" Then SQLString &= objDeviceLogs.WorkCode & ","
                ' Reserved values are appended exactly as configured, with no quotes added, so
                ' text values must carry their own quotes in the configuration.
                If .IsReservedField1 AndAlso .ReservedField1 <> "" Then SQLString &= .ReservedField1Value & ","
                If .IsReservedField2 AndAlso .ReservedField2 <> "" Then SQLString &= .ReservedField2Value & ","
                SQLString = SQLString.Remove(SQLString.LastIndexOf(","))
                SQLString &= ") "

                Dim ConnectionString As String = ""
                Dim Provider As String = ""
                ' The stored password is decrypted with the same fixed key string as the main
                ' settings file.
                Dim plainTextPwd As String = Encryption64.Decrypt(.DatabasePassword, "ENCRYPTION_KEY_PLACEHOLDER")
                Dim ProviderString As String
                If .DatabaseType = "Oracle" Then
                    Provider = "OraOLEDB.Oracle"
                    ProviderString = "(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" & .ServerName & ")(PORT=" & .Port & ")))(CONNECT_DATA=(SERVICE_NAME=" & .Service & ")))"
                    ConnectionString = "Provider=" & Provider & ";User ID= " & Trim(.DatabaseUserName) & ";password= " & plainTextPwd & ";Data Source= " & ProviderString

                ElseIf .DatabaseType = "MS SQL Server" Then
                    ' An empty user name selects Windows authentication; any user name selects a
                    ' SQL login.
                    Dim Authentication As String = IIf(.DatabaseUserName = "", "Windows Authentication", "SQL Server Authentication")
                    If Not Authentication = "Windows Authentication" Then
                        Provider = "sqloledb"
                        ConnectionString = "Provider=" & Provider & ";Server=" & .ServerName & ";database=" & .DatabaseName & ";uid=" & .DatabaseUserName & ";password=" & plainTextPwd
                    Else
                        Provider = "sqloledb"
                        ConnectionString = "Provider=" & Provider & ";Server=" & .ServerName & ";database=" & .DatabaseName & ";" & "Integrated Security = true;" & "Integrated Security = sspi"
                    End If
                ' "My Sql" gets an ODBC-style connection string and is sent to the MySQL-specific
                ' method below. An unknown DatabaseType leaves the connection string empty.
                ElseIf .DatabaseType = "My Sql" Then
                    ConnectionString = "DRIVER={MySQL ODBC 5.1 Driver};SERVER=" & .ServerName & ";Port=" & .Port & ";DATABASE=" & .DatabaseName & ";UID=" & .DatabaseUserName & ";PASSWORD=" & plainTextPwd & ";"
                End If

                objError.Message = ""
                If .DatabaseType = "My Sql" Then
                    DeviceManagement.AddDeviceLogsToParallelMySqlDatabase(SQLString, strValueCheck, ConnectionString, objError)
                Else
                    DeviceManagement.AddDeviceLogsToParallelDatabase(SQLString, strValueCheck, ConnectionString, objError)
                End If
            Catch ex As Exception
                objError.Message = ex.Message
            End Try
        End With

    End Sub

    'Returns True when the value consists of ASCII digits only.
    Private Shared Function IsDigitsOnly(ByVal Value As String) As Boolean
        ' Nothing or "" returns False, so an empty code counts as non-numeric. For example, "123"
        ' gives True and "12a" gives False.
        If String.IsNullOrEmpty(Value) Then Return False
        For Each c As Char In Value
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

End Class
