Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities

''' <summary>
''' Shared data-access methods for shift rotations. They work across four tables: the rotation
''' masters (ShiftRotationMasters), the per-date shifts generated from a rotation
''' (ShiftRotationMasterShifts), the per-employee copies of those shifts (EmpShiftFromRosters) and
''' the employee-to-roster assignments (EmployeeShiftRosters). Every method that touches the
''' database calls setupDB first and UnloadDB(False) in its Finally block. Failures are reported
''' through objError.Message or a returned string rather than thrown to the caller.
''' </summary>
Public Class ShiftRotationMasterManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Fills ObjDataview with every active rotation (RecordStatus=1), sorted by name. The message
    ''' is only written on failure, so the caller must pass a non-null objError whose message it has
    ''' cleared. On failure ObjDataview keeps whatever the caller passed in.
    ''' </summary>
    Public Shared Sub GetShiftRotationDetails(ByRef ObjDataview As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            'Run the Sql command
            Dim objCmd As New OleDb.OleDbCommand
            objCmd.CommandText = "select * from ShiftRotationMasters where RecordStatus=1  order by ShiftRotationMasterName"
            Dim MyDataSet As New DataSet
            MyFill(objCmd, MyDataSet)
            ' The single SELECT yields one table, and its DefaultView carries all columns,
            ' including the 31 Day/ShiftId pairs.
            ObjDataview = MyDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            ' Runs on success and on failure alike, so the connection set up above is always
            ' released here.
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Soft-deletes a rotation and hard-deletes its generated date rows. It refuses the delete
    ''' while any per-employee shift row still refers to the roster.
    ''' </summary>
    Public Shared Sub DeleteShiftRotation(ByRef ShiftRotationMasterId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim mysqlDr As OleDb.OleDbDataReader
            Dim mysqlcmd As New OleDb.OleDbCommand

            ' Only EmpShiftFromRosters is checked, so a roster that has rows in
            ' EmployeeShiftRosters but no generated employee shifts can still be deleted.
            mysqlcmd.CommandText = "Select EmployeeId  from EmpShiftFromRosters where  ShiftRosterId=" & ShiftRotationMasterId
            mysqlDr = MyExecuteReader(mysqlcmd)

            ' A single row is enough to block the delete.
            If mysqlDr.Read = True Then
                objError.Message = "Can not delete.Employee exists for this Shift Roster."
                ' Exit Sub inside the Try still runs the Finally block, so UnloadDB is called on
                ' this path too.
                Exit Sub
            End If

            ' The name gets a del_ prefix, so "Night" becomes "del_Night". The duplicate-name
            ' check in ValidateShiftRotation ignores RecordStatus, so without the rename a deleted
            ' rotation would keep its old name from being reused. The row itself stays, with
            ' RecordStatus 0, and drops out of every query here that filters on RecordStatus=1.
            Dim sqlcmd1 As New OleDb.OleDbCommand("Update ShiftRotationMasters set ShiftRotationMasterName ='del_'+ ShiftRotationMasterName, RecordStatus=0 where ShiftRotationMasterId= " & ShiftRotationMasterId & "")
            MyExecuteNonQuery(sqlcmd1)

            ' The master row survives, but its generated per-date shifts are removed outright.
            ' DeleteShiftRotationMasterShiftByShiftRotationMasterId does the same thing without
            ' the employee check.
            Dim msgCmd As New OleDb.OleDbCommand("Delete from  ShiftRotationMasterShifts where ShiftRotationMasterId=" & ShiftRotationMasterId & " ")
            MyExecuteNonQuery(msgCmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the employees assigned to one roster, with their company, category and department
    ''' short names and ids, sorted by StringCode then NumericCode. All joins are INNER joins, so an
    ''' employee whose company, category or department row is missing does not appear. The employee,
    ''' the assignment and the rotation must all be active.
    ''' </summary>
    Public Shared Sub GetShiftRosterMembers(ByVal ShiftRosterId As Integer, ByRef objdataView As DataView, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objCmd As New OleDb.OleDbCommand
            objCmd.CommandText = "SELECT  EmployeeShiftRosters.EmployeeShiftRosterId, EmployeeShiftRosters.ShiftRosterId, EmployeeShiftRosters.EmployeeId, Employees.EmployeeName, Employees.EmployeeCode, Employees.StringCode, Employees.NumericCode, Departments.DepartmentSName, Categories.CategorySName, Companies.CompanySName, Departments.DepartmentId,Categories.CategoryId, Companies.CompanyId FROM  Employees INNER JOIN EmployeeShiftRosters ON Employees.EmployeeId = EmployeeShiftRosters.EmployeeId INNER JOIN ShiftRotationMasters ON EmployeeShiftRosters.ShiftRosterId = ShiftRotationMasters.ShiftRotationMasterId INNER JOIN Companies ON Employees.CompanyId = Companies.CompanyId INNER JOIN Categories ON Employees.CategoryId = Categories.CategoryId INNER JOIN Departments ON Employees.DepartmentId = Departments.DepartmentId where Employees.RecordStatus= 1 and EmployeeShiftRosters.RecordStatus=1 and ShiftRotationMasters.recordStatus=1 and EmployeeShiftRosters.ShiftRosterId=" & ShiftRosterId & " order by StringCode ,NumericCode "
            Dim MyDataSet As New DataSet
            MyFill(objCmd, MyDataSet)
            objdataView = MyDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub


    ''' <summary>
    ''' Validates first and stops on the first message; ValidateShiftRotation opens and closes its
    ''' own connection before this method opens one. Only the master row is rewritten here. The
    ''' per-date rows are produced by AddUpdateShiftRotationMasterShifts and copied to employees by
    ''' AddEmployeeShiftFromRosters.
    ''' </summary>
    Public Shared Sub UpdateShiftRotation(ByRef objShiftRotationMaster As ShiftRotationMaster, ByRef objError As ErrorObj)
        objError.Message = ValidateShiftRotation(objShiftRotationMaster)
        ' An empty string from the validator means every check passed.
        If objError.Message <> "" Then
            Exit Sub
        End If


        Try
            setupDB()


            ' Dates are written as yyyy-MM-dd so the SQL text does not depend on the current
            ' culture. Because of the RecordStatus=1 condition, updating a soft-deleted rotation
            ' changes no row and produces no error message.
            Dim objCmd As New OleDb.OleDbCommand("Update ShiftRotationMasters set ShiftRotationMasterName='" & Trim(objShiftRotationMaster.ShiftRotationMasterName) & "',ShiftRotationType='" & Trim(objShiftRotationMaster.ShiftRotationMasterType) & "',BeginDay='" & objShiftRotationMaster.BeginDay.ToString("yyyy-MM-dd") & "',EndDay='" & objShiftRotationMaster.EndDay.ToString("yyyy-MM-dd") & "',Day1='" & objShiftRotationMaster.Day1 & "',ShiftId1=" & objShiftRotationMaster.ShiftId1 & " ,Day2='" & objShiftRotationMaster.Day2 & "',ShiftId2=" & objShiftRotationMaster.ShiftId2 & ",Day3='" & objShiftRotationMaster.Day3 & "',ShiftId3=" & objShiftRotationMaster.ShiftId3 & ",Day4='" & objShiftRotationMaster.Day4 & "',ShiftId4=" & objShiftRotationMaster.ShiftId4 & ",Day5='" & objShiftRotationMaster.Day5 & "',ShiftId5=" & objShiftRotationMaster.ShiftId5 & ",Day6='" & objShiftRotationMaster.Day6 & "',ShiftId6=" & objShiftRotationMaster.ShiftId6 & ",Day7='" & objShiftRotationMaster.Day7 & "',ShiftId7=" & objShiftRotationMaster.ShiftId7 & ",Day8='" & objShiftRotationMaster.Day8 & "',ShiftId8=" & objShiftRotationMaster.ShiftId8 & ",Day9='" & objShiftRotationMaster.Day9 & "',ShiftId9=" & objShiftRotationMaster.ShiftId9 & ",Day10='" & objShiftRotationMaster.Day10 & "',ShiftId10=" & objShiftRotationMaster.ShiftId10 & ",Day11='" & objShiftRotationMaster.Day11 & "',ShiftId11=" & objShiftRotationMaster.ShiftId11 & ",Day12='" & objShiftRotationMaster.Day12 & "',ShiftId12=" & objShiftRotationMaster.ShiftId12 & ",Day13='" & objShiftRotationMaster.Day13 & "',ShiftId13=" & objShiftRotationMaster.ShiftId13 & ",Day14='" & objShiftRotationMaster.Day14 & "',ShiftId14=" & objShiftRotationMaster.ShiftId14 & ",Day15='" & objShiftRotationMaster.Day15 & "',ShiftId15=" & objShiftRotationMaster.ShiftId15 & ",Day16='" & objShiftRotationMaster.Day16 & "',ShiftId16=" & objShiftRotationMaster.ShiftId16 & ",Day17='" & objShiftRotationMaster.Day17 & "',ShiftId17=" & objShiftRotationMaster.ShiftId17 & ",Day18='" & objShiftRotationMaster.Day18 & "',ShiftId18=" & objShiftRotationMaster.ShiftId18 & ",Day19='" & objShiftRotationMaster.Day19 & "',ShiftId19=" & objShiftRotationMaster.ShiftId19 & ",Day20='" & objShiftRotationMaster.Day20 & "',ShiftId20=" & objShiftRotationMaster.ShiftId20 & ",Day21='" & objShiftRotationMaster.Day21 & "',ShiftId21=" & objShiftRotationMaster.ShiftId21 & ",Day22='" & objShiftRotationMaster.Day22 & "',ShiftId22=" & objShiftRotationMaster.ShiftId22 & ",Day23='" & objShiftRotationMaster.Day23 & "',ShiftId23=" & objShiftRotationMaster.ShiftId23 & ",Day24='" & objShiftRotationMaster.Day24 & "',ShiftId24=" & objShiftRotationMaster.ShiftId24 & ",Day25='" & objShiftRotationMaster.Day25 & "',ShiftId25=" & objShiftRotationMaster.ShiftId25 & ",Day26='" & objShiftRotationMaster.Day26 & "',ShiftId26=" & objShiftRotationMaster.ShiftId26 & ",Day27='" & objShiftRotationMaster.Day27 & "',ShiftId27=" & objShiftRotationMaster.ShiftId27 & ",Day28='" & objShiftRotationMaster.Day28 & "',ShiftId28=" & objShiftRotationMaster.ShiftId28 & ",Day29='" & objShiftRotationMaster.Day29 & "',ShiftId29=" & objShiftRotationMaster.ShiftId29 & ",Day30='" & objShiftRotationMaster.Day30 & "',ShiftId30=" & objShiftRotationMaster.ShiftId30 & ",Day31='" & objShiftRotationMaster.Day31 & "',ShiftId31=" & objShiftRotationMaster.ShiftId31 & ",SundayWeeklyOff=" & objShiftRotationMaster.SundayWeeklyOff & ",SaturdayWeeklyOff=" & objShiftRotationMaster.SaturdayWeeklyOff & ",WeeklyOff1= '" & objShiftRotationMaster.WeeklyOff1 & "',WeeklyOff2='" & objShiftRotationMaster.WeeklyOff2 & "',WhichSaturDay='" & objShiftRotationMaster.WhichSaturDay & "'  where ShiftRotationMasterId=  " & objShiftRotationMaster.ShiftRotationMasterId & " and RecordStatus=1")
            MyExecuteNonQuery(objCmd)

        Catch Excep As Exception
            objError.Message = Excep.Message
        Finally
            UnloadDB(False)
        End Try

    End Sub
    ''' <summary>
    ''' Validates, inserts a new active rotation, then writes the new id back into the ByRef object.
    ''' That id is what AddUpdateShiftRotationMasterShifts needs to tag the generated date rows. The
    ''' duplicate-name check excludes only the row whose id equals the object's current id, so for a
    ''' new rotation any existing row with the same trimmed name, deleted or not, is a clash.
    ''' </summary>
    Public Shared Sub AddShiftRotation(ByRef objShiftRotationMaster As ShiftRotationMaster, ByRef objError As ErrorObj)
        objError.Message = ValidateShiftRotation(objShiftRotationMaster)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()
            Dim mySqlDr As OleDb.OleDbDataReader


            ' Every value, including the numeric ShiftId columns, is sent as a quoted literal, and
            ' RecordStatus is fixed at 1. The name is trimmed, matching the trimmed name the
            ' validator compared.
            Dim mysqlcmd2 As New OleDb.OleDbCommand("Insert into ShiftRotationMasters(ShiftRotationMasterName,BeginDay,EndDay,Day1,ShiftId1,Day2,ShiftId2,Day3,ShiftId3,Day4,ShiftId4,Day5,ShiftId5,Day6,ShiftId6,Day7,ShiftId7,Day8,ShiftId8,Day9,ShiftId9,Day10,ShiftId10,Day11,ShiftId11,Day12,ShiftId12,Day13,ShiftId13,Day14,ShiftId14,Day15,ShiftId15,Day16,ShiftId16,Day17,ShiftId17,Day18,ShiftId18,Day19,ShiftId19,Day20,ShiftId20,Day21,ShiftId21,Day22,ShiftId22,Day23,ShiftId23,Day24,ShiftId24,Day25,ShiftId25,Day26,ShiftId26,Day27,ShiftId27,Day28,ShiftId28,Day29,ShiftId29,Day30,ShiftId30,Day31,ShiftId31,ShiftRotationType,SundayWeeklyOff,SaturdayWeeklyOff,WeeklyOff1,WeeklyOff2,WhichSaturday,RecordStatus) values('" & Trim(objShiftRotationMaster.ShiftRotationMasterName) & "','" & objShiftRotationMaster.BeginDay.ToString("yyyy-MM-dd") & "','" & objShiftRotationMaster.EndDay.ToString("yyyy-MM-dd") & "','" & objShiftRotationMaster.Day1 & "','" & objShiftRotationMaster.ShiftId1 & "','" & objShiftRotationMaster.Day2 & "','" & objShiftRotationMaster.ShiftId2 & "','" & objShiftRotationMaster.Day3 & "','" & objShiftRotationMaster.ShiftId3 & "','" & objShiftRotationMaster.Day4 & "','" & objShiftRotationMaster.ShiftId4 & "','" & objShiftRotationMaster.Day5 & "','" & objShiftRotationMaster.ShiftId5 & "','" & objShiftRotationMaster.Day6 & "','" & objShiftRotationMaster.ShiftId6 & "','" & objShiftRotationMaster.Day7 & "','" & objShiftRotationMaster.ShiftId7 & "','" & objShiftRotationMaster.Day8 & "','" & objShiftRotationMaster.ShiftId8 & "','" & objShiftRotationMaster.Day9 & "','" & objShiftRotationMaster.ShiftId9 & "','" & objShiftRotationMaster.Day10 & "','" & objShiftRotationMaster.ShiftId10 & "','" & objShiftRotationMaster.Day11 & "','" & objShiftRotationMaster.ShiftId11 & "','" & objShiftRotationMaster.Day12 & "','" & objShiftRotationMaster.ShiftId12 & "','" & objShiftRotationMaster.Day13 & "','" & objShiftRotationMaster.ShiftId13 & "','" & objShiftRotationMaster.Day14 & "','" & objShiftRotationMaster.ShiftId14 & "','" & objShiftRotationMaster.Day15 & "','" & objShiftRotationMaster.ShiftId15 & "','" & objShiftRotationMaster.Day16 & "','" & objShiftRotationMaster.ShiftId16 & "','" & objShiftRotationMaster.Day17 & "','" & objShiftRotationMaster.ShiftId17 & "','" & objShiftRotationMaster.Day18 & "','" & objShiftRotationMaster.ShiftId18 & "','" & objShiftRotationMaster.Day19 & "','" & objShiftRotationMaster.ShiftId19 & "','" & objShiftRotationMaster.Day20 & "','" & objShiftRotationMaster.ShiftId20 & "','" & objShiftRotationMaster.Day21 & "','" & objShiftRotationMaster.ShiftId21 & "','" & objShiftRotationMaster.Day22 & "','" & objShiftRotationMaster.ShiftId22 & "','" & objShiftRotationMaster.Day23 & "','" & objShiftRotationMaster.ShiftId23 & "','" & objShiftRotationMaster.Day24 & "','" & objShiftRotationMaster.ShiftId24 & "','" & objShiftRotationMaster.Day25 & "','" & objShiftRotationMaster.ShiftId25 & "','" & objShiftRotationMaster.Day26 & "','" & objShiftRotationMaster.ShiftId26 & "','" & objShiftRotationMaster.Day27 & "','" & objShiftRotationMaster.ShiftId27 & "','" & objShiftRotationMaster.Day28 & "','" & objShiftRotationMaster.ShiftId28 & "','" & objShiftRotationMaster.Day29 & "','" & objShiftRotationMaster.ShiftId29 & "','" & objShiftRotationMaster.Day30 & "','" & objShiftRotationMaster.ShiftId30 & "','" & objShiftRotationMaster.Day31 & "','" & objShiftRotationMaster.ShiftId31 & "','" & objShiftRotationMaster.ShiftRotationMasterType & "','" & objShiftRotationMaster.SundayWeeklyOff & "','" & objShiftRotationMaster.SaturdayWeeklyOff & "','" & objShiftRotationMaster.WeeklyOff1 & "','" & objShiftRotationMaster.WeeklyOff2 & "','" & objShiftRotationMaster.WhichSaturDay & "',1)")
            MyExecuteNonQuery(mysqlcmd2)

            ' The id is read back as the maximum id in the table, which assumes the row just
            ' inserted holds the highest ShiftRotationMasterId.
            Dim mysqlcmd As New OleDb.OleDbCommand("Select max(ShiftRotationMasterId) From ShiftRotationMasters")
            mySqlDr = MyExecuteReader(mysqlcmd)
            If mySqlDr.Read = True Then
                ' If the read fails, the id keeps whatever value it had before the insert.
                objShiftRotationMaster.ShiftRotationMasterId = CInt(mySqlDr(0))
            End If

        Catch Excep As Exception
            objError.Message = Excep.Message
        Finally
            UnloadDB(False)
        End Try

    End Sub
    ''' <summary>
    ''' Runs the checks in order and returns the message of the first one that fails, or "" when all
    ''' pass. The four field checks run before any database access, so a failing name or date range
    ''' never opens a connection.
    ''' </summary>
    Public Shared Function ValidateShiftRotation(ByVal objShiftRotationMaster As ShiftRotationMaster) As String

        ' A name made only of spaces counts as empty.
        If Trim(objShiftRotationMaster.ShiftRotationMasterName) = "" Then
            Return "Please enter Shift Rotation Master Name."
        End If

        ' Len measures the untrimmed name, but the name is trimmed before saving. For example, a
        ' 49-character name with two trailing spaces has length 51 and is rejected, even though 49
        ' characters would be stored. A name of exactly 50 characters passes.
        If Len(objShiftRotationMaster.ShiftRotationMasterName) > 50 Then
            Return "Please enter Shift Rotation Master Name with less than 50 characters."
        End If

        If CheckSpecialCharacters(objShiftRotationMaster.ShiftRotationMasterName) = True Then ' Check for Special Characters
            Return "Special characters are not allowed. [  ] ' ! @ % #"
        End If

        ' Equal begin and end dates pass, giving a rotation that covers a single day.
        If objShiftRotationMaster.BeginDay > objShiftRotationMaster.EndDay Then
            Return "BeginDay should not be greater than EndDay"
        End If

        Try
            setupDB()

            Dim mySqlDr As OleDb.OleDbDataReader

            ' Compares the trimmed name against every row, with no RecordStatus filter. Excluding
            ' the rotation's own id lets an update that keeps its current name pass.
            Dim mysqlcmd As New OleDb.OleDbCommand("Select 1 From ShiftRotationMasters   where ShiftRotationMasterName='" & Trim(objShiftRotationMaster.ShiftRotationMasterName) & "' and  ShiftRotationMasterId <>" & objShiftRotationMaster.ShiftRotationMasterId & " ")
            mySqlDr = MyExecuteReader(mysqlcmd)

            If mySqlDr.Read = True Then
                ' Returning from inside the Try still runs Finally, so the connection is unloaded.
                Return "Shift Rotation Master Name is already exists."
            End If

        Catch Excep As Exception
            ' Database errors come back as an ordinary message, so callers treat them the same as
            ' validation failures and skip their insert or update.
            Return Excep.Message
        Finally
            UnloadDB(False)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Loads one active rotation by the id on the passed object. On a match it replaces the
    ''' caller's reference with a new, filled object. When no active row exists, the caller's object
    ''' is left as it was and the message stays empty; callers have to notice the unchanged fields
    ''' themselves.
    ''' </summary>
    Public Shared Sub GetShiftRotationDetailsById(ByRef objShiftRotationMaster As ShiftRotationMaster, ByRef objError As ErrorObj)

        Try
            ' The message is cleared here, unlike most methods in this class, so an empty message
            ' after the call means no exception occurred.
            objError.Message = ""

            setupDB()

            Dim myDbDataReader As OleDb.OleDbDataReader
            Dim myDbCommand As New OleDb.OleDbCommand
            myDbCommand.CommandText = "select * from ShiftRotationMasters where RecordStatus = 1 and ShiftRotationMasterId= " & objShiftRotationMaster.ShiftRotationMasterId & " "
            myDbDataReader = MyExecuteReader(myDbCommand)
            If myDbDataReader.Read = True Then

                ' The ByRef reference now points at a new object, so any fields the caller had set
                ' besides the id are discarded. If a later conversion throws, the caller still
                ' holds this partly filled object.
                objShiftRotationMaster = New eTimeTrackLiteLibrary.Data.Master.ShiftRotationMaster
                objShiftRotationMaster.ShiftRotationMasterId = CInt(myDbDataReader("ShiftRotationMasterId"))
                objShiftRotationMaster.ShiftRotationMasterName = CStr(myDbDataReader("ShiftRotationMasterName"))
                ' Dates pass through CStr and then CDate, so they are parsed according to the
                ' current culture's date format.
                objShiftRotationMaster.BeginDay = CDate(CStr(myDbDataReader("BeginDay")))
                objShiftRotationMaster.EndDay = CDate(CStr(myDbDataReader("EndDay")))
                objShiftRotationMaster.ShiftRotationMasterType = CStr(myDbDataReader("ShiftRotationType"))
                objShiftRotationMaster.WeeklyOff1 = CStr(myDbDataReader("WeeklyOff1"))
                objShiftRotationMaster.WeeklyOff2 = CStr(myDbDataReader("WeeklyOff2"))
                ' The weekly-off flags are kept as strings. AddUpdateShiftRotationMasterShifts and
                ' CheckWeeklyOff2 treat only the exact text "-1" as switched on.
                objShiftRotationMaster.SaturdayWeeklyOff = CStr(myDbDataReader("SaturdayWeeklyOff"))
                objShiftRotationMaster.SundayWeeklyOff = CStr(myDbDataReader("SundayWeeklyOff"))
                objShiftRotationMaster.WhichSaturDay = CStr(myDbDataReader("WhichSaturday"))
                ' CInt throws on a DBNull column. The exception is caught below, and assignment
                ' stops at that column.
                objShiftRotationMaster.ShiftId1 = CInt(myDbDataReader("ShiftId1"))
                objShiftRotationMaster.ShiftId2 = CInt(myDbDataReader("ShiftId2"))
                objShiftRotationMaster.ShiftId3 = CInt(myDbDataReader("ShiftId3"))
                objShiftRotationMaster.ShiftId4 = CInt(myDbDataReader("ShiftId4"))
                objShiftRotationMaster.ShiftId5 = CInt(myDbDataReader("ShiftId5"))
                objShiftRotationMaster.ShiftId6 = CInt(myDbDataReader("ShiftId6"))
                objShiftRotationMaster.ShiftId7 = CInt(myDbDataReader("ShiftId7"))
                objShiftRotationMaster.ShiftId8 = CInt(myDbDataReader("ShiftId8"))
                objShiftRotationMaster.ShiftId9 = CInt(myDbDataReader("ShiftId9"))
                objShiftRotationMaster.ShiftId10 = CInt(myDbDataReader("ShiftId10"))
                objShiftRotationMaster.ShiftId11 = CInt(myDbDataReader("ShiftId11"))
                objShiftRotationMaster.ShiftId12 = CInt(myDbDataReader("ShiftId12"))
                objShiftRotationMaster.ShiftId13 = CInt(myDbDataReader("ShiftId13"))
                objShiftRotationMaster.ShiftId14 = CInt(myDbDataReader("ShiftId14"))
                objShiftRotationMaster.ShiftId15 = CInt(myDbDataReader("ShiftId15"))
                objShiftRotationMaster.ShiftId16 = CInt(myDbDataReader("ShiftId16"))
                objShiftRotationMaster.ShiftId17 = CInt(myDbDataReader("ShiftId17"))
                objShiftRotationMaster.ShiftId18 = CInt(myDbDataReader("ShiftId18"))
                objShiftRotationMaster.ShiftId19 = CInt(myDbDataReader("ShiftId19"))
                objShiftRotationMaster.ShiftId20 = CInt(myDbDataReader("ShiftId20"))
                objShiftRotationMaster.ShiftId21 = CInt(myDbDataReader("ShiftId21"))
                objShiftRotationMaster.ShiftId22 = CInt(myDbDataReader("ShiftId22"))
                objShiftRotationMaster.ShiftId23 = CInt(myDbDataReader("ShiftId23"))
                objShiftRotationMaster.ShiftId24 = CInt(myDbDataReader("ShiftId24"))
                objShiftRotationMaster.ShiftId25 = CInt(myDbDataReader("ShiftId25"))
                objShiftRotationMaster.ShiftId26 = CInt(myDbDataReader("ShiftId26"))
                objShiftRotationMaster.ShiftId27 = CInt(myDbDataReader("ShiftId27"))
                objShiftRotationMaster.ShiftId28 = CInt(myDbDataReader("ShiftId28"))
                objShiftRotationMaster.ShiftId29 = CInt(myDbDataReader("ShiftId29"))
                objShiftRotationMaster.ShiftId30 = CInt(myDbDataReader("ShiftId30"))
                objShiftRotationMaster.ShiftId31 = CInt(myDbDataReader("ShiftId31"))

                objShiftRotationMaster.Day1 = CStr(myDbDataReader("Day1"))
                objShiftRotationMaster.Day2 = CStr(myDbDataReader("Day2"))
                objShiftRotationMaster.Day3 = CStr(myDbDataReader("Day3"))
                objShiftRotationMaster.Day4 = CStr(myDbDataReader("Day4"))
                objShiftRotationMaster.Day5 = CStr(myDbDataReader("Day5"))
                objShiftRotationMaster.Day6 = CStr(myDbDataReader("Day6"))
                objShiftRotationMaster.Day7 = CStr(myDbDataReader("Day7"))
                objShiftRotationMaster.Day8 = CStr(myDbDataReader("Day8"))
                objShiftRotationMaster.Day9 = CStr(myDbDataReader("Day9"))
                objShiftRotationMaster.Day10 = CStr(myDbDataReader("Day10"))
                objShiftRotationMaster.Day11 = CStr(myDbDataReader("Day11"))
                objShiftRotationMaster.Day12 = CStr(myDbDataReader("Day12"))
                objShiftRotationMaster.Day13 = CStr(myDbDataReader("Day13"))
                objShiftRotationMaster.Day14 = CStr(myDbDataReader("Day14"))
                objShiftRotationMaster.Day15 = CStr(myDbDataReader("Day15"))
                objShiftRotationMaster.Day16 = CStr(myDbDataReader("Day16"))
                objShiftRotationMaster.Day17 = CStr(myDbDataReader("Day17"))
                objShiftRotationMaster.Day18 = CStr(myDbDataReader("Day18"))
                objShiftRotationMaster.Day19 = CStr(myDbDataReader("Day19"))
                objShiftRotationMaster.Day20 = CStr(myDbDataReader("Day20"))
                objShiftRotationMaster.Day21 = CStr(myDbDataReader("Day21"))
                objShiftRotationMaster.Day22 = CStr(myDbDataReader("Day22"))
                objShiftRotationMaster.Day23 = CStr(myDbDataReader("Day23"))
                objShiftRotationMaster.Day24 = CStr(myDbDataReader("Day24"))
                objShiftRotationMaster.Day25 = CStr(myDbDataReader("Day25"))
                objShiftRotationMaster.Day26 = CStr(myDbDataReader("Day26"))
                objShiftRotationMaster.Day27 = CStr(myDbDataReader("Day27"))
                objShiftRotationMaster.Day28 = CStr(myDbDataReader("Day28"))
                objShiftRotationMaster.Day29 = CStr(myDbDataReader("Day29"))
                objShiftRotationMaster.Day30 = CStr(myDbDataReader("Day30"))
                objShiftRotationMaster.Day31 = CStr(myDbDataReader("Day31"))
            End If

        Catch Excep As Exception
            ' A new ErrorObj replaces the caller's instance, so other references to the old
            ' instance do not see this message.
            objError = New ErrorObj

            objError.Message = Excep.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Expands a rotation into one ShiftRotationMasterShifts row per date, from BeginDay through
    ''' EndDay inclusive. The shift for each date comes from Shiftidlist, according to the rotation
    ''' type. Weekly-off rules can then override it with ShiftId 1, and any existing row for the
    ''' date is deleted before a row is inserted when ShiftId is not 0. The type must be exactly
    ''' "Monthly", "Weekly" or "Daily"; any other text writes nothing. ShiftRotationMasterId must
    ''' already be set, for example by AddShiftRotation.
    ''' </summary>
    Public Shared Sub AddUpdateShiftRotationMasterShifts(ByVal ObjShiftRotationMaster As ShiftRotationMaster, ByRef objError As ErrorObj)

        Try
            setupDB()
            Dim SeqDayCount As Integer
            Dim ShiftId As Integer = 0
            Dim StartDay As Date = ObjShiftRotationMaster.BeginDay
            Dim EndDay As Date = ObjShiftRotationMaster.EndDay
            Dim ITmpDate As Date = StartDay
            Dim AltdayCount As Integer = 0

            Dim msgCmd As OleDb.OleDbCommand

            'Monthly RotationType Algorithm is preceeding
            If ObjShiftRotationMaster.ShiftRotationMasterType = "Monthly" Then
                While ITmpDate <= EndDay
                    ' Monthly rotation indexes Shiftidlist by day of month. For example, the 15th
                    ' uses index 14, the fifteenth comma-separated entry. A range that reaches the
                    ' 31st needs 31 entries, otherwise the index error is caught below and the
                    ' loop stops, with earlier dates already written.
                    SeqDayCount = ITmpDate.Day - 1

                    ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(SeqDayCount))

                    ' The first weekly off applies when SundayWeeklyOff is "-1" and
                    ' WhichDayWeeklyOff1 equals the English enum name of the date's weekday, such
                    ' as "Sunday". DayOfWeek.ToString gives that name whatever the culture.
                    If ObjShiftRotationMaster.SundayWeeklyOff = "-1" AndAlso ObjShiftRotationMaster.WhichDayWeeklyOff1 = ITmpDate.DayOfWeek.ToString Then
                        ShiftId = 1
                    End If

                    ' Runs after the first weekly-off check, so either rule can set ShiftId to 1.
                    ' Neither rule ever restores the rotation's shift.
                    CheckWeeklyOff2(ITmpDate, ShiftId, ObjShiftRotationMaster, AltdayCount)
                    ' Validate If there is no duplicate record in table
                    objError.Message = ValidateShiftRotationMasterShift(ITmpDate, ObjShiftRotationMaster.ShiftRotationMasterId)
                    If objError.Message <> "" Then
                        Exit Sub
                    End If

                    ' A ShiftId of 0, whether from the list or left over, means no row is written
                    ' for that date after the old one was removed.
                    If ShiftId <> 0 Then
                        msgCmd = New OleDb.OleDbCommand("Insert into ShiftRotationMasterShifts(ShiftDate,ShiftId,ShiftRotationMasterId) values('" & ITmpDate.ToString("yyyy-MM-dd") & "','" & ShiftId & "','" & ObjShiftRotationMaster.ShiftRotationMasterId & "')")
                        MyExecuteNonQuery(msgCmd)
                    End If

                    ' Advances one calendar day; the loop ends once the date passes EndDay.
                    ITmpDate = DateAdd(DateInterval.Day, 1, ITmpDate)
                End While
            End If
            'Weekly RotationType Algorithm is preceeding
            If ObjShiftRotationMaster.ShiftRotationMasterType = "Weekly" Then
                While ITmpDate <= EndDay
                    ' Weekly rotation picks the shift by weekday, with Monday as index 0 and
                    ' Sunday as index 6.
                    GetWeeklyRotationShiftId(ITmpDate, ObjShiftRotationMaster, ShiftId)

                    'check For Sunday Weekly off
                    If ObjShiftRotationMaster.SundayWeeklyOff = "-1" AndAlso ObjShiftRotationMaster.WhichDayWeeklyOff1 = ITmpDate.DayOfWeek.ToString Then
                        ShiftId = 1
                    End If

                    CheckWeeklyOff2(ITmpDate, ShiftId, ObjShiftRotationMaster, AltdayCount)
                    ' Validate If there is no duplicate record in table
                    objError.Message = ValidateShiftRotationMasterShift(ITmpDate, ObjShiftRotationMaster.ShiftRotationMasterId)

                    If objError.Message <> "" Then
                        Exit Sub
                    End If

                    If ShiftId <> 0 Then
                        msgCmd = New OleDb.OleDbCommand("Insert into ShiftRotationMasterShifts(ShiftDate,ShiftId,ShiftRotationMasterId) values('" & ITmpDate.ToString("yyyy-MM-dd") & "','" & ShiftId & "','" & ObjShiftRotationMaster.ShiftRotationMasterId & "')")
                        MyExecuteNonQuery(msgCmd)
                    End If

                    ITmpDate = DateAdd(DateInterval.Day, 1, ITmpDate)
                End While
            End If
            'Daily RotationType Algorithm is preceeding
            If ObjShiftRotationMaster.ShiftRotationMasterType = "Daily" Then

                While ITmpDate <= EndDay
                    ' Daily rotation cycles through seven entries by day of month and restarts on
                    ' each 1st. For example, the 23rd uses index 1, the 31st uses index 2 and the
                    ' following 1st uses index 0 again.
                    GetDailyRotationShiftId(ITmpDate, ObjShiftRotationMaster, ShiftId)

                    'check For Sunday Weekly off
                    If ObjShiftRotationMaster.SundayWeeklyOff = "-1" AndAlso ObjShiftRotationMaster.WhichDayWeeklyOff1 = ITmpDate.DayOfWeek.ToString Then
                        ShiftId = 1
                    End If

                    CheckWeeklyOff2(ITmpDate, ShiftId, ObjShiftRotationMaster, AltdayCount)
                    ' Validate If there is no duplicate record in table
                    objError.Message = ValidateShiftRotationMasterShift(ITmpDate, ObjShiftRotationMaster.ShiftRotationMasterId)

                    If objError.Message <> "" Then
                        Exit Sub
                    End If

                    If ShiftId <> 0 Then
                        msgCmd = New OleDb.OleDbCommand("Insert into ShiftRotationMasterShifts(ShiftDate,ShiftId,ShiftRotationMasterId) values('" & ITmpDate.ToString("yyyy-MM-dd") & "','" & ShiftId & "','" & ObjShiftRotationMaster.ShiftRotationMasterId & "')")
                        MyExecuteNonQuery(msgCmd)
                    End If

                    ITmpDate = DateAdd(DateInterval.Day, 1, ITmpDate)
                End While
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every generated date row for one rotation. It does not check for employees and does
    ''' not touch the master row.
    ''' </summary>
    Public Shared Sub DeleteShiftRotationMasterShiftByShiftRotationMasterId(ByVal ShiftRotationMasterId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()

            Dim msgCmd As New OleDb.OleDbCommand("Delete from ShiftRotationMasterShifts where ShiftRotationMasterId=" & ShiftRotationMasterId)
            MyExecuteNonQuery(msgCmd)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a single date row, using ShiftDate exactly as the caller formatted it. Unlike the
    ''' expansion loop, it does not remove an existing row for the same date first.
    ''' </summary>
    Public Shared Sub AddShiftRotationMasterShift(ByVal ShiftRotationMasterId As Integer, ByVal ShiftId As Integer, ByVal ShiftDate As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim msgCmd As New OleDb.OleDbCommand("Insert into ShiftRotationMasterShifts(ShiftDate,ShiftId,ShiftRotationMasterId) values('" & ShiftDate & "','" & ShiftId & "','" & ShiftRotationMasterId & "')")
            MyExecuteNonQuery(msgCmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Maps the day of month to a Shiftidlist index equal to (Day - 1) Mod 7; for example, day 18
    ''' gives 17 Mod 7 = 3. The cases cover all days 1 to 31, so ShiftId is always assigned, and
    ''' Shiftidlist needs at least seven entries once day 7 is reached.
    ''' </summary>
    Public Shared Sub GetDailyRotationShiftId(ByVal TmpDate As Date, ByVal ObjShiftRotationMaster As ShiftRotationMaster, ByRef ShiftId As Integer)
        Dim DayCount As Integer
        DayCount = TmpDate.Day
        Select Case DayCount
            Case 1, 8, 15, 22, 29
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(0))
            Case 2, 9, 16, 23, 30
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(1))
            Case 3, 10, 17, 24, 31
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(2))
            Case 4, 11, 18, 25
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(3))
            Case 5, 12, 19, 26
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(4))
            Case 6, 13, 20, 27
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(5))
            Case 7, 14, 21, 28
                ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(6))

        End Select
    End Sub

    ''' <summary>
    ''' Compares DayOfWeek enum names, which are culture-independent, and orders the week Monday to
    ''' Sunday. This differs from the numeric DayOfWeek values, where Sunday is 0.
    ''' </summary>
    Public Shared Sub GetWeeklyRotationShiftId(ByVal TmpDate As Date, ByVal ObjShiftRotationMaster As ShiftRotationMaster, ByRef ShiftId As Integer)

        If TmpDate.DayOfWeek.ToString = "Monday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(0))
        ElseIf TmpDate.DayOfWeek.ToString = "Tuesday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(1))
        ElseIf TmpDate.DayOfWeek.ToString = "Wednesday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(2))
        ElseIf TmpDate.DayOfWeek.ToString = "Thursday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(3))
        ElseIf TmpDate.DayOfWeek.ToString = "Friday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(4))
        ElseIf TmpDate.DayOfWeek.ToString = "Saturday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(5))
        ElseIf TmpDate.DayOfWeek.ToString = "Sunday" Then
            ShiftId = CInt(ObjShiftRotationMaster.Shiftidlist.Split(","c)(6))
        End If
    End Sub
    ''' <summary>
    ''' Applies the second weekly off. When SaturdayWeeklyOff is "-1" and the weekday name equals
    ''' WhichDayWeeklyOff2, WhichSaturDay decides which occurrences become ShiftId 1. The value
    ''' "Every" always matches. Any other value must equal the week label returned by
    ''' CalculateWeekNumber, or be "Alt(2,4)" or "Alt(1,3,5)" matched against the labels listed.
    ''' AltdayCount is passed by reference but not read or changed here.
    ''' </summary>
    Public Shared Sub CheckWeeklyOff2(ByVal tempdate As Date, ByRef ShiftId As Integer, ByVal ObjShiftRotationMaster As ShiftRotationMaster, ByRef AltdayCount As Integer)
        Dim WeekNO As String
        WeekNO = CalculateWeekNumber(tempdate)
        If ObjShiftRotationMaster.SaturdayWeeklyOff = "-1" AndAlso ObjShiftRotationMaster.WhichDayWeeklyOff2 = tempdate.DayOfWeek.ToString Then
            ' Or evaluates both sides. A value such as "3rd" matches only when the week label is
            ' exactly "3rd".
            If ObjShiftRotationMaster.WhichSaturDay = "Every" Or ObjShiftRotationMaster.WhichSaturDay = WeekNO Then
                ShiftId = 1
            End If

            ' The three checks are independent, so a match in any of them sets ShiftId to 1. For
            ' example, "Alt(2,4)" with week label "4th" gives 1. None of the checks ever clears an
            ' off day.
            If ObjShiftRotationMaster.WhichSaturDay = "Alt(2,4)" Then
                If WeekNO = "2nd" Or WeekNO = "4th" Then
                    ShiftId = 1
                End If

            End If
            If ObjShiftRotationMaster.WhichSaturDay = "Alt(1,3,5)" Then
                If WeekNO = "1st" Or WeekNO = "3rd" Or WeekNO = "5th" Then
                    ShiftId = 1
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Deletes the existing row for this rotation and date so the caller can insert a fresh one. It
    ''' returns "" on success, including when no row existed, and the exception text on failure.
    ''' </summary>
    Public Shared Function ValidateShiftRotationMasterShift(ByVal Tempdate As Date, ByVal ShiftRotationMasterId As Integer) As String
        Try
            setupDB()
            Dim ShiftRotationMasterShiftId As Integer = 0
            Dim MsgMySqlDr As OleDb.OleDbDataReader
            ' The date is written as a #yyyy-MM-dd# literal here, while the insert statements use
            ' quoted strings.
            Dim MsgMySqlCmd As New OleDb.OleDbCommand("Select ShiftRotationMasterShiftId From ShiftRotationMasterShifts Where ShiftRotationMasterId=" & ShiftRotationMasterId & " and ShiftDate=#" & Tempdate.ToString("yyyy-MM-dd") & "#")

            MsgMySqlDr = MyExecuteReader(MsgMySqlCmd)
            ' The reader is read once, so only the first matching row is deleted.
            If MsgMySqlDr.Read = True Then
                ShiftRotationMasterShiftId = CInt(MsgMySqlDr(0))
                Dim msgCmd As New OleDb.OleDbCommand("Delete from  ShiftRotationMasterShifts where ShiftRotationMasterShiftId=" & ShiftRotationMasterShiftId & " ")
                MyExecuteNonQuery(msgCmd)
            End If

        Catch ex As Exception
            Return ex.Message
        Finally
            UnloadDB(False)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Appends an Id/Name RecordList for each active rotation, in name order, to the caller's list.
    ''' The list is not cleared first and must already exist.
    ''' </summary>
    Public Shared Sub GetShiftRosterNamesList(ByRef objShiftRosterList As ArrayList, ByRef objError As ErrorObj)

        Try
            setupDB()

            Dim myDbDataReader As OleDb.OleDbDataReader
            Dim myDbCommand As New OleDb.OleDbCommand
            myDbCommand.CommandText = "select * from ShiftRotationMasters where RecordStatus=1  order by ShiftRotationMasterName"
            myDbDataReader = MyExecuteReader(myDbCommand)
            While myDbDataReader.Read
                Dim objRecordList As New RecordList
                objRecordList.Id = CInt(myDbDataReader("ShiftRotationMasterId"))
                objRecordList.Name = CStr(myDbDataReader("ShiftRotationMasterName"))

                objShiftRosterList.Add(objRecordList)
                ' Only the local variable is cleared; the list still holds the object.
                objRecordList = Nothing
            End While
        Catch Excep As Exception
            objError.Message = Excep.Message
        Finally
            UnloadDB(False)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the per-employee shift rows for everyone who currently has rows for this roster.
    ''' The reader stays open while AddEmployeeShiftFromRosters, with its own setupDB/UnloadDB pair,
    ''' deletes and reinserts rows in the same EmpShiftFromRosters table.
    ''' </summary>
    Public Shared Sub UpdateEmployeeShiftFromRosters(ByVal ObjShiftRotationMaster As ShiftRotationMaster, ByRef objError As ErrorObj)

        Try
            setupDB()

            Dim myDbDataReader As OleDb.OleDbDataReader
            Dim myDbCommand As New OleDb.OleDbCommand

            ' DISTINCT makes each employee be processed once, even though every employee has one
            ' row per generated date.
            myDbCommand.CommandText = "select distinct EmployeeId from EmpShiftFromRosters where ShiftRosterId=" & ObjShiftRotationMaster.ShiftRotationMasterId
            myDbDataReader = MyExecuteReader(myDbCommand)
            While myDbDataReader.Read

                Dim EmployeeId As Integer = CInt(myDbDataReader("EmployeeId"))
                ' Only the two fields that AddEmployeeShiftFromRosters reads are filled in.
                Dim objEmployee As New Employee
                objEmployee.EmployeeId = EmployeeId
                objEmployee.ShiftRosterId = ObjShiftRotationMaster.ShiftRotationMasterId
                ' A failure for one employee sets the message and the loop continues. Later
                ' successes do not clear it, so the message reflects the last employee that
                ' failed.
                AddEmployeeShiftFromRosters(objEmployee, objError)

            End While

        Catch Excep As Exception
            objError.Message = Excep.Message
        Finally
            UnloadDB(False)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces all of an employee's roster-generated shifts. It first deletes every
    ''' EmpShiftFromRosters row for the employee, whatever the roster, so an employee holds rows for
    ''' one roster at a time. Then, if ShiftRosterId is not 0, it copies each
    ''' ShiftRotationMasterShifts row of that roster. For example, a roster expanded over 30 dates
    ''' gives the employee 30 rows; a ShiftRosterId of 0 only clears them.
    ''' </summary>
    Public Shared Sub AddEmployeeShiftFromRosters(ByVal objEmployee As Employee, ByRef ObjError As ErrorObj)
        Try
            setupDB()

            Dim MsgCmd As New OleDb.OleDbCommand("Delete from  EmpShiftFromRosters where EmployeeId=" & objEmployee.EmployeeId & " ")
            MyExecuteNonQuery(MsgCmd)

            ' Zero means no roster, so the employee is left with no generated shifts.
            If objEmployee.ShiftRosterId <> 0 Then
                Dim mysqlDr As OleDb.OleDbDataReader
                Dim mysqlcmd As New OleDb.OleDbCommand

                mysqlcmd.CommandText = "select * from ShiftRotationMasterShifts where ShiftRotationMasterId=" & objEmployee.ShiftRosterId
                mysqlDr = MyExecuteReader(mysqlcmd)
                While mysqlDr.Read
                    Dim ShiftId As Integer = CInt(mysqlDr("ShiftId"))
                    ' The stored date is converted to a Date and reformatted as yyyy-MM-dd,
                    ' matching the format the expansion writes.
                    Dim ShiftDate As Date = CDate(mysqlDr("ShiftDate"))
                    Dim mysqlcmd2 As New OleDb.OleDbCommand("Insert into EmpShiftFromRosters(ShiftRosterId,EmployeeId,ShiftId,ShiftDate) values(" & objEmployee.ShiftRosterId & "," & objEmployee.EmployeeId & "," & ShiftId & ",'" & ShiftDate.ToString("yyyy-MM-dd") & "')")
                    MyExecuteNonQuery(mysqlcmd2)
                End While
            End If


        Catch ex As Exception
            ObjError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

End Class
