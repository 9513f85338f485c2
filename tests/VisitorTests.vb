Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

''' <summary>
''' Tests visitor records, their fingerprint templates and their visit logs against a fresh
''' database, reading results back through the library and through direct queries. Visitors are
''' added first, and their ids, written back by AddVisitors, are then used for fingerprint and visit
''' calls. Helpers build a visitor or a one-hour visit from a few values and join several result
''' lists so that a single Assert checks each list and its order.
''' </summary>
Public Class VisitorTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test starts with an empty Message.
    ''' </summary>
    Private ReadOnly objError As New ErrorObj With {.Message = ""}

    Private Shared Function Visitor(ByVal Name As String, ByVal Company As String, Optional ByVal Location As String = "", Optional ByVal VisitorType As String = "") As Visitors
        ' Every visitor built here has the same mobile number and is marked VIP.
        Return New Visitors With {.VisitorName = Name, .VisitorCompany = Company, .VisitorLocation = Location, .VisitorType = VisitorType, .VisitorMobileNo = "98", .IsVIPVisitor = True}
    End Function

    Private Shared Function Visit(ByVal VisitorId As Integer, ByVal EmployeeId As Integer, ByVal Purpose As String, ByVal InTime As Date, ByVal GateNo As String) As VisitorLogs
        ' The out time is always one hour after the in time, and every visit uses access card 7.
        Return New VisitorLogs With {.VisitorId = VisitorId, .EmployeeId = EmployeeId, .Purpose = Purpose, .VisitorIntime = InTime, .VisitorOutTime = InTime.AddHours(1), .GateNo = GateNo,
            .IsAlone = True, .VisitorStatus = "In", .NoofPeople = "1", .AccessCardId = 7}
    End Function

    Private Shared Function Joined(ParamArray Lists() As ArrayList) As Object()
        ' Lists are joined in argument order, so the expected array also fixes which list each
        ' value came from.
        Return Lists.SelectMany(Function(l) l.ToArray()).ToArray()
    End Function

    <Fact>
    Public Sub VisitorsAreKeptWithTheirFingerprintsAndDeletedSoftly()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objRao As Visitors = Visitor("A Rao", "Acme", "Pune", "Vendor")
        VisitorManagement.AddVisitors(objRao, objError)
        Dim objIyer As Visitors = Visitor("B Iyer", "Zen", "", "Guest")
        VisitorManagement.AddVisitors(objIyer, objError)
        Assert.Equal("", objError.Message)
        ' The name and company differ from A Rao's only in case, yet the visitor is still refused
        ' as a duplicate.
        VisitorManagement.AddVisitors(Visitor("a rao", "ACME"), objError)
        Assert.Equal("Visitor already exists.", objError.Message)
        ' A company made only of spaces counts as empty.
        VisitorManagement.AddVisitors(Visitor("C Das", " "), objError)
        Assert.Equal("Please enter Visitor Company.", objError.Message)
        objError.Message = ""

        VisitorManagement.SaveVisitorsFPtemplate(objRao.VisitorId, "T0", "", objError)
        ' A second save for the same visitor replaces the first, leaving one fingerprint row that
        ' holds T1 and T2.
        VisitorManagement.SaveVisitorsFPtemplate(objRao.VisitorId, "T1", "T2", objError)
        objIyer.VisitorCompany = "Zen Ltd"
        VisitorManagement.UpdateVisitors(objIyer, objError)
        Dim objRead As New Visitors With {.VisitorId = objRao.VisitorId}
        VisitorManagement.GetVisitorsDetailsById(objRead, objError)
        ' The read-back visitor carries its fingerprint templates as well as its own fields.
        Assert.Equal({"A Rao", "Acme", "Pune", "True", "T1", "T2"}, {objRead.VisitorName, objRead.VisitorCompany, objRead.VisitorLocation, CStr(objRead.IsVIPVisitor), objRead.FpTemplate1, objRead.FpTemplate2})
        Assert.Equal(1, TestDatabase.Query(FileName, "select * from VisitorFingerPrints").Rows.Count)

        Dim objTypes As New ArrayList, objLocations As New ArrayList, objCompanies As New ArrayList, Count As Integer
        VisitorManagement.GetDistinctVisitorType(objTypes, objError)
        VisitorManagement.GetDistinctLocation(objLocations, objError)
        VisitorManagement.GetDistinctVisitorCompany(objCompanies, objError)
        ' The distinct values come back sorted; Iyer's empty location is left out, and the company
        ' list shows the update to "Zen Ltd".
        Assert.Equal({"Guest", "Vendor", "Pune", "Acme", "Zen Ltd"}, Joined(objTypes, objLocations, objCompanies))
        VisitorManagement.getVisitorCount(Count, objError)
        Assert.Equal(2, Count)
        Assert.Equal("", objError.Message)

        ' Deleting is soft: the name gets "del_" and the fingerprint row goes, as the last two
        ' checks show.
        VisitorManagement.DeleteVisitors(objRao.VisitorId, objError)
        Dim objView As DataView = Nothing, objList As New ArrayList
        VisitorManagement.GetVisitorsDetailWithFilterExperession(objView, "1=1", objError)
        Assert.Equal({"B Iyer"}, CanteenVehicleTests.Values(objView, "VisitorName"))
        ' This returns Visitors objects rather than a view, filtered here by type.
        VisitorManagement.GetarrVisitorIdWithFilterExperession(objList, "VisitorType='Guest'", objError)
        Assert.Equal({"Zen Ltd"}, objList.Cast(Of Visitors).Select(Function(v) v.VisitorCompany).ToArray())
        Assert.Equal("del_A Rao", TestDatabase.Query(FileName, "select VisitorName from Visitors where VisitorId=" & objRao.VisitorId).Rows(0)(0))
        Assert.Equal(0, TestDatabase.Query(FileName, "select * from VisitorFingerPrints").Rows.Count)
    End Sub

    <Fact>
    Public Sub FingerprintsLeaveOutEmptyAndMissingTemplates()
        Dim FileName As String = TestDatabase.Fresh()
        VisitorManagement.SaveVisitorsFPtemplate(1, "T1", "", objError)
        ' Both templates are empty for visitor 2.
        VisitorManagement.SaveVisitorsFPtemplate(2, "", "", objError)
        ' A NULL template is written straight into the table, bypassing the library.
        TestDatabase.Query(FileName, "insert into VisitorFingerPrints (VisitorId, FPTemplate1, FPTemplate2) values (3, NULL, 'U2')")
        Dim objList As ArrayList = Nothing
        VisitorManagement.GetFingerprint(objList, objError)
        Assert.Equal("", objError.Message)
        ' Empty and NULL templates both come back as Nothing, shown here as "-".
        Assert.Equal({"1:T1:-", "0:-:-", "3:-:U2"}, objList.Cast(Of Visitors).Select(Function(v) v.VisitorId & ":" & If(v.FpTemplate1, "-") & ":" & If(v.FpTemplate2, "-")).ToArray())
    End Sub

    <Fact>
    Public Sub VisitsAreLoggedAndFoundByCardAndFilter()
        Dim FileName As String = TestDatabase.Fresh()
        Dim EmployeeId As Integer = CanteenVehicleTests.AddEmployee("E001", "Asha")
        CanteenVehicleTests.AddEmployee("E002", "Ravi")
        ' The work place is set by direct update so that the visit read-back can show it.
        TestDatabase.Query(FileName, "update Employees set WorkPlace='Block A' where EmployeeId=" & EmployeeId)
        Dim objRao As Visitors = Visitor("A Rao", "Acme"), objIyer As Visitors = Visitor("B Iyer", "Zen")
        VisitorManagement.AddVisitors(objRao, objError)
        VisitorManagement.AddVisitors(objIyer, objError)

        Dim objFirst As VisitorLogs = Visit(objRao.VisitorId, EmployeeId, "Meeting", #4/2/2024 10:00:00 AM#, "G2")
        VisitorManagement.AddVisitorLogs(objFirst, objError)
        Dim objSecond As VisitorLogs = Visit(objIyer.VisitorId, EmployeeId, "Audit", #4/3/2024 10:00:00 AM#, "G1")
        objSecond.VehicleType = "Car"
        VisitorManagement.AddVisitorLogs(objSecond, objError)
        Assert.Equal("", objError.Message)

        Dim VisitorId As String = "", VisitorLogId As Integer
        ' Both visits use card 7, and the lookup returns the visitor of the later visit, as a
        ' string.
        VisitorManagement.GetVisitorIdByAccessCaerdId(VisitorId, 7, objError)
        Assert.Equal(CStr(objIyer.VisitorId), VisitorId)
        ' For this employee, the id of the later visit is expected.
        VisitorManagement.GetVisitorLogIdWithFilterExperession(VisitorLogId, "1", "EmployeeId=" & EmployeeId, objError)
        Assert.Equal(objSecond.VisitorLogId, VisitorLogId)
        Dim objPurposes As New ArrayList, objVehicleTypes As New ArrayList, objGates As New ArrayList
        VisitorManagement.GetDistinctPurpose(objPurposes, objError)
        VisitorManagement.GetDistinctVehicleType(objVehicleTypes, objError)
        VisitorManagement.GetDistinctGateNo(objGates, objError)
        ' Only the second visit has a vehicle type, so just "Car" appears between the purposes and
        ' the gates.
        Assert.Equal({"Audit", "Meeting", "Car", "G1", "G2"}, Joined(objPurposes, objVehicleTypes, objGates))

        objFirst.BadgeValidity = "1 day"
        VisitorManagement.UpdateVisitorLogBadgeValidity(objFirst, objError)
        objSecond.Purpose = "Audit visit"
        VisitorManagement.UpdateVisitorLogs(objSecond, objError)
        VisitorManagement.SaveVisitorLogFPtemplate(objSecond.VisitorLogId, "F1", objError)
        Dim objRead As New VisitorLogs With {.VisitorLogId = objFirst.VisitorLogId}
        VisitorManagement.GetVistorLogsDetailsById(objRead, objError)
        Assert.Equal("", objError.Message)
        ' The read-back joins visitor and employee data; the employee shows as "Code:Name", and
        ' 11:00 is the 10:00 in time plus one hour.
        Assert.Equal({"A Rao", "E001:Asha", "Default", "Clerk", "Block A", "", "1 day", "True", "11:00"}, {objRead.VisitorName, objRead.EmployeeName, objRead.EmployeeCompany,
            objRead.EmployeeDesignation, objRead.EmployeeWorkPlace, objRead.EmployeeExtensionNo, objRead.BadgeValidity, CStr(objRead.IsAlone), objRead.VisitorOutTime.ToString("HH:mm")})

        Dim objView As DataView = Nothing, objSet As New DataSet
        ' The filter uses a DataView date literal, and both visits fall after it.
        VisitorManagement.GetVisitorLogsWithFilterExperession(objView, "VisitorIntime >= #2024-04-01#", objError)
        Assert.Equal({"Audit visit", "Meeting"}, CanteenVehicleTests.Values(objView, "Purpose"))
        VisitorManagement.DeleteVisitorLogs(objFirst.VisitorLogId, objError)
        VisitorManagement.GetVisitorDetailsInDataSetWithFilterExperession(objSet, "1", "1=1", objError)
        ' After the first log is deleted, only the second visit remains in the data set.
        Assert.Equal(1, objSet.Tables(0).Rows.Count)
        Assert.Equal("", objError.Message)

        objSecond.EmployeeId = 0
        ' An update without an employee to meet is refused.
        VisitorManagement.UpdateVisitorLogs(objSecond, objError)
        Assert.Equal("Please select To meet Employee Name.", objError.Message)
    End Sub
End Class
