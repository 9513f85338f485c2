Namespace Global.eTimeTrackLiteLibrary.Data.Master
    ''' <summary>
    ''' Holds one controller's settings; the Integer ids default to 0 and the flags to False.
    ''' </summary>
    Public Class Controller
        Public Property AntiPassBack As Integer
        Public Property AutoSynchronizeDeviceTime As Boolean
        ''' <summary>
        ''' BaudRate, IPPortNo and SerialPortNo are stored as strings, so they need parsing before
        ''' numeric use.
        ''' </summary>
        Public Property BaudRate As String
        Public Property BuildingLocationId As Integer
        Public Property ControllerId As Integer
        Public Property ControllerName As String
        ''' <summary>
        ''' DoorCount is a string kept apart from DoorIdList, and nothing keeps the two in
        ''' agreement.
        ''' </summary>
        Public Property DoorCount As String
        ''' <summary>
        ''' DoorIdList starts as an empty ArrayList, so it can be added to without a Nothing check.
        ''' </summary>
        Public Property DoorIdList As ArrayList = New ArrayList
        Public Property InterLock As Integer
        Public Property IPAddress As String
        Public Property IPPortNo As String
        Public Property IsTCTIP As Boolean
        Public Property PreviousControllerName As String
        Public Property SerialPortNo As String
        Public Property SwitchTwoDoorTwoWay As Boolean
        Public Property Type As String
    End Class
End Namespace
