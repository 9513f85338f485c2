Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class VehicleLogs
        Public Property BadgeRemarks As String
        ''' <summary>
        ''' BadgeValidity is a string rather than a Date, so its format is not checked.
        ''' </summary>
        Public Property BadgeValidity As String
        Public Property CompanySName As String
        Public Property DepartmentSName As String
        Public Property EmployeeCode As String
        Public Property EmployeeId As Integer
        Public Property EmployeeName As String
        Public Property GateNumber As String
        Public Property MaterialCarriedInside As String
        Public Property Purpose As String
        Public Property Status As String
        ''' <summary>
        ''' The vehicle details use the same names as Vehicle's members but are held as this log's
        ''' own properties.
        ''' </summary>
        Public Property VehicleBrand As String
        Public Property VehicleId As Integer
        ''' <summary>
        ''' VehicleIntime and VehicleOutTime are Dates that start as Date.MinValue, so an out time
        ''' that was never set reads as Date.MinValue.
        ''' </summary>
        Public Property VehicleIntime As Date
        Public Property VehicleLogId As Integer
        Public Property VehicleModel As String
        Public Property VehicleNumber As String
        Public Property VehicleOutTime As Date
        Public Property VehicleOwnerName As String
        Public Property VehicleOwnerPhoneNumber As String
        Public Property VehicleType As String
    End Class
End Namespace
