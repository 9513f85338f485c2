Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class EmployeeBio
        ''' <summary>
        ''' Bio and BioVersion are kept as plain strings, while BioId and Group are Integers that
        ''' read as 0 until they are set.
        ''' </summary>
        Public Property Bio As String
        Public Property BioId As Integer
        Public Property BioType As String
        Public Property BioVersion As String
        Public Property EmployeeCodeInDevice As String
        Public Property EmployeeId As String
        Public Property Group As Integer
    End Class
End Namespace
