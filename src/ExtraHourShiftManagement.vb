Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Admin
Imports eTimeTrackLiteLibrary.Data.Master


''' <summary>
''' Data-access methods for extra-hour shift records, built on the inherited setupDB/UnloadDB
''' connection helpers. Each method opens the connection, runs its SQL, and then releases it in a
''' Finally block. Errors are not thrown. The exception text goes into objError.Message, so callers
''' must check that field after every call.
''' </summary>
Public Class ExtraHourShiftManagement
    Inherits DatabaseConnection


    '// Add new extraHourshift information.
    Public Shared Sub AddExtraHourshiftManagement(ByRef objExtraHourshift As ExtraHourshift, ByVal objMasterSettings As MasterSettings, ByRef objError As ErrorObj)


        ' The duplicate check comes first. It opens and closes its own connection, which is why it
        ' runs before setupDB below. A database error inside it also comes back as a non-empty
        ' message, so the insert is skipped.
        objError.Message = ValidateExtraHourShift(objExtraHourshift)

        If objError.Message <> "" Then
            Return
        End If

        objError.Message = ""

        ' The name checks run only after the duplicate check passes, so a caller sees one message
        ' at a time.
        objError.Message = ValidateExtraHourShift1(objExtraHourshift)

        If objError.Message <> "" Then
            Return
        End If

        Try
            setupDB()
            ' IsCompensated and CompensatedDate are not set here, so a new row gets whatever the
            ' table supplies for them.
            Dim oCmd As New OleDb.OleDbCommand("Insert into ExtraHourshift(EmployeeId,MultiShiftdate,OnBehalfEmployeeId,Remarks) values('" & CInt(objExtraHourshift.EmployeeId) & "','" & CDate(objExtraHourshift.MultiShiftdate).ToString("yyyy-MM-dd") & "','" & CInt(objExtraHourshift.OnBehalfEmployeeId) & "','" & Replace(objExtraHourshift.Remarks, "'", "''") & "')")
            MyExecuteNonQuery(oCmd)


            Dim rdr As OleDb.OleDbDataReader
            ' The largest ExtraHourshiftId is taken as the new row's id and written back through
            ' the ByRef object, so the caller can use it afterwards.
            Dim oCmd1 As New OleDb.OleDbCommand("Select max(ExtraHourshiftId) From ExtraHourshift")
            rdr = MyExecuteReader(oCmd1)
            If rdr.Read Then
                objExtraHourshift.ExtraHourshiftId = CInt(rdr(0))
            End If

        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally
            UnloadDB()
        End Try

    End Sub

    '// Update ExtraHourShift information.
    Public Shared Sub UpdateExtraHourShift(ByRef objExtraHourShift As ExtraHourshift, ByVal objMasterSettings As MasterSettings, ByRef objError As ErrorObj)

        ' Updates run only the name checks, not the duplicate date check that the add path runs.
        objError.Message = ValidateExtraHourShift1(objExtraHourShift)

        If objError.Message <> "" Then
            Return
        End If

        Try
            setupDB()

            ' A nonzero IsCompensated means the compensated date must be validated and saved. When
            ' it is zero, the else branch leaves the stored CompensatedDate column untouched.
            If objExtraHourShift.IsCompensated <> 0 Then


                ' The comparison is strict, so compensating on the shift date itself fails with
                ' the message below.
                If CDate(objExtraHourShift.MultiShiftdate) < CDate(objExtraHourShift.CompensatedDate) Then


                    ' The day gap must not exceed the ExtraHourShiftExpires setting. For example,
                    ' with a setting of 7, a gap of 5 days passes, while a gap of 8 days is
                    ' rejected as not valid.
                    If Math.Abs(DateDiff(DateInterval.Day, CDate(objExtraHourShift.MultiShiftdate), CDate(objExtraHourShift.CompensatedDate))) <= objMasterSettings.ExtraHourShiftExpires Then

                        Dim oCmd As New OleDb.OleDbCommand("Update  ExtraHourshift set MultiShiftdate='" & CDate(objExtraHourShift.MultiShiftdate).ToString("yyyy-MM-dd") & "',EmployeeId='" & CInt(objExtraHourShift.EmployeeId) & "',OnBehalfEmployeeId='" & CInt(objExtraHourShift.OnBehalfEmployeeId) & "',Remarks='" & Replace(objExtraHourShift.Remarks, "'", "''") & "',IsCompensated=" & objExtraHourShift.IsCompensated & " , CompensatedDate='" & CDate(objExtraHourShift.CompensatedDate).ToString("yyyy-MM-dd") & "' where ExtraHourshiftId=" & objExtraHourShift.ExtraHourshiftId & " ")
                        MyExecuteNonQuery(oCmd)


                    Else

                        objError.Message = " Compensated Date is not valid"

                        Return

                    End If
                Else

                    objError.Message = " On date Should not be greater than CompensatedDate"

                    Return


                End If
            Else

                Dim oCmd As New OleDb.OleDbCommand("Update  ExtraHourshift set MultiShiftdate='" & CDate(objExtraHourShift.MultiShiftdate).ToString("yyyy-MM-dd") & "',EmployeeId='" & CInt(objExtraHourShift.EmployeeId) & "',OnBehalfEmployeeId='" & CInt(objExtraHourShift.OnBehalfEmployeeId) & "',Remarks='" & Replace(objExtraHourShift.Remarks, "'", "''") & "',IsCompensated=" & objExtraHourShift.IsCompensated & " where ExtraHourshiftId=" & objExtraHourShift.ExtraHourshiftId & " ")
                MyExecuteNonQuery(oCmd)

            End If

        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' Delete ExtraHourShift information.
    Public Shared Sub DeleteExtraHourShift(ByRef ExtraHourshiftId As Integer, ByRef objError As ErrorObj)
        Try

            setupDB()
            ' An id with no matching row deletes nothing and raises no error. On success, objError
            ' is left as it was.
            Dim oCmd As New OleDb.OleDbCommand("Delete From ExtraHourshift where ExtraHourShiftId= " & ExtraHourshiftId & "")
            MyExecuteNonQuery(oCmd)
        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' Get ExtraHourShift Details  By Id.
    Public Shared Sub GetExtraHouShiftDetailsById(ByRef objExtraHourshift As ExtraHourshift, ByRef objError As ErrorObj)
        Try

            setupDB()
            Dim rdr As OleDb.OleDbDataReader
            Dim oCmd As New OleDb.OleDbCommand
            ' The caller sets ExtraHourshiftId beforehand, and the other fields are filled in
            ' place. If no row matches, the object keeps its existing values.
            oCmd.CommandText = "select * from ExtraHourshift where ExtraHourshiftId= " & objExtraHourshift.ExtraHourshiftId & ""
            rdr = MyExecuteReader(oCmd)

            If rdr.Read Then
                objExtraHourshift.EmployeeId = CStr(rdr("EmployeeId"))
                objExtraHourshift.MultiShiftdate = CStr(rdr("MultiShiftdate"))
                objExtraHourshift.OnBehalfEmployeeId = CStr(rdr("OnBehalfEmployeeId"))
                objExtraHourshift.Remarks = CStr(rdr("Remarks"))
                objExtraHourshift.IsCompensated = CInt(rdr("IsCompensated"))
                ' CompensatedDate is read only for compensated rows. Otherwise the object keeps
                ' whatever date it already held.
                If objExtraHourshift.IsCompensated <> 0 Then
                    objExtraHourshift.CompensatedDate = CStr(CDate(rdr("CompensatedDate")))
                End If
            End If

        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' Get ExtraHourShift Details by Company.
    Public Shared Sub GetExtraHourShiftDetails(ByRef objdataView As DataView, ByVal ObjCompanyIdList As String, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim oCmd As New OleDb.OleDbCommand
            ' The vw_MultiShiftDetails query runs as a subquery aliased a. Both the Companies and
            ' the Companies_1 company ids must be in ObjCompanyIdList, which is inserted verbatim
            ' into IN(...), for example "1,2".
            oCmd.CommandText = "select * from " & " ( " & vw_MultiShiftDetails & " )  a  where Companies_1.CompanyId In(" & ObjCompanyIdList & ") and Companies.CompanyId In(" & ObjCompanyIdList & ")"
            Dim oDs As New DataSet
            MyFill(oCmd, oDs)
            ' The first table's DefaultView is handed back through the ByRef parameter.
            objdataView = oDs.Tables(0).DefaultView

        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally

            UnloadDB()

        End Try
    End Sub

    ' Get ExtraHourShift Details by Company With FilterExperession.
    Public Shared Sub GetExtraHourShiftDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal AccessI As Boolean, ByVal FilterExperession As String, ByRef objError As ErrorObj)
        Try


            setupDB()
            Dim oCmd As New OleDb.OleDbCommand

            ' When AccessI is False, CInt(False) is 0, so only rows whose two companies both have
            ' CompanyIsVisible other than 0 are kept. When AccessI is True, this visibility test
            ' is dropped.
            If AccessI = False Then
                ' FilterExperession is appended after "and", so it must be a complete boolean SQL
                ' condition.
                oCmd.CommandText = "select * from " & " ( " & vw_MultiShiftDetails & " )  a  where Companies_1.CompanyId In(" & ObjCompanyIdList & ") and Companies.CompanyId In(" & ObjCompanyIdList & ") and Companies.CompanyIsVisible<>" & CInt(AccessI) & " And Companies_1.CompanyIsVisible<>" & CInt(AccessI) & " and " & FilterExperession & ""
            Else
                oCmd.CommandText = "select * from " & " ( " & vw_MultiShiftDetails & " )  a  where Companies_1.CompanyId In(" & ObjCompanyIdList & ") and Companies.CompanyId In(" & ObjCompanyIdList & ") and " & FilterExperession & ""
            End If

            Dim oDs As New DataSet
            MyFill(oCmd, oDs)
            objdataview = oDs.Tables(0).DefaultView

        Catch oExp As Exception
            objError.Message = oExp.Message
        Finally
            UnloadDB()
        End Try

    End Sub
    ''' <summary>
    ''' The checks run in order and return the first missing name. An empty string means both names
    ''' are present.
    ''' </summary>
    Public Shared Function ValidateExtraHourShift1(ByVal objExtraHourShift As ExtraHourshift) As String
        If objExtraHourShift.EmployeeName = "" Then
            Return "Please enter employee name."
        End If
        If objExtraHourShift.OnBehalfEmployeeName = "" Then

            Return "Please enter on behalf employee name."

        End If

        Return ""
    End Function
    ' Validations for ExtraHourShift Add.
    Public Shared Function ValidateExtraHourShift(ByVal objExtraHourShift As ExtraHourshift) As String
        Try
            setupDB()

            Dim rdr As OleDb.OleDbDataReader
            ' The query finds another row for the same employee on the same date, excluding the
            ' record's own ExtraHourshiftId so that a record does not match itself. It uses #...#
            ' date delimiters, unlike the quoted dates in the insert and update.
            Dim oCmd1 As New OleDb.OleDbCommand("Select ExtraHourShiftId From ExtraHourShift Where MultiShiftdate  =#" & CDate(objExtraHourShift.MultiShiftdate).ToString("yyyy-MM-dd") & "# and EmployeeId=" & CInt(objExtraHourShift.EmployeeId) & " and ExtraHourShiftId<>" & objExtraHourShift.ExtraHourshiftId & "")
            rdr = MyExecuteReader(oCmd1)


            If rdr.Read Then


                Return "Multi shift already exists on that date for Employee"

            End If
        Catch oExp As Exception
            ' A failed lookup is reported as a validation message, which stops the add in the same
            ' way a duplicate does.
            Return oExp.Message
        Finally

            UnloadDB()

        End Try
        Return ""
    End Function
End Class
