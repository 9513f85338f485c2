Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class Visitors
        ''' <summary>
        ''' FpTemplate1 and FpTemplate2 are two separate string slots.
        ''' </summary>
        Public Property FpTemplate1 As String
        Public Property FpTemplate2 As String
        ''' <summary>
        ''' IsRegularVisitor and IsVIPVisitor are independent Booleans; both start False and both
        ''' can be True at once.
        ''' </summary>
        Public Property IsRegularVisitor As Boolean
        Public Property IsVIPVisitor As Boolean
        Public Property VisitorAddress As String
        Public Property VisitorCompany As String
        Public Property VisitorDesignation As String
        Public Property VisitorEmail As String
        Public Property VisitorId As Integer
        Public Property VisitorLocation As String
        Public Property VisitorMobileNo As String
        Public Property VisitorName As String
        Public Property VisitorPhoneNo As String
        Public Property VisitorRemarks As String
        Public Property VisitorType As String
    End Class
End Namespace
