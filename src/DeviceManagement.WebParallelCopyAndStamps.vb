' Looks up device and employee records in the application's database and copies single punches
' into a separately configured external database. Every database method opens its own OleDb
' connection through DatabaseConnection.setupDB1 and passes its SQL through RefineQueryForWeb,
' which adjusts the text to the connection's provider. Failures are reported by setting Message on
' a Common.ErrorObj rather than by throwing. GetParallelDatabaseDetailsForWeb fills a
' ParallelDatabaseDetails from its table; UploadLogsToParallelDatabase uses those column names to
' build a matching insert, a check query and a provider-specific connection string, then hands
' them to the MySQL or OLE DB add method. The remaining methods map a device code to an employee
' (creating a default employee when none is found), record device operation logs, and read or
' update per-device stamps keyed by serial number.
#Region "Imports"
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Utilities
Imports System.Data
Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.IO.Stream
Imports System.Runtime.InteropServices
Imports System
#End Region



Partial Public Class DeviceManagement
    Inherits DatabaseConnection


    ''' <summary>
    ''' Copies one punch into the external database described by oParallelDatabaseDetails. A
    ''' failure, including a bad configuration or non-numeric codes, skips the punch and is reported
    ''' in objErrorObj.
    ''' </summary>
    Private Shared Sub UploadLogsToParallelDatabase(ByVal objDeviceLogs As DeviceLogs, ByVal oParallelDatabaseDetails As ParallelDatabaseDetails, ByRef objErrorObj As Common.ErrorObj)
        ' strQuery becomes the INSERT with its column list and values, and strCheckQuery becomes a
        ' "Select 1" filtered on the employee code and date/time columns; both are passed to the
        ' add method at the end.
        Dim strQuery As String = ""
        Dim strCheckQuery As String

        Dim strConnectionPropterty, strProvider, plainTextPwd As String
        Dim val As Object
        Dim strAuthentication As String


        ' A 9-character device code drops its first character, so "012345678" becomes "12345678".
        ' The shortened code is stored back on objDeviceLogs, and both queries use it.
        If objDeviceLogs.DeviceEmpCode.Length = 9 Then
            objDeviceLogs.DeviceEmpCode = objDeviceLogs.DeviceEmpCode.Substring(1)
        End If

        With oParallelDatabaseDetails

            ' Any exception from here on is caught below and lands in objErrorObj.Message, and the
            ' punch is not sent. This includes CDate failing on LogDateInString, ToNumericLiteral
            ' rejecting a code, and errors from the add methods.
            Try
                strQuery = "Insert Into " & .TableName & "("
                strCheckQuery = "Select 1 from " & .TableName
                ' A new ErrorObj replaces whatever the caller passed, so any earlier message is
                ' discarded.
                objErrorObj = New Common.ErrorObj()
                ' Each non-empty column name adds one column plus a trailing comma. The Values
                ' section below repeats the same conditions in the same order, so values match
                ' columns by position; reordering one block without the other misaligns the
                ' insert.
                If .EmployeeCode <> "" Then

                    strQuery = strQuery & .EmployeeCode & ","
                    ' The check query gets its " where " here, or below when no EmployeeCode is
                    ' configured, so the later " and " clauses always follow one.
                    strCheckQuery = strCheckQuery & " where " & .EmployeeCode & "=" & ToNumericLiteral(objDeviceLogs.DeviceEmpCode)
                End If
                If .EmployeeCode = "" Then strCheckQuery = strCheckQuery & " where 1=1"

                If .LogDateTime <> "" Then

                    strQuery = strQuery & .LogDateTime & ","
                    ' The punch time is formatted with the configured .NET format string and
                    ' quoted, so a format of "HH:mm" turns a punch at 9:05:30 into '09:05'. The
                    ' check compares the same formatted text.
                    strCheckQuery = strCheckQuery & " and " & .LogDateTime & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateTimeFormat) & "'"
                End If

                If .LogDate <> "" Then

                    strQuery = strQuery & .LogDate & ","

                    strCheckQuery = strCheckQuery & " and " & .LogDate & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateFormat) & "'"

                End If

                If .LogTime <> "" Then

                    strQuery = strQuery & .LogTime & ","

                    strCheckQuery = strCheckQuery & " and " & .LogTime & "='" & CDate(objDeviceLogs.LogDateInString).ToString(.LogTimeFormat) & "'"
                End If

                ' Direction and WorkCode are only inserted; the check query never filters on them.
                If .Direction <> "" Then

                    strQuery = strQuery & .Direction & ","
                End If

                If .WorkCode <> "" Then
                    strQuery = strQuery & .WorkCode & ","

                End If

                ' A reserved field is used only when its flag is non-zero and its column name is
                ' non-empty; the flag alone adds nothing.
                If .IsReservedField1 <> 0 Then
                    If .ReservedField1 <> "" Then
                        strQuery = strQuery & .ReservedField1 & ","
                    End If
                End If

                If .IsReservedField2 <> 0 Then
                    If .ReservedField2 <> "" Then
                        strQuery = strQuery & .ReservedField2 & ","
                    End If
                End If


                ' Removes the comma left by the last configured column. If no column is configured
                ' there is no comma, LastIndexOf gives -1, Remove throws, and the Catch reports
                ' that message.
                strQuery = strQuery.Remove(strQuery.LastIndexOf(","))

                strQuery = strQuery & ") "
                strQuery = strQuery & "Values("

                If .EmployeeCode <> "" Then

                    ' The code is inserted unquoted after ToNumericLiteral has checked it, so the
                    ' target column must accept a number. A code like "00123" is sent as written.
                    strQuery = strQuery & ToNumericLiteral(objDeviceLogs.DeviceEmpCode) & ","
                End If


                If .LogDateTime <> "" Then

                    strQuery = strQuery & "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateTimeFormat) & "',"
                End If


                If .LogDate <> "" Then

                    strQuery = strQuery & "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogDateFormat) & "',"
                End If

                If .LogTime <> "" Then

                    strQuery = strQuery & "'" & CDate(objDeviceLogs.LogDateInString).ToString(.LogTimeFormat) & "',"
                End If

                If .Direction <> "" Then

                    val = ""
                    ' Only the exact lowercase text "in" selects InValue. Any other direction,
                    ' including "In" or an empty string, writes OutValue, quoted.
                    strQuery = strQuery + "'" + IIf(objDeviceLogs.DeviceDirection = "in", .InValue, .OutValue) + "',"
                End If

                If .WorkCode <> "" Then

                    strQuery = strQuery & ToNumericLiteral(objDeviceLogs.WorkCode) & ","
                End If

                If .IsReservedField1 <> 0 Then
                    If .ReservedField1 <> "" Then
                        ' Reserved field values are appended verbatim without quotes, so the
                        ' configured value must already be a valid SQL literal, such as 5 or
                        ' 'ABC'.
                        strQuery = strQuery & .ReservedField1Value & ","
                    End If
                End If

                If .IsReservedField2 <> 0 Then
                    If .ReservedField2 <> "" Then
                        strQuery = strQuery & .ReservedField2Value & ","
                    End If
                End If


                ' Trims the final comma exactly as for the column list; reaching here means at
                ' least one value was appended.
                strQuery = strQuery.Remove(strQuery.LastIndexOf(","))
                strQuery = strQuery & ") "

                plainTextPwd = ""
                strProvider = ""

                strConnectionPropterty = ""
                ' The stored password is decrypted with Encryption64 and placed in plain form into
                ' the connection string built below.
                plainTextPwd = Utilities.Encryption64.Decrypt(.DatabasePassword, "ENCRYPTION_KEY_PLACEHOLDER")

                ' DatabaseType must match "Oracle", "MS SQL Server" or "My Sql" exactly. Any other
                ' value leaves strConnectionPropterty empty, and it still goes to the OLE DB add
                ' method.
                If .DatabaseType = "Oracle" Then
                    strProvider = "OraOLEDB.Oracle"

                    ' Oracle is reached through an inline TNS descriptor built from ServerName,
                    ' Port and Service, so no alias file is needed. For example, HOST=dbhost with
                    ' PORT=1521 and SERVICE_NAME=orcl yields a complete Data Source value.
                    val = "(DESCRIPTION=" _
                          + "(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=" + .ServerName + ")(PORT=" + .Port + ")))" _
                          + "(CONNECT_DATA=(SERVICE_NAME=" + .Service + ")))"
                    strConnectionPropterty = "Provider=" + strProvider + ";" + "User ID= " + Trim(.DatabaseUserName) + ";" + "password= " + plainTextPwd + ";" + "Data Source= " + val
                ElseIf .DatabaseType = "MS SQL Server" Then

                    ' An empty user name selects Windows integrated security; any other name uses
                    ' a SQL login with the decrypted password. Both branches use the sqloledb
                    ' provider.
                    strAuthentication = IIf(.DatabaseUserName = "", "Windows Authentication", "SQL Server Authentication")

                    If strAuthentication <> "Windows Authentication" Then
                        strProvider = "sqloledb"
                        strConnectionPropterty = "Provider=" + strProvider + ";Server=" + .ServerName + ";database=" + .DatabaseName + ";uid=" + .DatabaseUserName + ";password=" + plainTextPwd
                    Else
                        strProvider = "sqloledb"
                        strConnectionPropterty = "Provider=" + strProvider + ";Server=" + .ServerName + ";database=" + .DatabaseName + ";Integrated Security = true;Integrated Security = sspi"
                    End If
                ElseIf .DatabaseType = "My Sql" Then

                    ' MySQL gets an ODBC driver string rather than an OLE DB provider string,
                    ' which is why it is sent to the separate MySQL add method below.
                    strConnectionPropterty = "DRIVER={MySQL ODBC 5.1 Driver};" + "SERVER=" + .ServerName + ";" + _
                                                 "Port=" + .Port + ";" + "DATABASE=" + .DatabaseName + ";UID=" + .DatabaseUserName + ";PASSWORD=" + plainTextPwd + ";"
                End If

                ' Cleared before the call, so a non-empty Message afterwards comes from the add
                ' method.
                objErrorObj.Message = ""

                If .DatabaseType = "My Sql" Then
                    AddDeviceLogsToParallelMySqlDatabase(strQuery, strCheckQuery, strConnectionPropterty, objErrorObj)
                Else
                    AddDeviceLogsToParallelDatabase(strQuery, strCheckQuery, strConnectionPropterty, objErrorObj)
                End If

            Catch ex As Exception
                objErrorObj.Message = ex.Message
            End Try
        End With
    End Sub


    ''' <summary>
    ''' Checks that a value is a plain decimal number before it is concatenated unquoted into SQL.
    ''' Parsing uses invariant culture with only a leading sign and decimal point allowed, so
    ''' "-12.5" passes while "1,000", "1e3", "12a" and "" throw ArgumentException. It returns the
    ''' trimmed original text rather than the parsed number, so "007" stays "007".
    ''' </summary>
    Private Shared Function ToNumericLiteral(ByVal value As Object) As String
        Dim strValue As String = Trim(CStr(value))
        Dim number As Decimal
        If Not Decimal.TryParse(strValue, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, number) Then
            Throw New ArgumentException("Value is not numeric.")
        End If
        Return strValue
    End Function


    ''' <summary>
    ''' Returns EmployeeId, EmployeeName and CompanyId of the active employee (RecordStatus=1) whose
    ''' EmployeeCodeInDevice equals the trimmed device code. When none exists, it inserts a default
    ''' employee named and coded after the device code. EmployeeId stays 0 if nothing is found or
    ''' created, or if an error occurs before it is set.
    ''' </summary>
    Public Shared Sub getEmployeeIdbyDeviceCodeForWeb(ByVal DeviceCode As String, ByVal LoginUserId As Integer, ByRef EmployeeId As Integer, ByRef objError As Common.ErrorObj, Optional ByRef EmployeeName As String = "", Optional ByRef CompanyId As Integer = 0)
        EmployeeId = 0
        objError = New Common.ErrorObj()
        objError.Message = ""
        Dim objCon As New OleDbConnection
        Try


            ' setupDB1 configures objCon, and its Provider decides how RefineQueryForWeb rewrites
            ' each command on this connection.
            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim sqlCmd As OleDbCommand
            sqlCmd = New OleDbCommand( _
                      "Select EmployeeId,CompanyId, EmployeeName From Employees " & _
                      "Where EmployeeCodeInDevice=?  and RecordStatus=1 ")
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.Connection = objCon
            Dim dr As OleDbDataReader
            sqlCmd.CommandText = RefineQueryForWeb(sqlCmd.CommandText, objCon)
            sqlCmd.Parameters.AddWithValue("?", Trim(DeviceCode))
            dr = sqlCmd.ExecuteReader()

            ' If several active employees share the device code, only the first row returned is
            ' used.
            If dr.Read Then
                EmployeeId = CInt(dr("EmployeeId"))
                EmployeeName = CStr(dr("EmployeeName"))
                CompanyId = CInt(dr("CompanyId"))

            End If

            sqlCmd.Dispose()

            If EmployeeId = 0 Then

                ' The new employee takes the trimmed device code as code, name and device code,
                ' and id 1 for company, department and category. The rest are fixed defaults such
                ' as "Permanent", "Male" and "Working".
                Dim objEmployee As Data.Master.Employee
                objEmployee = New Data.Master.Employee
                objEmployee.EmployeeCode = Trim(DeviceCode)
                objEmployee.EmployeeName = Trim(DeviceCode)
                objEmployee.DeviceCode = Trim(DeviceCode)
                With objEmployee
                    ' The helper is given the code together with the StringCode and NumericCode
                    ' properties, and whatever it leaves there is inserted below as StringCode and
                    ' NumericCode.
                    utilities.CommonFunctions.BreakStringIntoStringandNumber(.EmployeeCode, .StringCode, .NumericCode)
                End With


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

                Dim strCheckQuery As String
                Dim objCheck As OleDbCommand
                'Insert

                strCheckQuery = "Select EmployeeId From Employees " & _
                              "Where ( EmployeeCode=  ?" & _
                              " or EmployeeCodeInDevice=? )" & _
                              " and EmployeeId <> " & objEmployee.EmployeeId & _
                              " and RecordStatus=1 "
                ' Looks for any active employee already using this text as EmployeeCode or as
                ' device code. The EmployeeId exclusion uses the new object's id, which nothing
                ' above has assigned.
                objCheck = New OleDbCommand(strCheckQuery, objCon)
                objCheck.Parameters.AddWithValue("?", Trim(objEmployee.EmployeeCode))
                objCheck.Parameters.AddWithValue("?", Trim(objEmployee.DeviceCode))
                Dim objDataReader As OleDbDataReader
                objDataReader = objCheck.ExecuteReader()

                ' The employee is inserted only when no such row exists. Otherwise EmployeeId is
                ' taken from objEmployee without reading the matched row.
                If Not objDataReader.Read Then

                    ' The five "?" placeholders receive, from left to right, name, code, device
                    ' code, StringCode and NumericCode, matching the parameter order added below.
                    ' The other values are concatenated, and the DOJ, DOR and DOC dates are
                    ' formatted as yyyy-MM-dd from the new object.
                    Dim strQuery, strIdentityQuery As String
                    Dim objIDCommand As OleDbCommand
                    'Insert command

                    strQuery = "Insert into Employees(EmployeeName,EmployeeCode,Gender,CompanyId,DepartmentId,Designation,CategoryId,EmployementType,Status,DOJ,DOR,DOC,EmployeeCodeInDevice,StringCode,NumericCode,Location,Grade,Team,HolidayGroup,ShiftGroupId,ShiftRosterId,RecordStatus) values(" & _
                                "?," & _
                                "?," & _
                                "'" & Trim(objEmployee.Gender) & "'," & _
                                "'" & objEmployee.CompanyId & "'," & _
                                "'" & objEmployee.DepartmentId & "'," & _
                                "'" & objEmployee.Designation & "'," & _
                                "'" & objEmployee.CategoryId & "'," & _
                                "'" & objEmployee.EmployementType & "'," & _
                                "'" & objEmployee.Status & "'," & _
                                "'" & objEmployee.DOJ.ToString("yyyy-MM-dd") & "'," & _
                                "'" & objEmployee.DOR.ToString("yyyy-MM-dd") & "'," & _
                                "'" & objEmployee.DOC.ToString("yyyy-MM-dd") & "'," & _
                                "?," & _
                                "?," & _
                                "?," & _
                                "'" & objEmployee.Location & "'," & _
                                "'" & objEmployee.Grade & "'," & _
                                "'" & objEmployee.Team & "'," & _
                                "" & objEmployee.HolidayGroup & "," & _
                                "" & objEmployee.ShiftGroupId & "," & _
                                "" & objEmployee.ShiftRosterId & "," & _
                                "1)"

                    objIDCommand = New OleDbCommand
                    objIDCommand.Connection = objCon
                    ' The insert holds no '#', so only the Oracle rewrite can change it; the empty
                    ' Designation literal '' becomes ' ' under OraOLEDB.Oracle.
                    objIDCommand.CommandText = RefineQueryForWeb(strQuery, objCon)
                    objIDCommand.Parameters.AddWithValue("?", Trim(objEmployee.EmployeeName))
                    objIDCommand.Parameters.AddWithValue("?", Trim(objEmployee.EmployeeCode))
                    objIDCommand.Parameters.AddWithValue("?", Trim(objEmployee.DeviceCode))
                    objIDCommand.Parameters.AddWithValue("?", objEmployee.StringCode & "")
                    objIDCommand.Parameters.AddWithValue("?", objEmployee.NumericCode & "")

                    objIDCommand.ExecuteNonQuery()
                    objIDCommand.Dispose()

                    ' The new id is taken as the largest EmployeeId in the table, which relies on
                    ' ids increasing and on no other insert landing in between.
                    strIdentityQuery = "Select max(EmployeeId) From Employees"
                    Dim objSelCmd As OleDbCommand
                    objSelCmd = New OleDbCommand
                    objSelCmd.Connection = objCon
                    objSelCmd.CommandText = RefineQueryForWeb(strIdentityQuery, objCon)

                    Dim odr As OleDbDataReader
                    odr = objSelCmd.ExecuteReader
                    If odr.Read Then
                        objEmployee.EmployeeId = CInt(odr(0))
                    End If

                End If

                EmployeeId = objEmployee.EmployeeId

            End If
            dr.Close()
        Catch ex As Exception
            ' On error, EmployeeId keeps whatever value it last held, which is 0 unless the lookup
            ' or insert already set it.
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Inserts a log only when no row exists for the same SerialNumber and
    ''' DeviceOperationLogExecutedOn, so a repeated report is ignored. The integer code is
    ''' concatenated directly, and the two strings go as positional parameters. objError must be
    ''' non-Nothing, because the Catch sets its Message without creating it.
    ''' </summary>
    Public Shared Sub AddDeviceOperationLogs(ByVal DeviceOperationLogCode As Integer, ByVal DeviceOperationLogExecutedOn As String, _
                                  ByVal SerialNumber As String, ByRef objError As Common.ErrorObj)
        Dim objCon As New OleDbConnection


        Try
            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim objCommand As OleDbCommand
            objCommand = New OleDbCommand( _
                    "Select 1 from DeviceOperationLogs where SerialNumber=? and DeviceOperationLogExecutedOn=?" & _
                    "")
            objCommand.CommandType = CommandType.Text
            objCommand.Connection = objCon
            Dim dr As OleDbDataReader
            objCommand.CommandText = RefineQueryForWeb(objCommand.CommandText, objCon)
            objCommand.Parameters.AddWithValue("?", SerialNumber & "")
            objCommand.Parameters.AddWithValue("?", DeviceOperationLogExecutedOn & "")
            dr = objCommand.ExecuteReader()
            objCommand.Dispose()

            ' An empty reader means the serial number and time pair is new; the reader is still
            ' open while the insert runs on the same connection.
            If Not dr.Read() Then
                Dim cmdInsertDeviceOperationLogs As OleDbCommand
                cmdInsertDeviceOperationLogs = New OleDbCommand( _
                        "Insert into DeviceOperationLogs(DeviceOperationLogCode, DeviceOperationLogExecutedOn, SerialNumber) values(" & DeviceOperationLogCode & ",?,?)")
                cmdInsertDeviceOperationLogs.CommandType = CommandType.Text
                cmdInsertDeviceOperationLogs.Connection = objCon
                cmdInsertDeviceOperationLogs.CommandText = RefineQueryForWeb(cmdInsertDeviceOperationLogs.CommandText, objCon)
                cmdInsertDeviceOperationLogs.Parameters.AddWithValue("?", DeviceOperationLogExecutedOn & "")
                cmdInsertDeviceOperationLogs.Parameters.AddWithValue("?", SerialNumber & "")
                cmdInsertDeviceOperationLogs.ExecuteNonQuery()
            End If
            dr.Close()
        Catch ex As Exception

            objError.Message = ex.Message

        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Fills objParallelDatabaseDetails from the first row of ParallelDatabaseDetails and leaves it
    ''' unchanged when the table is empty. objError must be non-Nothing on entry because its Message
    ''' is cleared immediately, and an exception replaces it with a new ErrorObj carrying the
    ''' message.
    ''' </summary>
    Public Shared Sub GetParallelDatabaseDetailsForWeb(ByRef objParallelDatabaseDetails As ParallelDatabaseDetails, ByRef objError As Common.ErrorObj)
        Dim objCon As New OleDbConnection
        objError.Message = ""

        Try

            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim dr As OleDbDataReader
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand
            cmd.CommandText = "select * from ParallelDatabaseDetails"
            cmd.CommandType = CommandType.Text
            cmd.Connection = objCon
            cmd.CommandText = RefineQueryForWeb(cmd.CommandText, objCon)
            dr = cmd.ExecuteReader()
            ' CStr and CInt throw on a database NULL, so a NULL in any column stops the copy at
            ' that field. The fields before it stay assigned, and the exception message is
            ' reported.
            If dr.Read Then
                objParallelDatabaseDetails.DatabaseName = CStr(dr("DatabaseName"))
                objParallelDatabaseDetails.DatabasePassword = CStr(dr("DatabasePassword"))
                objParallelDatabaseDetails.DatabaseType = CStr(dr("DatabaseType"))
                ' Only the user name is trimmed. UploadLogsToParallelDatabase treats an empty user
                ' name as Windows authentication, so a name made only of spaces also selects it.
                objParallelDatabaseDetails.DatabaseUserName = Trim(CStr(dr("DatabaseUserName")))
                objParallelDatabaseDetails.EmployeeCode = CStr(dr("EmployeeCode"))
                objParallelDatabaseDetails.IsReservedField1 = CInt(dr("IsReservedField1"))
                objParallelDatabaseDetails.IsReservedField2 = CInt(dr("IsReservedField2"))
                objParallelDatabaseDetails.Port = CStr(dr("Port"))
                objParallelDatabaseDetails.ReservedField1 = CStr(dr("ReservedField1"))
                objParallelDatabaseDetails.ReservedField1Value = CStr(dr("ReservedField1Value"))
                objParallelDatabaseDetails.ReservedField2 = CStr(dr("ReservedField2"))
                objParallelDatabaseDetails.ReservedField2Value = CStr(dr("ReservedField2Value"))
                objParallelDatabaseDetails.ServerName = CStr(dr("ServerName"))
                objParallelDatabaseDetails.Service = CStr(dr("Service"))
                objParallelDatabaseDetails.TableName = CStr(dr("TableName"))
                objParallelDatabaseDetails.WorkCode = CStr(dr("WorkCode"))
                objParallelDatabaseDetails.IsParallelDatabaseDowload = CInt(dr("IsParallelDatabaseDowload"))
                objParallelDatabaseDetails.LogTime = CStr(dr("LogTime"))
                objParallelDatabaseDetails.LogTimeFormat = CStr(dr("LogTimeFormat"))
                objParallelDatabaseDetails.LogDateTime = CStr(dr("LogDateTime"))
                objParallelDatabaseDetails.LogDateTimeFormat = CStr(dr("LogDateTimeFormat"))
                objParallelDatabaseDetails.LogDate = CStr(dr("LogDate"))
                objParallelDatabaseDetails.LogDateFormat = CStr(dr("LogDateFormat"))
                objParallelDatabaseDetails.Direction = CStr(dr("Direction"))
                objParallelDatabaseDetails.InValue = CStr(dr("InValue"))
                objParallelDatabaseDetails.OutValue = CStr(dr("OutValue"))

            End If
            dr.Close()

            cmd.Dispose()
        Catch ex As Exception
            objError = New Common.ErrorObj
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Writes TransactionStamp for the device with the given serial number. Parameters are added in
    ''' the order of the "?" marks, stamp first and then serial. An unknown serial number updates no
    ''' rows and reports no error.
    ''' </summary>
    Public Shared Sub UpdateDeviceTransactionStampBySerialNumber(ByVal SerialNumber As String, ByRef TransactionStamp As String, ByRef objErrorObj As Common.ErrorObj)

        Dim objCon As New OleDbConnection
        Try


            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.Connection = objCon
            cmd.CommandText = "Update Devices set TransactionStamp=? where SerialNumber= ?"
            cmd.CommandText = RefineQueryForWeb(cmd.CommandText, objCon)
            cmd.Parameters.AddWithValue("?", TransactionStamp & "")
            cmd.Parameters.AddWithValue("?", SerialNumber & "")
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Stores the LastPing text exactly as given for the matching serial number; as with the
    ''' transaction stamp, an unknown serial number changes nothing and reports no error.
    ''' </summary>
    Public Shared Sub UpdateDeviceLastPingBySerialNumber(ByVal SerialNumber As String, ByRef LastPing As String, ByRef objErrorObj As Common.ErrorObj)

        Dim objCon As New OleDbConnection
        Try


            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand
            cmd.CommandText = "Update Devices set LastPing =? where SerialNumber= ?"
            cmd.CommandType = CommandType.Text
            cmd.Connection = objCon
            cmd.CommandText = RefineQueryForWeb(cmd.CommandText, objCon)
            cmd.Parameters.AddWithValue("?", LastPing & "")
            cmd.Parameters.AddWithValue("?", SerialNumber & "")
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Copies TransactionStamp, OpStamp and TimeZone from the first Devices row with this serial
    ''' number. If no row matches, the ByRef arguments keep the values the caller passed in, and a
    ''' NULL in any of these columns throws through CStr into objError.
    ''' </summary>
    Public Shared Sub GetDeviceTransactionStampAndOpStampAndTimeZoneBySerialNumber(ByVal SerialNumber As String, ByRef TransactionStamp As String, ByRef TimeZone As String, ByRef OpStamp As String, ByRef objError As Common.ErrorObj)
        Dim objCon As New OleDbConnection

        Try

            Call DatabaseConnection.setupDB1(objCon)
            objCon.Open()
            Dim dr As OleDbDataReader
            Dim cmd As OleDbCommand
            cmd = New OleDbCommand
            cmd.CommandText = "select * from Devices where SerialNumber= ?"
            cmd.CommandType = CommandType.Text
            cmd.Connection = objCon
            cmd.CommandText = RefineQueryForWeb(cmd.CommandText, objCon)
            cmd.Parameters.AddWithValue("?", SerialNumber & "")
            dr = cmd.ExecuteReader()
            If dr.Read Then
                TransactionStamp = CStr(dr("TransactionStamp"))
                OpStamp = CStr(dr("OpStamp"))
                TimeZone = CStr(dr("TimeZone"))
            End If

            dr.Close()
            cmd.Dispose()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            objOleDBCommand.Dispose()
            If objCon.State <> ConnectionState.Closed Then
                objCon.Close()
            End If
            objCon.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Rewrites SQL for the provider of the given connection, compared case-sensitively. For
    ''' sqloledb and OraOLEDB.Oracle, '#' after the first "where" becomes a single quote. Oracle
    ''' additionally gets the two string substitutions below, and all other providers receive the
    ''' text unchanged.
    ''' </summary>
    Private Shared Function RefineQueryForWeb( _
            ByVal SQLString As String, _
            ByVal objOLEConnection As OleDbConnection) _
        As String
        If objOLEConnection.Provider = "sqloledb" Or objOLEConnection.Provider = "OraOLEDB.Oracle" Then
            SQLString = ReplaceHashAfterWhereForWeb(SQLString)
        End If
        If objOLEConnection.Provider = "OraOLEDB.Oracle" Then
            ' Oracle treats an empty string as NULL, so an empty literal such as Team='' becomes
            ' Team=' ', keeping a value in the column.
            SQLString = SQLString.Replace("''", "' '")
            ' Converts a "+" string concatenation that follows the 'del_' literal into Oracle's
            ' "||" operator; other "+" concatenations are left as they are.
            SQLString = SQLString.Replace("'del_'+", "'del_' ||")
        End If
        Return SQLString
    End Function
    ''' <summary>
    ''' Finds the first "where" case-insensitively; this also matches inside longer words. From that
    ''' position to the end, every '#' becomes a single quote, while the text before stays
    ''' untouched. For example, "Select a#b from T Where x=#abc#" becomes "Select a#b from T Where
    ''' x='abc'". Text without "where" is returned unchanged.
    ''' </summary>
    Public Shared Function ReplaceHashAfterWhereForWeb(ByVal str As String) As String
        Dim NewStr As String = ""
        Dim wherePos As Integer
        wherePos = 0
        wherePos = str.ToLower.IndexOf("where")

        Dim str1, str2 As String

        str1 = ""
        str2 = ""

        If wherePos > -1 Then
            str1 = str.Substring(0, wherePos)
            ' The length is the total minus the prefix length, so str2 runs from "where" to the
            ' end of the string.
            str2 = str.Substring(wherePos, str.Length - str1.Length)

            NewStr = str1 + str2.Replace("#", "'")
        Else
            NewStr = str
        End If


        Return NewStr
    End Function

End Class
