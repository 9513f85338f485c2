Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' A settings record with no logic; ids default to 0 and flags to False.
    ''' </summary>
    Public Class Door
        Public Property AllPanel As Boolean
        Public Property CloseAndReverseLock As Boolean
        ''' <summary>
        ''' ControllerDoorId and DoorId are separate integers, and DoorNumber below is a string, so
        ''' code that matches doors must choose which one to compare.
        ''' </summary>
        Public Property ControllerDoorId As Integer
        Public Property ControllerId As Integer
        Public Property CurrentPanel As Boolean
        Public Property DoorId As Integer
        Public Property DoorName As String
        Public Property DoorNumber As String
        Public Property DoorStatusDelay As Integer
        ''' <summary>
        ''' Both passwords are plain strings in this class.
        ''' </summary>
        Public Property DuressPassword As String
        Public Property EmergencyPassword As String
        Public Property IsAttendance As Boolean
        Public Property LockDriveDuration As String
        ''' <summary>
        ''' The two time-zone ids are 0 until they are set.
        ''' </summary>
        Public Property NormalOpenTimeZoneId As Integer
        Public Property PunchInterval As String
        ''' <summary>
        ''' SensorType, VerifyMode, LockDriveDuration and PunchInterval are strings, so numeric ones
        ''' need parsing.
        ''' </summary>
        Public Property SensorType As String
        Public Property ValidTimeZoneId As Integer
        Public Property VerifyMode As String
    End Class
End Namespace
