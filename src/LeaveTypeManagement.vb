Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master

''' <summary>
''' Leave types as the leave entries need them: read back by id.
''' </summary>
Public Class LeaveTypeManagement
    Inherits DatabaseConnection

    ''' <summary>Fills the gender, yearly limit and negative-balance flag of the leave type whose LeaveTypeId is set.</summary>
    Public Shared Sub GetLeaveTypeDetailsById(ByRef objLeaveType As LeaveType, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand("Select * From LeaveTypes where LeaveTypeId=?")
            objCommand.Parameters.AddWithValue("?", objLeaveType.LeaveTypeId)
            Dim objReader As OleDbDataReader = MyExecuteReader(objCommand)
            If objReader.Read() Then
                objLeaveType.Gender = objReader("Gender")
                objLeaveType.YearlyLimit = objReader("YearlyLimit")
                objLeaveType.IsAllowNegativeBalance = CInt(objReader("IsAllowNegativeBalance"))
            End If
            objReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
