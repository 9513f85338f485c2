#Region "Imports"

Imports System.Data.OleDb
Imports System.Management

Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

#End Region

Partial Public Class DeviceManagement
    Inherits DatabaseConnection

#Region "Declarations"

#End Region

#Region "Add, Update, Delete Devices"

    ''' <summary>
    ''' Adds Employee Bio
    ''' </summary>
    ''' <param name="objEmployeeBio"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddEmployeeBio(ByVal objEmployeeBio As EmployeeBio, ByVal Password As String, ByVal RFIDCardNumber As String, ByRef EmployeeName As String, ByRef objError As ErrorObj)
        ' Finds the active employee whose device code matches, or creates one with default values
        ' when there is none. It then writes the password, RFID number and group onto that
        ' employee row. Finally it updates or inserts the bio row keyed by employee, type, version
        ' and BioId. EmployeeName is set only when an existing employee is found.
        Try
            setupDB()


            '***********************************************************************************************
            'Updating the Employee Bio Details in the EmployeeBio Table
            '***********************************************************************************************
            Dim DatabaseCommand_EmployeeBio As OleDbCommand = New OleDbCommand("select EmployeeId,EmployeeName from Employees Where EmployeeCodeInDevice=? and RecordStatus=1")
            ' Null strings are replaced with "" so every positional parameter carries a value.
            ' This pattern repeats throughout the file.
            DatabaseCommand_EmployeeBio.Parameters.AddWithValue("@EmployeeCodeInDevice", If(objEmployeeBio.EmployeeCodeInDevice, ""))
            Dim DatabaseReader_EmployeeBio As OleDbDataReader = MyExecuteReader(DatabaseCommand_EmployeeBio)
            If DatabaseReader_EmployeeBio.Read Then
                objEmployeeBio.EmployeeId = CInt(DatabaseReader_EmployeeBio("EmployeeId"))
                EmployeeName = DatabaseReader_EmployeeBio("EmployeeName")
            Else
                ' The new employee gets company, department and category id 1. Its code, name and
                ' device code are all the device code.
                Dim objemp As New Employee
                Dim objemperror As New ErrorObj
                objemp.CompanyId = 1
                objemp.DepartmentId = 1
                objemp.CategoryId = 1
                objemp.Designation = ""
                objemp.EmployementType = "Permanent"
                objemp.Status = "Working"

                objemp.EmployeeCode = objEmployeeBio.EmployeeCodeInDevice
                objemp.EmployeeName = objEmployeeBio.EmployeeCodeInDevice


                objemp.DeviceCode = objEmployeeBio.EmployeeCodeInDevice

                ' Assigning Default values start
                objemp.Gender = "Male"
                ' Fixed placeholder dates fill the join, confirmation and retirement dates.
                objemp.DOJ = CDate("1900-01-01")
                objemp.DOC = CDate("1900-01-01")
                objemp.DOR = CDate("3000-01-01")
                ' Assigning Default values End

                'Add Employee
                EmployeeManagement.AddEmployee(objemp, objemperror)
                ' Exit Sub inside Try still runs Finally, so the connection is unloaded on this
                ' early return.
                If objemperror.Message <> "" Then
                    objError.Message = objemperror.Message
                    Exit Sub
                End If

                ' The connection is reopened before the lookup that follows the AddEmployee call.
                setupDB()

                ' The new employee's id is taken as the highest active EmployeeId. This relies on
                ' the row just added holding the largest id.
                Dim DbCmd_Employee As OleDbCommand = New OleDbCommand("Select max(EmployeeId) From Employees where  RecordStatus=1")

                Dim dbReader_Employee As OleDbDataReader = MyExecuteReader(DbCmd_Employee)
                If dbReader_Employee.Read Then
                    objEmployeeBio.EmployeeId = dbReader_Employee.Item(0)
                End If

            End If
            'Password updating to the Employee Table

            Dim dbCmd_updatepassword As OleDbCommand = New OleDbCommand("update Employees set EmployeeDevicePassword=? where EmployeeId=" + (objEmployeeBio.EmployeeId) + "  and RecordStatus=1")
            dbCmd_updatepassword.Parameters.AddWithValue("@EmployeeDevicePassword", If(Password, ""))
            MyExecuteNonQuery(dbCmd_updatepassword)


            Dim dbCmd_updateEmployeeRFIDCardNumber As OleDbCommand = New OleDbCommand("update Employees set EmployeeRFIDNumber=? where EmployeeId=" + (objEmployeeBio.EmployeeId) + "   and RecordStatus=1")
            dbCmd_updateEmployeeRFIDCardNumber.Parameters.AddWithValue("@EmployeeRFIDNumber", If(RFIDCardNumber, ""))
            MyExecuteNonQuery(dbCmd_updateEmployeeRFIDCardNumber)


            'Update EmployeeGroup

            Dim dbCmd_updateEmployeeGroupNumber As OleDbCommand = New OleDbCommand("update Employees set EmployeeDeviceGroup=? where EmployeeId=" + (objEmployeeBio.EmployeeId) + "   and RecordStatus=1")
            dbCmd_updateEmployeeGroupNumber.Parameters.AddWithValue("@EmployeeDeviceGroup", objEmployeeBio.Group)
            MyExecuteNonQuery(dbCmd_updateEmployeeGroupNumber)


            'Select from EmpoyeeBio to get the above added/existing employee
            Dim DatabaseCommand_selectBio As OleDbCommand = New OleDbCommand("select 1 from EmployeesBio where EmployeeId= " + (objEmployeeBio.EmployeeId) + " and BioType=? and BioVersion=? and BioId=?")
            DatabaseCommand_selectBio.Parameters.AddWithValue("@BioType", If(objEmployeeBio.BioType, ""))
            DatabaseCommand_selectBio.Parameters.AddWithValue("@BioVersion", If(objEmployeeBio.BioVersion, ""))
            DatabaseCommand_selectBio.Parameters.AddWithValue("@BioId", objEmployeeBio.BioId)
            Dim DatabaseReader_selectBio As OleDbDataReader = MyExecuteReader(DatabaseCommand_selectBio)
            Dim str As String = ""
            ' Face bios are encrypted with Encryption64 before either write; other bio types are
            ' stored as given.
            If objEmployeeBio.BioType = "Face" Then
                Dim EncObject As New Encryption64
                str = EncObject.Encrypt(objEmployeeBio.Bio, "<encryption-key>")
            Else
                str = objEmployeeBio.Bio
            End If
            If DatabaseReader_selectBio.Read Then

                ' OleDb binds ? parameters by position, not by name, so the AddWithValue calls
                ' must follow the order Bio, BioId, BioType, BioVersion used in this SQL.
                Dim dbcmd_updateBio As OleDbCommand = New OleDbCommand("Update EmployeesBio set Bio=? where EmployeeId=" + (objEmployeeBio.EmployeeId) + " and BioId=? and BioType=? and BioVersion=?")
                dbcmd_updateBio.Parameters.AddWithValue("@Bio", If(str, ""))
                dbcmd_updateBio.Parameters.AddWithValue("@BioId", objEmployeeBio.BioId)
                dbcmd_updateBio.Parameters.AddWithValue("@BioType", If(objEmployeeBio.BioType, ""))
                dbcmd_updateBio.Parameters.AddWithValue("@BioVersion", If(objEmployeeBio.BioVersion, ""))
                MyExecuteNonQuery(dbcmd_updateBio)

            Else

                Dim dbCmd As New OleDbCommand
                ' The insert's parameter order is BioType, BioVersion, BioId, Bio, which matches
                ' its column list rather than the update's order.
                dbCmd.CommandText = "Insert into EmployeesBio(EmployeeId,BioType,BioVersion,BioId,Bio) values(" + (objEmployeeBio.EmployeeId) + ",?,?,?,?)"
                dbCmd.Parameters.AddWithValue("@BioType", If(objEmployeeBio.BioType, ""))
                dbCmd.Parameters.AddWithValue("@BioVersion", If(objEmployeeBio.BioVersion, ""))
                dbCmd.Parameters.AddWithValue("@BioId", objEmployeeBio.BioId)
                dbCmd.Parameters.AddWithValue("@Bio", If(str, ""))
                MyExecuteNonQuery(dbCmd)

            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub UpdateDeviceIpAddressById(ByVal IpAddress As String, ByVal DeviceId As Integer, ByRef objErrorObj As ErrorObj)
        Try
            setupDB()

            Dim DbCmd As OleDbCommand = New OleDbCommand("Update Devices set IpAddress=? where DeviceId=" & DeviceId)
            DbCmd.Parameters.AddWithValue("@IpAddress", If(IpAddress, ""))
            MyExecuteNonQuery(DbCmd)
        Catch ex As Exception

            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' The device is validated before the database is opened, and a non-empty message returns
    ''' early. Both writes then happen: the log direction rewrite first, then the device row update.
    ''' </summary>
    Public Shared Sub UpdateDeviceById(ByVal objDevice As Device, ByRef objErrorObj As ErrorObj)
        Try

            objErrorObj.Message = ValidateDevice(objDevice)
            If Not objErrorObj.Message = "" Then
                Exit Sub
            End If
            setupDB()
            Dim Direction As String
            ' The stored direction maps onto logs as follows: "in" and "out" are copied as is,
            ' "altinout" becomes an empty string, and "inout" becomes the marker "-". Any other
            ' value leaves Direction as Nothing, which concatenates below as an empty string.
            Select Case objDevice.DeviceDirection
                Case "in"
                    Direction = "in"
                Case "out"
                    Direction = "out"
                Case "altinout"
                    Direction = ""
                Case "inout"
                    Direction = "-"
            End Select
            Dim DeviceCommand As OleDbCommand
            If Direction = "-" Then
                ' For "-", each log takes its direction from its own C1 column, so the value is a
                ' column reference, not a quoted literal.
                DeviceCommand = New OleDbCommand("Update DeviceLogs set Direction = C1 where DeviceId=" & objDevice.DeviceId)
            Else
                ' This rewrites Direction on every DeviceLogs row of the device, not only on new
                ' logs.
                DeviceCommand = New OleDbCommand("Update DeviceLogs set Direction = '" & Direction & "' where DeviceId=" & objDevice.DeviceId)
            End If
            MyExecuteNonQuery(DeviceCommand)
            ' The thirteen ? placeholders are bound in the order the AddWithValue calls follow,
            ' which must match the column order in this SET list.
            Dim DbCmd As OleDbCommand = New OleDbCommand("Update Devices set DeviceFName=?,DeviceSName=?,SerialNumber=?,DeviceDirection=?,ConnectionType=?,IpAddress=?,BaudRate=?,ComPort=?, CommKey=?, DeviceType=?,TimeZone=?,DeviceLocation=?,TimeOut=? where DeviceId= " & objDevice.DeviceId)
            DbCmd.Parameters.AddWithValue("@DeviceFName", If(objDevice.DeviceFName, ""))
            DbCmd.Parameters.AddWithValue("@DeviceSName", If(objDevice.DeviceSName, ""))
            DbCmd.Parameters.AddWithValue("@SerialNumber", If(objDevice.SerialNumber, ""))
            DbCmd.Parameters.AddWithValue("@DeviceDirection", If(objDevice.DeviceDirection, ""))
            DbCmd.Parameters.AddWithValue("@ConnectionType", If(objDevice.ConnectionType, ""))
            DbCmd.Parameters.AddWithValue("@IpAddress", If(objDevice.IpAddress, ""))
            DbCmd.Parameters.AddWithValue("@BaudRate", If(objDevice.BaudRate, ""))
            DbCmd.Parameters.AddWithValue("@ComPort", If(objDevice.ComPort, ""))
            DbCmd.Parameters.AddWithValue("@CommKey", If(objDevice.CommKey, ""))
            DbCmd.Parameters.AddWithValue("@DeviceType", If(objDevice.DeviceType, ""))
            DbCmd.Parameters.AddWithValue("@TimeZone", If(objDevice.TimeZone, ""))
            DbCmd.Parameters.AddWithValue("@DeviceLocation", If(objDevice.DeviceLocation, ""))
            DbCmd.Parameters.AddWithValue("@TimeOut", If(objDevice.TimeOut, ""))

            MyExecuteNonQuery(DbCmd)
        Catch ex As Exception

            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    Public Shared Sub UpdateDeviceCheckStateById(ByVal IsChecked As String, ByVal DeviceId As Integer, ByRef objErrorObj As ErrorObj)
        Try
            setupDB()
            ' The check state is stored as text in the Devices C1 column; a null value is stored
            ' as "".
            Dim DbCmd As OleDbCommand = New OleDbCommand("Update Devices set C1=? where DeviceId= " & DeviceId)
            DbCmd.Parameters.AddWithValue("@C1", If(IsChecked, ""))
            MyExecuteNonQuery(DbCmd)
        Catch ex As Exception

            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    ''' <summary>
    ''' Deletion is refused while any DeviceLogs row references the device. HasRows is enough, so no
    ''' row is read.
    ''' </summary>
    Public Shared Sub DeleteDeviceById(ByVal DeviceId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim DatabaseReader As OleDbDataReader
            Dim DatabaseCommand As OleDbCommand = New OleDbCommand
            DatabaseCommand.CommandText = "Select 1 from DeviceLogs where DeviceId= " & DeviceId
            DatabaseReader = MyExecuteReader(DatabaseCommand)
            If DatabaseReader.HasRows Then
                objError.Message = "Log records exists for this device."
                Exit Sub
            End If
            DatabaseReader.Close()
            DatabaseCommand.CommandText = "Delete from Devices where DeviceId= " & DeviceId
            MyExecuteNonQuery(DatabaseCommand)
        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub UpdateEmployeeRFIDById(ByVal EmployeeId As Integer, ByVal RFID As String, ByRef objErrorObj As ErrorObj)
        Try
            ' The validator returns "" for a usable value, so any other text aborts the call
            ' before the database is opened.
            objErrorObj.Message = ValidateEmpRFID(RFID)
            If Not objErrorObj.Message = "" Then
                Exit Sub
            End If

            setupDB()
            Dim DbCmd As OleDbCommand = New OleDbCommand("Update Employees set EmployeeRFIDNumber=? where EmployeeId=" & EmployeeId & "")
            DbCmd.Parameters.AddWithValue("@EmployeeRFIDNumber", RFID)
            MyExecuteNonQuery(DbCmd)
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub UpdateEmployeeGroupById(ByVal EmployeeId As Integer, ByVal Group As String, ByRef objErrorObj As ErrorObj)
        Try
            ' An empty group is rejected inline, using the same message-or-empty convention as the
            ' validators.
            objErrorObj.Message = If(Group = "", "Please Enter Group.", "")
            If Not objErrorObj.Message = "" Then
                Exit Sub
            End If

            setupDB()
            Dim DbCmd As OleDbCommand = New OleDbCommand("Update Employees set EmployeeDeviceGroup=? where EmployeeId=" & EmployeeId & "")
            DbCmd.Parameters.AddWithValue("@EmployeeDeviceGroup", Group)
            MyExecuteNonQuery(DbCmd)
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

#Region "Get Devices"
    ''' <summary>
    ''' The inner join to EmployeesBio keeps only employees with at least one bio row. Distinct
    ''' collapses employees who have several bios into one row. Only active employees whose Status
    ''' is 'Working' are included.
    ''' </summary>
    Public Shared Sub GetEmployeeBioDetails(ByRef objdataview As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            DatabaseCommand.CommandText = "SELECT distinct Employees.EmployeeId ,Employees.EmployeeCodeInDevice, Employees.EmployeeName, Employees.EmployeeCode,Employees.EmployeeRFIDNumber,Employees.EmployeeDevicePassword,Employees.EmployeeDeviceGroup, Companies.CompanySName, Departments.DepartmentSName FROM ((EmployeesBio INNER JOIN Employees ON EmployeesBio.EmployeeId = Employees.EmployeeId) INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId) INNER JOIN Departments ON Employees.DepartmentId = Departments.DepartmentId where Status='Working' and Employees.RecordStatus=1"

            Dim dataset As New System.Data.DataSet()
            MyFill(DatabaseCommand, dataset)
            objdataview = dataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    Public Shared Sub GetEmployeeBioDetailsByEmployeeId(ByRef objArraylist As ArrayList, ByVal EmployeeId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            DatabaseCommand.CommandText = "select * from  EmployeesBio where EmployeeId=" & EmployeeId
            Dim dataReader As OleDbDataReader = MyExecuteReader(DatabaseCommand)
            ' One EmployeeBio is created per row and appended to the caller's list without
            ' clearing it. A null column value fails the assignment, and the error is reported
            ' through objError.
            While dataReader.Read

                Dim objEmployeeBio As New EmployeeBio
                objEmployeeBio.Bio = dataReader("Bio")
                objEmployeeBio.BioId = dataReader("BioId")
                objEmployeeBio.BioType = dataReader("BioType")
                objEmployeeBio.BioVersion = dataReader("BioVersion")
                objArraylist.Add(objEmployeeBio)

            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    Public Shared Sub GetDeviceDetails(ByRef objdataview As DataView, ByRef objError As ErrorObj, Optional ByVal FilterExpression As String = "")
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            If FilterExpression <> "" Then
                ' Devices 1 and 2 are always excluded, and only rows with DownLoadType=1 are
                ' returned. A filter is joined with "and", so it must be a complete condition.
                DatabaseCommand.CommandText = "Select * From Devices where DeviceId not in (1,2) and DownLoadType=1 and " + FilterExpression
            Else
                DatabaseCommand.CommandText = "Select * From Devices where DeviceId not in (1,2) and DownLoadType=1"
            End If

            Dim dataset As New System.Data.DataSet()
            MyFill(DatabaseCommand, dataset)
            objdataview = dataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetDeviceStatusLogsWithFilterExpression(ByRef objdataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            ' The where test on Devices.DeviceId drops status rows that have no matching device,
            ' because a null id fails the not-in test. The RIGHT JOIN therefore returns only
            ' matched rows.
            DatabaseCommand.CommandText = "SELECT Devices.DeviceId, Devices.DeviceFName, Devices.DeviceDirection, Devices.DeviceSName, Devices.SerialNumber, Devices.ConnectionType, Devices.IpAddress, Devices.BaudRate, Devices.ComPort, Devices.LastLogDownloadDate, Devices.CommKey, Devices.TransactionStamp, Devices.LastPing, Devices.DeviceType, Devices.OpStamp, DevicesStatus.DeviceStatus, DevicesStatus.LastDeviceStatusOn FROM Devices RIGHT JOIN DevicesStatus ON Devices.DeviceId = DevicesStatus.DeviceId where Devices.DeviceId not in (1,2) and " + FilterExpression

            Dim dataset As New System.Data.DataSet()
            MyFill(DatabaseCommand, dataset)
            objdataview = dataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetDeviceConnectivityLogStatusWithFilterExpression(ByRef objdataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            ' Works like the status query above, but over DeviceConnectivityLogs, and the where
            ' test drops unmatched log rows in the same way.
            DatabaseCommand.CommandText = "SELECT Devices.DeviceId, Devices.DeviceFName, Devices.DeviceDirection, Devices.DeviceSName, Devices.SerialNumber, Devices.ConnectionType, Devices.IpAddress, Devices.BaudRate, Devices.ComPort, Devices.LastLogDownloadDate, Devices.CommKey, Devices.TransactionStamp, Devices.LastPing, Devices.DeviceType, Devices.OpStamp, DeviceConnectivityLogs.Status, DeviceConnectivityLogs.StatusDateTime FROM Devices RIGHT JOIN DeviceConnectivityLogs ON Devices.DeviceId = DeviceConnectivityLogs.DeviceId where Devices.DeviceId not in (1,2) and " + FilterExpression

            Dim dataset As New System.Data.DataSet()
            MyFill(DatabaseCommand, dataset)
            objdataview = dataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetTCPIPDeviceDetails(ByRef objdataview As DataView, ByRef objError As ErrorObj)

        ' objError is replaced with a fresh object before the query, so any earlier message the
        ' caller held is discarded.
        objError = New ErrorObj
        objError.Message = ""
        Try
            setupDB()
            Dim DatabaseCommand As New OleDbCommand
            DatabaseCommand.CommandText = "Select * From Devices where DeviceId not in (1,2) and ConnectionType='Tcp/IP'"

            Dim dataset As New System.Data.DataSet()
            MyFill(DatabaseCommand, dataset)
            objdataview = dataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    Public Shared Sub GetDeviceNamesList(ByRef objDeviceList As ArrayList, ByRef objError As ErrorObj)
        objError = New ErrorObj
        objError.Message = ""
        Try
            setupDB()
            Dim DatabaseReader As OleDbDataReader
            Dim DatabaseCommand As OleDbCommand = New OleDbCommand
            DatabaseCommand.CommandText = "select * from Devices where DeviceId not in(1,2)"
            DatabaseReader = MyExecuteReader(DatabaseCommand)
            While DatabaseReader.Read
                Dim ObjRecordlist As New RecordList
                ' Each device becomes a RecordList holding its id and short name. Devices 1 and 2
                ' are excluded as in the other device queries.
                ObjRecordlist.Id = DatabaseReader("DeviceId")
                ObjRecordlist.Name = DatabaseReader("DeviceSName")
                objDeviceList.Add(ObjRecordlist)
                ObjRecordlist = Nothing
            End While

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

#Region "Device Validations"
    Private Shared Function ValidateEmpRFID(ByVal RFID As String) As String
        ' The RFID number is not trimmed, so a value of only spaces passes this check, unlike the
        ' employee code check below.
        If RFID = "" Then
            Return "Please Enter RFID Card Number."
        Else
            Return ""
        End If
    End Function
    Public Shared Function ValidateEmpCode(ByVal EmpCode As String) As String
        If Trim(EmpCode) = "" Then
            Return "Please Enter Employee Code."
        Else
            Return ""
        End If

    End Function
    Public Shared Function ValidateParallelDatabaseDetails(ByVal objParallelDatabaseDetails As ParallelDatabaseDetails) As String
        ' Checks run only when parallel download is on. They return the first failing message in
        ' order, so the caller sees at most one problem at a time.
        If Not objParallelDatabaseDetails.IsParallelDatabaseDowload Then
            Return ""
        End If
        If Trim(objParallelDatabaseDetails.DatabaseType) = "" Then
            Return "Please Select Database Type."
        End If
        If Trim(objParallelDatabaseDetails.ServerName) = "" Then
            Return "Please Enter Server Name."
        End If
        ' A database name is required only for "MS SQL Server" and "My Sql". Other types pass
        ' without one.
        If objParallelDatabaseDetails.DatabaseType = "MS SQL Server" Or objParallelDatabaseDetails.DatabaseType = "My Sql" Then
            If Trim(objParallelDatabaseDetails.DatabaseName) = "" Then
                Return "Please Enter Database Name."
            End If
        End If
        If Trim(objParallelDatabaseDetails.TableName) = "" Then
            Return "Please Enter Table Name."
        End If
        ' When a reserved field is enabled, both its name and its default value must be non-blank.
        ' The checks for field 1 come before those for field 2.
        If objParallelDatabaseDetails.IsReservedField1 Then
            If Trim(objParallelDatabaseDetails.ReservedField1) = "" Then
                Return "Please Enter ReservedField1 Name."
            End If
        End If
        If objParallelDatabaseDetails.IsReservedField1 Then
            If Trim(objParallelDatabaseDetails.ReservedField1Value) = "" Then
                Return "Please Enter ReservedField1 Default Value."
            End If
        End If
        If objParallelDatabaseDetails.IsReservedField2 Then
            If Trim(objParallelDatabaseDetails.ReservedField2) = "" Then
                Return "Please Enter ReservedField2 Name."
            End If
        End If
        If objParallelDatabaseDetails.IsReservedField2 Then
            If Trim(objParallelDatabaseDetails.ReservedField2Value) = "" Then
                Return "Please Enter ReservedField2 value."
            End If
        End If
        Return ""
    End Function
#End Region

End Class
