Imports System.Data.OleDb
Imports System.Linq
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master

Partial Public Class DeviceManagement
    Inherits DatabaseConnection
#Region "New"
#End Region
#Region "Methods"
    ''' <summary>
    ''' Builds the name of a per-month log table: month "7" and year "2024" give
    ''' "DeviceLogs_7_2024", while "07" gives "DeviceLogs_07_2024", so callers must pass the form
    ''' the table was created with. Only digits are allowed, so nothing but digits reaches the SQL
    ''' text. Empty or non-digit input throws ArgumentException. Each caller builds the name inside
    ''' its own Try, so the exception becomes objError.Message, or a zero count in GetDevicesCount.
    ''' </summary>
    Private Shared Function BuildDeviceLogsTableName(ByVal strMonth As String, ByVal strYear As String) As String
        If String.IsNullOrEmpty(strMonth) OrElse String.IsNullOrEmpty(strYear) OrElse _
            Not strMonth.All(AddressOf Char.IsDigit) OrElse Not strYear.All(AddressOf Char.IsDigit) Then
            Throw New ArgumentException("Invalid month or year.")
        End If
        Return "DeviceLogs_" & strMonth & "_" & strYear
    End Function
    ''' <summary>
    ''' Fills the caller's DataSet with distinct employee columns taken from vw_DeviceLogList.
    ''' FilterExperession is pasted in as the raw where clause, so it must be a complete, non-empty
    ''' condition.
    ''' </summary>
    Public Shared Sub GetDeviceUsersListByDeviceId(ByRef SourceDataSet As DataSet, ByVal FilterExperession As String, ByRef objError As ErrorObj, Optional ByVal AscDesc As String = " asc")
        Dim sqlCommand As OleDbCommand
        Try
            ' Each method here follows the same pattern: setupDB opens the shared connection, and
            ' UnloadDB in Finally releases it even when the query throws.
            setupDB()

            sqlCommand = New OleDbCommand


            ' The view text is wrapped twice, as derived tables a and b, so the filter can refer
            ' to the view's column names and distinct then works on the filtered rows.
            sqlCommand.CommandText = "select distinct EmployeeId,EmployeeName,EmployeeCodeInDevice,EmployeeCode,CompanySName,DepartmentSName,Location,CategorySName,EmployeesStatus,EmployementType from " & _
                "(select * from  ( " & vw_DeviceLogList & " )  a  where " & FilterExperession & ") b"
            MyFill(sqlCommand, SourceDataSet)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the first table's DefaultView. Because "where" is always appended, an empty
    ''' FilterExpression produces invalid SQL, which surfaces as objError.Message.
    ''' </summary>
    Public Shared Sub GetDeviceCommands(ByRef objdataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Dim sqlCommand As OleDbCommand
        Try
            setupDB()
            sqlCommand = New OleDbCommand

            sqlCommand.CommandText = "select * from  ( " & vw_DeviceCommands & " )  a  where " & FilterExpression
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)
            objdataview = SourceDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Works like GetDeviceCommands, but over the device operation log view.
    ''' </summary>
    Public Shared Sub GetDeviceOperationLogs(ByRef objdataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Dim sqlCommand As OleDbCommand
        Try
            setupDB()
            sqlCommand = New OleDbCommand

            sqlCommand.CommandText = "select * from  ( " & vw_DeviceOperationLogs & " )  a  where " & FilterExpression
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)
            objdataview = SourceDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Works like GetDeviceCommands, but over the device error message view.
    ''' </summary>
    Public Shared Sub GetDeviceErrorMesages(ByRef objdataview As DataView, ByVal FilterExpression As String, ByRef objError As ErrorObj)
        Dim sqlCommand As OleDbCommand
        Try
            setupDB()
            sqlCommand = New OleDbCommand

            sqlCommand.CommandText = "select * from  ( " & vw_DeviceErrorMessages & " )  a  where " & FilterExpression
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)
            objdataview = SourceDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub DeleteDeviceCommandById(ByVal DeviceCommandId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "Delete  from DeviceCommands where DeviceCommandId= " & DeviceCommandId
            MyExecuteNonQuery(sqlCommand)
        Catch ex As Exception
            ' On failure the ByRef objError is replaced with a new ErrorObj, so the caller's
            ' variable points at a different object after the call.
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' The id is taken from the incoming object. Each matching row replaces objDeviceCommand with a
    ''' new instance, so the last row wins. With no match, the caller keeps its original object
    ''' unchanged.
    ''' </summary>
    Public Shared Sub GetDeviceCommandById(ByRef objDeviceCommand As DeviceCommand, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim sqlCommand As New OleDbCommand
            sqlCommand.CommandText = "select * from DeviceCommands where DeviceCommandId= " & objDeviceCommand.DeviceCommandId
            Dim rsTemp As OleDbDataReader = MyExecuteReader(sqlCommand)
            While rsTemp.Read
                objDeviceCommand = New DeviceCommand()
                objDeviceCommand.DeviceCommandId = rsTemp("DeviceCommandId")
                objDeviceCommand.Type = rsTemp("Type")
                objDeviceCommand.Title = rsTemp("Title")
                objDeviceCommand.DeviceCommand = rsTemp("DeviceCommand")

            End While

        Catch ex As Exception
            objError = New ErrorObj
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetLocationlist(ByVal LocationList As Collections.ArrayList, ByRef objError As ErrorObj)
        ' Message is cleared on entry, so a non-empty value afterwards always comes from this
        ' call. Failures store ex.ToString, which includes the stack trace.
        objError.Message = ""
        Try
            setupDB()

            Dim sqlCommand As New OleDbCommand("Select distinct DeviceLocation from Devices order by DeviceLocation")
            Dim rsTemp As OleDbDataReader = MyExecuteReader(sqlCommand)
            While rsTemp.Read
                Dim strLocation As String = ""
                ' A null DeviceLocation is added as "", so the list can hold one empty entry. Rows
                ' are appended to the caller's list without clearing it.
                If Not IsDBNull(rsTemp("DeviceLocation")) Then
                    strLocation = rsTemp("DeviceLocation")
                End If
                LocationList.Add(strLocation)
            End While
        Catch ex As Exception
            objError.Message = ex.ToString
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetDeviceLogList(ByRef objdataview As DataView, ByVal strMonth As String, ByVal strYear As String, ByVal strDeviceId As String, ByRef objError As ErrorObj, ByVal strDataLimit As String)
        Dim sqlCommand As OleDbCommand
        Try
            setupDB()
            Dim strTableName As String = BuildDeviceLogsTableName(strMonth, strYear)
            ' A non-numeric strDataLimit throws FormatException here. That is caught below and
            ' reported through objError.
            Dim intDataLimit As Integer = Integer.Parse(strDataLimit)

            sqlCommand = New OleDbCommand
            sqlCommand.CommandText = "select Top " & intDataLimit & " * from " & strTableName & " as dl,Devices as d where dl.DeviceId=d.DeviceId"
            ' An empty id or "0" means all devices. VB compares Nothing as "" with <>, so a null
            ' id never throws here, even though And evaluates both sides.
            If Not String.IsNullOrEmpty(strDeviceId) And strDeviceId <> "0" Then
                ' Single quotes are doubled so the id stays inside its SQL string literal.
                sqlCommand.CommandText = sqlCommand.CommandText & " and dl.DeviceId='" & Replace(strDeviceId, "'", "''") & "'"
            End If
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)

            objdataview = SourceDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub GetDeviceLogList1(ByRef objdataview As DataView, ByVal strMonth As String, ByVal strYear As String, ByVal strDeviceId As String, ByRef objError As ErrorObj, ByVal intPageIndex As Integer, ByVal intPageSize As Integer, ByVal intGettingRecords As Integer)
        Dim sqlCommand As OleDbCommand
        Try
            setupDB()
            Dim strTableName As String = BuildDeviceLogsTableName(strMonth, strYear)

            sqlCommand = New OleDbCommand

            Dim sqlQuery As String
            Dim sqlWhere As String = ""
            If Not String.IsNullOrEmpty(strDeviceId) And strDeviceId <> "0" Then
                sqlWhere = " and dl.DeviceId='" & Replace(strDeviceId, "'", "''") & "'"
            End If
            ' Paging uses three nested TOP queries. With page 3, size 20 and intGettingRecords 20,
            ' the inner query takes the newest 60 rows by DownloadDate, the middle query reorders
            ' them ascending and keeps the first 20 (rows 41–60), and the outer query restores
            ' newest-first. For a last partial page the caller passes a smaller intGettingRecords:
            ' with 50 rows in total, passing 10 yields rows 41–50.
            sqlQuery = "Select DeviceLogId,DownloadDate,UserId,LogDate,DeviceSName,SerialNumber from( select top  " & intGettingRecords & " DeviceLogId,DownloadDate,UserId,LogDate,DeviceSName,SerialNumber "

            sqlQuery = sqlQuery & "  from( select top " & intPageIndex * intPageSize & " dl.DeviceLogId,dl.DownloadDate,dl.UserId,dl.LogDate,d.DeviceSName,d.SerialNumber from Devices as d, " & strTableName & " as dl  " & _
               "where dl.DeviceId=d.DeviceId " & _
                  sqlWhere & " "

            sqlQuery = sqlQuery & " order by DownloadDate Desc ) as Device1 order by DownloadDate Asc) as Device2  order by DownloadDate Desc"
            sqlCommand.CommandText = sqlQuery
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)

            objdataview = SourceDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    ''' <summary>
    ''' Counts the month's log rows that join to a Devices row. Any failure, including an invalid
    ''' month or year, is swallowed and returns 0.
    ''' </summary>
    Public Shared Function GetDevicesCount(ByVal strMonth As String, ByVal strYear As String) As Long
        Dim lngCount As Long = 0
        Try
            setupDB()
            Dim strTableName As String = BuildDeviceLogsTableName(strMonth, strYear)
            Dim sqlCommand As OleDbCommand
            sqlCommand = New OleDbCommand
            sqlCommand.CommandText = "select Count(1) as RCount from " & strTableName & " as dl,Devices as d" & " where dl.DeviceId=d.DeviceId"
            Dim SourceDataSet As New DataSet
            MyFill(sqlCommand, SourceDataSet)
            ' Convert.ToInt64 accepts whatever numeric type the provider returns for Count(1).
            lngCount = Convert.ToInt64(SourceDataSet.Tables(0).Rows(0)("RCount"))

        Catch ex As Exception
        Finally
            UnloadDB()
        End Try
        Return lngCount
    End Function
#End Region

End Class
