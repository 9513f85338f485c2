Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' AddEmployee writes most of these properties as positional parameters, while
    ''' GetEmployeeDetailsById fills back only eight of them.
    ''' </summary>
    Public Class Employee
        Public Property CategoryId As Integer
        ''' <summary>
        ''' The SName properties are not written by AddEmployee and are not filled by
        ''' GetEmployeeDetailsById.
        ''' </summary>
        Public Property CategorySName As String
        Public Property CompanyId As Integer
        Public Property CompanySName As String
        Public Property DepartmentId As Integer
        Public Property DepartmentSName As String
        Public Property Designation As String
        ''' <summary>
        ''' DeviceCode is stored in the Employees column EmployeeCodeInDevice and trimmed on insert.
        ''' </summary>
        Public Property DeviceCode As String
        ''' <summary>
        ''' DOC, DOJ and DOR are inserted as they stand, so an unset one goes in as 1/1/0001.
        ''' </summary>
        Public Property DOC As Date
        Public Property DOJ As Date
        Public Property DOR As Date
        Public Property EmployeeCode As String
        Public Property EmployeeId As Integer
        Public Property EmployeeName As String
        Public Property EmployementType As String
        Public Property Gender As String
        Public Property Grade As String
        Public Property HolidayGroup As Integer
        Public Property Location As String
        ''' <summary>
        ''' AddEmployee passes EmployeeCode together with StringCode and NumericCode to
        ''' BreakStringIntoStringandNumber before inserting them.
        ''' </summary>
        Public Property NumericCode As Integer
        Public Property ShiftGroupId As Integer
        Public Property ShiftRosterId As Integer
        Public Property Status As String
        Public Property StringCode As String
        ''' <summary>
        ''' Team, Grade and Location are inserted as empty strings when they are Nothing.
        ''' </summary>
        Public Property Team As String
    End Class
End Namespace
