' Validates, adds, updates, soft-deletes and reads multi-card combinations, each tying a
' controller and a door to group ids held in columns Group1 to Group5. Add and Update both run
' ValidateMultiCardCombination first. If it returns a message they stop with it in objError, so
' validation and the write each use their own setupDB/UnloadDB cycle. Every database method pairs
' setupDB with UnloadDB in a Finally block and reports failures as text, not exceptions, with an
' empty string meaning success. Reads and the duplicate check only see rows whose RecordStatus is
' 1.
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data



Public Class MultiCardCombinationManagement
    Inherits DatabaseConnection
#Region "Data Manage..."

#Region "validate data"
    ''' <summary>
    ''' Runs the checks in order and returns the first failing message, or an empty string when all
    ''' pass. The name must be non-blank after trimming and at most 50 characters long, so exactly
    ''' 50 is accepted. PersonCount must lie in 2 to 5 inclusive, so 1 and 6 fail while 2 and 5
    ''' pass.
    ''' </summary>
    Public Shared Function ValidateMultiCardCombination(ByVal objMultiCardCombination As Master.MultiCardCombination) As String

        If Trim(objMultiCardCombination.MultiCardCombinationName) = "" Then
            Return "Please enter Multi Card Group Name."
        End If

        If Len(objMultiCardCombination.MultiCardCombinationName) > 50 Then
            Return "Please enter  Multi Card Combination Name with less than 50 characters."
        End If

        If objMultiCardCombination.TotalGroupCount = 0 Then

			Return "No group exists."


        End If

        If objMultiCardCombination.PersonCount < 2 Then
            Return "Atleast 2 Persons can open the door at the same time."
        End If

        If objMultiCardCombination.PersonCount > 5 Then
            Return "Atmost 5 Persons can open the door at the same time."
        End If


        ' The duplicate query excludes the record's own id, so saving an existing combination
        ' under its unchanged name does not match itself, and deleted rows are ignored through
        ' RecordStatus = 1. A database error comes back as the message, which Add and Update treat
        ' like a validation failure, so nothing is written.
        Try
            Dim objDataReader As OleDbDataReader
            Dim sqlCommand As OleDbCommand
            setupDB()
            sqlCommand = New OleDbCommand("Select MultiCardCombinationId From MultiCardCombinations where MultiCardCombinationName='" & Replace(objMultiCardCombination.MultiCardCombinationName, "'", "''") & "' and MultiCardCombinationId <>" & objMultiCardCombination.MultiCardCombinationId & " and  RecordStatus = 1")
            objDataReader = MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                Return "Multi Card Combination already exists."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function
#End Region
#Region "Add Door..."

    ''' <summary>
    ''' Inserts an active row once validation passes, then writes the new id back into the ByRef
    ''' object so the caller can use it straight away.
    ''' </summary>
    Public Shared Sub AddMultiCardCombination(ByRef objMultiCardCombination As Master.MultiCardCombination, ByRef objError As Common.ErrorObj)
        objError.Message = ValidateMultiCardCombination(objMultiCardCombination)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            Dim sqlCommand As OleDbCommand
            Dim objDataReader As OleDbDataReader
            setupDB()

			sqlCommand = New OleDbCommand("Insert into MultiCardCombinations(MultiCardCombinationName,ControllerId,DoorId,Group1,Group2,Group3,Group4,Group5,RecordStatus) values('" & Replace(Trim(objMultiCardCombination.MultiCardCombinationName), "'", "''") & "','" & objMultiCardCombination.ControllerId & "','" & objMultiCardCombination.DoorId & "','" & objMultiCardCombination.Group1 & "','" & objMultiCardCombination.Group2 & "','" & objMultiCardCombination.Group3 & "','" & objMultiCardCombination.Group4 & "','" & objMultiCardCombination.Group5 & "',1)")
            MyExecuteNonQuery(sqlCommand)

            ' The new id is taken as the largest MultiCardCombinationId in the table after the
            ' insert. If the read returns no row, the object's id is left as it was.
            sqlCommand = New OleDbCommand("Select max(MultiCardCombinationId) From MultiCardCombinations")
            objDataReader = MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                objMultiCardCombination.MultiCardCombinationId = objDataReader.Item(0)
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region
#Region "Update Door..."

    ''' <summary>
    ''' Rewrites the name, controller, door and all five group columns of the row with the object's
    ''' MultiCardCombinationId. RecordStatus is not part of the update, so the row keeps its current
    ''' status.
    ''' </summary>
    Public Shared Sub UpdateMultiCardCombination(ByRef objMultiCardCombination As Master.MultiCardCombination, ByRef objError As Common.ErrorObj)
        objError.Message = ValidateMultiCardCombination(objMultiCardCombination)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            Dim sqlCommand As OleDbCommand
            setupDB()
            sqlCommand = New OleDbCommand("Update MultiCardCombinations set MultiCardCombinationName='" & Replace(Trim(objMultiCardCombination.MultiCardCombinationName), "'", "''") & "',ControllerId='" & objMultiCardCombination.ControllerId & "',DoorId='" & Trim(objMultiCardCombination.DoorId) & "',Group1='" & objMultiCardCombination.Group1 & "',Group2= " & objMultiCardCombination.Group2 & ",Group3='" & objMultiCardCombination.Group3 & "',Group4='" & objMultiCardCombination.Group4 & "',Group5='" & objMultiCardCombination.Group5 & "' where MultiCardCombinationId=  " & objMultiCardCombination.MultiCardCombinationId & "")
            MyExecuteNonQuery(sqlCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region
#Region "Delete Door..."

    ''' <summary>
    ''' Soft-deletes by setting RecordStatus to 0 and prefixing the stored name with del_, so the
    ''' row drops out of every RecordStatus = 1 query here while its data stays in the table. No
    ''' check runs first, and an unknown id updates no rows without raising an error.
    ''' </summary>
    Public Shared Sub DeleteMultiCardCombination(ByVal MultiCardCombinationId As Integer, ByRef objError As Common.ErrorObj)
        Try
            Dim sqlCommand As OleDbCommand
            setupDB()
            sqlCommand = New OleDbCommand("Update MultiCardCombinations set RecordStatus=0, MultiCardCombinationName= 'del_'+ MultiCardCombinationName   where MultiCardCombinationId= " & MultiCardCombinationId & "")
            MyExecuteNonQuery(sqlCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

#End Region
#Region "Get Door..."

    ''' <summary>
    ''' Fills the ByRef object from the active row whose id the caller has already set, copying only
    ''' the name, controller, door and the five group columns. When no active row matches, those
    ''' fields keep their previous values and objError is left unchanged.
    ''' </summary>
    Public Shared Sub GetMultiCardCombinationDetailsById(ByRef objMultiCardCombination As Master.MultiCardCombination, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim objDataReader As OleDbDataReader
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "select * from MultiCardCombinations where MultiCardCombinationId= " & objMultiCardCombination.MultiCardCombinationId & " and RecordStatus=1 "
            objDataReader = MyExecuteReader(sqlCommand)
            If objDataReader.Read Then
                objMultiCardCombination.MultiCardCombinationName = objDataReader.Item("MultiCardCombinationName")
                objMultiCardCombination.ControllerId = objDataReader.Item("ControllerId")
                objMultiCardCombination.DoorId = objDataReader.Item("DoorId")
                objMultiCardCombination.Group1 = objDataReader.Item("Group1")
                objMultiCardCombination.Group2 = objDataReader.Item("Group2")
                objMultiCardCombination.Group3 = objDataReader.Item("Group3")
                objMultiCardCombination.Group4 = objDataReader.Item("Group4")
                objMultiCardCombination.Group5 = objDataReader.Item("Group5")

            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
#End Region

	''' <summary>
	''' Returns the active combinations for one door on one controller as the default view of the
	''' filled table. The inner join with Controllers also requires the controller to be active, so
	''' combinations on a deleted controller are left out. On failure objdataView keeps what it
	''' held, since it is assigned only after the fill.
	''' </summary>
	Public Shared Sub GetMultiCardCombinations(ByRef objdataView As DataView, ByVal DoorId As Integer, ByVal ControllerId As Integer, ByRef objError As Common.ErrorObj)
		Try
			setupDB()
			Dim sqlCommand As OleDbCommand
			Dim objDataSet As DataSet
			sqlCommand = New OleDbCommand
			sqlCommand.CommandText = "SELECT MultiCardCombinations.MultiCardCombinationId, MultiCardCombinations.MultiCardCombinationName, MultiCardCombinations.ControllerId, MultiCardCombinations.Group1, MultiCardCombinations.Group2, MultiCardCombinations.Group3, MultiCardCombinations.Group4, MultiCardCombinations.Group5, MultiCardCombinations.RecordStatus, Controllers.ControllerName, MultiCardCombinations.DoorId FROM MultiCardCombinations INNER JOIN Controllers ON MultiCardCombinations.ControllerId = Controllers.ControllerId WHERE (((MultiCardCombinations.RecordStatus)=1) AND ((Controllers.RecordStatus)=1)  and MultiCardCombinations.DoorId=" & DoorId & " and  Controllers.ControllerId =" & ControllerId & ")"
			objDataSet = New DataSet()
			MyFill(sqlCommand, objDataSet)
			objdataView = objDataSet.Tables(0).DefaultView
		Catch ex As Exception
			objError.Message = ex.Message
		Finally
			UnloadDB()
		End Try
	End Sub

#End Region
End Class
