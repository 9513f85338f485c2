Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class CanteenVehicleTests
    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so this ErrorObj starts with an
    ''' empty message in every test and is shared by the calls within one test.
    ''' </summary>
    Private ReadOnly objError As New ErrorObj With {.Message = ""}

    ''' <summary>
    ''' Reads one column from every row of the view as strings, in the view's own order; it is
    ''' Friend so other test classes in the assembly can call it.
    ''' </summary>
    Friend Shared Function Values(ByVal objView As DataView, ByVal Name As String) As String()
        Return objView.Cast(Of DataRowView).Select(Function(r) CStr(r(Name))).ToArray()
    End Function

    Private Shared Function Item(ByVal Name As String, ByVal Code As String) As CanteenItem
        ' The short name is the first three letters upper-cased, so "Lunch" gives "LUN"; both
        ' contributions are strings, 20 and 30.
        Return New CanteenItem With {.CanteenItemName = Name, .CanteenItemCode = Code, .CanteenItemSName = UCase(Left(Name, 3)), .EmployeeContribution = "20", .EmployerContribution = "30"}
    End Function

    Private Shared Function Slot(ByVal Name As String, ByVal BeginTime As String, ByVal EndTime As String, Optional ByVal DefaultItem As String = "") As CanteenTiming
        ' The timing code is the first letter of the name, so "Lunch Time" gets "L" and "Tea" gets
        ' "T"; DefaultItem holds a canteen item code and is empty for none.
        Return New CanteenTiming With {.CanteenTimingName = Name, .CanteenTimingCode = Left(Name, 1), .BeginTime = BeginTime, .EndTime = EndTime, .DefaultItem = DefaultItem}
    End Function

    Private Shared Function Vehicle(ByVal Number As String, ByVal VehicleType As String) As Vehicle
        Return New Vehicle With {.VehicleNumber = Number, .VehicleBrand = "Tata", .VehicleModel = "Ace", .VehicleEdition = "", .VehicleOwnerName = "R Shah", .VehicleOwnerPhoneNumber = "98", .VehicleType = VehicleType}
    End Function

    Friend Shared Function AddEmployee(ByVal Code As String, ByVal Name As String) As Integer
        ' Company, department and category id 1 are the seeded records whose short names read back
        ' as "Default" in the vehicle log test.
        Dim objEmployee As New Employee With {.EmployeeCode = Code, .EmployeeName = Name, .DeviceCode = Code, .CompanyId = 1, .DepartmentId = 1, .CategoryId = 1, .Designation = "Clerk"}
        ' Errors from AddEmployee go to a throwaway ErrorObj and are not checked; the returned id
        ' is whatever AddEmployee writes back into the object.
        EmployeeManagement.AddEmployee(objEmployee, New ErrorObj)
        Return objEmployee.EmployeeId
    End Function

    <Fact>
    Public Sub CanteenItemsAreKeptAndListedByCode()
        TestDatabase.Fresh()
        Dim objLunch As CanteenItem = Item("Lunch", "1")
        CanteenItemManagement.AddCanteenItem(objLunch, objError)
        CanteenItemManagement.AddCanteenItem(Item("Tea", "2"), objError)
        Dim objList As New ArrayList
        CanteenItemManagement.GetCanteenItemNamesList(objList, objError)
        ' Each list entry carries the item code as Id and the short name as Name, so Lunch with
        ' code 1 reads "1:LUN".
        Assert.Equal({"1:LUN", "2:TEA"}, objList.Cast(Of RecordList).Select(Function(r) r.Id & ":" & r.Name).ToArray())

        objLunch.EmployeeContribution = "25"
        CanteenItemManagement.UpdateCanteenItem(objLunch, objError)
        Dim objRead As New CanteenItem With {.CanteenItemId = objLunch.CanteenItemId}
        CanteenItemManagement.GetCanteenItemDetailsById(objRead, objError)
        ' The update changed only the employee contribution, and reading by id returns the new 25
        ' beside the untouched name and employer contribution 30.
        Assert.Equal({"Lunch", "25", "30"}, {objRead.CanteenItemName, objRead.EmployeeContribution, objRead.EmployerContribution})
        Assert.Equal("", objError.Message)

        ' Dinner is a new name, but code 2 already belongs to Tea, and one message covers a clash
        ' on either name or code.
        CanteenItemManagement.AddCanteenItem(Item("Dinner", "2"), objError)
        Assert.Equal("Canteen Item Name or Code already exists.", objError.Message)
        ' ValidateCanteenItem returns its message as a string instead of writing to objError, so a
        ' rule can be checked without saving; the code A1 fails the numeric rule.
        Assert.Equal("Please Enter Employee Canteen Item Code is Numeric only.", CanteenItemManagement.ValidateCanteenItem(Item("Dinner", "A1")))
        objError.Message = ""
        CanteenItemManagement.DeleteCanteenItem(objLunch.CanteenItemId, objError)
        Dim objView As DataView = Nothing
        CanteenItemManagement.GetCanteenItemDetails(objView, objError)
        ' After Lunch is deleted only Tea's short name remains in the details view.
        Assert.Equal({"TEA"}, Values(objView, "CanteenItemSName"))
    End Sub

    <Fact>
    Public Sub CanteenSlotsListWithTheirDefaultItemAndMustNotOverlap()
        TestDatabase.Fresh()
        ' Item code 1 must exist before Lunch Time names it as its default item, because the
        ' details view takes LUN, 20 and 30 from that item.
        CanteenItemManagement.AddCanteenItem(Item("Lunch", "1"), objError)
        Dim objLunch As CanteenTiming = Slot("Lunch Time", "12:00", "13:00", "1")
        CanteenTimingManagement.AddCanteenTiming(objLunch, objError)
        Dim objTea As CanteenTiming = Slot("Tea", "13:30", "14:00")
        CanteenTimingManagement.AddCanteenTiming(objTea, objError)
        ' Moved within its own times, a slot does not clash with itself.
        objLunch.EndTime = "13:15"
        CanteenTimingManagement.UpdateCanteenTiming(objLunch, objError)
        Assert.Equal("", objError.Message)

        Dim objView As DataView = Nothing
        CanteenTimingManagement.GetCanteenTimingDetails(objView, objError)
        ' Single() requires each column to hold exactly one row, so Tea, which has no default
        ' item, does not appear in the details view although it is stored and read by id below.
        Assert.Equal({"Lunch Time", "LUN", "20", "30", "13:15"}, {"CanteenTimingName", "CanteenItemSName", "EmployeeContribution", "EmployerContribution", "EndTime"}.Select(Function(c) Values(objView, c).Single()).ToArray())
        Dim objList As New ArrayList
        CanteenTimingManagement.GetCanteenTimingNamesList(objList, objError)
        ' The names list carries each timing's code in Name, not its full name.
        Assert.Equal({"L", "T"}, objList.Cast(Of RecordList).Select(Function(r) r.Name).ToArray())
        Dim objRead As New CanteenTiming With {.CanteenTimingId = objTea.CanteenTimingId}
        CanteenTimingManagement.GetCanteenTimingDetailsById(objRead, objError)
        Assert.Equal({"13:30", "14:00", ""}, {objRead.BeginTime, objRead.EndTime, objRead.DefaultItem})

        ' Supper begins at 12:30, inside Lunch Time's 12:00-13:15, so it is refused with the
        ' begin-time message written to objError.
        CanteenTimingManagement.AddCanteenTiming(Slot("Supper", "12:30", "15:00"), objError)
        Assert.Equal("Begin Time is Clashing.", objError.Message)
        objError.Message = ""
        ' Deleting Tea leaves Lunch Time as the only slot, which the validations below are traced
        ' against.
        CanteenTimingManagement.DeleteCanteenTiming(objTea.CanteenTimingId, objError)
        ' With Lunch Time (12:00-13:15) alone: a slot touching it at either end clashes, one a minute clear does not.
        Dim Slots() As CanteenTiming = {Slot("Early", "11:00", "12:00"), Slot("All Day", "11:00", "14:00"), Slot("Right After", "13:15", "13:30"), Slot("lunch time", "15:00", "16:00"), Slot("Odd", "25:00", "26:00"), Slot("Tea", "13:16", "14:00")}
        ' Trace: Early ends at 12:00, the very minute Lunch begins, so its end clashes; All Day
        ' 11:00-14:00 begins clear but its end encloses Lunch; Right After begins at 13:15, where
        ' Lunch ends; "lunch time" is clear in time but matches the name regardless of case; 25:00
        ' is no valid hour; Tea, from 13:16, passes with an empty string.
        Assert.Equal({"End Time is Clashing.", "End Time is Clashing.", "Begin Time is Clashing.", "Canteen Timing Name or Code already exists.", "Please enter valid Begin Time.", ""},
            Slots.Select(Function(t) CanteenTimingManagement.ValidateCanteenTiming(t)).ToArray())
    End Sub

    <Fact>
    Public Sub VehiclesAreKeptListedAndDeletedSoftly()
        ' The file name is kept so the soft delete can be checked with raw SQL below.
        Dim FileName As String = TestDatabase.Fresh()
        Dim objTruck As Vehicle = Vehicle("MH01AB1234", "Truck")
        VehicleManagement.AddVehicle(objTruck, objError)
        VehicleManagement.AddVehicle(Vehicle("MH02CD5678", "Car"), objError)
        Assert.Equal("", objError.Message)
        ' The vehicle number check ignores case, so the lower-case copy of the truck's number is
        ' refused.
        VehicleManagement.AddVehicle(Vehicle("mh01ab1234", "Car"), objError)
        Assert.Equal("Vehicle already exists.", objError.Message)

        objError.Message = ""
        Dim objTypes As New ArrayList
        VehicleManagement.GetVehicleTypeList(objTypes, objError)
        ' The type list holds each distinct type once, sorted: Car before Truck.
        Assert.Equal({"Car", "Truck"}, objTypes.ToArray())
        Dim objView As DataView = Nothing
        ' The trailing " desc" sets the sort direction, which puts MH02CD5678 before MH01AB1234.
        VehicleManagement.GetSelectedVehicles(objView, "RecordStatus=1", objError, " desc")
        Assert.Equal({"MH02CD5678", "MH01AB1234"}, Values(objView, "VehicleNumber"))
        VehicleManagement.GetVehicleDetailsWithFilterExperession(objView, "VehicleType='Car'", objError)
        Assert.Equal(1, objView.Count)

        objTruck.VehicleModel = "Ace Gold"
        VehicleManagement.UpdateVehicle(objTruck, objError)
        Dim objRead As New Vehicle With {.VehicleId = objTruck.VehicleId}
        VehicleManagement.GetVehicleDetailsById(objRead, objError)
        ' The update changed only the model; number and type read back unchanged.
        Assert.Equal({"MH01AB1234", "Ace Gold", "Truck"}, {objRead.VehicleNumber, objRead.VehicleModel, objRead.VehicleType})

        VehicleManagement.DeleteVehicle(objTruck.VehicleId, objError)
        Assert.Equal("", objError.Message)
        ' The delete is soft: the row stays, with "del_" put before its number and RecordStatus
        ' set to 0.
        Assert.Equal("del_MH01AB1234 0", TestDatabase.Query(FileName, "select VehicleNumber || ' ' || RecordStatus from Vehicles where VehicleId=" & objTruck.VehicleId).Rows(0)(0))
        Dim objList As New ArrayList
        ' The filter "1=1" matches every row, yet the deleted truck is absent, so this list leaves
        ' out rows with RecordStatus 0.
        VehicleManagement.GetVehicleDetailsInArraylist("1=1", objList, objError)
        Assert.Equal({"MH02CD5678"}, objList.Cast(Of Vehicle).Select(Function(v) v.VehicleNumber).ToArray())
    End Sub

    <Fact>
    Public Sub VehicleLogsKeepTheVehicleAndTheEmployeeACallerLooksUp()
        TestDatabase.Fresh()
        AddEmployee("E001", "Asha")
        AddEmployee("E002", "Ravi")
        VehicleManagement.AddVehicle(Vehicle("MH01AB1234", "Truck"), objError)
        VehicleManagement.AddVehicle(Vehicle("MH02CD5678", "Car"), objError)

        ' The log is checked by vehicle number and employee code and stored by their ids: a caller looks both up.
        Dim objLog As New VehicleLogs With {.VehicleNumber = "MH02CD5678", .EmployeeCode = "E002", .VehicleIntime = #4/1/2024 9:15:00 AM#, .VehicleOutTime = #4/1/2024 5:40:00 PM#,
            .Purpose = "Delivery", .GateNumber = "G1", .MaterialCarriedInside = "Cement", .Status = "In", .BadgeValidity = "1 day", .BadgeRemarks = ""}
        Dim objVehicles As New ArrayList, objEmployees As DataView = Nothing
        ' The first vehicle whose number matches gives the id stored in the log.
        VehicleManagement.GetVehicleDetailsInArraylist("VehicleNumber='" & objLog.VehicleNumber & "'", objVehicles, objError)
        objLog.VehicleId = objVehicles(0).VehicleId
        ' The employee id is taken from the first row of the view filtered by the log's employee
        ' code.
        VisitorManagement.GetToMeetEmployees(objEmployees, "1", "EmployeeCode='" & objLog.EmployeeCode & "'", objError, " asc")
        objLog.EmployeeId = objEmployees(0)("EmployeeId")
        ' The same object is added twice with a new time, purpose and gate, giving two logs;
        ' objLog.VehicleLogId then holds the second id, so the id one below it is the first log.
        VehicleLogManagement.AddVehicleLogs(objLog, objError)
        objLog.VehicleIntime = #4/2/2024 8:00:00 AM#
        objLog.Purpose = "Pickup"
        objLog.GateNumber = "G2"
        VehicleLogManagement.AddVehicleLogs(objLog, objError)

        Dim objRead As New VehicleLogs With {.VehicleLogId = objLog.VehicleLogId - 1}
        VehicleLogManagement.GetVehicleLogsDetailsById(objRead, objError)
        Assert.Equal("", objError.Message)
        ' Reading by id joins in the vehicle number, employee code and name, and the department
        ' and company short names, all of which the stored log keeps only as ids.
        Assert.Equal({"MH02CD5678", "E002", "Ravi", "Default", "Default", "Delivery", "Cement", "04/01/2024 09:15"}, {objRead.VehicleNumber, objRead.EmployeeCode, objRead.EmployeeName,
            objRead.DepartmentSName, objRead.CompanySName, objRead.Purpose, objRead.MaterialCarriedInside, objRead.VehicleIntime.ToString("MM/dd/yyyy HH:mm")})
        Dim objView As DataView = Nothing
        VehicleLogManagement.GetVehicleLogDetailsWithFilterExperession(objView, "VehicleIntime >= #2024-04-01# and EmployeeId=" & objLog.EmployeeId, objError)
        ' The later log, Pickup on the 2nd, comes before Delivery on the 1st.
        Assert.Equal({"Pickup", "Delivery"}, Values(objView, "PurposeOfEntry"))
        Dim objPurposes As New ArrayList, objGates As New ArrayList
        VehicleLogManagement.GetPurposeList(objPurposes, objError)
        VehicleLogManagement.GetGateNumberList(objGates, objError)
        ' Purposes and gates are each listed once, sorted.
        Assert.Equal({"Delivery", "Pickup", "G1", "G2"}, objPurposes.ToArray().Concat(objGates.ToArray()).ToArray())

        objRead.Status = "Out"
        ' Only the first log is updated to Out and the second is deleted, so the view ends with
        ' one row.
        VehicleLogManagement.UpdateVehicleLogById(objRead, objError)
        VehicleLogManagement.DeleteVehicleLogById(objLog.VehicleLogId, objError)
        VehicleLogManagement.GetVehicleLogDetailsWithFilterExperession(objView, "1=1", objError)
        Assert.Equal("", objError.Message)
        Assert.Equal({"Out"}, Values(objView, "Status"))
        ' A purpose of a single space counts as missing and is refused on update.
        objRead.Purpose = " "
        VehicleLogManagement.UpdateVehicleLogById(objRead, objError)
        Assert.Equal("Please Enter Purpose of Entry.", objError.Message)
    End Sub
End Class
