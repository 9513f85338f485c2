Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports System.Data.OleDb

''' <summary>
''' Reads and writes vehicle gate-entry records in the VehicleLogs table through the connection
''' helpers inherited from DatabaseConnection. Every method that touches the database calls setupDB
''' inside its Try, runs one or two commands through MyExecuteNonQuery, MyExecuteReader or MyFill,
''' and calls UnloadDB(False) in Finally so the connection is released on success and on failure. No
''' method throws: failures are reported by writing to objError.Message, and an empty message means
''' success. AddVehicleLogs and UpdateVehicleLogById first run ValidateVehicleLogs and stop before
''' opening the database if it returns text. Results come back through ByRef arguments or through
''' the list the caller passes in.
''' </summary>
Public Class VehicleLogManagement
    Inherits DatabaseConnection

    '*******************************************************************************
    ' Procedure:     AddVehicleLogs()
    ' Description:   The procedure add VehicleLogs to VehicleLogs table
    ' Calls:         setupDB()
    '                UnloadDB()
    '                ValidateVehicleLogs()
    ' Returns:       Nothing
    '*******************************************************************************

    Public Shared Sub AddVehicleLogs(ByRef objVehicleLogs As VehicleLogs, ByRef objError As ErrorObj)
        ' Validation runs outside the Try, so a failed check returns before setupDB and never
        ' reaches the Finally that calls UnloadDB.
        objError.Message = ValidateVehicleLogs(objVehicleLogs)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB() 'checks if db has been setup or not

            ' *** constructed statement for insertion
            Dim sqlstring As String
            ' VehicleId, both times and EmployeeId are written straight into the text, with
            ' EmployeeId going into the ConcernPerson column, while the six text fields use ?
            ' placeholders. Times use a 24-hour pattern, so 9:05:03 pm becomes 21:05:03.
            sqlstring = "Insert into VehicleLogs(VehicleId,VehicleIntime,VehicleOutTime,PurposeOfEntry,GateNumber,MaterialCarriedInside,ConcernPerson,Status,BadgeValidity,BadgeRemarks) " + _
            " values('" + Trim(CStr(objVehicleLogs.VehicleId)) + "','" + _
                  objVehicleLogs.VehicleIntime.ToString("yyyy-MM-dd HH:mm:ss") + "','" + _
                  objVehicleLogs.VehicleOutTime.ToString("yyyy-MM-dd HH:mm:ss") + "'," + _
                  "?,?,?,'" & _
                  Trim(CStr(objVehicleLogs.EmployeeId)) & "',?,?,?)"
            '*** constructed statement for insertion

            Dim myCommand As OleDbCommand = New OleDbCommand(sqlstring)
            ' OleDb binds ? placeholders by position, not by name, so these calls must stay in the
            ' same order as the column list: PurposeOfEntry, GateNumber, MaterialCarriedInside,
            ' Status, BadgeValidity, BadgeRemarks. Purpose goes through LTrim only, so its
            ' trailing spaces are kept, while the other fields are trimmed on both sides.
            myCommand.Parameters.AddWithValue("@PurposeOfEntry", LTrim(objVehicleLogs.Purpose))
            myCommand.Parameters.AddWithValue("@GateNumber", Trim(objVehicleLogs.GateNumber))
            myCommand.Parameters.AddWithValue("@MaterialCarriedInside", Trim(objVehicleLogs.MaterialCarriedInside))
            myCommand.Parameters.AddWithValue("@Status", Trim(objVehicleLogs.Status))
            myCommand.Parameters.AddWithValue("@BadgeValidity", Trim(objVehicleLogs.BadgeValidity))
            myCommand.Parameters.AddWithValue("@BadgeRemarks", Trim(objVehicleLogs.BadgeRemarks))


            MyExecuteNonQuery(myCommand)
            Dim objDataReader As OleDbDataReader
            Dim objDataCommand As OleDbCommand
            ' The largest VehicleLogId in the table is taken as the id of the row just inserted.
            ' It is written back into objVehicleLogs, which the caller sees because the argument
            ' is passed ByRef.
            sqlstring = "Select max(VehicleLogId) From VehicleLogs"
            objDataCommand = New OleDbCommand(sqlstring)
            objDataReader = MyExecuteReader(objDataCommand)


            ' If the query returns no row, VehicleLogId keeps whatever value it had before the
            ' call.
            If objDataReader.Read Then
                objVehicleLogs.VehicleLogId = objDataReader.Item(0)

            End If


        Catch ex As Exception
            ' Only the exception text is kept. The Finally block still runs UnloadDB after this
            ' Exit Sub.
            objError.Message = ex.Message
            Exit Sub
        Finally

            UnloadDB(False)
        End Try

    End Sub


    ''' <summary>
    ''' FilterExperession is pasted after "where" as raw SQL, so it must be a complete condition on
    ''' the view's columns. An empty string leaves nothing after where, the statement fails, and the
    ''' error text lands in objError.
    ''' </summary>
    Public Shared Sub GetVehicleLogDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal FilterExperession As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objdatacommand As New OleDbCommand
            ' vw_VehicleLogs holds select text that the where clause is appended to. Rows are
            ' ordered newest entry first, and ties on VehicleInTime are broken by the newest
            ' VehicleOutTime.
            objdatacommand.CommandText = vw_VehicleLogs + " where  " + FilterExperession + " order by VehicleInTime desc , VehicleOutTime Desc"
            Dim objdataset As New DataSet
            MyFill(objdatacommand, objdataset)
            ' The view comes from the first table of the filled DataSet. On failure objdataview is
            ' left as the caller passed it.
            objdataview = objdataset.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    '*******************************************************************************
    ' Procedure:     ValidateVehicleLogs()
    ' Description:   Validates the VehicleLogs properties 
    ' Called by:     AddVehicleLogs()
    '                UpdateVehicleLogById()
    ' Returns:       String 
    ' Parameters:    VehicleLogs 
    '*******************************************************************************

    Public Shared Function ValidateVehicleLogs(ByVal objVehicleLogs As VehicleLogs) As String
        ' The checks run in a fixed order and the first empty field decides the message. Trim
        ' makes a value of only spaces count as empty. The checks look at EmployeeCode and
        ' VehicleNumber, while the insert and update write EmployeeId and VehicleId.
        If Trim(objVehicleLogs.Purpose) = "" Then
            Return "Please Enter Purpose of Entry."
        End If
        If Trim(objVehicleLogs.EmployeeCode) = "" Then
            Return "Please Enter Concern Person Name ."
        End If
        If Trim(objVehicleLogs.VehicleNumber) = "" Then
            Return "Please Enter Vehicle Number."
        End If
        ' An empty string means valid, and the callers test for exactly that value.
        Return ""
    End Function

    '*******************************************************************************
    ' Procedure:     GetVehicleLogsDetailsById()
    ' Description:   The procedure collects all VehicleLogs properties from vw_VehicleLogs
    ' Calls:         setupDB()
    '                unloadDB()
    ' Parameters:    objVehicleLogs 
    '*******************************************************************************

    Public Shared Sub GetVehicleLogsDetailsById(ByRef objVehicleLogs As VehicleLogs, ByRef objError As ErrorObj)
        Try
            setupDB() 'checks if db has been setup or not
            Dim objdatareader As OleDbDataReader
            ' *** Get Related VehicleLogs 
            Dim objdatacommand As New OleDbCommand
            ' The numeric id is turned into text and appended, so exactly one view row is expected
            ' for it.
            objdatacommand.CommandText = vw_VehicleLogs + "  where VehicleLogId= " + CStr(objVehicleLogs.VehicleLogId)
            objdatareader = MyExecuteReader(objdatacommand)

            ' If no row matches, the object is left unchanged and no error is set. Fields are
            ' copied one by one, so an exception part way through leaves the earlier fields
            ' already overwritten.
            If objdatareader.Read Then
                objVehicleLogs.VehicleNumber = objdatareader.Item("VehicleNumber")
                objVehicleLogs.VehicleId = objdatareader.Item("VehicleId")
                objVehicleLogs.VehicleModel = objdatareader.Item("VehicleModel")
                objVehicleLogs.VehicleBrand = objdatareader.Item("VehicleBrand")
                objVehicleLogs.VehicleOwnerName = objdatareader.Item("VehicleOwnerName")
                objVehicleLogs.VehicleOwnerPhoneNumber = objdatareader.Item("VehicleOwnerPhoneNumber")
                objVehicleLogs.VehicleType = objdatareader.Item("VehicleType")

                objVehicleLogs.VehicleIntime = objdatareader.Item("VehicleIntime")
                objVehicleLogs.VehicleOutTime = objdatareader.Item("VehicleOutTime")
                objVehicleLogs.GateNumber = objdatareader.Item("GateNumber")
                objVehicleLogs.Purpose = objdatareader.Item("PurposeOfEntry")

                objVehicleLogs.MaterialCarriedInside = objdatareader.Item("MaterialCarriedInside")
                objVehicleLogs.EmployeeCode = objdatareader.Item("EmployeeCode")
                objVehicleLogs.DepartmentSName = objdatareader.Item("DepartmentSName")
                objVehicleLogs.Status = objdatareader.Item("Status")
                objVehicleLogs.EmployeeId = objdatareader.Item("EmployeeId")
                objVehicleLogs.BadgeValidity = objdatareader.Item("BadgeValidity")
                objVehicleLogs.BadgeRemarks = objdatareader.Item("BadgeRemarks")
                objVehicleLogs.CompanySName = objdatareader.Item("CompanySName")
                objVehicleLogs.EmployeeName = objdatareader.Item("EmployeeName")
            End If


        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub


    '*******************************************************************************
    ' Procedure:     GetPurposeList()
    ' Description:   The procedure collects all PurposeList from  VehicleLogs
    ' Calls:         setupDB()
    '                unloadDB()
    ' Parameters:    PurposeList 
    '*******************************************************************************

    Public Shared Sub GetPurposeList(ByVal PurposeList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB() 'checks if db has been setup or not
            Dim objdatareader As OleDbDataReader
            ' Distinct values come back sorted. They are appended to the caller's list without
            ' clearing it, so entries already in the list stay in front.
            Dim objdatacommand As New OleDbCommand("Select distinct PurposeOfEntry from VehicleLogs order by PurposeOfEntry ")
            objdatareader = MyExecuteReader(objdatacommand)
            While objdatareader.Read()
                PurposeList.Add(CStr(objdatareader.Item("PurposeOfEntry")))
            End While
        Catch ex As Exception
            ' Unlike the other methods, this one reports ex.ToString, which includes the exception
            ' type and stack trace along with the message.
            objError.Message = ex.ToString
            Exit Sub
        Finally
            UnloadDB(False)
        End Try
    End Sub


    '*******************************************************************************
    ' Procedure:     GetGateNumberList()
    ' Description:   The procedure collects all GateNumberList from  VehicleLogs
    ' Calls:         setupDB()
    '                unloadDB()
    ' Parameters:    GateNumberList 
    '*******************************************************************************

    Public Shared Sub GetGateNumberList(ByVal GateNumberList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB() 'checks if db has been setup or not
            Dim objdatareader As OleDbDataReader
            ' This works the same way as GetPurposeList, but for gate numbers, and the values are
            ' converted to strings before they are added.
            Dim objdatacommand As New OleDbCommand("Select distinct GateNumber from VehicleLogs order by GateNumber ")
            objdatareader = MyExecuteReader(objdatacommand)
            While objdatareader.Read()
                GateNumberList.Add(CStr(objdatareader.Item("GateNumber")))
            End While
        Catch ex As Exception
            objError.Message = ex.ToString
            Exit Sub
        Finally
            UnloadDB(False)
        End Try
    End Sub
    '*******************************************************************************
    ' Procedure:     UpdateVehicleLogById()
    ' Description:   The procedure updates VehicleLogsById to the VehicleLogs table
    ' Calls:         setupDB()
    '                UnloadDB()
    ' Returns:       Nothing
    ' Parameters:    VehicleLogs 
    '*******************************************************************************

    Public Shared Sub UpdateVehicleLogById(ByRef objVehicleLogs As VehicleLogs, ByRef objError As ErrorObj)
        ' The same validation as in AddVehicleLogs runs here, and no connection is opened if it
        ' fails.
        objError.Message = ValidateVehicleLogs(objVehicleLogs)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB() 'checks if db has been setup or not
            ' *** constructed statement for update
            Dim sqlstring As String
            ' Here VehicleId and EmployeeId are written unquoted, whereas the insert quotes them.
            ' The row is chosen by VehicleLogId, so an id that matches nothing updates no row and
            ' reports no error.
            sqlstring = "update VehicleLogs set VehicleId=" + CStr(objVehicleLogs.VehicleId) + _
             ",VehicleIntime='" + objVehicleLogs.VehicleIntime.ToString("yyyy-MM-dd HH:mm:ss") + "',VehicleOutTime='" + _
             objVehicleLogs.VehicleOutTime.ToString("yyyy-MM-dd HH:mm:ss") + _
             "',MaterialCarriedInside=?,GateNumber=?,PurposeOfEntry=?,ConcernPerson=" + CStr(objVehicleLogs.EmployeeId) + _
            ",Status=?,BadgeValidity=?,BadgeRemarks=? where VehicleLogId= " + _
             CStr(objVehicleLogs.VehicleLogId)

            '*** constructed statement for update
            Dim myCommand As OleDbCommand = New OleDbCommand(sqlstring)
            ' The parameter order differs from the insert and must match the ? order in this
            ' statement: MaterialCarriedInside, GateNumber, PurposeOfEntry, Status, BadgeValidity,
            ' BadgeRemarks. Purpose is fully trimmed here, unlike in the insert.
            myCommand.Parameters.AddWithValue("@MaterialCarriedInside", Trim(objVehicleLogs.MaterialCarriedInside))
            myCommand.Parameters.AddWithValue("@GateNumber", Trim(objVehicleLogs.GateNumber))
            myCommand.Parameters.AddWithValue("@PurposeOfEntry", Trim(objVehicleLogs.Purpose))
            myCommand.Parameters.AddWithValue("@Status", Trim(objVehicleLogs.Status))
            myCommand.Parameters.AddWithValue("@BadgeValidity", Trim(objVehicleLogs.BadgeValidity))
            myCommand.Parameters.AddWithValue("@BadgeRemarks", Trim(objVehicleLogs.BadgeRemarks))
            MyExecuteNonQuery(myCommand)
        Catch ex As Exception
            objError.Message = ex.Message
            Exit Sub
        Finally
            UnloadDB(False)
        End Try
    End Sub

    '*******************************************************************************
    ' Procedure:     DeleteVehicleLogById()
    ' Description:   The Procedure delets row from VehicleLogs where VehicleLogsId=VehicleLogsId
    ' Calls:         setupDB()
    '                UnloadDB()
    ' Parameters:    VehicleLogs Id
    '*******************************************************************************

    Public Shared Sub DeleteVehicleLogById(ByRef VehicleLogId As Integer, ByRef objError As ErrorObj)
        ' The row is deleted by its id alone. An id with no matching row deletes nothing and
        ' leaves objError untouched. VehicleLogId is passed ByRef but never changed.
        Try
            setupDB() 'checks if db has been setup or not
            ' *** constructed statemnet for deletion
            Dim myCommand As OleDbCommand = New OleDbCommand("Delete From VehicleLogs  where VehicleLogId= " + CStr(VehicleLogId))
            '*** execute statement for deletion
            MyExecuteNonQuery(myCommand)
        Catch ex As Exception
            objError.Message = ex.Message
            Exit Sub
        Finally
            UnloadDB(False)
        End Try
    End Sub


End Class
