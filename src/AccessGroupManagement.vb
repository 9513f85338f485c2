Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports System.Data.OleDb


''' <summary>
''' Reads and writes access groups, the doors each group allows and the employees who belong to it,
''' through shared methods over an OLE DB connection taken from the DatabaseConnection base. Each
''' database method opens the connection with setupDB, runs its commands, copies any exception
''' message into the caller's ErrorObj and calls UnloadDB(False) in a Finally block. Rows are never
''' removed: deletes and replacements set RecordStatus to 0, and the reads filter on RecordStatus=1.
''' AddAccessGroup and UpdateAccessGroup run ValidateAccessGroup first and stop on a non-empty
''' message, while DeleteAccessGroup and DeleteAccessGroupMembers do nothing when the ErrorObj
''' already holds a message.
''' </summary>
Public Class AccessGroupManagement : Inherits DatabaseConnection

#Region "AccessGroups"

    ''' <summary>
    ''' Returns active groups with the name of their time zone; the inner join leaves out any group
    ''' whose TimeZoneId has no TimeZones row. On an error objdataView keeps whatever the caller
    ''' passed in.
    ''' </summary>
    Public Shared Sub GetAccessGroups(ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Dim ds As DataSet
        Dim fillData As OleDbCommand
        Try
            DatabaseConnection.setupDB()
            fillData = New OleDbCommand
            fillData.CommandText = "SELECT TimeZones.TimeZoneName, AccessGroups.TimeZoneId, AccessGroups.AccessGroupId, AccessGroups.AccessGroupName FROM TimeZones INNER JOIN AccessGroups ON TimeZones.TimeZoneId = AccessGroups.TimeZoneId where AccessGroups.RecordStatus=1"
            ds = New DataSet()
            DatabaseConnection.MyFill(fillData, ds)
            objdataView = ds.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the active members of one group with their department, category and company names.
    ''' Because every join is inner, a member whose employee lacks a matching department, category
    ''' or company row is left out, and a group with RecordStatus 0 yields no rows even when its
    ''' member rows are still active.
    ''' </summary>
    Public Shared Sub GetAccessGroupMembers(ByVal AccessGroupId As Integer, ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Dim ds As DataSet
        Dim fillData As OleDbCommand
        Try
            DatabaseConnection.setupDB()
            fillData = New OleDbCommand
            fillData.CommandText = "SELECT  AccessGroupMembers.AccessGroupId, AccessGroupMembers.EmployeeId, AccessGroupMembers.RecordStatus, " + _
                                    "Employees.EmployeeName, Employees.EmployeeCode, Employees.NumericCode, Employees.StringCode, Employees.EmployeeRFIDNumber, " + _
                                    " Employees.EmployeeCodeInDevice,Employees.DOJ,Employees.DOR, Employees.DepartmentId, Departments.DepartmentSName, " + _
                                    "Categories.CategorySName, Categories.CategoryId, Companies.CompanyId, Companies.CompanySName " + _
                                  "FROM ((((AccessGroupMembers INNER JOIN AccessGroups ON AccessGroupMembers.AccessGroupId = AccessGroups.AccessGroupId) INNER JOIN Employees ON AccessGroupMembers.EmployeeId = Employees.EmployeeId) INNER JOIN Departments ON Employees.DepartmentId = Departments.DepartmentId) INNER JOIN Categories ON Employees.CategoryId = Categories.CategoryId) INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId " + _
                                  " where AccessGroupMembers.RecordStatus=1 and AccessGroups.RecordStatus=1 and AccessGroupMembers.AccessGroupId=" + CType(AccessGroupId, String) + ""
            ds = New DataSet()
            DatabaseConnection.MyFill(fillData, ds)
            objdataView = ds.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    Public Shared Sub AddAccessGroup(ByRef objAccessGroup As Data.Master.AccessGroup, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Dim str As String
        Dim objDr As OleDbDataReader
        Dim command2 As OleDbCommand
        Dim i As Integer

        ' ValidateAccessGroup opens and unloads its own connection, so it runs before setupDB here
        ' rather than inside the Try.
        objError.Message = ValidateAccessGroup(objAccessGroup)
        If objError.Message <> "" Then Exit Sub
        Try
            DatabaseConnection.setupDB()
            ' The name is passed through the ? placeholder, but TimeZoneId is written into the
            ' text as a quoted literal. OleDb matches placeholders by position, so the
            ' "@AccessGroupName" label does not decide which ? it fills.
            str = "Insert into AccessGroups(AccessGroupName,TimeZoneId,RecordStatus) values(?,'" & _
            objAccessGroup.TimeZoneId & "',1)"
            cmd = New OleDbCommand(str)
            cmd.Parameters.AddWithValue("@AccessGroupName", Trim(objAccessGroup.AccessGroupName))
            DatabaseConnection.MyExecuteNonQuery(cmd)

            ' Takes the new group's id as the highest AccessGroupId in the table and writes it
            ' back into the ByRef object, so the caller sees it. If no row is read, AccessGroupId
            ' keeps its old value and the door rows below use that value.
            command2 = New OleDbCommand("Select max(AccessGroupId) From AccessGroups")
            objDr = DatabaseConnection.MyExecuteReader(command2)
            If objDr.Read = True Then
                objAccessGroup.AccessGroupId = objDr.Item(0)
            End If

            ' Writes one active AccessGroupDoors row per entry in AllowedDoorList. Each entry must
            ' be a Door, or DirectCast throws; that exception is reported through objError, and
            ' the group row and any door rows already inserted stay in the database.
            For i = 0 To objAccessGroup.AllowedDoorList.Count - 1
                str = "Insert into AccessGroupDoors(AccessGroupId,ControllerId,DoorId,RecordStatus) values('" & _
                objAccessGroup.AccessGroupId & "','" & DirectCast(objAccessGroup.AllowedDoorList(i), Door).ControllerId & _
                 "','" & DirectCast(objAccessGroup.AllowedDoorList(i), Door).DoorId & "',1)"
                command2 = New OleDbCommand(str)
                DatabaseConnection.MyExecuteNonQuery(command2)
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub
    Public Shared Sub UpdateAccessGroup(ByRef objAccessGroup As Data.Master.AccessGroup, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Dim str As String
        Dim command2 As OleDbCommand
        Dim i As Integer
        objError.Message = ValidateAccessGroup(objAccessGroup)
        If objError.Message <> "" Then Exit Sub
        Try
            DatabaseConnection.setupDB()
            ' If AccessGroupId matches no row, this update changes nothing, but the door rows
            ' below are still retired and inserted for that id.
            str = "Update AccessGroups set AccessGroupName=?,TimeZoneId='" & _
            objAccessGroup.TimeZoneId & "' where AccessGroupId=  " & objAccessGroup.AccessGroupId & ""
            cmd = New OleDbCommand(str)
            cmd.Parameters.AddWithValue("@AccessGroupName", Trim(objAccessGroup.AccessGroupName))
            DatabaseConnection.MyExecuteNonQuery(cmd)

            ' Retires every current door row of the group and then inserts the whole list again,
            ' so afterwards the active set equals AllowedDoorList. For example, a group with doors
            ' 1 and 2 that is saved with doors 2 and 3 ends with rows 1 and 2 at status 0 and new
            ' active rows for 2 and 3.
            command2 = New OleDbCommand("Update AccessGroupDoors set RecordStatus=0  where AccessGroupId= " & objAccessGroup.AccessGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(command2)
            For i = 0 To objAccessGroup.AllowedDoorList.Count - 1
                str = "Insert into AccessGroupDoors(AccessGroupId,ControllerId,DoorId,RecordStatus) values('" & _
                objAccessGroup.AccessGroupId & "','" & DirectCast(objAccessGroup.AllowedDoorList(i), Door).ControllerId & _
                 "','" & DirectCast(objAccessGroup.AllowedDoorList(i), Door).DoorId & "',1)"
                command2 = New OleDbCommand(str)
                DatabaseConnection.MyExecuteNonQuery(command2)
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub
    ''' <summary>
    ''' Expects objAccessGroup.AccessGroupId to be set and fills in the rest of the object. If no
    ''' active group row exists, the name and TimeZoneId stay unchanged, but AllowedDoorList is
    ''' still replaced with a new list of Door objects carrying only DoorId and ControllerId.
    ''' </summary>
    Public Shared Sub GetAccessGroupDetailsById(ByRef objAccessGroup As Data.Master.AccessGroup, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Dim objDr1 As OleDbDataReader
        Dim cmd1 As OleDbCommand
        Dim objDr As OleDbDataReader
        Dim objAccessGroupList As ArrayList
        Dim objList As ArrayList
        Try
            DatabaseConnection.setupDB()
            cmd = New OleDbCommand()
            ' Only the first matching row is read. Neither the name nor the TimeZoneId is checked
            ' for DBNull, so a null column raises an exception that is reported through objError.
            cmd.CommandText = "select * from AccessGroups where AccessGroupId= " & objAccessGroup.AccessGroupId & " and RecordStatus=1 "
            objDr1 = DatabaseConnection.MyExecuteReader(cmd)
            If objDr1.Read Then
                objAccessGroup.AccessGroupName = CType(objDr1.Item("AccessGroupName"), String)
                objAccessGroup.TimeZoneId = CType(objDr1.Item("TimeZoneId"), Integer)
            End If


            cmd1 = New OleDbCommand()
            cmd1.CommandText = "select DoorId,ControllerId from AccessGroupDoors where AccessGroupId= " & objAccessGroup.AccessGroupId & " and RecordStatus=1 "
            objDr = DatabaseConnection.MyExecuteReader(cmd1)
            objList = New ArrayList
            objAccessGroupList = New ArrayList
            Dim objDoor As New Door
            While objDr.Read()
                objDoor = New Door
                objDoor.DoorId = CType(objDr.Item("DoorId"), Integer)
                objDoor.ControllerId = CType(objDr.Item("ControllerId"), Integer)
                objList.Add(objDoor)
                objDoor = Nothing
            End While
            objAccessGroup.AllowedDoorList = objList

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Soft-deletes a group in three steps: the group row, its door rows and its member rows all
    ''' get RecordStatus 0. The name also gets a prefix, so "Main" becomes "del_Main". The method
    ''' returns at once when objError already carries a message.
    ''' </summary>
    Public Shared Sub DeleteAccessGroup(ByRef AccessGroupId As Integer, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Try
            If objError.Message <> "" Then Exit Sub
            DatabaseConnection.setupDB()
            cmd = New OleDbCommand("Update AccessGroups set RecordStatus=0, AccessGroupName= 'del_'+ AccessGroupName   where AccessGroupId= " & AccessGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(cmd)
            cmd = New OleDbCommand("Update AccessGroupDoors set RecordStatus=0   where AccessGroupId= " & AccessGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(cmd)
            cmd = New OleDbCommand("Update AccessGroupMembers set RecordStatus=0   where AccessGroupId= " & AccessGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a warning text when the group has at least one active member, the exception message
    ''' if the query fails, and an empty string otherwise. Only the first row is read, so the count
    ''' of members does not matter.
    ''' </summary>
    Public Shared Function IsEmployeeExist(ByVal objAccessGroup As AccessGroup) As String
        Dim str As String
        Dim objDr As OleDbDataReader
        Try
            DatabaseConnection.setupDB()
            Dim cmd As New OleDbCommand("SELECT  AccessGroupMembers.EmployeeId FROM AccessGroupMembers INNER JOIN AccessGroups ON AccessGroupMembers.AccessGroupId = AccessGroups.AccessGroupId WHERE AccessGroupMembers.RecordStatus=1 AND AccessGroups.RecordStatus=1 and AccessGroups.AccessGroupId=" & objAccessGroup.AccessGroupId)
            objDr = DatabaseConnection.MyExecuteReader(cmd)
            If objDr.Read = True Then
                str = "Employee exists for this Access Group.After delete employee you can update Access Group."
                Return str
            End If
        Catch ex As Exception
            str = ex.Message
            Return str
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Runs its checks in order and returns the first failing message, or an empty string when the
    ''' group is valid. AllowedDoorList must not be Nothing, because its Count is read outside the
    ''' Try. The length check uses the untrimmed name, so 51 characters fail and exactly 50 pass.
    ''' </summary>
    Public Shared Function ValidateAccessGroup(ByVal objAccessGroup As Data.Master.AccessGroup) As String
        Dim str As String
        Dim cmd As OleDbCommand
        Dim objDr As OleDbDataReader

        If Trim(objAccessGroup.AccessGroupName) = "" Then
            Return "Please enter Access Group Name."
        End If
        If Len(objAccessGroup.AccessGroupName) > 50 Then
            Return "Please enter Access Group Name with less than 50 characters."
        End If
        If objAccessGroup.AllowedDoorList.Count = 0 Then
            Return "Please Select any door."
        End If
        If objAccessGroup.TimeZoneId = 0 Then
            Return "Please Select TimeZone."
        End If

        Try
            DatabaseConnection.setupDB()
            ' Excludes the group's own id, so an update that keeps the same name passes. For a new
            ' group, every active group is compared unless one has the same id as the object. The
            ' name is compared exactly as given, while Add and Update store it trimmed.
            cmd = New OleDbCommand("Select AccessGroupId From AccessGroups where AccessGroupName=? and AccessGroupId<>" & _
            objAccessGroup.AccessGroupId & " and  RecordStatus = 1")
            cmd.Parameters.AddWithValue("@AccessGroupName", objAccessGroup.AccessGroupName)
            objDr = DatabaseConnection.MyExecuteReader(cmd)
            If objDr.Read = True Then
                str = "Access Group already exists."
                Return str
            End If
        Catch ex As Exception
            str = ex.Message
            Return str
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
        Return ""
    End Function
#End Region

#Region "AccessGroupMembers"
    ''' <summary>
    ''' Lists the active employees of the given companies. ObjCompanyIdList is placed inside
    ''' IN(...), so it must be a comma-separated id list such as "1,2". FilterExperession follows
    ''' "and", so it must be a complete condition; "1=1" keeps every row. AscDesc is appended
    ''' straight after each sort column, so it needs a leading space, as in " DESC", and an empty
    ''' string sorts ascending.
    ''' </summary>
    Public Shared Sub GetAccessEmployees(ByRef objdataview As DataView, _
                                           ByVal ObjCompanyIdList As String, _
                                            ByVal FilterExperession As String, ByRef objError As Data.Common.ErrorObj, _
                                            AscDesc As String)

        Dim ds As DataSet
        Dim fillData As OleDbCommand
        Try
            DatabaseConnection.setupDB()
            fillData = New OleDbCommand
            fillData.CommandText = "SELECT Employees.EmployeeId,Employees.EmployeeRFIDNumber,  Employees.EmployeeCodeInDevice, " + _
           "Employees.EmployeeName, Employees.EmployeeCode, Employees.StringCode, Employees.NumericCode,Employees.DOJ,Employees.DOR, " + _
           "Employees.Designation, Employees.CompanyId, Employees.DepartmentId, Employees.CategoryId, Departments.DepartmentSName, Categories.CategorySName, Companies.CompanySName, Employees.RecordStatus " + _
           "FROM ((Employees INNER JOIN Departments ON Employees.DepartmentId = Departments.DepartmentId) INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId) INNER JOIN Categories ON Employees.CategoryId = Categories.CategoryId " + _
          " where Employees.RecordStatus=1 and Employees.CompanyId In(" & ObjCompanyIdList & ")  and " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc
            ds = New DataSet()
            DatabaseConnection.MyFill(fillData, ds)
            objdataview = ds.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' For each Employee in EmplyeeIdList, it first checks for an active membership row and inserts
    ''' one only if none exists, so calling it again with the same list adds no second active row. A
    ''' failing item stops the loop, and rows inserted for the earlier items remain.
    ''' </summary>
    Public Shared Sub AddAccessGroupMembers(ByRef objAccessGroup As Data.Master.AccessGroup, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Dim objDr As OleDbDataReader
        Dim command2 As OleDbCommand
        Dim i As Integer
        Try
            DatabaseConnection.setupDB()
            For i = 0 To objAccessGroup.EmplyeeIdList.Count - 1
                ' DirectCast requires each list entry to be a Data.Master.Employee.
                cmd = New OleDbCommand("Select EmployeeId From AccessGroupMembers where AccessGroupId=" & objAccessGroup.AccessGroupId & " and  EmployeeId=" & DirectCast(objAccessGroup.EmplyeeIdList(i), Data.Master.Employee).EmployeeId & " and  RecordStatus = 1")
                objDr = DatabaseConnection.MyExecuteReader(cmd)
                If objDr.Read = False Then
                    Dim str As String
                    str = "Insert into AccessGroupMembers(AccessGroupId,EmployeeId,RecordStatus) values('" & _
                     objAccessGroup.AccessGroupId & "','" & DirectCast(objAccessGroup.EmplyeeIdList(i), Data.Master.Employee).EmployeeId & "',1)"
                    command2 = New OleDbCommand(str)
                    DatabaseConnection.MyExecuteNonQuery(command2)
                End If
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try

    End Sub
    ''' <summary>
    ''' Appends one AccessGroup object per distinct active controller of the group, with only
    ''' ControllerId set. ControllerList must already exist, because it is only added to here, and
    ''' any items it held before remain in it.
    ''' </summary>
    Public Shared Sub GetAccessGroupControllerlistInArraylist(ByRef ControllerList As ArrayList, ByVal AccessGroupId As Integer, ByRef objError As ErrorObj)
        Dim fillData As OleDbCommand
        Dim objDr1 As OleDbDataReader
        Dim objList As ArrayList
        Dim objAccessGroup1 As Data.Master.AccessGroup
        Try
            DatabaseConnection.setupDB()
            fillData = New OleDbCommand
            ' Controllers that are inactive, or that belong to a group with RecordStatus 0, are
            ' filtered out by the join conditions.
            fillData.CommandText = "SELECT distinct(AccessGroupDoors.ControllerId) FROM (AccessGroups INNER JOIN AccessGroupDoors ON AccessGroups.AccessGroupId = AccessGroupDoors.AccessGroupId) INNER JOIN Controllers ON AccessGroupDoors.ControllerId = Controllers.ControllerId where Controllers.RecordStatus=1 and AccessGroups.RecordStatus=1 and AccessGroupDoors.RecordStatus=1 and  AccessGroupDoors.AccessGroupId= " & AccessGroupId & ""
            objDr1 = DatabaseConnection.MyExecuteReader(fillData)

            objList = New ArrayList
            objAccessGroup1 = New Data.Master.AccessGroup
            While objDr1.Read
                objAccessGroup1 = New Data.Master.AccessGroup
                objAccessGroup1.ControllerId = CType(objDr1.Item("ControllerId"), Integer)
                ControllerList.Add(objAccessGroup1)
                objAccessGroup1 = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns one row per active door of the group, with the door's number and its controller's
    ''' DoorCount. The join compares AccessGroupDoors.DoorId with ControllerDoors.ControllerDoorId,
    ''' so the DoorId stored for a group is the ControllerDoors key and not the door number.
    ''' </summary>
    Public Shared Sub GetAccessGroupControllerlistInDataview(ByRef objdataView As DataView, ByRef ControllerList As ArrayList, ByVal AccessGroupId As Integer, ByRef objError As Data.Common.ErrorObj)
        Dim ds As DataSet
        Dim fillData As OleDbCommand
        Try
            DatabaseConnection.setupDB()
            fillData = New OleDbCommand
            fillData.CommandText = "SELECT ControllerDoors.DoorNumber, AccessGroups.AccessGroupId, AccessGroupDoors.ControllerId, " + _
                                    "AccessGroupDoors.DoorId ,Controllers.DoorCount " + _
                                    "FROM (ControllerDoors INNER JOIN (AccessGroupDoors INNER JOIN AccessGroups ON AccessGroupDoors.AccessGroupId = AccessGroups.AccessGroupId) ON " + _
                                    "ControllerDoors.ControllerDoorId = AccessGroupDoors.DoorId) INNER JOIN Controllers ON ControllerDoors.ControllerId = Controllers.ControllerId" + _
                                    " where AccessGroups.Recordstatus=1 and AccessGroupDoors.recordstatus=1 and ControllerDoors.recordstatus=1 and Controllers.Recordstatus=1 and  AccessGroupDoors.AccessGroupId= " & AccessGroupId & ""
            ds = New DataSet()
            DatabaseConnection.MyFill(fillData, ds)
            objdataView = ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Soft-deletes one employee's membership in one group, and returns at once when objError
    ''' already holds a message. The WHERE clause matches every row for that pair, active or already
    ''' retired.
    ''' </summary>
    Public Shared Sub DeleteAccessGroupMembers(ByRef AccessGroupId As Integer, ByVal EmployeeId As Integer, ByRef objError As Data.Common.ErrorObj)
        Dim cmd As OleDbCommand
        Try
            If objError.Message <> "" Then Exit Sub
            DatabaseConnection.setupDB()
            cmd = New OleDbCommand("Update AccessGroupMembers set RecordStatus=0   where EmployeeId =" & EmployeeId & " and AccessGroupId= " & AccessGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub
#End Region

End Class
