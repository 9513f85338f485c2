Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb

Public Class VehicleManagement
    Inherits DatabaseConnection
    Public Shared Sub GetVehicleDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal FilterExperession As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand()
            ' The filter text is placed as-is after WHERE, so it must be a complete SQL condition.
            ' No RecordStatus test is added here, so deleted rows appear unless the filter
            ' excludes them.
            objCommand.CommandText = "select * from  Vehicles where  " & FilterExperession & " order by VehicleNumber asc"
            Dim objDataset As DataSet = New DataSet()
            MyFill(objCommand, objDataset)
            ' If any step fails, this assignment is skipped and objdataview keeps whatever the
            ' caller passed in.
            objdataview = objDataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub AddVehicle(ByRef objVehicle As Vehicle, ByRef objError As ErrorObj)
        ' Validation runs before setupDB because ValidateVehicle opens and unloads the database
        ' itself. A nonempty message ends the call with nothing written.
        objError.Message = ValidateVehicle(objVehicle)
        If objError.Message <> "" Then Exit Sub

        Try
            setupDB()
            ' RecordStatus is fixed at 1 in the SQL, so every new row is active. The parameters
            ' are positional, so the seven AddWithValue calls must follow the column order
            ' exactly.
            Dim objCommand As New OleDbCommand("Insert into Vehicles(VehicleNumber,VehicleBrand,VehicleModel,VehicleEdition,VehicleOwnerName,VehicleOwnerPhoneNumber,VehicleType,RecordStatus) values(?,?,?,?,?,?,?,1)")
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleNumber))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleBrand))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleModel))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleEdition))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleOwnerName))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleOwnerPhoneNumber))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleType))
            MyExecuteNonQuery(objCommand)

            Dim objDR As OleDbDataReader
            ' The new id is taken as the largest VehicleId after the insert. This assumes ids grow
            ' and that no other insert lands between the two commands.
            Dim objCommand1 As New OleDbCommand("Select max(VehicleId) From Vehicles")
            objDR = MyExecuteReader(objCommand1)
            If objDR.Read() Then
                objVehicle.VehicleId = CInt(objDR(0))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    Public Shared Sub UpdateVehicle(ByRef objVehicle As Vehicle, ByRef objError As ErrorObj)
        objError.Message = ValidateVehicle(objVehicle)
        If objError.Message <> "" Then Exit Sub

        Try
            setupDB()
            ' Field values go in as positional parameters, while the id is joined into the text.
            ' The RecordStatus=1 condition leaves a deleted vehicle unchanged.
            Dim objCommand As New OleDbCommand("update Vehicles set VehicleNumber=?,VehicleBrand=?,VehicleModel=?,VehicleEdition=?,VehicleOwnerName=?,VehicleOwnerPhoneNumber=?,VehicleType=?  where Vehicleid=" & objVehicle.VehicleId & " and RecordStatus=1")
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleNumber))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleBrand))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleModel))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleEdition))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleOwnerName))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleOwnerPhoneNumber))
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleType))
            MyExecuteNonQuery(objCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    Public Shared Sub DeleteVehicle(ByRef VehicleId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            ' This is a soft delete. There is no RecordStatus condition, so deleting the same id
            ' twice turns "KA01" into "del_KA01" and then "del_del_KA01".
            Dim objCommand As New OleDbCommand(" Update Vehicles  Set  RecordStatus=0,VehicleNumber='del_'+VehicleNumber where VehicleId= " & VehicleId)
            MyExecuteNonQuery(objCommand)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    Public Shared Sub GetVehicleDetailsById(ByRef objVehicle As Vehicle, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand()
            ' Only active rows match. For a missing or deleted id, the fields of objVehicle keep
            ' their previous values and objError is not set.
            objCommand.CommandText = "select * from Vehicles where RecordStatus=1 and VehicleId= " & objVehicle.VehicleId
            Dim objDR As OleDbDataReader
            objDR = MyExecuteReader(objCommand)
            If objDR.Read() Then
                ' CStr throws on a DBNull column. The Catch then reports it, and the fields
                ' assigned before that point stay filled.
                objVehicle.VehicleNumber = CStr(objDR("VehicleNumber"))
                objVehicle.VehicleBrand = CStr(objDR("VehicleBrand"))
                objVehicle.VehicleModel = CStr(objDR("VehicleModel"))
                objVehicle.VehicleEdition = CStr(objDR("VehicleEdition"))
                objVehicle.VehicleOwnerName = CStr(objDR("VehicleOwnerName"))
                objVehicle.VehicleOwnerPhoneNumber = CStr(objDR("VehicleOwnerPhoneNumber"))
                objVehicle.VehicleType = CStr(objDR("VehicleType"))
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the message of the first rule that fails, or "" when all rules pass. The emptiness
    ''' checks use trimmed values but the length checks do not, so "   " fails as empty, while 248
    ''' characters plus three trailing spaces fails the length check even though the stored value
    ''' would be trimmed.
    ''' </summary>
    Public Shared Function ValidateVehicle(ByVal objVehicle As Vehicle) As String
        If Trim(objVehicle.VehicleNumber) = "" Then
            Return "Please enter Vehicle Number."
        End If
        If Trim(objVehicle.VehicleOwnerName) = "" Then
            Return "Please enter Vehicle Owner Name."
        End If
        If Trim(objVehicle.VehicleOwnerPhoneNumber) = "" Then
            Return "Please enter Vehicle Owner PhoneNumber."
        End If
        If Len(objVehicle.VehicleNumber) > 250 Then
            Return "Please enter Vehicle Number within 250 characters."
        End If
        If Len(objVehicle.VehicleOwnerName) > 250 Then
            Return "Please enter Vehicle Owner Name within 250 characters."
        End If
        If Len(objVehicle.VehicleOwnerPhoneNumber) > 250 Then
            Return "Please enter Vehicle Owner PhoneNumber within 250 characters."
        End If
        Try
            setupDB()
            Dim objDR As OleDbDataReader
            ' Leaving out the vehicle's own id lets an update keep its current number. Any other
            ' active row with the same trimmed number counts as a duplicate.
            Dim objCommand As New OleDbCommand("Select VehicleId From Vehicles Where (VehicleNumber=  ? ) and VehicleId <> " & objVehicle.VehicleId & " and RecordStatus=1")
            objCommand.Parameters.AddWithValue("?", Trim(objVehicle.VehicleNumber))
            objDR = MyExecuteReader(objCommand)
            If objDR.Read() Then
                Return "Vehicle already exists."
            End If
        Catch ex As Exception
            ' A database error comes back as the validation message, so AddVehicle and
            ' UpdateVehicle stop before writing.
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The list is passed ByVal, but it is a reference type, so the Add calls fill the caller's
    ''' list. Existing entries are kept and the types are appended after them.
    ''' </summary>
    Public Shared Sub GetVehicleTypeList(ByVal VehicleTypeList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objDR As OleDbDataReader
            Dim objCommand As New OleDbCommand("Select distinct VehicleType from Vehicles where RecordStatus=1 order by VehicleType ")
            objDR = MyExecuteReader(objCommand)
            While objDR.Read()
                VehicleTypeList.Add(CStr(objDR("VehicleType")))
            End While
        Catch ex As Exception
            ' Unlike the other methods, this one stores the full exception text, including the
            ' stack trace, rather than just the message.
            objError.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetSelectedVehicles(ByRef objdataview As DataView, ByVal FilterExperession As String, ByRef objError As ErrorObj, ByVal AscDesc As String)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand()
            ' AscDesc is appended after ORDER BY VehicleNumber, so it must be "asc", "desc" or
            ' empty, with "" giving the default ascending order.
            objCommand.CommandText = "select * from  Vehicles where  " & FilterExperession & " order by VehicleNumber " & AscDesc
            Dim objDataset As DataSet = New DataSet()
            MyFill(objCommand, objDataset)
            objdataview = objDataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetVehicleDetailsInArraylist(ByVal FilterExpression As String, ByRef arrObjList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand()
            ' The caller's filter is joined with AND after RecordStatus=1, so it must be a
            ' nonempty condition.
            objCommand.CommandText = "select * from vehicles  where RecordStatus=1  and " & FilterExpression & " order by VehicleNumber "
            Dim objDataSet As DataSet = New DataSet()
            MyFill(objCommand, objDataSet)
            Dim cnt As Integer
            For cnt = 0 To objDataSet.Tables(0).Rows.Count - 1
                Dim objUI As Vehicle
                objUI = New Vehicle()
                ' The id is converted to a string and then parsed with CInt. A DBNull in any
                ' column throws, and the vehicles added to arrObjList before that row remain in
                ' the list.
                objUI.VehicleId = CInt(CStr(objDataSet.Tables(0).Rows(cnt)("VehicleId")))
                objUI.VehicleNumber = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleNumber"))
                objUI.VehicleModel = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleModel"))
                objUI.VehicleBrand = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleBrand"))
                objUI.VehicleEdition = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleEdition"))
                objUI.VehicleOwnerName = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleOwnerName"))
                objUI.VehicleOwnerPhoneNumber = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleOwnerPhoneNumber"))
                objUI.VehicleType = CStr(objDataSet.Tables(0).Rows(cnt)("VehicleType"))
                arrObjList.Add(objUI)
                objUI = Nothing
            Next
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
