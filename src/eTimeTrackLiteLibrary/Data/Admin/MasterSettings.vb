Namespace Global.eTimeTrackLiteLibrary.Data.Admin
    ''' <summary>
    ''' Holds one integer setting, ExtraHourShiftExpires, which defaults to zero.
    ''' </summary>
    Public Class MasterSettings
        Public Property ExtraHourShiftExpires As Integer
    End Class
End Namespace
