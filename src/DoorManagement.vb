' Reads, lists, validates and updates door configuration rows in the ControllerDoors table through
' the shared DatabaseConnection helper. Each public routine opens the connection with setupDB,
' runs one command, and always releases it with UnloadDB(False) in a Finally block. Errors are not
' thrown to callers; they are written into the ByRef ErrorObj message, or returned as text by
' ValidateDoor. UpdateDoor calls ValidateDoor first and writes nothing when validation returns a
' non-empty message. Only rows with RecordStatus=1 are read, listed, checked for duplicate names
' or updated.
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities
Public Class DoorManagement


#Region "Door Management"
    ''' <summary>
    ''' Fills the caller's Door object in place from the live row matching its ControllerDoorId. If
    ''' no row matches, the object keeps its previous values and no error is set.
    ''' </summary>
    Public Shared Sub GetDoorDetailsById(ByRef objDoor As Master.Door, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objOleDbDataReader As OleDb.OleDbDataReader
            Dim objOleDbCommand As New OleDb.OleDbCommand()
            objOleDbCommand.CommandText = "select * from ControllerDoors where ControllerDoorId= " & objDoor.ControllerDoorId & " and RecordStatus=1 "
            objOleDbDataReader = DatabaseConnection.MyExecuteReader(objOleDbCommand)
            ' Only the first matching row is used.
            If objOleDbDataReader.Read Then
                objDoor.LockDriveDuration = CInt(objOleDbDataReader("LockDriveDuration"))
                objDoor.PunchInterval = CInt(objOleDbDataReader("PunchInterval"))
                objDoor.NormalOpenTimeZoneId = CInt(objOleDbDataReader("NormalOpenTimeZoneId"))
                objDoor.ValidTimeZoneId = CInt(objOleDbDataReader("ValidTimeZoneId"))
                objDoor.VerifyMode = CStr(objOleDbDataReader("VerifyMode"))
                objDoor.SensorType = CStr(objOleDbDataReader("SensorType"))
                objDoor.DuressPassword = CInt(objOleDbDataReader("DuressPassword"))
                objDoor.EmergencyPassword = CInt(objOleDbDataReader("EmergencyPassword"))
                ' Flags are stored as integers, so any non-zero value reads back as True,
                ' including the -1 that UpdateDoor writes for True.
                objDoor.CurrentPanel = CBool(CInt(objOleDbDataReader("CurrentPanel")))
                objDoor.AllPanel = CBool(CInt(objOleDbDataReader("AllPanel")))
                objDoor.DoorStatusDelay = CInt(objOleDbDataReader("DoorStatusDelay"))
                objDoor.CloseAndReverseLock = CBool(CInt(objOleDbDataReader("CloseAndReverseLock")))
                objDoor.DoorNumber = CStr(objOleDbDataReader("DoorNumber"))
                ' Unlike the other flags, IsAttendance is converted straight to Boolean without an
                ' integer step.
                objDoor.IsAttendance = CBool(objOleDbDataReader("IsAttendance"))
            End If


        Catch ex As Exception
            ' Any failure, such as a missing column or a null field that cannot be converted,
            ' becomes the error message, and fields assigned before it stay set.
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Saves a door's settings. The panel flags decide how many rows the same settings are copied
    ''' to.
    ''' </summary>
    Public Shared Sub UpdateDoor(ByRef objDoor As Master.Door, ByRef objError As ErrorObj)
        ' Validation runs before the connection is opened, so a rejected door never reaches the
        ' database.
        objError.Message = ValidateDoor(objDoor)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            DatabaseConnection.setupDB()
            Dim objOleDbCommand As New OleDb.OleDbCommand()
            ' With both flags set, the statement has no controller or door filter, so it behaves
            ' exactly like AllPanel alone and updates every live door.
            If objDoor.CurrentPanel = True And objDoor.AllPanel = True Then
                ' CInt on a Boolean yields -1 for True and 0 for False, so a True CurrentPanel is
                ' written as '-1'. Single quotes in text values are doubled, so O'Hara becomes
                ' O''Hara inside the SQL literal.
                objOleDbCommand.CommandText = "Update ControllerDoors set SensorType='" & Replace(objDoor.SensorType, "'", "''") & "',VerifyMode='" & _
                Trim(Replace(objDoor.VerifyMode, "'", "''")) & "',ValidTimeZoneId='" & objDoor.ValidTimeZoneId & "',NormalOpenTimeZoneId='" & objDoor.NormalOpenTimeZoneId & _
                "',PunchInterval='" & CInt(objDoor.PunchInterval) & "',LockDriveDuration='" & CInt(objDoor.LockDriveDuration) & "',DuressPassword='" & _
                CInt(objDoor.DuressPassword) & "',EmergencyPassword='" & CInt(objDoor.EmergencyPassword) & "',CurrentPanel='" & _
                CInt(objDoor.CurrentPanel) & "',AllPanel='" & CInt(objDoor.AllPanel) & "', DoorStatusDelay=" & (objDoor.DoorStatusDelay) & "," & _
                    " CloseAndReverseLock=" & CInt(objDoor.CloseAndReverseLock) & ", IsAttendance=" & CInt(objDoor.IsAttendance) & " where  RecordStatus=1"
            ElseIf objDoor.AllPanel = True Then
                ' AllPanel applies these settings to every live door, whatever its controller.
                ' DoorName is left out so that doors keep distinct names.
                objOleDbCommand.CommandText = "Update ControllerDoors set SensorType='" & Replace(objDoor.SensorType, "'", "''") & "',VerifyMode='" & _
                Trim(Replace(objDoor.VerifyMode, "'", "''")) & "',ValidTimeZoneId='" & objDoor.ValidTimeZoneId & "',NormalOpenTimeZoneId='" & objDoor.NormalOpenTimeZoneId & _
                "',PunchInterval='" & CInt(objDoor.PunchInterval) & "',LockDriveDuration='" & CInt(objDoor.LockDriveDuration) & "',DuressPassword='" & _
                CInt(objDoor.DuressPassword) & "',EmergencyPassword='" & CInt(objDoor.EmergencyPassword) & "',CurrentPanel='" & _
                CInt(objDoor.CurrentPanel) & "',AllPanel='" & CInt(objDoor.AllPanel) & "', DoorStatusDelay=" & (objDoor.DoorStatusDelay) & "," & _
                    " CloseAndReverseLock=" & CInt(objDoor.CloseAndReverseLock) & " , IsAttendance=" & CInt(objDoor.IsAttendance) & " where  RecordStatus=1"

            ElseIf objDoor.CurrentPanel = True Then
                ' CurrentPanel limits the copy to the live doors that share this door's
                ' ControllerId.
                objOleDbCommand.CommandText = "Update ControllerDoors set SensorType='" & Replace(objDoor.SensorType, "'", "''") & "',VerifyMode='" & _
               Trim(Replace(objDoor.VerifyMode, "'", "''")) & "',ValidTimeZoneId='" & objDoor.ValidTimeZoneId & "',NormalOpenTimeZoneId='" & objDoor.NormalOpenTimeZoneId & _
               "',PunchInterval='" & CInt(objDoor.PunchInterval) & "',LockDriveDuration='" & CInt(objDoor.LockDriveDuration) & "',DuressPassword='" & _
               CInt(objDoor.DuressPassword) & "',EmergencyPassword='" & CInt(objDoor.EmergencyPassword) & "',CurrentPanel='" & _
               CInt(objDoor.CurrentPanel) & "',AllPanel='" & CInt(objDoor.AllPanel) & "', DoorStatusDelay=" & (objDoor.DoorStatusDelay) & "," & _
                    " CloseAndReverseLock=" & CInt(objDoor.CloseAndReverseLock) & " , IsAttendance=" & CInt(objDoor.IsAttendance) & "  where ControllerId=  " & objDoor.ControllerId & "  and RecordStatus=1"
            Else
                ' Only in this single-door case is DoorName also written, and only the row with
                ' this ControllerDoorId changes.
                objOleDbCommand.CommandText = "Update ControllerDoors set DoorName='" & Trim(Replace(objDoor.DoorName, "'", "''")) & "',SensorType='" & Replace(objDoor.SensorType, "'", "''") & "',VerifyMode='" & _
                Trim(Replace(objDoor.VerifyMode, "'", "''")) & "',ValidTimeZoneId='" & objDoor.ValidTimeZoneId & "',NormalOpenTimeZoneId='" & objDoor.NormalOpenTimeZoneId & _
                "',PunchInterval='" & CInt(objDoor.PunchInterval) & "',LockDriveDuration='" & CInt(objDoor.LockDriveDuration) & "',DuressPassword='" & _
                CInt(objDoor.DuressPassword) & "',EmergencyPassword='" & CInt(objDoor.EmergencyPassword) & "',CurrentPanel='" & _
                CInt(objDoor.CurrentPanel) & "',AllPanel='" & CInt(objDoor.AllPanel) & "', DoorStatusDelay=" & (objDoor.DoorStatusDelay) & "," & _
                    " CloseAndReverseLock=" & CInt(objDoor.CloseAndReverseLock) & " , IsAttendance=" & CInt(objDoor.IsAttendance) & "  where ControllerDoorId=  " & objDoor.ControllerDoorId & " and RecordStatus=1"
            End If



            DatabaseConnection.MyExecuteNonQuery(objOleDbCommand)
        Catch ex As Exception
            objError.Message = ex.Message

        Finally
            DatabaseConnection.UnloadDB(False)

        End Try
    End Sub
    ''' <summary>
    ''' Appends one RecordList entry per live door of the controller, sorted by name. The list is
    ''' not cleared first, and it must already exist, or Add fails and the failure lands in
    ''' objError.
    ''' </summary>
    Public Shared Sub GetDoorListByControllerId(ByVal ControllerId As Integer, ByRef objArrDoor As ArrayList, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objOleDbDataReader As OleDb.OleDbDataReader
            Dim objOleDbCommand As New OleDb.OleDbCommand()
            objOleDbCommand.CommandText = "Select ControllerDoorId,DoorName from ControllerDoors where ControllerId=" & ControllerId & " and RecordStatus=1 order by DoorName"
            objOleDbDataReader = DatabaseConnection.MyExecuteReader(objOleDbCommand)
            Dim objRecList As Data.Common.RecordList
            While objOleDbDataReader.Read
                objRecList = New Data.Common.RecordList
                ' The numeric door id is stored as a string in the Id field.
                objRecList.Id = CStr(objOleDbDataReader("ControllerDoorId"))
                objRecList.Name = CStr(objOleDbDataReader("DoorName"))
                objArrDoor.Add(objRecList)
                objRecList = Nothing
            End While

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the message for the first failed rule, or "" when every rule passes. Because the
    ''' checks run in order, a field's emptiness and numeric checks run before any comparison that
    ''' uses it.
    ''' </summary>
    Public Shared Function ValidateDoor(ByVal objDoor As Master.Door) As String
        If Trim(objDoor.DoorName) = "" Then
            Return "Please enter Door Name."
        ElseIf Len(objDoor.DoorName) > 50 Then
            Return "Please enter Door Name with in 50 characters."
        ElseIf objDoor.ValidTimeZoneId = 0 Then
            Return "Please Select Timezone."
        ElseIf Trim(objDoor.PunchInterval) = "" Then
            Return "Please enter Punch Interval."
        ElseIf CommonFunctions.ValidateInteger(objDoor.PunchInterval) = False Then
            Return "Please enter Punch Interval as numeric value."
        ElseIf Trim(objDoor.LockDriveDuration) = "" Then
            Return "Please enter Lock Drive Duration."
        ElseIf CommonFunctions.ValidateInteger(objDoor.LockDriveDuration) = False Then
            Return "Please enter Lock Drive Duration as numeric value."
        ElseIf CommonFunctions.ValidateInteger(objDoor.LockDriveDuration) = False Then
            Return "Please enter Lock Drive Duration as numeric value."
        ElseIf objDoor.DuressPassword <> "" AndAlso CommonFunctions.ValidateInteger(objDoor.DuressPassword) = False Then
            Return "Please enter Duress Password as numeric value."
        ElseIf objDoor.EmergencyPassword <> "" AndAlso CommonFunctions.ValidateInteger(objDoor.EmergencyPassword) = False Then
            Return "Please enter Emergency Password as numeric value."

        ElseIf CommonFunctions.ValidateInteger(objDoor.DoorStatusDelay) = False Then
            Return "Please enter Door Status Delay as numeric value."
        ElseIf objDoor.SensorType <> "None" AndAlso objDoor.LockDriveDuration >= objDoor.DoorStatusDelay Then
            Return "The door sensor delay must be longer than the lock driving duration."

        ElseIf objDoor.LockDriveDuration > 254 Then
            Return "The range of Lock Driving Duration is 0-254(second)."
        ElseIf objDoor.PunchInterval > 10 Then
            Return "The card punch interval must range from 0s to 10(second)."
        ElseIf objDoor.DoorStatusDelay > 254 Then
            Return "The range of Door Status Delay is 0-254(second)."

        Else
            ' The name-uniqueness check runs only after every field rule has passed, so it is the
            ' only rule that touches the database.
            Try
                DatabaseConnection.setupDB()
                Dim objOleDbDataReader As OleDb.OleDbDataReader
                ' Names are compared across all live doors, not just those on this controller,
                ' excluding the door's own id. Leading and trailing spaces are trimmed before the
                ' comparison.
                Dim objOleDbCommand As New OleDb.OleDbCommand("Select ControllerDoorId From ControllerDoors where (DoorName='" & Replace(Trim(objDoor.DoorName), "'", "''") & "') and ControllerDoorId <>" & objDoor.ControllerDoorId & " and  RecordStatus = 1")
                objOleDbDataReader = DatabaseConnection.MyExecuteReader(objOleDbCommand)
                If objOleDbDataReader.Read Then
                    Return "Door Name already exists."
                End If
            Catch ex As Exception
                ' A database failure is returned as a validation message, so UpdateDoor stops
                ' without writing anything.
                Return ex.Message
            Finally
                ' This Finally block still runs after the Return statements above, so the
                ' connection is released on every path.
                DatabaseConnection.UnloadDB(False)
            End Try
        End If
        ' An empty string is the only result that lets UpdateDoor proceed.
        Return ""
    End Function
#End Region
End Class
