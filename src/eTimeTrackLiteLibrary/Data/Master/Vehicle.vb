Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class Vehicle
        Public Property VehicleBrand As String
        Public Property VehicleEdition As String
        ''' <summary>
        ''' VehicleId is the only Integer member; the rest are strings.
        ''' </summary>
        Public Property VehicleId As Integer
        Public Property VehicleModel As String
        Public Property VehicleNumber As String
        Public Property VehicleOwnerName As String
        ''' <summary>
        ''' VehicleOwnerPhoneNumber is a string, so leading zeros and symbols such as + are kept as
        ''' written.
        ''' </summary>
        Public Property VehicleOwnerPhoneNumber As String
        Public Property VehicleType As String
    End Class
End Namespace
