' Keeps shift groups in the ShiftGroups table and each group's member shifts in ShiftGroupShifts,
' through shared methods that each call setupDB, run their commands and call UnloadDB(False) in a
' Finally block. Failures are not thrown to the caller; the exception message is written into the
' ErrorObj argument, so callers must check its Message after every call. Add and update run
' ValidateShiftGroup first and return early with its message, then replace the group's membership
' rows by deleting them and inserting one row per shift. When saving, ShiftList items are read as
' RecordList objects, while GetShiftListByShiftGroupId fills ShiftList with Integer shift ids.
Imports System.Web
Imports System.Data
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities.CommonFunctions
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb

Public Class ShiftGroupManagement
    Inherits DatabaseConnection

#Region "Function to Add/Update Shift Group"
    Public Shared Sub AddShiftGroup(ByRef objShiftGroup As ShiftGroup, ByRef objError As ErrorObj)
        ' Validation runs before the Try, so an exception thrown inside it reaches the caller
        ' instead of being stored in objError.
        objError.Message = ValidateShiftGroup(objShiftGroup)
        If objError.Message <> "" Then Exit Sub

        Dim cmd As OleDbCommand
        Dim objdr As OleDbDataReader
        Try
            Call DatabaseConnection.setupDB()

            cmd = New OleDbCommand("Insert into ShiftGroups(ShiftGroupFName,ShiftGroupSName) values(?,?)")
            cmd.Parameters.AddWithValue("@ShiftGroupFName", Trim(objShiftGroup.ShiftGroupFName))
            cmd.Parameters.AddWithValue("@ShiftGroupSName", Trim(objShiftGroup.ShiftGroupSName))
            Call MyExecuteNonQuery(cmd)

            ' The new group's id is taken as the largest ShiftGroupId in the table; if no row is
            ' read, ShiftGroupId keeps the value the caller passed in.
            cmd = New OleDbCommand("Select max(ShiftGroupId) From ShiftGroups")
            objdr = MyExecuteReader(cmd)

            If objdr.Read Then
                objShiftGroup.ShiftGroupId = CInt(objdr(0))
            End If
            'insert all the shifts in db
            cmd = New OleDbCommand("Delete from ShiftGroupShifts where ShiftGroupId=" & objShiftGroup.ShiftGroupId & "")
            Call MyExecuteNonQuery(cmd)

            For i As Integer = 0 To objShiftGroup.ShiftList.Count - 1
                ' Each item is cast to RecordList and its Id is written; an item of another type
                ' makes CType throw, and the message lands in objError after the earlier
                ' statements have already run.
                cmd = New OleDbCommand("insert into ShiftGroupShifts(ShiftGroupId,ShiftId) values(" & objShiftGroup.ShiftGroupId & "," & CType(objShiftGroup.ShiftList.Item(i), RecordList).Id & ")")
                Call MyExecuteNonQuery(cmd)
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub UpdateShiftGroup(ByRef objShiftGroup As ShiftGroup, ByRef objError As ErrorObj)
        objError.Message = ValidateShiftGroup(objShiftGroup)
        If objError.Message <> "" Then Exit Sub

        Dim cmd As OleDbCommand
        Try
            Call DatabaseConnection.setupDB()

            ' The names go in as positional parameters, which OleDb binds in the order they are
            ' added, while the id is concatenated into the SQL text.
            cmd = New OleDbCommand("Update  ShiftGroups set ShiftGroupFName=?,ShiftGroupSName=? where ShiftGroupId=  " & objShiftGroup.ShiftGroupId & "")
            cmd.Parameters.AddWithValue("@ShiftGroupFName", Trim(objShiftGroup.ShiftGroupFName))
            cmd.Parameters.AddWithValue("@ShiftGroupSName", Trim(objShiftGroup.ShiftGroupSName))
            Call MyExecuteNonQuery(cmd)

            ' Membership is rebuilt from scratch, so shifts removed from ShiftList disappear and
            ' duplicates in ShiftList produce duplicate rows.
            cmd = New OleDbCommand("Delete from ShiftGroupShifts  where ShiftGroupId=" & objShiftGroup.ShiftGroupId & "")
            Call MyExecuteNonQuery(cmd)

            For i As Integer = 0 To objShiftGroup.ShiftList.Count - 1
                cmd = New OleDbCommand("insert into ShiftGroupShifts(ShiftGroupId,ShiftId) values(" & objShiftGroup.ShiftGroupId & "," & CType(objShiftGroup.ShiftList.Item(i), RecordList).Id & ")")
                Call MyExecuteNonQuery(cmd)
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call UnloadDB(False)
        End Try
    End Sub

    Public Shared Function ValidateShiftGroup(ByVal objShiftGroup As ShiftGroup) As String
        ' Checks run in a fixed order and the first failure's message is returned; an empty string
        ' means the group passed. For example, a name of only spaces fails here, and a
        ' 251-character name fails the next check.
        If Trim(objShiftGroup.ShiftGroupFName) = "" Then Return "Please enter Shift Group Name."
        ' The length is taken before trimming, so surrounding spaces count toward the limit.
        If Len(objShiftGroup.ShiftGroupFName) > 250 Then Return "Please enter Shift Group Name with less than 250 characters."

        If CheckSpecialCharacters(objShiftGroup.ShiftGroupFName) Then Return "Special characters are not allowed. [  ] ' ! @ % #"

        If Trim(objShiftGroup.ShiftGroupSName) = "" Then Return "Please enter Shift Short Name."
        If Len(objShiftGroup.ShiftGroupSName) > 250 Then Return "Please enter Shift Short Name with less than 250 characters."
        If CheckSpecialCharacters(objShiftGroup.ShiftGroupSName) Then Return "Special characters are not allowed. [  ] ' ! @ % #"

        ' A ShiftList that is Nothing makes this line throw rather than return a message.
        If objShiftGroup.ShiftList.Count = 0 Then Return "Please Select atleast one Shift."

        Return ""
    End Function

#End Region

#Region "Function to Delete Shift Group Information"
    Public Shared Sub DeleteShiftGroup(ByRef ShiftGroupId As Integer, ByRef objError As ErrorObj)
        Dim cmd As OleDbCommand
        Try
            Call DatabaseConnection.setupDB()

            ' Deleting an id with no rows affects zero rows and raises no error, so objError stays
            ' unchanged.
            cmd = New OleDb.OleDbCommand("Delete  From ShiftGroups where ShiftGroupId= " & ShiftGroupId & "")
            Call MyExecuteNonQuery(cmd)

            cmd = New OleDbCommand("Delete from ShiftGroupShifts  where ShiftGroupId=" & ShiftGroupId & "")
            Call MyExecuteNonQuery(cmd)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call UnloadDB(False)
        End Try
    End Sub

#End Region

#Region "Function to get Shift Group Details"
    Public Shared Sub GetShiftGroupDetailsById(ByRef objShiftGroup As ShiftGroup, ByRef objError As ErrorObj)
        Dim objdr As OleDbDataReader
        Dim cmd As OleDb.OleDbCommand

        Try
            Call DatabaseConnection.setupDB()
            cmd = New OleDb.OleDbCommand()
            cmd.CommandText = "select * from ShiftGroups where ShiftGroupId= " & objShiftGroup.ShiftGroupId & ""
            objdr = MyExecuteReader(cmd)
            ' If no group has this id, the names are left as they were, but the shift list below
            ' is still loaded and comes back empty.
            If objdr.Read Then
                objShiftGroup.ShiftGroupFName = CStr(objdr("ShiftGroupFName"))
                objShiftGroup.ShiftGroupSName = CStr(objdr("ShiftGroupSName"))
            End If
            ' The reader is closed before the shift list is loaded, because that call opens and
            ' unloads the connection on its own.
            objdr.Close()
            Call GetShiftListByShiftGroupId(objShiftGroup, objError)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call UnloadDB(False)
        End Try
    End Sub
#End Region

#Region "Get Shift Group List"
    Public Shared Sub GetShiftGroupList(ByRef ObjDataview As DataView, ByRef objError As ErrorObj)
        Dim cmd As OleDb.OleDbCommand
        Dim objDataSet As DataSet

        Try
            Call DatabaseConnection.setupDB()

            cmd = New OleDb.OleDbCommand
            cmd.CommandText = "select * from ShiftGroups order by ShiftGroupSName"

            objDataSet = New DataSet
            Call DatabaseConnection.MyFill(cmd, objDataSet)
            ' The view sits over the first table of the filled DataSet, sorted by short name; on
            ' failure ObjDataview keeps the value the caller passed in.
            ObjDataview = objDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call UnloadDB(False)
        End Try
    End Sub

    Public Shared Sub GetShiftListByShiftGroupId(ByRef objShiftGroup As ShiftGroup, ByRef objErrorObj As ErrorObj)
        Dim objOleDbDataReader As OleDbDataReader
        Dim cmd As OleDbCommand
        Try
            ' The list is replaced before querying, so after a failure ShiftList holds only the
            ' ids read up to that point.
            objShiftGroup.ShiftList = New ArrayList
            Call DatabaseConnection.setupDB()
            cmd = New OleDbCommand("Select ShiftId From ShiftGroupShifts where ShiftGroupId =" & objShiftGroup.ShiftGroupId)
            objOleDbDataReader = DatabaseConnection.MyExecuteReader(cmd)
            While objOleDbDataReader.Read
                ' Ids are added as Integer values, not RecordList objects.
                objShiftGroup.ShiftList.Add(CInt(objOleDbDataReader(0)))
            End While
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            Call DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are appended to the caller's list without clearing it first, so the caller must pass an
    ''' existing ArrayList.
    ''' </summary>
    Public Shared Sub GetShiftGroupNamesList(ByRef objShiftGroupList As ArrayList, ByRef objError As ErrorObj)
        Dim cmd As OleDbCommand
        Dim objdr As OleDbDataReader
        Dim objRecordList As RecordList
        Try
            Call DatabaseConnection.setupDB()
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "select * from ShiftGroups order by ShiftGroupSName"
            objdr = DatabaseConnection.MyExecuteReader(cmd)
            While objdr.Read
                objRecordList = New RecordList
                objRecordList.Id = CInt(objdr("ShiftGroupId"))
                ' Each entry pairs the group id with its short name, in the same short-name order
                ' that GetShiftGroupList uses.
                objRecordList.Name = CStr(objdr("ShiftGroupSName"))
                objShiftGroupList.Add(objRecordList)
                objRecordList = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            Call DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
#End Region

End Class
