' Manages multi groups and their employee members; multi-card combinations refer to these groups
' through their five group columns. Group add and update run ValidateMultiGroup first and stop
' with its message. Group delete first calls IsMultiGroupExist, so a group used by an active
' combination is not marked deleted. Members are added per employee, read back with employee,
' department, category and company details, and soft-deleted either singly or all together with
' their group. Each query runs between the shared DatabaseConnection.setupDB and an UnloadDB in
' Finally.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data
Public Class MultiGroupManagement

#Region "Multi Group..."

    ''' <summary>
    ''' Lists the active groups ordered by name. On failure objdataView keeps its previous value.
    ''' </summary>
    Public Shared Sub GetMultiGroups(ByRef objdataView As DataView, ByRef objError As Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "select * from MultiGroups  where  RecordStatus=1 order by MultiGroupName"
            Dim objDataSet As New DataSet()
            DatabaseConnection.MyFill(sqlCommand, objDataSet)
            objdataView = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' After validation, inserts an active group with a trimmed name and the description as given.
    ''' It then copies the largest MultiGroupId in the table back into the ByRef object as the new
    ''' id.
    ''' </summary>
    Public Shared Sub AddMultiGroup(ByRef objMultiGroup As Master.MultiGroup, ByRef objError As Common.ErrorObj)
        objError.Message = ValidateMultiGroup(objMultiGroup)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            Dim sqlCommand As OleDbCommand
            Dim objDataReader As OleDbDataReader
            DatabaseConnection.setupDB()
            sqlCommand = New OleDbCommand("Insert into MultiGroups(MultiGroupName,Description,RecordStatus) values('" & Replace(Trim(objMultiGroup.MultiGroupName), "'", "''") & "','" & Replace(objMultiGroup.Description, "'", "''") & "',1)")
            DatabaseConnection.MyExecuteNonQuery(sqlCommand)

            sqlCommand = New OleDbCommand("Select max(MultiGroupId) From MultiGroups")
            objDataReader = DatabaseConnection.MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                objMultiGroup.MultiGroupId = objDataReader.Item(0)

            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Once validation passes, rewrites the name and description of the group with the object's
    ''' MultiGroupId. The name is trimmed, and single quotes in both values are doubled for the SQL
    ''' literals.
    ''' </summary>
    Public Shared Sub UpdateMultiGroup(ByRef objMultiGroup As Master.MultiGroup, ByRef objError As Common.ErrorObj)
        objError.Message = ValidateMultiGroup(objMultiGroup)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            Dim sqlCommand As OleDbCommand
            DatabaseConnection.setupDB()
            sqlCommand = New OleDbCommand("Update MultiGroups set MultiGroupName='" & Replace(Trim(objMultiGroup.MultiGroupName), "'", "''") & "',Description='" & Replace(objMultiGroup.Description, "'", "''") & "' where MultiGroupId=  " & objMultiGroup.MultiGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(sqlCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub


    ''' <summary>
    ''' Returns a message when any active combination holds this id in any of Group1 to Group5, and
    ''' an empty string otherwise. An error also comes back as a non-empty message, which
    ''' DeleteMultiGroup treats as a reason to stop.
    ''' </summary>
    Public Shared Function IsMultiGroupExist(ByVal MultiGroupId As Integer) As String
        Try
            Dim objDataReader As OleDbDataReader
            Dim sqlCommand As OleDbCommand
            DatabaseConnection.setupDB()
            sqlCommand = New OleDbCommand("Select MultiCardCombinationId From MultiCardCombinations where (Group1=" & MultiGroupId & " or  Group2=" & MultiGroupId & " or Group3=" & MultiGroupId & " or Group4=" & MultiGroupId & " or Group5=" & MultiGroupId & ") and  MultiCardCombinations.RecordStatus = 1")
            objDataReader = DatabaseConnection.MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                Return "MultiGroup  exists in Multi Card Combinations."
            End If

        Catch ex As Exception
            Return ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
        Return ""
    End Function

	''' <summary>
	''' A non-empty usage message ends the call before any update, so a referenced group keeps
	''' RecordStatus 1. Otherwise the group row gets a del_ name prefix and RecordStatus 0, then
	''' every member row of the group is set to RecordStatus 0. IsMultiGroupExist opens and unloads
	''' its own connection before setupDB runs here, and the early exit still passes through the
	''' Finally block.
	''' </summary>
	Public Shared Sub DeleteMultiGroup(ByRef MultiGroupId As Integer, ByRef objError As Common.ErrorObj)
		Try
			objError.Message = IsMultiGroupExist(MultiGroupId)
			If objError.Message <> "" Then
				Exit Sub
			End If

			Dim sqlCommand As OleDbCommand
			DatabaseConnection.setupDB()
			sqlCommand = New OleDbCommand("Update MultiGroups set RecordStatus=0, MultiGroupName= 'del_'+ MultiGroupName   where MultiGroupId= " & MultiGroupId & "")
			DatabaseConnection.MyExecuteNonQuery(sqlCommand)

			sqlCommand = New OleDbCommand("Update MultiGroupMembers set RecordStatus=0   where MultiGroupId= " & MultiGroupId & "")
			DatabaseConnection.MyExecuteNonQuery(sqlCommand)


		Catch ex As Exception
			objError.Message = ex.Message
		Finally
			DatabaseConnection.UnloadDB()
		End Try
	End Sub

	''' <summary>
	''' Copies the name and description of the active group whose id the caller set. A missing or
	''' deleted group leaves the object and objError unchanged.
	''' </summary>
	Public Shared Sub GetMultiGroupDetailsById(ByRef objMultiGroup As Master.MultiGroup, ByRef objError As Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim objDataReader As OleDbDataReader
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "select * from MultiGroups where MultiGroupId= " & objMultiGroup.MultiGroupId & " and RecordStatus=1 "
            objDataReader = DatabaseConnection.MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                objMultiGroup.MultiGroupName = objDataReader.Item("MultiGroupName")
                objMultiGroup.Description = objDataReader.Item("Description")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first failing rule or an empty string. The name must be non-blank and at most 50
    ''' characters, the description at most 250, and no other active group may have the same trimmed
    ''' name. Excluding the group's own id lets an update keep its current name.
    ''' </summary>
    Public Shared Function ValidateMultiGroup(ByVal objMultiGroup As Master.MultiGroup) As String

        If Trim(objMultiGroup.MultiGroupName) = "" Then
            Return "Please enter MultiGroup Name."
        End If

        If Len(objMultiGroup.MultiGroupName) > 50 Then
            Return "Please enter MultiGroup Name with less than 50 characters."
        End If

        If Len(objMultiGroup.Description) > 250 Then
            Return "Please enter MultiGroup Description with less than 250 characters."
        End If

        Try
            Dim objDataReader As OleDbDataReader
            Dim sqlCommand As OleDbCommand
            DatabaseConnection.setupDB()
            sqlCommand = New OleDbCommand("Select MultiGroupId From MultiGroups where MultiGroupName='" & Replace(Trim(objMultiGroup.MultiGroupName), "'", "''") & "'  and MultiGroupId <>" & objMultiGroup.MultiGroupId & " and  RecordStatus = 1")
            objDataReader = DatabaseConnection.MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                Return "Multi Group already exists."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
        Return ""
    End Function
#End Region
#Region "Multi Group Member...."

    ''' <summary>
    ''' Adds each employee in EmplyeeIdList unless that employee is already an active member of
    ''' another group or of this one, so this method gives an employee at most one active
    ''' membership. Skips only overwrite Message, which is never cleared here. For employees A in
    ''' another group, B already here and C new, in that order, C is inserted and Message ends with
    ''' B's text.
    ''' </summary>
    Public Shared Sub AddMultiGroupMembers(ByRef objMultiGroup As Master.MultiGroup, ByRef Message As String, ByRef objError As Common.ErrorObj)

        Try
            Dim objDataReader As OleDbDataReader, sqlCommand As OleDbCommand, iCounter As Integer
            Dim sqlCommand1 As OleDbCommand, sqlCommand2 As OleDbCommand, objDataReader1 As OleDbDataReader
            DatabaseConnection.setupDB()
            ' An empty list inserts nothing and leaves Message as passed in. An exception ends the
            ' loop, but rows already inserted for earlier employees stay.
            For iCounter = 0 To objMultiGroup.EmplyeeIdList.Count - 1

                ' An active membership in any other group blocks this employee from being added.
                sqlCommand = New OleDbCommand("Select EmployeeId From MultiGroupMembers where MultiGroupId<>" & objMultiGroup.MultiGroupId & " and  EmployeeId=" & CType(objMultiGroup.EmplyeeIdList.Item(iCounter), Master.Employee).EmployeeId & " and  RecordStatus = 1")
                objDataReader = DatabaseConnection.MyExecuteReader(sqlCommand)
                If Not objDataReader.Read Then

                    ' Prevents a second active row for the same employee in this group.
                    sqlCommand1 = New OleDbCommand("Select EmployeeId From MultiGroupMembers where MultiGroupId=" & objMultiGroup.MultiGroupId & " and  EmployeeId=" & CType(objMultiGroup.EmplyeeIdList.Item(iCounter), Master.Employee).EmployeeId & " and  RecordStatus = 1")
                    objDataReader1 = DatabaseConnection.MyExecuteReader(sqlCommand1)
                    If Not objDataReader1.Read Then

                        sqlCommand2 = New OleDbCommand("Insert into MultiGroupMembers(MultiGroupId,EmployeeId,RecordStatus) values('" & objMultiGroup.MultiGroupId & "','" & CType(objMultiGroup.EmplyeeIdList.Item(iCounter), Master.Employee).EmployeeId & "',1)")
                        DatabaseConnection.MyExecuteNonQuery(sqlCommand2)
                    Else
                        Message = "Employee exists to this Multi Group "
                    End If

                Else
                    Message = "Multi Group Already assigned to some employee."
                End If
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the active members of an active group, with employee, department, category and
    ''' company columns. All joins are inner, so a member without a matching employee, department,
    ''' category or company row is left out. The employee's own RecordStatus is not filtered.
    ''' </summary>
    Public Shared Sub GetMultiGroupMembers(ByVal MultiGroupId As Integer, ByRef objdataView As DataView, ByRef objError As Common.ErrorObj)
        Try
            DatabaseConnection.setupDB()
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "SELECT MultiGroupMembers.MultiGroupMemberId, MultiGroupMembers.MultigroupId, MultiGroupMembers.EmployeeId, MultiGroups.MultiGroupName, Employees.EmployeeName," _
                                        & " Employees.EmployeeCode, Employees.StringCode, Employees.NumericCode, Employees.EmployeeRFIDNumber, Employees.EmployeeCodeInDevice, Employees.DOJ,Employees.DOR,Employees.DepartmentId," _
                                        & " Employees.CompanyId, Employees.CategoryId, Departments.DepartmentSName, Categories.CategorySName, Companies.CompanySName" _
                                        & " FROM ((Departments INNER JOIN ((MultiGroups INNER JOIN MultiGroupMembers ON MultiGroups.MultiGroupId = MultiGroupMembers.MultigroupId)" _
                                        & " INNER JOIN Employees ON MultiGroupMembers.EmployeeId = Employees.EmployeeId) ON Departments.DepartmentId = Employees.DepartmentId)" _
                                        & " INNER JOIN Categories ON Employees.CategoryId = Categories.CategoryId) INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId" _
                                        & " where MultiGroupMembers.RecordStatus = 1 And MultiGroups.RecordStatus = 1 And MultiGroupMembers.MultiGroupId = " & MultiGroupId & ""
            Dim objDataSet As New DataSet()
            DatabaseConnection.MyFill(sqlCommand, objDataSet)
            objdataView = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Soft-deletes one employee's membership in one group by setting RecordStatus to 0.
    ''' MultiGroupId is passed ByRef but left unchanged, and a pair with no row updates nothing.
    ''' </summary>
    Public Shared Sub DeleteMultiGroupMembers(ByRef MultiGroupId As Integer, ByVal EmployeeId As Integer, ByRef objError As Common.ErrorObj)
        Try
            Dim sqlCommand As OleDbCommand
            DatabaseConnection.setupDB()
            sqlCommand = New OleDbCommand("Update MultiGroupMembers set RecordStatus=0   where EmployeeId =" & EmployeeId & " and MultigroupId= " & MultiGroupId & "")
            DatabaseConnection.MyExecuteNonQuery(sqlCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB()
        End Try
    End Sub

#End Region
End Class
