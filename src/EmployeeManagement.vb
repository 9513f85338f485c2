Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Utilities

''' <summary>
''' Employees as the other Management classes need them: created from a device or controller code,
''' and read back by id.
''' </summary>
Public Class EmployeeManagement
    Inherits DatabaseConnection

    ''' <summary>Adds the employee as the caller filled it; EmployeeId is set to the new id.</summary>
    Public Shared Sub AddEmployee(ByRef objEmployee As Employee, ByRef objError As ErrorObj)
        ' On failure the caught exception's message is copied into objError.Message and nothing is
        ' thrown, so callers must check objError after the call; EmployeeId is updated only if
        ' both the insert and the id query succeed.
        Try
            setupDB()
            ' This split runs before the values array is built, so whatever StringCode and
            ' NumericCode hold after it are the values inserted.
            CommonFunctions.BreakStringIntoStringandNumber(objEmployee.EmployeeCode, objEmployee.StringCode, objEmployee.NumericCode)
            ' OleDb matches "?" placeholders by position, not by name, so the 21 values added
            ' below must follow the column order exactly; RecordStatus is written as the literal
            ' 1.
            Dim objCommand As New OleDbCommand("Insert into Employees(EmployeeName,EmployeeCode,Gender,CompanyId,DepartmentId,Designation,CategoryId,EmployementType,Status,DOJ,DOR,DOC,EmployeeCodeInDevice,StringCode,NumericCode,Location,Grade,Team,HolidayGroup,ShiftGroupId,ShiftRosterId,RecordStatus) values(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,1)")
            With objEmployee
                ' Trim strips the ends of a code, so " E01 " is stored as "E01"; appending ""
                ' turns a Nothing Designation, Location, Grade or Team into an empty string before
                ' it is sent.
                For Each Value As Object In New Object() {Trim(.EmployeeName), Trim(.EmployeeCode), .Gender, .CompanyId, .DepartmentId, .Designation & "", .CategoryId, .EmployementType, .Status, .DOJ, .DOR, .DOC, Trim(.DeviceCode), .StringCode, .NumericCode, .Location & "", .Grade & "", .Team & "", .HolidayGroup, .ShiftGroupId, .ShiftRosterId}
                    objCommand.Parameters.AddWithValue("?", Value)
                Next
            End With
            MyExecuteNonQuery(objCommand)
            ' The new id is taken as the largest EmployeeId in the table once the insert has run.
            Dim objReader As OleDbDataReader = MyExecuteReader(New OleDbCommand("Select max(EmployeeId) From Employees"))
            If objReader.Read() Then objEmployee.EmployeeId = objReader(0)
            objReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            ' Because UnloadDB runs in Finally, every setupDB in this method is paired with an
            ' UnloadDB, whether the call succeeds or fails.
            UnloadDB()
        End Try
    End Sub

    ''' <summary>Fills the employee whose EmployeeId is set.</summary>
    Public Shared Sub GetEmployeeDetailsById(ByRef objEmployee As Employee, ByRef objError As ErrorObj)
        ' Only eight columns are copied onto the object, and every other Employee property keeps
        ' the caller's value; when no row matches, nothing changes and objError stays untouched.
        Try
            setupDB()
            Dim objCommand As New OleDbCommand("Select * From Employees where EmployeeId=?")
            objCommand.Parameters.AddWithValue("?", objEmployee.EmployeeId)
            Dim objReader As OleDbDataReader = MyExecuteReader(objCommand)
            If objReader.Read() Then
                ' Each column is assigned through implicit conversion, so a DBNull in a column
                ' throws here; fields assigned before that point stay set, and the message goes to
                ' objError.
                objEmployee.EmployeeCode = objReader("EmployeeCode")
                objEmployee.EmployeeName = objReader("EmployeeName")
                objEmployee.DeviceCode = objReader("EmployeeCodeInDevice")
                objEmployee.Gender = objReader("Gender")
                objEmployee.CompanyId = objReader("CompanyId")
                objEmployee.DepartmentId = objReader("DepartmentId")
                objEmployee.CategoryId = objReader("CategoryId")
                objEmployee.Status = objReader("Status")
            End If
            objReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
End Class
