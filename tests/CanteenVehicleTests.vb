Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class CanteenVehicleTests
    Private Shared Function Item(ByVal Name As String, ByVal Code As String, ByVal SName As String) As CanteenItem
        Return New CanteenItem With {.CanteenItemName = Name, .CanteenItemCode = Code, .CanteenItemSName = SName, .EmployeeContribution = "20", .EmployerContribution = "30"}
    End Function

    Private Shared Function Slot(ByVal Name As String, ByVal Code As String, ByVal BeginTime As String, ByVal EndTime As String, Optional ByVal DefaultItem As String = "") As CanteenTiming
        Return New CanteenTiming With {.CanteenTimingName = Name, .CanteenTimingCode = Code, .BeginTime = BeginTime, .EndTime = EndTime, .DefaultItem = DefaultItem}
    End Function

    Private Shared Function Vehicle(ByVal Number As String, ByVal VehicleType As String) As Vehicle
        Return New Vehicle With {.VehicleNumber = Number, .VehicleBrand = "Tata", .VehicleModel = "Ace", .VehicleEdition = "", .VehicleOwnerName = "R Shah", .VehicleOwnerPhoneNumber = "9800000000", .VehicleType = VehicleType}
    End Function

    <Fact>
    Public Sub CanteenItemsAreKeptAndListedByCode()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objLunch As CanteenItem = Item("Lunch", "1", "LUN")
        CanteenItemManagement.AddCanteenItem(objLunch, objError)
        CanteenItemManagement.AddCanteenItem(Item("Tea", "2", "TEA"), objError)
        Assert.Equal("", objError.Message)

        Dim objList As New ArrayList
        CanteenItemManagement.GetCanteenItemNamesList(objList, objError)
        Assert.Equal({"1:LUN", "2:TEA"}, objList.Cast(Of RecordList).Select(Function(r) r.Id & ":" & r.Name).ToArray())

        objLunch.EmployeeContribution = "25"
        CanteenItemManagement.UpdateCanteenItem(objLunch, objError)
        Dim objRead As New CanteenItem With {.CanteenItemId = objLunch.CanteenItemId}
        CanteenItemManagement.GetCanteenItemDetailsById(objRead, objError)
        Assert.Equal({"Lunch", "25", "30"}, {objRead.CanteenItemName, objRead.EmployeeContribution, objRead.EmployerContribution})

        CanteenItemManagement.AddCanteenItem(Item("Dinner", "2", "DIN"), objError)
        Assert.Equal("Canteen Item Name or Code already exists.", objError.Message)
        CanteenItemManagement.AddCanteenItem(Item("Dinner", "A1", "DIN"), objError)
        Assert.Equal("Please Enter Employee Canteen Item Code is Numeric only.", objError.Message)

        objError.Message = ""
        CanteenItemManagement.DeleteCanteenItem(objLunch.CanteenItemId, objError)
        Dim objView As DataView = Nothing
        CanteenItemManagement.GetCanteenItemDetails(objView, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"TEA"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("CanteenItemSName"))).ToArray())
    End Sub

    <Fact>
    Public Sub CanteenSlotsListWithTheirDefaultItem()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        CanteenItemManagement.AddCanteenItem(Item("Lunch", "1", "LUN"), objError)
        Dim objLunch As CanteenTiming = Slot("Lunch Time", "L", "12:00", "13:00", "1")
        CanteenTimingManagement.AddCanteenTiming(objLunch, objError)
        Dim objTea As CanteenTiming = Slot("Tea", "T", "13:30", "14:00")
        CanteenTimingManagement.AddCanteenTiming(objTea, objError)
        Assert.Equal("", objError.Message)

        Dim objView As DataView = Nothing
        CanteenTimingManagement.GetCanteenTimingDetails(objView, objError)
        Assert.Equal(1, objView.Count)
        Assert.Equal({"Lunch Time", "LUN", "20", "30"}, {objView(0)("CanteenTimingName"), objView(0)("CanteenItemSName"), CStr(objView(0)("EmployeeContribution")), CStr(objView(0)("EmployerContribution"))})
        Dim objList As New ArrayList
        CanteenTimingManagement.GetCanteenTimingNamesList(objList, objError)
        Assert.Equal({"L", "T"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())

        ' A slot moved within its own times does not clash with itself; onto the next slot it does.
        objLunch.EndTime = "13:15"
        CanteenTimingManagement.UpdateCanteenTiming(objLunch, objError)
        Assert.Equal("", objError.Message)
        Dim objRead As New CanteenTiming With {.CanteenTimingId = objLunch.CanteenTimingId}
        CanteenTimingManagement.GetCanteenTimingDetailsById(objRead, objError)
        Assert.Equal({"12:00", "13:15", "1"}, {objRead.BeginTime, objRead.EndTime, objRead.DefaultItem})
        objLunch.EndTime = "13:45"
        CanteenTimingManagement.UpdateCanteenTiming(objLunch, objError)
        Assert.Equal("End Time is Clashing.", objError.Message)

        objError.Message = ""
        CanteenTimingManagement.DeleteCanteenTiming(objTea.CanteenTimingId, objError)
        objList.Clear()
        CanteenTimingManagement.GetCanteenTimingNamesList(objList, objError)
        Assert.Equal(1, objList.Count)
    End Sub

    <Fact>
    Public Sub ASlotThatTouchesOrOverlapsAnotherIsRefused()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        CanteenTimingManagement.AddCanteenTiming(Slot("Lunch Time", "L", "12:00", "13:00"), objError)
        Dim Cases As New Dictionary(Of String, CanteenTiming) From {
            {"Begin Time is Clashing.", Slot("Late", "X", "12:30", "14:00")},
            {"End Time is Clashing.", Slot("Early", "E", "11:00", "12:00")},
            {"Canteen Timing Name or Code already exists.", Slot("lunch time", "Z", "15:00", "16:00")},
            {"Please enter valid Begin Time.", Slot("Odd", "O", "25:00", "26:00")}}
        For Each objCase In Cases
            Assert.Equal(objCase.Key, CanteenTimingManagement.ValidateCanteenTiming(objCase.Value))
        Next
        Assert.Equal("End Time is Clashing.", CanteenTimingManagement.ValidateCanteenTiming(Slot("All Day", "A", "11:00", "14:00")))
        Assert.Equal("Begin Time is Clashing.", CanteenTimingManagement.ValidateCanteenTiming(Slot("Right After", "R", "13:00", "13:30")))
        Assert.Equal("", CanteenTimingManagement.ValidateCanteenTiming(Slot("Tea", "T", "13:01", "13:30")))
    End Sub

    <Fact>
    Public Sub VehiclesAreKeptListedAndDeletedSoftly()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objTruck As Vehicle = Vehicle("MH01AB1234", "Truck")
        VehicleManagement.AddVehicle(objTruck, objError)
        VehicleManagement.AddVehicle(Vehicle("MH02CD5678", "Car"), objError)
        Assert.Equal("", objError.Message)
        VehicleManagement.AddVehicle(Vehicle("mh01ab1234", "Car"), objError)
        Assert.Equal("Vehicle already exists.", objError.Message)

        objError.Message = ""
        Dim objTypes As New ArrayList
        VehicleManagement.GetVehicleTypeList(objTypes, objError)
        Assert.Equal({"Car", "Truck"}, objTypes.ToArray())
        Dim objView As DataView = Nothing
        VehicleManagement.GetSelectedVehicles(objView, "RecordStatus=1", objError, " desc")
        Assert.Equal({"MH02CD5678", "MH01AB1234"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("VehicleNumber"))).ToArray())
        VehicleManagement.GetVehicleDetailsWithFilterExperession(objView, "VehicleType='Car'", objError)
        Assert.Equal(1, objView.Count)

        objTruck.VehicleModel = "Ace Gold"
        VehicleManagement.UpdateVehicle(objTruck, objError)
        Dim objRead As New Vehicle With {.VehicleId = objTruck.VehicleId}
        VehicleManagement.GetVehicleDetailsById(objRead, objError)
        Assert.Equal({"MH01AB1234", "Ace Gold", "Truck"}, {objRead.VehicleNumber, objRead.VehicleModel, objRead.VehicleType})

        VehicleManagement.DeleteVehicle(objTruck.VehicleId, objError)
        Assert.Equal("", objError.Message)
        Dim objRow As DataRow = TestDatabase.Query(FileName, "select * from Vehicles where VehicleId=" & objTruck.VehicleId).Rows(0)
        Assert.Equal({"del_MH01AB1234", "0"}, {CStr(objRow("VehicleNumber")), CStr(objRow("RecordStatus"))})
        Dim objList As New ArrayList
        VehicleManagement.GetVehicleDetailsInArraylist("1=1", objList, objError)
        Assert.Equal({"MH02CD5678"}, objList.Cast(Of Vehicle).Select(Function(v) v.VehicleNumber).ToArray())
    End Sub
    Friend Shared Function AddEmployee(ByVal Code As String, ByVal Name As String) As Integer
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = Name, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .Designation = "Clerk", .Status = "Working"}
        Dim objError As New ErrorObj With {.Message = ""}
        EmployeeManagement.AddEmployee(objEmployee, objError)
        Assert.Equal("", objError.Message)
        Return objEmployee.EmployeeId
    End Function

    <Fact>
    Public Sub VehicleLogsKeepTheVehicleAndTheEmployeeACallerLooksUp()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        AddEmployee("E001", "Asha")
        AddEmployee("E002", "Ravi")
        VehicleManagement.AddVehicle(Vehicle("MH01AB1234", "Truck"), objError)
        VehicleManagement.AddVehicle(Vehicle("MH02CD5678", "Car"), objError)

        ' The log is checked by vehicle number and employee code and stored by their ids: a caller looks both up.
        Dim objLog As New VehicleLogs With {.VehicleNumber = "MH02CD5678", .EmployeeCode = "E002", .VehicleIntime = #4/1/2024 9:15:00 AM#, .VehicleOutTime = #4/1/2024 5:40:00 PM#,
            .Purpose = "Delivery", .GateNumber = "G1", .MaterialCarriedInside = "Cement", .Status = "In", .BadgeValidity = "1 day", .BadgeRemarks = ""}
        Dim objVehicles As New ArrayList
        VehicleManagement.GetVehicleDetailsInArraylist("VehicleNumber='" & objLog.VehicleNumber & "'", objVehicles, objError)
        objLog.VehicleId = objVehicles(0).VehicleId
        Dim objEmployees As DataView = Nothing
        VisitorManagement.GetToMeetEmployees(objEmployees, "1", "EmployeeCode='" & objLog.EmployeeCode & "'", objError, " asc")
        objLog.EmployeeId = objEmployees(0)("EmployeeId")
        VehicleLogManagement.AddVehicleLogs(objLog, objError)
        objLog.VehicleIntime = #4/2/2024 8:00:00 AM#
        objLog.Purpose = "Pickup"
        objLog.GateNumber = "G2"
        VehicleLogManagement.AddVehicleLogs(objLog, objError)
        Assert.Equal("", objError.Message)

        Dim objRead As New VehicleLogs With {.VehicleLogId = objLog.VehicleLogId - 1}
        VehicleLogManagement.GetVehicleLogsDetailsById(objRead, objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"MH02CD5678", "E002", "Ravi", "Default", "Default", "Delivery", "Cement"}, {objRead.VehicleNumber, objRead.EmployeeCode, objRead.EmployeeName, objRead.DepartmentSName, objRead.CompanySName, objRead.Purpose, objRead.MaterialCarriedInside})
        Assert.Equal(objLog.EmployeeId, objRead.EmployeeId)
        Assert.Equal(#4/1/2024 9:15:00 AM#, objRead.VehicleIntime)

        Dim objView As DataView = Nothing
        VehicleLogManagement.GetVehicleLogDetailsWithFilterExperession(objView, "VehicleIntime >= #2024-04-01# and EmployeeId=" & objLog.EmployeeId, objError)
        Assert.Equal({"Pickup", "Delivery"}, objView.Cast(Of DataRowView).Select(Function(r) CStr(r("PurposeOfEntry"))).ToArray())
        Dim objPurposes As New ArrayList, objGates As New ArrayList
        VehicleLogManagement.GetPurposeList(objPurposes, objError)
        VehicleLogManagement.GetGateNumberList(objGates, objError)
        Assert.Equal({"Delivery", "Pickup", "G1", "G2"}, objPurposes.ToArray().Concat(objGates.ToArray()).ToArray())

        objRead.VehicleOutTime = #4/1/2024 6:00:00 PM#
        objRead.Status = "Out"
        VehicleLogManagement.UpdateVehicleLogById(objRead, objError)
        VehicleLogManagement.DeleteVehicleLogById(objLog.VehicleLogId, objError)
        VehicleLogManagement.GetVehicleLogDetailsWithFilterExperession(objView, "1=1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"Out 18:00"}, objView.Cast(Of DataRowView).Select(Function(r) r("Status") & " " & CDate(r("VehicleOutTime")).ToString("HH:mm")).ToArray())

        objRead.Purpose = " "
        VehicleLogManagement.UpdateVehicleLogById(objRead, objError)
        Assert.Equal("Please Enter Purpose of Entry.", objError.Message)
    End Sub
End Class
