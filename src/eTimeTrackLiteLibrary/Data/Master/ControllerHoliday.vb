Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ControllerHoliday
        ''' <summary>
        ''' HolidayDate is text, so its date format is not checked by this class.
        ''' </summary>
        Public Property HolidayDate As String
        Public Property HolidayId As Integer
        Public Property HolidayName As String
        Public Property HolidayType As String
        Public Property HolidayTypeId As Integer
        Public Property IsAnnualCycle As Boolean
    End Class
End Namespace
