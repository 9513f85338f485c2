Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Common

''' <summary>
''' An employee's own leave: the limit set for one leave type and year, and the leave taken in a year.
''' </summary>
Public Class EmployeeLeaveManagement
    Inherits DatabaseConnection

    ''' <summary>The employee's own limit for the leave type in that year; -1 when none is set.</summary>
    Public Shared Function GetEmployeeLeaveLimitByLeaveTypeID(ByVal EmployeeId As Integer, ByVal LeaveTypeId As Integer, ByVal Year As Integer, ByRef objError As ErrorObj) As Double
        GetEmployeeLeaveLimitByLeaveTypeID = -1
        Try
            setupDB()
            Dim objCommand As New OleDbCommand("Select LeaveLimit From EmployeeLeaves where EmployeeId=? and LeaveTypeId=? and LeaveYear=?")
            objCommand.Parameters.AddWithValue("?", EmployeeId)
            objCommand.Parameters.AddWithValue("?", LeaveTypeId)
            objCommand.Parameters.AddWithValue("?", Year)
            Dim objReader As OleDbDataReader = MyExecuteReader(objCommand)
            If objReader.Read() Then GetEmployeeLeaveLimitByLeaveTypeID = CDbl(objReader("LeaveLimit"))
            objReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Function

    ''' <summary>The employee's leave entries that begin in that year: LeaveTypeId, LeaveStatus, FromDate and ToDate.</summary>
    Public Shared Sub GetLeaveSummary(ByVal EmployeeId As Integer, ByVal Year As Integer, ByRef objDataView As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand("Select LeaveTypeId,LeaveStatus,FromDate,ToDate From LeaveEntries where EmployeeId=? and FromDate>=? and FromDate<?")
            objCommand.Parameters.AddWithValue("?", EmployeeId)
            objCommand.Parameters.AddWithValue("?", New Date(Year, 1, 1))
            objCommand.Parameters.AddWithValue("?", New Date(Year + 1, 1, 1))
            Dim objDataSet As New DataSet
            MyFill(objCommand, objDataSet)
            objDataView = objDataSet.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
