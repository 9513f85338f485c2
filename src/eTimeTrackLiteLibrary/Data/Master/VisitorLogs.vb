Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class VisitorLogs
        ''' <summary>
        ''' AccessCardId and the id members are Integers that read as 0 until set.
        ''' </summary>
        Public Property AccessCardId As Integer
        Public Property BadgeValidity As String
        Public Property EmployeeCompany As String
        Public Property EmployeeDepartment As String
        Public Property EmployeeDesignation As String
        Public Property EmployeeExtensionNo As String
        Public Property EmployeeId As Integer
        Public Property EmployeeName As String
        Public Property EmployeeWorkPlace As String
        Public Property GateNo As String
        Public Property IdCard As String
        ''' <summary>
        ''' IsAlone is a Boolean and NoofPeople is a string; nothing here keeps the two consistent.
        ''' </summary>
        Public Property IsAlone As Boolean
        Public Property MaterialCarried As String
        Public Property NoofPeople As String
        Public Property Purpose As String
        ''' <summary>
        ''' VechileRegNo is spelled as it stands.
        ''' </summary>
        Public Property VechileRegNo As String
        Public Property VehicleType As String
        Public Property VisitorCompany As String
        Public Property VisitorId As Integer
        ''' <summary>
        ''' VisitorIntime and VisitorOutTime are Dates that start as Date.MinValue until set.
        ''' </summary>
        Public Property VisitorIntime As Date
        Public Property VisitorLogId As Integer
        Public Property VisitorLogRemarks As String
        Public Property VisitorName As String
        Public Property VisitorOutTime As Date
        Public Property VisitorStatus As String
    End Class
End Namespace
