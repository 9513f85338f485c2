' Stores controllers with their doors, controller logs, and the devices and employees derived from
' those logs in an OLE DB database, through shared methods that inherit their connection helpers
' from DatabaseConnection. Each public method except AddEmployeeIfNotExist calls setupDB before
' its queries and UnloadDB in a Finally block. Failures are reported by setting objError.Message
' or returning a message string, where an empty string means success, rather than by throwing.
' Deletes are soft: they set RecordStatus to 0, and every read filters on RecordStatus=1. Add and
' Update call the Validate functions first and stop on the first message they return.
Imports System.Data.OleDb
Imports System.Globalization
Imports eTimeTrackLiteLibrary.Utilities
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master


''' <summary>
''' Only shared members are defined, so callers use the class without creating instances; the
''' inherited setupDB/UnloadDB pair brackets every database call here.
''' </summary>
Public Class ControllerManagement
    Inherits DatabaseConnection


#Region "Supporting Functions"
    ''' <summary>
    ''' Appends one RecordList (Id, Name) per active building location, sorted by name. The caller
    ''' must pass an existing list, because nothing is created or cleared first, so calling twice
    ''' with the same list appends the rows twice.
    ''' </summary>
    Public Shared Sub GetBuildingLocationList(ByRef objarrBuildingLocation As ArrayList, ByRef objError As ErrorObj)
        Dim myDataReader As OleDbDataReader
        Dim objcommand As New OleDbCommand
        Dim objbuildinglocationrecord As RecordList
        Try
            setupDB()
            objcommand.CommandText = "Select BuildingLocationId,BuildingLocationName from BuildingLocations where RecordStatus=1 order by BuildingLocationName"
            myDataReader = MyExecuteReader(objcommand)
            Do While myDataReader.Read()
                objbuildinglocationrecord = New RecordList
                objbuildinglocationrecord.Id = CStr(myDataReader("BuildingLocationId"))
                objbuildinglocationrecord.Name = CStr(myDataReader("BuildingLocationName"))
                objarrBuildingLocation.Add(objbuildinglocationrecord)
                objbuildinglocationrecord = Nothing
            Loop
        Catch ex As Exception
            ' objError must already be an object; the message is written into it, not into a new
            ' one.
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region

#Region "Controller Database Functions"

    ''' <summary>
    ''' Unlike GetBuildingLocationList, this replaces the caller's list with a new ArrayList, so any
    ''' earlier contents are dropped.
    ''' </summary>
    Public Shared Sub GetControllerList(ByRef arrControllerList As ArrayList, ByRef objError As ErrorObj)

        Dim myDataReader As OleDbDataReader
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "select * from Controllers  where  RecordStatus=1 order by ControllerName"
            myDataReader = MyExecuteReader(objcommand)
            arrControllerList = New ArrayList
            Dim objcontroller As New Controller
            While myDataReader.Read
                objcontroller = New Controller
                objcontroller.ControllerId = CInt(myDataReader("ControllerId"))
                objcontroller.ControllerName = CStr(myDataReader("ControllerName"))
                ' DoorCount and the port are copied as strings; the type, location and serial
                ' settings are not loaded here, only by GetControllerDetailsById.
                objcontroller.DoorCount = CStr(myDataReader("DoorCount"))
                objcontroller.IPAddress = CStr(myDataReader("IPAddress"))
                objcontroller.IPPortNo = CStr(myDataReader("PortNumber"))
                arrControllerList.Add(objcontroller)
                objcontroller = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' If no active controller has this id, LastLogDownloadDate keeps whatever value the caller
    ''' passed in. The stored value starts as the '1900-01-01 00:00' written by AddController and is
    ''' moved forward by AddLogRecord.
    ''' </summary>
    Public Shared Sub GetControllerLastLogDownloadDate(ByVal ControllerId As Integer, ByRef LastLogDownloadDate As String, ByRef objError As ErrorObj)

        Dim myDataReader As OleDbDataReader
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "select LastLogDownloadDate  from Controllers  where  RecordStatus=1 and Controllerid=" & ControllerId
            myDataReader = MyExecuteReader(objcommand)
            If myDataReader.Read Then
                LastLogDownloadDate = CStr(myDataReader("LastLogDownloadDate"))

            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same query and fills the same Controller fields as GetControllerList.
    ''' </summary>
    Public Shared Sub GetControllerListForLogs(ByRef arrControllerList As ArrayList, ByRef objError As ErrorObj)

        Dim myDataReader As OleDbDataReader
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "select * from Controllers  where  RecordStatus=1 order by ControllerName"
            myDataReader = MyExecuteReader(objcommand)
            arrControllerList = New ArrayList
            Dim objcontroller As New Controller
            While myDataReader.Read
                objcontroller = New Controller
                objcontroller.ControllerId = CInt(myDataReader("ControllerId"))
                objcontroller.ControllerName = CStr(myDataReader("ControllerName"))
                objcontroller.DoorCount = CStr(myDataReader("DoorCount"))
                objcontroller.IPAddress = CStr(myDataReader("IPAddress"))
                objcontroller.IPPortNo = CStr(myDataReader("PortNumber"))
                arrControllerList.Add(objcontroller)
                objcontroller = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' Returns the DefaultView of the first table filled, with every active door of every
    ''' controller sorted by DoorName.
    ''' </summary>
    Public Shared Sub GetControllerDoorList(ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Dim myDataSet As DataSet
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "select * from ControllerDoors  where  RecordStatus=1 order by DoorName"
            myDataSet = New DataSet
            MyFill(objcommand, myDataSet)
            objdataView = myDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and the first failure's message is returned. An empty string
    ''' means valid. The IP address is checked even when IsTCTIP is False, so serial controllers
    ''' still need a valid address.
    ''' </summary>
    Public Shared Function ValidateController(ByVal objController As Controller) As String
        If Trim(objController.ControllerName) = "" Then
            Return "Please enter Controller Name."
        End If
        ' The limit allows exactly 50 characters: a 50-character name passes and a 51-character
        ' name fails.
        If Len(objController.ControllerName) > 50 Then
            Return "Please enter Controller Name with less than 50 characters."
        End If
        ' Rejects a location id equal to its type's default value, such as 0 for an integer, which
        ' is treated as nothing selected.
        If objController.BuildingLocationId = Nothing Then
            Return "Please Select Building Location."
        End If

        If CommonFunctions.IsValidIPAddress(objController.IPAddress) = False Then
            Return "Please enter valid  IPAddress."
        End If
        ' IsTCTIP decides which connection fields are required: IP address and numeric port when
        ' True, serial port and baud rate when False.
        If objController.IsTCTIP Then
            If objController.IPAddress = "" Then
                Return "Please enter IPAddress."
            End If
            If objController.IPPortNo = "" Then
                Return "Please enter IP PortNo ."
            End If
            If CommonFunctions.ValidateInteger(objController.IPPortNo) = False Then
                Return "Please enter Valid IP PortNo.It should be numeric value."
            End If
        Else
            If objController.SerialPortNo = "" Then
                Return "Please enter Serial Port Number."
            End If
            If objController.BaudRate = "" Then
                Return "Please enter BaudRate ."
            End If
        End If

        ' The Return statements inside Try and Catch still run the Finally block, so the
        ' connection is unloaded on every path.
        Try
            Dim myDataReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            setupDB()
            ' A clash on either the trimmed name or the IP address with another active controller
            ' blocks the save. The row's own ControllerId is excluded, so an update that keeps its
            ' name and address passes.
            mycommand = New OleDbCommand("Select ControllerId From Controllers where (ControllerName='" + Replace(Trim(objController.ControllerName), "'", "''") + "' or (IpAddress ='" + Replace(objController.IPAddress, "'", "''") + "')) and ControllerId <>" & objController.ControllerId & " and " + " RecordStatus = 1")
            myDataReader = MyExecuteReader(mycommand)
            If myDataReader.Read Then
                Return "Controller  already exists."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' On success, objController.ControllerId is set to the new row's id and one door row per
    ''' DoorCount is created. If validation fails, the method exits without touching the database.
    ''' </summary>
    Public Shared Sub AddController(ByRef objController As Controller, ByRef objError As ErrorObj)
        objError.Message = ValidateController(objController)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim mycommand As OleDbCommand
            Dim Reader As OleDbDataReader
            ' Booleans are stored through CInt, so True is written as '-1' and False as '0'.
            ' RecordStatus starts at 1, and LastLogDownloadDate starts at a 1900 placeholder until
            ' logs are added.
            mycommand = New OleDbCommand("Insert into Controllers(ControllerName,Type,DoorCount,BuildingLocationId,IsTCTIP,IPAddress,PortNumber,BaudRate,SerialPortNumber,AntiPassback,AutoSynchronizeDeviceTime,SwitchTwoDoorway,Interlock,RecordStatus,LastLogDownloadDate) values('" + Replace(Trim(objController.ControllerName), "'", "''") + "','" & Replace(objController.Type, "'", "''") & "','" & Replace(objController.DoorCount, "'", "''") & "','" + CStr(objController.BuildingLocationId) + "','" + CStr(CInt(objController.IsTCTIP)) + "','" + Replace(objController.IPAddress, "'", "''") + "','" + Replace(objController.IPPortNo, "'", "''") + "','" + Replace(objController.BaudRate, "'", "''") + "','" + Replace(objController.SerialPortNo, "'", "''") + "','" & objController.AntiPassBack & "','" & CInt(objController.AutoSynchronizeDeviceTime) & "','" & CInt(objController.SwitchTwoDoorTwoWay) & "','" + CStr(objController.InterLock) + "','1','1900-01-01 00:00')")
            MyExecuteNonQuery(mycommand)
            ' The new id is taken as the highest ControllerId just after the insert.
            mycommand = New OleDbCommand("Select max(ControllerId) From Controllers")
            Reader = MyExecuteReader(mycommand)
            If Reader.Read() Then
                objController.ControllerId = CInt(Reader(0))
            End If
            ' DoorCount must convert to an integer, otherwise CInt throws and the message is
            ' reported through objError. A value of 0 creates no doors.
            Dim NoOfDoors As Integer = CInt(objController.DoorCount)
            For i As Integer = 1 To NoOfDoors
                ' Doors are named after the untrimmed controller name plus a 1-based number. For
                ' example, name "Gate" with DoorCount "3" gives Gate-1, Gate-2 and Gate-3 with
                ' DoorNumber 1 to 3. Each door gets fixed defaults, including IsAttendance -1.
                mycommand = New OleDbCommand("Insert into ControllerDoors(ControllerId,DoorName,DoorNumber,ValidTimeZoneId,NormalOpenTimeZoneId,LockDriveDuration,PunchInterval,SensorType,DoorStatusDelay,CloseAndReverseLock,VerifyMode,DuressPassword,EmergencyPassword,CurrentPanel,AllPanel,RecordStatus,IsAttendance) values('" & objController.ControllerId & "','" & Replace(objController.ControllerName, "'", "''") & "-" & i & "','" & i & "','" & "1" & "','0','5','2','None','15',0,'Card','0','0',0,0,'1',-1)")
                MyExecuteNonQuery(mycommand)
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' Saves the controller row, then renames and renumbers its active doors to match the current
    ''' name. Door rows are not added or removed here, whatever DoorCount now holds.
    ''' </summary>
    Public Shared Sub UpdateController(ByRef objController As Controller, ByRef objError As ErrorObj)
        objError.Message = ValidateController(objController)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim mycommand As OleDbCommand
            ' Unlike AddController, the Type field here is written untrimmed while DoorCount is
            ' trimmed; booleans go through CInt, so True is stored as -1.
            mycommand = New OleDbCommand("Update Controllers set ControllerName='" + Replace(Trim(objController.ControllerName), "'", "''") + "',Type='" & Replace(objController.Type, "'", "''") & "',DoorCount='" + Replace(Trim(objController.DoorCount), "'", "''") + "',BuildingLocationId='" + CStr(objController.BuildingLocationId) + "',IsTCTIP= " + CStr(CInt(objController.IsTCTIP)) + ",IPAddress='" + Replace(objController.IPAddress, "'", "''") + "',PortNumber='" + Replace(objController.IPPortNo, "'", "''") + "',BaudRate='" + Replace(objController.BaudRate, "'", "''") + "',SerialPortNumber='" + Replace(objController.SerialPortNo, "'", "''") + "' ,AntiPassback=" & objController.AntiPassBack & ",AutoSynchronizeDeviceTime='" & CInt(objController.AutoSynchronizeDeviceTime) & "', SwitchTwoDoorway='" & CInt(objController.SwitchTwoDoorTwoWay) & "', Interlock='" + CStr(objController.InterLock) + "' where ControllerId=  " + CStr(objController.ControllerId) + "")
            MyExecuteNonQuery(mycommand)
            'Update doors for  controller.
            Dim DoorsIdList As New ArrayList
            Dim myDataReader As OleDbDataReader
            Dim Mycommand1 As OleDbCommand
            Mycommand1 = New OleDbCommand
            ' Ordering by ControllerDoorId keeps numbering stable across saves. For example, door
            ' ids 17, 18 and 21 become doors 1, 2 and 3, named "Name-1" to "Name-3".
            Mycommand1.CommandText = "Select ControllerDoorId from ControllerDoors where RecordStatus=1 and ControllerId= " + CStr(objController.ControllerId) + " order by ControllerDoorId"
            myDataReader = MyExecuteReader(Mycommand1)
            While myDataReader.Read
                DoorsIdList.Add(myDataReader("ControllerDoorId"))
            End While
            Dim i As Integer = 0
            Dim DoorNumber As Integer = 1
            While i < DoorsIdList.Count
                Dim Mycommand2 As New OleDbCommand("Update ControllerDoors set   DoorName='" & Replace(objController.ControllerName, "'", "''") & "-" & DoorNumber & "',DoorNumber='" & DoorNumber & "' where ControllerDoorId =" & DoorsIdList(i) & " and ControllerId= " & objController.ControllerId & "")
                MyExecuteNonQuery(Mycommand2)
                i = i + 1
                DoorNumber = DoorNumber + 1
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Fills objController in place from the active row with its ControllerId. When no row matches,
    ''' every field keeps its previous value and no error is set.
    ''' </summary>
    Public Shared Sub GetControllerDetailsById(ByRef objController As Controller, ByRef objError As ErrorObj)

        Dim myDataReader As OleDbDataReader
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "select * from Controllers where ControllerId= " + CStr(objController.ControllerId) + " and RecordStatus=1 "
            myDataReader = MyExecuteReader(objcommand)
            If myDataReader.Read Then
                objController.ControllerName = CStr(myDataReader("ControllerName"))
                objController.Type = CStr(myDataReader("Type"))
                objController.DoorCount = CStr(myDataReader("DoorCount"))
                objController.BuildingLocationId = CInt(myDataReader("BuildingLocationId"))
                objController.AntiPassBack = CInt(myDataReader("AntiPassBack"))
                ' IsTCTIP is stored as an integer (-1 or 0 from the add and update paths), so it
                ' goes through CInt before CBool; any nonzero value reads as True.
                objController.IsTCTIP = CBool(CInt(myDataReader("IsTCTIP")))
                objController.IPAddress = CStr(myDataReader("IPAddress"))
                objController.IPPortNo = CStr(myDataReader("PortNumber"))
                objController.SerialPortNo = CStr(myDataReader("SerialPortNumber"))
                objController.BaudRate = CStr(myDataReader("BaudRate"))
                objController.SwitchTwoDoorTwoWay = CBool(myDataReader("SwitchTwoDoorway"))
                objController.AutoSynchronizeDeviceTime = CBool(myDataReader("AutoSynchronizeDeviceTime"))
                objController.InterLock = CInt(myDataReader("InterLock"))
                ' Keeps a copy of the name as loaded, alongside ControllerName, which the caller
                ' may then edit.
                objController.PreviousControllerName = CStr(myDataReader("ControllerName"))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the conflict message as soon as any door in DoorIdList belongs to an active access
    ''' group. An empty or fully unused list returns "".
    ''' </summary>
    Public Shared Function ValidateDoorsInAccessGroup(ByVal objController As Controller) As String

        Try

            Dim myDataReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            setupDB()
            For i As Integer = 0 To objController.DoorIdList.Count - 1
                ' Each id is converted with CLng and formatted with the invariant culture, so the
                ' SQL always gets a plain integer literal.
                mycommand = New OleDbCommand("Select doorId From AccessGroupDoors where DoorId=" & CLng(objController.DoorIdList(i)).ToString(CultureInfo.InvariantCulture) & " and " + " RecordStatus = 1")
                myDataReader = MyExecuteReader(mycommand)
                If myDataReader.Read Then
                    Return "Controller and Doors already exists in Access Groups."
                End If
            Next

        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Deletion is refused while any listed door is in an active access group. Otherwise the
    ''' controller, its doors, its linkage settings and its multi-card combinations are all
    ''' soft-deleted.
    ''' </summary>
    Public Shared Sub DeleteController(ByRef objController As Controller, ByRef objError As ErrorObj)

        Try
            objError.Message = ValidateDoorsInAccessGroup(objController)
            If objError.Message <> "" Then
                Exit Sub
            End If
            setupDB()
            ' Besides clearing RecordStatus, the name gets a 'del_' prefix. For example, "Gate"
            ' becomes "del_Gate", and deleting again would give "del_del_Gate".
            Dim mycommand As New OleDbCommand("Update Controllers set RecordStatus=0, ControllerName= 'del_'+ ControllerName   where ControllerId= " + CStr(objController.ControllerId) + "")
            MyExecuteNonQuery(mycommand)
            Dim Mycommand1 As New OleDbCommand("Update ControllerDoors set RecordStatus=0   where ControllerId= " + CStr(objController.ControllerId) + "")
            MyExecuteNonQuery(Mycommand1)

            ' Linkage settings and multi-card combinations are soft-deleted the same way, with
            ' their names prefixed by 'del_'.
            Dim objCmdLinkageSettings As New OleDbCommand("Update LinkageSettings set RecordStatus=0  ,LinkageSettingName= 'del_'+ LinkageSettingName where ControllerId= " + CStr(objController.ControllerId) + "")
            MyExecuteNonQuery(objCmdLinkageSettings)
            Dim objCmdMulticardCombination As New OleDbCommand("Update MultiCardCombinations set RecordStatus=0  ,MultiCardCombinationName= 'del_'+ MultiCardCombinationName where ControllerId= " + CStr(objController.ControllerId) + "")
            MyExecuteNonQuery(objCmdMulticardCombination)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' Despite its name, no controller id filter is applied. It returns every active door joined to
    ''' its active controller, sorted by controller name and then door name.
    ''' </summary>
    Public Shared Sub GetControllerDoorsByControllerId(ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Dim myDataSet As DataSet
        Dim objcommand As New OleDbCommand
        Try
            setupDB()
            objcommand.CommandText = "SELECT Controllers.ControllerId, Controllers.ControllerName, Controllers.IpAddress,Controllers.PortNumber,ControllerDoors.ControllerDoorId, ControllerDoors.DoorName  FROM Controllers INNER JOIN ControllerDoors ON Controllers.ControllerId = ControllerDoors.ControllerId where Controllers.RecordStatus=1 and ControllerDoors.RecordStatus=1 order by Controllers.ControllerName,ControllerDoors.DoorName"
            myDataSet = New DataSet
            MyFill(objcommand, myDataSet)
            objdataView = myDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
#End Region

#Region "ControllerLog Database Functions"

    ''' <summary>
    ''' Treats a log as a duplicate when an active row has the same controller, the same LogDate to
    ''' the second, and the same UserId. UserId must convert to Decimal, or the conversion error
    ''' text is returned.
    ''' </summary>
    Public Shared Function ValidateControllerLogRecords(ByVal objControllerLogRecords As ControllerLogRecords) As String


        Try

            Dim myDataReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            setupDB()
            ' LogDate is compared as a #yyyy-MM-dd HH:mm:ss# date literal, so the value must parse
            ' with CDate.
            mycommand = New OleDbCommand("Select ControllerLogId From ControllerLogs where ControllerId=" + CStr(objControllerLogRecords.ControllerId) + "  and LogDate=#" & CDate(objControllerLogRecords.LogDateTime).ToString("yyyy-MM-dd HH:mm:ss") & "# and UserId=" & CDec(objControllerLogRecords.UserId).ToString(CultureInfo.InvariantCulture) & " and " + " RecordStatus = 1")
            myDataReader = MyExecuteReader(mycommand)
            If myDataReader.Read Then
                Return "Controller Log already exists."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Skips duplicates, inserts the log, and moves the controller's last-download date to this
    ''' log's time. For nonzero users it also creates the employee and door device if needed and
    ''' copies the entry into the device logs.
    ''' </summary>
    Public Shared Sub AddLogRecord(ByRef objControllerLogRecords As ControllerLogRecords, ByRef objError As ErrorObj)
        objError.Message = ValidateControllerLogRecords(objControllerLogRecords)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()

            Dim mycommand As OleDbCommand
            Dim mycommand1 As OleDbCommand
            ' ControllerLogId is filled afterwards from the highest id in the table, just as
            ' AddController does for controllers.
            mycommand = New OleDbCommand("Insert into ControllerLogs(ControllerId,DownloadDate,LogDate,VerifyType,InOutState,UserId,EventType,RecordStatus) values('" + Trim(CStr(objControllerLogRecords.ControllerId)) + "','" + CDate(objControllerLogRecords.DownloadDateTime).ToString("yyyy-MM-dd HH:mm:ss") + "','" + CDate(objControllerLogRecords.LogDateTime).ToString("yyyy-MM-dd HH:mm:ss") + "','" & Replace(objControllerLogRecords.VerifyType, "'", "''") & "','" & Replace(objControllerLogRecords.InOutState, "'", "''") & "','" & Replace(objControllerLogRecords.UserId, "'", "''") & "','" & Replace(objControllerLogRecords.EventType, "'", "''") & "',1)")
            MyExecuteNonQuery(mycommand)
            mycommand1 = New OleDbCommand("Select max(ControllerLogId) From ControllerLogs")
            Dim Reader As OleDbDataReader
            Reader = MyExecuteReader(mycommand1)
            If Reader.Read() Then
                objControllerLogRecords.ControllerLogId = CInt(Reader(0))
            End If
            Dim mycommand0 As OleDbCommand
            ' The date is written at minute precision from this log's own time, so the last log
            ' added sets it even if an earlier-added log was newer.
            mycommand0 = New OleDbCommand("Update Controllers set LastLogDownloadDate='" + CDate(objControllerLogRecords.LogDateTime).ToString("yyyy-MM-dd HH:mm") + "' where RecordStatus=1 and ControllerId=  " + CStr(objControllerLogRecords.ControllerId) + "")
            MyExecuteNonQuery(mycommand0)
            'add device and device logs
            If (CDbl(objControllerLogRecords.UserId)) <> 0 Then
                ' Reached only when UserId converts to a nonzero number; a non-numeric UserId
                ' throws in CDbl and ends in objError. This call runs on the connection already
                ' opened by this method, because AddEmployeeIfNotExist does not open one itself.
                AddEmployeeIfNotExist(objControllerLogRecords.UserId)
                Dim myDataReader1 As OleDbDataReader
                Dim Mycommand2 As OleDbCommand
                ' Finds the door whose DoorNumber matches the log's DoorNo on this controller. If
                ' no door matches, no device or device log is written.
                Mycommand2 = New OleDbCommand("SELECT Controllers.ControllerId,Controllers.SerialPortNumber,ControllerDoors.IsAttendance, ControllerDoors.DoorName, ControllerDoors.DoorNumber, Controllers.ControllerName, Controllers.IsTCTIP, Controllers.IPAddress, Controllers.BaudRate FROM ControllerDoors INNER JOIN Controllers ON ControllerDoors.ControllerId = Controllers.ControllerId where DoorNumber = " + CStr(objControllerLogRecords.DoorNo) + " and Controllers.ControllerId=" + CStr(objControllerLogRecords.ControllerId))
                myDataReader1 = MyExecuteReader(Mycommand2)
                If myDataReader1.Read Then
                    Dim objdevice As New Device
                    objdevice.DeviceFName = CStr(myDataReader1("DoorName"))
                    objdevice.DeviceSName = CStr(myDataReader1("DoorName"))
                    ' The device is matched by door name in both name fields. CheckDeviceExists
                    ' returns the existing DeviceId, or the unchanged id of the new Device when
                    ' none is found.
                    Dim result As Integer = CheckDeviceExists(objdevice)
                    If result = 0 Then
                        objdevice.SerialNumber = 0
                        If CBool(myDataReader1("IsTCTIP")) Then
                            objdevice.ConnectionType = "Tcp/IP"
                        Else
                            objdevice.ConnectionType = "USB"
                        End If
                        If CBool(myDataReader1("IsAttendance")) Then
                            objdevice.DeviceType = "Attendance"
                        Else
                            objdevice.DeviceType = "Access"
                        End If

                        objdevice.BaudRate = CStr(myDataReader1("BaudRate"))
                        objdevice.IpAddress = CStr(myDataReader1("IpAddress"))
                        objdevice.ComPort = CStr(myDataReader1("SerialPortNumber"))
                        objdevice.DownLoadType = 0
                        objdevice.DeviceDirection = "inout"
                        objdevice.CommKey = 0
                        objdevice.TimeZone = "330"
                        objdevice.DeviceLocation = ""
                        ' A door seen for the first time becomes a device row with fixed defaults.
                        ' Its connection type is taken from IsTCTIP and its device type from the
                        ' door's IsAttendance flag.
                        mycommand = New OleDbCommand("Insert into Devices(DeviceFName,DeviceSName,SerialNumber,DeviceDirection,ConnectionType,IpAddress,BaudRate,ComPort,CommKey,TransactionStamp,OpStamp,LastPing,DeviceType,DownLoadType,TimeZone,DeviceLocation) values('" & Replace(objdevice.DeviceFName, "'", "''") & "','" & Replace(objdevice.DeviceSName, "'", "''") & "','" & objdevice.SerialNumber & "','" & objdevice.DeviceDirection & "','" & objdevice.ConnectionType & "','" & Replace(objdevice.IpAddress, "'", "''") & "','" & Replace(objdevice.BaudRate, "'", "''") & "','" & Replace(objdevice.ComPort, "'", "''") & "','" + objdevice.CommKey + "','0','0','1900-01-01','" & objdevice.DeviceType & "'," & objdevice.DownLoadType & ",'" & objdevice.TimeZone & "','" & objdevice.DeviceLocation & "')")
                        MyExecuteNonQuery(mycommand)
                        ' The new DeviceId is read back as the highest id in Devices, so the
                        ' device log below points at the row just inserted.
                        mycommand1 = New OleDbCommand("Select max(DeviceId) From Devices")
                        Reader = MyExecuteReader(mycommand1)
                        If Reader.Read() Then
                            objdevice.DeviceId = CInt(Reader(0))
                        End If
                    End If
                    ' The device log reuses the controller log's user code, time and in/out state,
                    ' stamped with the current time as its download date.
                    Dim objDeviceLogs As New DeviceLogs
                    objDeviceLogs.DeviceId = objdevice.DeviceId
                    objDeviceLogs.DeviceEmpCode = objControllerLogRecords.UserId
                    objDeviceLogs.LogDateInString = objControllerLogRecords.LogDateTime
                    objDeviceLogs.DeviceDirection = objControllerLogRecords.InOutState
                    objDeviceLogs.WorkCode = 0
                    objDeviceLogs.DownloadDate = Now.ToString("yyyy-MM-dd HH:mm")
                    ' objError is ByRef, so the caller ends up with this new object, and any
                    ' message from AddDeviceLogs reaches the caller through it.
                    objError = New ErrorObj
                    DeviceManagement.AddDeviceLogs(objDeviceLogs, objError)
                End If

            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' The final query is SELECT, an optional TOP n, then the vw_ControllerLogs subquery aliased a,
    ''' filtered to active logs of active controllers. FilterExpression, when not empty, is appended
    ''' verbatim after "and". An invalid NoofRecords throws in TopClause and comes back as
    ''' objError.Message.
    ''' </summary>
    Public Shared Sub GetControllerLogs(ByRef objdataView As DataView, ByVal NoofRecords As String, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Dim myDataSet As DataSet
        Dim objcommand As OleDbCommand
        Try
            setupDB()
            objcommand = New OleDbCommand
            ' Only LogDate is sorted descending; ControllerName stays ascending, so each
            ' controller's newest logs come first.
            objcommand.CommandText = "SELECT" + TopClause(NoofRecords) + " * FROM ( " & vw_ControllerLogs & " )  a" & " " & " where  ControllerLogsRecordStatus=1 and ControllersRecordStatus=1" & If(String.IsNullOrEmpty(FilterExpression), "", " and " & FilterExpression) & " order by ControllerName,LogDate  desc "
            myDataSet = New DataSet
            MyFill(objcommand, myDataSet)
            objdataView = myDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    ''' <summary>
    ''' Turns the caller's text into a TOP clause. Nothing, empty or blank text gives "", meaning no
    ''' limit. For example, " top   25 " gives " TOP 25" and "TOP 007" gives " TOP 7".
    ''' </summary>
    Private Shared Function TopClause(ByVal NoofRecords As String) As String
        Dim text As String = If(NoofRecords, "").Trim()
        If text = "" Then
            Return ""
        End If
        ' Splitting on spaces and tabs with empty entries removed lets any run of whitespace
        ' separate the two words.
        Dim parts As String() = text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        Dim count As Integer
        ' NumberStyles.None accepts digits only, so signs, decimals, separators and values above
        ' Integer.MaxValue all fail to parse.
        If parts.Length = 2 AndAlso String.Equals(parts(0), "TOP", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(parts(1), NumberStyles.None, CultureInfo.InvariantCulture, count) Then
            Return " TOP " & count.ToString(CultureInfo.InvariantCulture)
        End If
        ' Text such as "25" or "TOP x" lands here; callers turn the exception into an error
        ' message.
        Throw New ArgumentException("Invalid number of records.")
    End Function
#End Region

#Region "Device Database functions"
    ''' <summary>
    ''' Looks for a device with the same first and second names but a different DeviceId. It returns
    ''' the found id, or the id it was given when there is no match or the query fails.
    ''' </summary>
    Public Shared Function CheckDeviceExists(ByVal objDevice As Device) As Integer
        Try
            Dim myDataReader As OleDbDataReader
            Dim mycommand As OleDbCommand
            setupDB()
            mycommand = New OleDbCommand("Select DeviceId From Devices  Where DeviceFName=  '" + Replace(objDevice.DeviceFName, "'", "''") + "' and DeviceSName=  '" + Replace(objDevice.DeviceSName, "'", "''") + "'  and DeviceId <> " & objDevice.DeviceId)
            myDataReader = MyExecuteReader(mycommand)
            If myDataReader.Read Then
                objDevice.DeviceId = CInt(myDataReader("DeviceId"))
            End If
        Catch ex As Exception
            ' An error is not reported separately; it looks the same as finding no match.
            Return objDevice.DeviceId
        Finally
            UnloadDB()
        End Try
        Return objDevice.DeviceId
    End Function

#End Region


#Region "Employee Database Functions"
    ''' <summary>
    ''' Makes sure an employee exists for a device user code, creating one with fixed default
    ''' company, department, category, type and status when none is found. It calls neither setupDB
    ''' nor UnloadDB, so it must run while a caller holds the connection open, as AddLogRecord does.
    ''' </summary>
    Public Shared Sub AddEmployeeIfNotExist(ByVal DeviceCode As String)
        Dim mycommand As OleDbCommand
        Dim Reader As OleDbDataReader
        ' The lookup matches EmployeeCodeInDevice exactly against the code as given, while the new
        ' employee below stores the trimmed code.
        mycommand = New OleDbCommand("Select EmployeeId  From Employees where  EmployeeCodeInDevice = '" + Replace(DeviceCode, "'", "''") + "'")
        Reader = MyExecuteReader(mycommand)
        If Not Reader.Read Then
            Dim objEmployee As New Employee
            Dim objError As New ErrorObj
            ' The trimmed device code fills the employee code, name and device code alike, so a
            ' new employee is named by its code.
            objEmployee.EmployeeCode = Trim(DeviceCode)
            objEmployee.EmployeeName = Trim(DeviceCode)
            objEmployee.DeviceCode = Trim(DeviceCode)
            objEmployee.CompanyId = 1
            objEmployee.DepartmentId = 1
            objEmployee.CategoryId = 1
            objEmployee.EmployementType = "Permanent"
            objEmployee.Gender = "Male"
            objEmployee.Status = "Working"
            objEmployee.Designation = ""
            objEmployee.HolidayGroup = -1
            objEmployee.Grade = ""
            objEmployee.Team = ""
            objEmployee.ShiftGroupId = 0
            objEmployee.Location = ""
            ' Errors from AddEmployee go into the local objError, which is never passed back to
            ' the caller.
            EmployeeManagement.AddEmployee(objEmployee, objError)

        End If
    End Sub

#End Region


End Class
