' Checks a Device's fields before it is saved, and reads employee, fingerprint and log-format data
' from the database through OleDb. ValidateDevice runs local field checks first, then three
' uniqueness queries, and each query opens with setupDB and releases with UnloadDB in its own
' Finally. The lookup subs hand results back through ByRef arguments and report failures by
' setting a Message on an ErrorObj instead of throwing. Where no row matches, most outputs keep
' whatever the caller passed in. GetEmployeeIdByEmployeeDeviceCode differs: it opens nothing
' itself and lets errors reach its caller.
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Utilities
Imports System.Data.OleDb

Partial Public Class DeviceManagement
    Inherits DatabaseConnection

#Region "Validation"

    ''' <summary>
    ''' Returns the message of the first failing check, or "" when all pass, so callers test for an
    ''' empty result. The cheap field checks run before any database query. Trim and Len treat
    ''' Nothing as an empty string, so a missing name fails the empty check rather than throwing.
    ''' The length tests use &gt;, so a full name of exactly 250 characters passes.
    ''' </summary>
    Public Shared Function ValidateDevice(ByVal objDevice As Device) As String

        If Trim(objDevice.DeviceFName) = "" Then
            ValidateDevice = "Please Enter Device Full Name."
            Exit Function
        End If

        If Len(objDevice.DeviceFName) > 250 Then
            ValidateDevice = "Please Enter Device Full Name with less than 250 characters."
            Exit Function
        End If

        If Trim(objDevice.DeviceSName) = "" Then
            ValidateDevice = "Please Enter Short Name."
            Exit Function
        End If

        If Len(objDevice.DeviceSName) > 50 Then
            ValidateDevice = "Please Enter Short Name with less than 50 characters."
            Exit Function
        End If

        If Trim(objDevice.SerialNumber) = "" Then
            ValidateDevice = "Please Enter Device Serial Number."
            Exit Function
        End If
        ' And evaluates both sides. An IP address is demanded only when ConnectionType equals
        ' "Tcp/IP"; any other connection type may leave it blank.
        If Trim(objDevice.IpAddress) = "" And objDevice.ConnectionType = "Tcp/IP" Then
            ValidateDevice = "Please Enter Device Ip Address."
            Exit Function
        End If

        ' The rule for what counts as an integer lives in CommonFunctions.ValidateInteger; a
        ' CommKey that it rejects stops validation here.
        If Not CommonFunctions.ValidateInteger(objDevice.CommKey) Then
            ValidateDevice = "Please Enter Comm Key as a numeric value."
            Exit Function
        End If

        ' Location is optional: there is no empty check, only the 50-character cap.
        If Len(objDevice.DeviceLocation) > 50 Then
            ValidateDevice = "Please Enter Device Location with less than 50 characters."
            Exit Function
        End If

        ' A failing uniqueness check is called twice, once to test and once to fetch its text, so
        ' the database is opened twice on that path. Because these checks return exception text as
        ' well, a database error also blocks the save.
        If ValidateDeviceFullName(objDevice.DeviceId, objDevice.DeviceFName) <> "" Then
            ValidateDevice = ValidateDeviceFullName(objDevice.DeviceId, objDevice.DeviceFName)
            Exit Function
        End If

        If ValidateDeviceShortName(objDevice.DeviceId, objDevice.DeviceSName) <> "" Then
            ValidateDevice = ValidateDeviceShortName(objDevice.DeviceId, objDevice.DeviceSName)
            Exit Function
        End If

        If ValidateDeviceSerialNumber(objDevice.DeviceId, objDevice.SerialNumber) <> "" Then
            ValidateDevice = ValidateDeviceSerialNumber(objDevice.DeviceId, objDevice.SerialNumber)
            Exit Function
        End If


        Return ""
    End Function

    ''' <summary>
    ''' Returns "" when no other device already uses this short name. The row with DeviceId is
    ''' excluded, so an edited device does not collide with its own stored name. Errors come back as
    ''' the returned text rather than as exceptions.
    ''' </summary>
    Public Shared Function ValidateDeviceShortName(ByVal DeviceId As Integer, ByVal DeviceShortName As String) As String
        Try
            Dim DeviceReader As OleDbDataReader

            setupDB()

            ' DeviceId is an Integer and is joined into the SQL text; for example, 7 gives
            ' "DeviceId <> 7". The name is bound to the ? placeholder instead. OleDb matches
            ' parameters by position, so the "@DeviceSName" label is not used for matching. A
            ' Nothing name is sent as "".
            Dim ValidateDeviceShortNameCmd As New OleDbCommand("Select DeviceId From Devices  Where DeviceSName=  ?  and DeviceId <> " & DeviceId)
            ValidateDeviceShortNameCmd.Parameters.AddWithValue("@DeviceSName", If(DeviceShortName, ""))

            DeviceReader = MyExecuteReader(ValidateDeviceShortNameCmd)

            ' One row is enough: if Read returns True, at least one other device has the name.
            If DeviceReader.Read Then
                ValidateDeviceShortName = "Device Short Name is Already Exists"
                Exit Function
            End If

            Return ""
        Catch ex As Exception
            ' The caller cannot tell a database error from a duplicate except by the text. Either
            ' way the result is non-empty, so ValidateDevice stops.
            ValidateDeviceShortName = ex.Message
            Exit Function
        Finally
            ' Finally runs after Return and Exit Function too, so UnloadDB is reached on every
            ' path.
            UnloadDB()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the short-name check, applied to SerialNumber: "" means no other
    ''' DeviceId holds this serial.
    ''' </summary>
    Public Shared Function ValidateDeviceSerialNumber(ByVal DeviceId As Integer, ByVal SerialNumber As String) As String
        Try
            Dim DeviceReader As OleDbDataReader

            setupDB()

            Dim ValidateDeviceSerialNumberCmd As New OleDbCommand("Select DeviceId From Devices  Where SerialNumber=  ?  and DeviceId <> " & DeviceId)
            ValidateDeviceSerialNumberCmd.Parameters.AddWithValue("@SerialNumber", If(SerialNumber, ""))

            DeviceReader = MyExecuteReader(ValidateDeviceSerialNumberCmd)

            If DeviceReader.Read Then
                ValidateDeviceSerialNumber = "Device Serial Number is Already Exists"
                Exit Function
            End If

            Return ""
        Catch ex As Exception
            ValidateDeviceSerialNumber = ex.Message
            Exit Function
        Finally
            UnloadDB()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern, applied to DeviceFName. ValidateDevice calls this check first
    ''' among the three database checks.
    ''' </summary>
    Public Shared Function ValidateDeviceFullName(ByVal DeviceId As Integer, ByVal DeviceFullName As String) As String
        Try
            Dim DeviceReader As OleDbDataReader

            setupDB()

            Dim ValidateDeviceFullNameCmd As New OleDbCommand("Select DeviceId From Devices  Where DeviceFName=  ?  and DeviceId <> " & DeviceId)
            ValidateDeviceFullNameCmd.Parameters.AddWithValue("@DeviceFName", If(DeviceFullName, ""))

            DeviceReader = MyExecuteReader(ValidateDeviceFullNameCmd)

            If DeviceReader.Read Then
                ValidateDeviceFullName = "Device Full Name is Already Exists"
                Exit Function
            End If

            Return ""
        Catch ex As Exception
            ValidateDeviceFullName = ex.Message
            Exit Function
        Finally
            UnloadDB()
        End Try
    End Function

#End Region

#Region "Custom"

    ''' <summary>
    ''' Sets EmpName from the first employee whose EmployeeCodeInDevice matches; EmpName is left
    ''' unchanged when nothing matches. A null EmployeeName cannot convert to String, so that case
    ''' ends up as the error message.
    ''' </summary>
    Public Shared Sub GetEmpNameByEmpDeviceCode(ByVal EmpDeviceCode As String, ByRef EmpName As String, ByRef objError As ErrorObj)
        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowCmd As New OleDbCommand
            setupDB()
            objRowCmd.CommandText = "select EmployeeName from Employees where EmployeeCodeInDevice= ?"
            objRowCmd.Parameters.AddWithValue("@EmployeeCodeInDevice", If(EmpDeviceCode, ""))
            objRowReader = MyExecuteReader(objRowCmd)
            If objRowReader.Read Then
                EmpName = objRowReader("EmployeeName")
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' ValidateEmpCode's result is written straight into objError.Message, so an empty result also
    ''' replaces any message the caller had. A non-empty result returns before any query runs. This
    ''' lookup matches on EmployeeCode, not on the device code.
    ''' </summary>
    Public Shared Sub GetEmpNameByEmpCode(ByVal EmpCode As String, ByRef EmpName As String, ByRef objError As ErrorObj)
        objError.Message = ValidateEmpCode(EmpCode)

        If objError.Message <> "" Then
            Exit Sub
        End If

        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowCmd As New OleDbCommand
            setupDB()
            objRowCmd.CommandType = CommandType.Text
            objRowCmd.CommandText = "select EmployeeName from Employees where EmployeeCode= ?"
            objRowCmd.Parameters.AddWithValue("@EmployeeCode", If(EmpCode, ""))
            objRowReader = MyExecuteReader(objRowCmd)
            If objRowReader.Read Then
                EmpName = objRowReader("EmployeeName")
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two steps: it finds the EmployeeId for the device code, then collects every
    ''' fingerprint row with BioVersion '9' for that id. The command is only built before setupDB;
    ''' it runs after the connection step.
    ''' </summary>
    Public Shared Sub GetEmpFPByEmpDeviceCode(ByVal EmpDeviceCode As String, ByRef FP As String, ByRef FPID As String, ByRef objError As ErrorObj)
        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowReader1 As OleDbDataReader
            Dim objRowCmd As OleDbCommand
            Dim EmpRowCmd As New OleDbCommand("Select EmployeeId  From Employees where  EmployeeCodeInDevice=?")
            EmpRowCmd.Parameters.AddWithValue("@EmployeeCodeInDevice", If(EmpDeviceCode, ""))
            Dim EmpId As Integer
            setupDB()
            objRowReader1 = MyExecuteReader(EmpRowCmd)
            ' When no employee matches, EmpId stays 0, and the second query still runs with 0.
            If objRowReader1.Read Then
                EmpId = objRowReader1("EmployeeId")
            End If
            objRowCmd = New OleDbCommand("select Bio,BioId from EmployeesBio where EmployeeId= " & EmpId & " and BioType='FingerPrint' and BioVersion='9'")
            objRowReader = MyExecuteReader(objRowCmd)
            While objRowReader.Read
                ' Values are appended to whatever the caller passed in, each followed by a comma.
                ' For example, starting from empty strings, two rows with Bio "A", "B" and BioId
                ' 1, 2 give FP "A,B," and FPID "1,2,".
                FP = FP + objRowReader("Bio") + ","
                FPID += objRowReader("BioId") & ","
            End While

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads both values from the first matching row. If EmployeeDeviceGroup is null, the
    ''' conversion throws after EmpRFID has already been set, so the outputs can be partly updated
    ''' when Message is filled.
    ''' </summary>
    Public Shared Sub GetEmpRFIDAndGroupByEmpId(ByVal EmpId As Integer, ByRef EmpRFID As String, ByRef EmpGroup As String, ByRef objError As ErrorObj)
        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowCmd As New OleDbCommand
            setupDB()
            objRowCmd.CommandText = "SELECT EmployeeRFIDNumber,EmployeeDeviceGroup from Employees where EmployeeId= " & EmpId
            objRowReader = MyExecuteReader(objRowCmd)
            If objRowReader.Read Then
                EmpRFID = objRowReader("EmployeeRFIDNumber")
                EmpGroup = objRowReader("EmployeeDeviceGroup")

            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' The inner joins drop an employee who has no matching company or department row, and
    ''' objEmployee is then left untouched. objEmployee must already exist, because its fields are
    ''' assigned directly.
    ''' </summary>
    Public Shared Sub GetEmpDetailsByEmpDeviceCode(ByVal EmpDeviceCode As String, ByRef objEmployee As Employee, ByRef objError As ErrorObj)
        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowCmd As New OleDbCommand
            setupDB()
            objRowCmd.CommandText = "SELECT Employees.EmployeeName, Companies.CompanySName, Departments.DepartmentSname, Employees.Designation, Employees.Status FROM (Employees INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId) INNER JOIN Departments ON  Employees.DepartmentId = Departments.DepartmentId where EmployeeCodeInDevice= ?"
            objRowCmd.Parameters.AddWithValue("@EmployeeCodeInDevice", If(EmpDeviceCode, ""))
            objRowReader = MyExecuteReader(objRowCmd)
            If objRowReader.Read Then
                ' Fields are copied in order. A null column throws at that point, leaving the
                ' earlier fields already set and the later ones unchanged.
                objEmployee.EmployeeName = objRowReader("EmployeeName")
                objEmployee.CompanySName = objRowReader("CompanySName")
                objEmployee.DepartmentSName = objRowReader("DepartmentSname")
                objEmployee.Designation = objRowReader("Designation")
                objEmployee.Status = objRowReader("Status")


            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    Public Shared Sub GetEmpDetailsByEmpCode(ByVal EmpDeviceCode As String, ByRef objDeviceUser As DeviceUser, ByRef objError As ErrorObj)
        Try
            Dim objRowReader As OleDbDataReader
            Dim objRowCmd As New OleDbCommand
            setupDB()
            ' The filter is on EmployeeCodeInDevice. The left join keeps an employee with no
            ' EmployeesBio row; objDeviceUser is left untouched only when no employee matches.
            objRowCmd.CommandText = "SELECT Employees.EmployeeCodeInDevice, Employees.EmployeeName, EmployeesBio.BioId, EmployeesBio.Bio FROM Employees LEFT JOIN EmployeesBio ON Employees.EmployeeId = EmployeesBio.EmployeeId where EmployeeCodeInDevice= ?"
            objRowCmd.Parameters.AddWithValue("@EmployeeCodeInDevice", If(EmpDeviceCode, ""))

            objRowReader = MyExecuteReader(objRowCmd)
            ' Each joined row carries the same employee name and code, so the first row is enough
            ' for these fields.
            If objRowReader.Read Then

                objDeviceUser.UserName = objRowReader("EmployeeName")
                objDeviceUser.UserPin = objRowReader("EmployeeCodeInDevice")
                ' Privilege is always set to "Normal User", whatever is stored for the employee.
                objDeviceUser.Privilege = "Normal User"

            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(True)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every FingerPrint bio row for the employee, whatever its BioVersion, unlike
    ''' GetEmpFPByEmpDeviceCode, which reads only version '9'.
    ''' </summary>
    Public Shared Sub DeleteEmployeeFpByEmployeeId(ByVal EmployeeId As Integer, ByRef objError As ErrorObj)
        Try
            Dim FPRowCmd As New OleDbCommand("Delete From EmployeesBio where EmployeeId= " & EmployeeId & " and BioType= 'FingerPrint'")
            setupDB()
            MyExecuteNonQuery(FPRowCmd)
        Catch ex As Exception
            ' On failure the caller's ErrorObj is replaced by a new one, not modified; because the
            ' argument is ByRef, the caller sees the new object.
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' This opens no connection and has no Try, so call it only while a connection from setupDB is
    ''' open, and expect errors to reach the caller. EmployeeId takes the id of the employee with that
    ''' device code, and is left as it was when there is none.
    ''' </summary>
    Public Shared Sub GetEmployeeIdByEmployeeDeviceCode(ByVal EmployeeDeviceCode As String, ByRef EmployeeId As Integer)

        Dim EmpRowCmd As New OleDbCommand("Select EmployeeId  From Employees where EmployeeCodeInDevice=?")
        EmpRowCmd.Parameters.AddWithValue("@EmployeeCodeInDevice", If(EmployeeDeviceCode, ""))
        Dim EmpReader As OleDbDataReader
        EmpReader = MyExecuteReader(EmpRowCmd)
        ' Only the first match is taken. If several employees share a device code, the SQL sets no
        ' order to decide which one is used.
        If EmpReader.Read Then
            EmployeeId = EmpReader("EmployeeId")
        End If

    End Sub

    ''' <summary>
    ''' Copies the first row of LogRecordFormat into the ByRef outputs, replacing null text columns
    ''' with defaults. If the table is empty, the outputs are left untouched and only the message is
    ''' set.
    ''' </summary>
    Public Shared Sub GetLogRecordsFormatSettings(ByRef Status As Boolean, _
                                        ByRef FileName As String, _
                                        ByRef PrefixFileName As String, _
                                        ByRef FileFormat As String, _
                                        ByRef Separator As String, _
                                        ByRef DataField1 As String, _
                                        ByRef DataField2 As String, _
                                        ByRef DataField3 As String, _
                                        ByRef DataField4 As String, _
                                        ByRef DataField5 As String, _
                                        ByRef DataField6 As String, _
                                        ByRef DataField7 As String, _
                                        ByRef DataField8 As String, _
                                        ByRef DataField9 As String, _
                                        ByRef Format1 As String, _
                                        ByRef Format2 As String, _
                                        ByRef Format3 As String, _
                                        ByRef Format4 As String, _
                                        ByRef Format5 As String, _
                                        ByRef Format6 As String, _
                                        ByRef Format7 As String, _
                                        ByRef Format8 As String, _
                                        ByRef Format9 As String, _
                                        ByRef Lbl1 As String, _
                                        ByRef Lbl2 As String, _
                                        ByRef InDir As String, _
                                        ByRef OutDir As String, _
                                        ByRef BreakIn As String, _
                                        ByRef BreakOut As String, _
                                        ByRef SqlStatus As Boolean, _
                                        ByRef MSAccessStatus As Boolean, _
                                        ByRef OracleStatus As Boolean, _
                                        ByRef objErrorObj As ErrorObj)
        ' setupDB sits outside the Try, so a failure here reaches the caller, and the Finally with
        ' UnloadDB does not run for it.
        setupDB()
        Dim cmd As New OleDbCommand
        ' A fresh ErrorObj is always assigned, so any message the caller held is discarded before
        ' the read.
        objErrorObj = New ErrorObj
        Try
            cmd = New OleDbCommand("select  *  from   LogRecordFormat")
            Dim objRowReader As OleDbDataReader = MyExecuteReader(cmd)
            If objRowReader.Read Then
                ' IIf evaluates both branches, which is harmless here because reading a DBNull is
                ' allowed; only the assignment converts the value. A null Status becomes the
                ' string "True", which converts to Boolean True.
                Status = IIf(IsDBNull(objRowReader("Status")), "True", objRowReader("Status"))
                FileName = IIf(IsDBNull(objRowReader("FileName")), "yyyyMMdd", objRowReader("FileName"))
                PrefixFileName = IIf(IsDBNull(objRowReader("PrefixFileName")), "yyyyMMdd", objRowReader("PrefixFileName"))
                FileFormat = IIf(IsDBNull(objRowReader("FileFormat")), "txt", objRowReader("FileFormat"))
                ' The default separator is the word "Space", not a space character.
                Separator = IIf(IsDBNull(objRowReader("Separator")), "Space", objRowReader("Separator"))
                ' Each unset data field defaults to the text "NONE", while the Format, label,
                ' directory and break values default to "".
                DataField1 = IIf(IsDBNull(objRowReader("DataField1")), "NONE", objRowReader("DataField1"))
                DataField2 = IIf(IsDBNull(objRowReader("DataField2")), "NONE", objRowReader("DataField2"))
                DataField3 = IIf(IsDBNull(objRowReader("DataField3")), "NONE", objRowReader("DataField3"))
                DataField4 = IIf(IsDBNull(objRowReader("DataField4")), "NONE", objRowReader("DataField4"))
                DataField5 = IIf(IsDBNull(objRowReader("DataField5")), "NONE", objRowReader("DataField5"))
                DataField6 = IIf(IsDBNull(objRowReader("DataField6")), "NONE", objRowReader("DataField6"))
                DataField7 = IIf(IsDBNull(objRowReader("DataField7")), "NONE", objRowReader("DataField7"))
                DataField8 = IIf(IsDBNull(objRowReader("DataField8")), "NONE", objRowReader("DataField8"))
                DataField9 = IIf(IsDBNull(objRowReader("DataField9")), "NONE", objRowReader("DataField9"))
                Format1 = IIf(IsDBNull(objRowReader("Format1")), "", objRowReader("Format1"))
                Format2 = IIf(IsDBNull(objRowReader("Format2")), "", objRowReader("Format2"))
                Format3 = IIf(IsDBNull(objRowReader("Format3")), "", objRowReader("Format3"))
                Format4 = IIf(IsDBNull(objRowReader("Format4")), "", objRowReader("Format4"))
                Format5 = IIf(IsDBNull(objRowReader("Format5")), "", objRowReader("Format5"))
                Format6 = IIf(IsDBNull(objRowReader("Format6")), "", objRowReader("Format6"))
                Format7 = IIf(IsDBNull(objRowReader("Format7")), "", objRowReader("Format7"))
                Format8 = IIf(IsDBNull(objRowReader("Format8")), "", objRowReader("Format8"))
                Format9 = IIf(IsDBNull(objRowReader("Format9")), "", objRowReader("Format9"))
                Lbl1 = IIf(IsDBNull(objRowReader("Lbl1")), "", objRowReader("Lbl1"))
                Lbl2 = IIf(IsDBNull(objRowReader("Lbl2")), "", objRowReader("Lbl2"))
                InDir = IIf(IsDBNull(objRowReader("InDir")), "", objRowReader("InDir"))
                OutDir = IIf(IsDBNull(objRowReader("OutDir")), "", objRowReader("OutDir"))
                BreakIn = IIf(IsDBNull(objRowReader("BreakIn")), "", objRowReader("BreakIn"))
                BreakOut = IIf(IsDBNull(objRowReader("BreakOut")), "", objRowReader("BreakOut"))
                ' These three Boolean columns have no null default. A null value throws here, the
                ' catch records the message, and the outputs assigned above keep their new values.
                SqlStatus = objRowReader("SqlStatus")
                MSAccessStatus = objRowReader("MSAccessStatus")
                OracleStatus = objRowReader("OracleStatus")
            Else
                objErrorObj.Message = "LogFormat  Setting Details Is Missing In Database"
            End If
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

End Class
