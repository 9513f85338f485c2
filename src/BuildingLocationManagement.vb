Imports System.Data
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Utilities
Imports eTimeTrackLiteLibrary.Data.Common
Public Class BuildingLocationManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Checks run in order and the first failure's message is returned; an empty string means the
    ''' location passed every check.
    ''' </summary>
    Public Shared Function ValidateBuildingLocation(ByVal objBuildingLocation As Data.Master.BuildingLocation) As String
        If Trim(objBuildingLocation.BuildingLocationName) = "" Then
            Return "Please enter Building Location Name."
        End If
        ' The length is measured on the untrimmed name, while the empty check above uses the
        ' trimmed one.
        If Len(objBuildingLocation.BuildingLocationName) > 50 Then
            Return "Please enter Building Location Name with less than 50 characters."
        End If
        If Len(objBuildingLocation.Description) > 250 Then
            Return "Please enter Description with less than 250 characters."
        End If
        ' An id of 0 is treated as a new record, so the self-parent test only applies when editing
        ' an existing location.
        If objBuildingLocation.BuildingLocationId <> 0 Then
            If objBuildingLocation.BuildingLocationId = objBuildingLocation.ParentBuildingLocationId Then
                Return " Building location and Parent Building location should not be same."
            End If
        End If

        Try
            setupDB()
            ' Looks for another active location with the same name, excluding the record itself so
            ' that an unchanged name passes on update. Returning from inside Try still runs the
            ' Finally block, so UnloadDB is called.
            Dim varOleDbCommand As New OleDbCommand("Select BuildingLocationId From BuildingLocations where BuildingLocationName='" + Replace(objBuildingLocation.BuildingLocationName, "'", "''") + "' and BuildingLocationId <> " & objBuildingLocation.BuildingLocationId & " and  RecordStatus = 1")
            Dim varDataReader As OleDbDataReader = MyExecuteReader(varOleDbCommand)
            If varDataReader.Read() = True Then
                Return "Building Location already exists."
            End If


        Catch ex As Exception
            ' A database error is returned as the validation message, so Add and Update stop and
            ' report it like a rule failure.
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""

    End Function
    Public Shared Sub GetBuildingLocationDetails(ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim varOleDbCommand As New OleDbCommand
            varOleDbCommand.CommandText = "select * from BuildingLocations  where  RecordStatus=1 order by BuildingLocationName "
            Dim objDataSet As New DataSet
            MyFill(varOleDbCommand, objDataSet)
            objdataView = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub AddBuildingLocation(ByRef objBuildingLocation As Data.Master.BuildingLocation, ByRef objError As ErrorObj)
        ' Validation runs and opens and closes its own connection before this method calls
        ' setupDB.
        objError.Message = ValidateBuildingLocation(objBuildingLocation)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            ' ParentId is written as a quoted literal; ValidateIsChildExists compares it the same
            ' way. Apostrophes in the name, type and description are doubled.
            Dim objOleDbCommand As New OleDbCommand("Insert into BuildingLocations(BuildingLocationName,Type,ParentId,Description,RecordStatus) values('" + Replace(Trim(objBuildingLocation.BuildingLocationName), "'", "''") & "','" & Replace(objBuildingLocation.BuildingLocationType, "'", "''") & "','" & objBuildingLocation.ParentBuildingLocationId & "','" & Replace(objBuildingLocation.Description, "'", "''") & "',1)")
            MyExecuteNonQuery(objOleDbCommand)
            ' The new row's id is taken as the largest BuildingLocationId in the table, read back
            ' right after the insert, and stored into the ByRef object for the caller.
            Dim objOleDbCommand1 As New OleDbCommand("Select max(BuildingLocationId) From BuildingLocations")
            Dim varDataReader As OleDbDataReader = MyExecuteReader(objOleDbCommand1)
            If varDataReader.Read = True Then
                objBuildingLocation.BuildingLocationId = varDataReader(0)
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub UpdateBuildingLocation(ByRef objBuildingLocation As Data.Master.BuildingLocation, ByRef objError As ErrorObj)

        objError.Message = ValidateBuildingLocation(objBuildingLocation)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            ' The full row is rewritten from the object; unlike the insert, Description is trimmed
            ' before saving.
            Dim objOleDbCommand As New OleDbCommand("Update BuildingLocations set BuildingLocationName='" + Replace(Trim(objBuildingLocation.BuildingLocationName), "'", "''") & "',Type='" + Replace(objBuildingLocation.BuildingLocationType, "'", "''") + "',Description='" + Replace(Trim(objBuildingLocation.Description), "'", "''") + "',ParentId='" & objBuildingLocation.ParentBuildingLocationId & "' where BuildingLocationId=  " & objBuildingLocation.BuildingLocationId & "")
            MyExecuteNonQuery(objOleDbCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetBuildingLocationDetailsById(ByRef objBuildingLocation As Data.Master.BuildingLocation, ByRef objError As ErrorObj)

        Try
            setupDB()
            Dim varOleDbCommand As New OleDbCommand
            ' Only active rows are found. If the id is missing or deleted, the object keeps its
            ' old values and no error is set.
            varOleDbCommand.CommandText = "select * from BuildingLocations where BuildingLocationId= " & objBuildingLocation.BuildingLocationId & " and RecordStatus=1 "
            Dim varDataReader As OleDbDataReader = MyExecuteReader(varOleDbCommand)
            If varDataReader.Read() Then
                objBuildingLocation.BuildingLocationName = varDataReader("BuildingLocationName")
                objBuildingLocation.BuildingLocationType = varDataReader("Type")
                objBuildingLocation.Description = varDataReader("Description")
                ' ParentId is read as text and converted to an Integer. A non-numeric value throws
                ' and is reported through objError.
                objBuildingLocation.ParentBuildingLocationId = CInt(CStr(varDataReader("ParentId")))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    Public Shared Sub DeleteBuildingLocation(ByRef BuildingLocationId As Integer, ByRef objError As ErrorObj)
        Try
            ' Deletion is refused while any active location names this one as its parent.
            objError.Message = ValidateIsChildExists(BuildingLocationId)
            If objError.Message <> "" Then Exit Sub
            setupDB()
            ' Soft delete: the row stays in the table with RecordStatus 0 and 'del_' prefixed to
            ' its name. Active-only queries in this file then no longer return it.
            Dim varOleDbCommand As New OleDbCommand("Update BuildingLocations set RecordStatus=0, BuildingLocationName= 'del_'+ BuildingLocationName   where BuildingLocationId= " & BuildingLocationId & "")
            MyExecuteNonQuery(varOleDbCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Function ValidateIsChildExists(ByVal BuildingLocationId As Integer) As String
        Try
            setupDB()
            ' ParentId is compared as a quoted string, matching how Add and Update store it. For
            ' example, id 5 is searched as '5'.
            Dim varOleDbCommand As New OleDbCommand("Select ParentId From BuildingLocations where ParentId='" & BuildingLocationId & "' and  RecordStatus = 1")
            Dim varDataReader As OleDbDataReader = MyExecuteReader(varOleDbCommand)
            If varDataReader.Read() = True Then
                Return "Child Building Location exists:You can't delete."
            End If
        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""

    End Function
    Public Shared Sub GetBuildingLocationList(ByRef objBuildingLocationList As ArrayList, ByVal objError As ErrorObj)
        Try
            setupDB()
            Dim varOleDbCommand As New OleDbCommand
            varOleDbCommand.CommandText = "select * from BuildingLocations  where  RecordStatus=1 order by BuildingLocationName "
            Dim varDataReader As OleDbDataReader = MyExecuteReader(varOleDbCommand)
            While varDataReader.Read

                ' Each active location becomes an Id/Name pair appended to the caller's list, in
                ' name order. The list is not cleared first.
                Dim objRecordList As New eTimeTrackLiteLibrary.Data.Common.RecordList
                objRecordList.Id = varDataReader("BuildingLocationId")
                objRecordList.Name = varDataReader("BuildingLocationName")
                objBuildingLocationList.Add(objRecordList)
                objRecordList = Nothing
            End While


        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


End Class
