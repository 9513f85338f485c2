Option Strict Off
Option Explicit On 

Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Utilities


''' <summary>
''' Shared data-access routines for the Holidays table. Each routine opens the connection with
''' setupDB and closes it with UnloadDB(False) in its Finally block. Errors are reported through
''' objError.Message rather than thrown. A CompanyId of 0 marks a holiday that applies to every
''' company and is shown as "All".
''' </summary>
Public Class HolidayManagement
    Inherits DatabaseConnection

#Region "Database Operations"

    ''' <summary>
    ''' Validation runs before setupDB, so ValidateHoliday's own open/close pair finishes before
    ''' this method opens the connection. Any validation message is returned in objError and nothing
    ''' is written.
    ''' </summary>
    Public Shared Sub AddHoliday(ByRef objHoliday As eTimeTrackLiteLibrary.Data.Master.Holiday, ByRef objError As ErrorObj)
        objError.Message = ValidateHoliday(objHoliday)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objOleDbReader As OleDbDataReader
            Dim objOleDbCommand, objOleDbCommand1, objOleDbCommand2 As OleDbCommand
            ' A company-wide holiday replaces every existing holiday on that date, whatever its
            ' company. So before inserting, all rows with that date are deleted.
            If objHoliday.CompanyId = 0 Then
                objOleDbCommand2 = New OleDbCommand("delete From Holidays where HolidayDate = #" & CDate(objHoliday.HolidayDate).ToString("yyyy-MM-dd") & "#")
                MyExecuteNonQuery(objOleDbCommand2)
            End If

            ' Single quotes in the text fields are doubled so they stay inside the SQL string
            ' literals. The date is sent as a yyyy-MM-dd string.
            objOleDbCommand = New OleDbCommand("Insert into Holidays(HolidayName,CompanyId,HolidayDate,Description,HolidayGroups) values('" & Trim(objHoliday.HolidayName).Replace("'", "''") & "','" & objHoliday.CompanyId & "','" & CDate(objHoliday.HolidayDate).ToString("yyyy-MM-dd") & "','" & Trim(objHoliday.Description).Replace("'", "''") & "','" & Trim(objHoliday.HolidayGroups).Replace("'", "''") & "')")
            MyExecuteNonQuery(objOleDbCommand)

            ' The new row's id is taken as the largest HolidayId and written back into the ByRef
            ' objHoliday, so the caller receives it.
            objOleDbCommand1 = New OleDbCommand("Select max(HolidayId) From Holidays")
            objOleDbReader = MyExecuteReader(objOleDbCommand1)
            If objOleDbReader.Read Then
                objHoliday.HolidayId = CInt(objOleDbReader.Item(0))
            End If
        Catch ex As Exception
            ' If the insert fails, HolidayId keeps whatever value the caller passed in.
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same validation-then-write order as AddHoliday.
    ''' </summary>
    Public Shared Sub UpdateHoliday(ByRef objHoliday As eTimeTrackLiteLibrary.Data.Master.Holiday, ByRef objError As ErrorObj)
        objError.Message = ValidateHoliday(objHoliday)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            Dim objOleDbCommand, objOleDbCommand1 As OleDbCommand
            ' For a company-wide holiday, other holidays on the new date are removed. The
            ' HolidayId<> condition keeps the row being updated.
            If objHoliday.CompanyId = 0 Then
                objOleDbCommand1 = New OleDbCommand("delete From Holidays where HolidayDate = #" & CDate(objHoliday.HolidayDate).ToString("yyyy-MM-dd") & "# and HolidayId<>" & objHoliday.HolidayId)
                MyExecuteNonQuery(objOleDbCommand1)

            End If
            ' Every column of the row with this HolidayId is overwritten. If no row matches,
            ' nothing changes and no error is reported.
            objOleDbCommand = New OleDbCommand("Update  Holidays set HolidayName='" & Trim(objHoliday.HolidayName).Replace("'", "''") & "',CompanyId='" & objHoliday.CompanyId & "', HolidayDate='" & CDate(objHoliday.HolidayDate).ToString("yyyy-MM-dd") & "',Description= '" & Trim(objHoliday.Description).Replace("'", "''") & "' ,HolidayGroups= '" & Trim(objHoliday.HolidayGroups).Replace("'", "''") & "' where HolidayId=  " & objHoliday.HolidayId & "")

            MyExecuteNonQuery(objOleDbCommand)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the row by id without checking that it exists. objError is set only when the command
    ''' throws.
    ''' </summary>
    Public Shared Sub DeleteHoliday(ByRef HolidayId As Integer, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objOleDbCommand As OleDbCommand

            objOleDbCommand = New OleDbCommand("Delete  From Holidays where HolidayId= " & HolidayId & "")
            MyExecuteNonQuery(objOleDbCommand)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' The caller fills in HolidayId first. The other fields are copied from the matching row. If
    ''' no row matches, the object is left as it was and objError stays untouched.
    ''' </summary>
    Public Shared Sub GetHolidayDetailsById(ByRef objHoliday As eTimeTrackLiteLibrary.Data.Master.Holiday, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objOleDbReader As OleDbDataReader
            Dim objOleDbCommand As OleDbCommand = New OleDbCommand
            objOleDbCommand.CommandText = "select * from Holidays where HolidayId= " & objHoliday.HolidayId & ""
            objOleDbReader = MyExecuteReader(objOleDbCommand)
            If objOleDbReader.Read() Then

                objHoliday.HolidayName = objOleDbReader("HolidayName")
                objHoliday.CompanyId = objOleDbReader("CompanyId")
                objHoliday.HolidayDate = objOleDbReader("HolidayDate")
                objHoliday.Description = objOleDbReader("Description")
                objHoliday.HolidayGroups = objOleDbReader("HolidayGroups")
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns holidays for the allowed companies, sorted by date, and adds a CompanySName column
    ''' that is filled in row by row.
    ''' </summary>
    Public Shared Sub GetHolidayDetails(ByRef objdataView As DataView, ByVal CompaniesAllowedList As String, ByRef objError As ErrorObj)
        Try
            Dim objDataSet As DataSet
            Dim count As Integer = 0
            setupDB()
            Dim objOleDbCommand As OleDbCommand = New OleDbCommand
            ' Appending 0 makes company-wide holidays always appear. For example, "3,5" becomes
            ' "3,5,0".
            CompaniesAllowedList = CompaniesAllowedList & "," & 0
            objOleDbCommand.CommandType = CommandType.Text
            objOleDbCommand.CommandText = "select * from Holidays where CompanyId in(" & CompaniesAllowedList & ") order by HolidayDate"
            objDataSet = New DataSet
            MyFill(objOleDbCommand, objDataSet)
            objDataSet.Tables(0).Columns.Add("CompanySName")
            objdataView = objDataSet.Tables(0).DefaultView
            ' Walks the underlying table's rows by index. An unfiltered DefaultView has the same
            ' count as the table.
            While objdataView.Count <> count
                Dim objOleDbCommand1 As OleDbCommand = New OleDbCommand
                Dim objOleDbDataReader As OleDbDataReader
                Dim intCompanyId As Integer
                ' The outer command object is reused for each company lookup. That is one query
                ' per row that has a nonzero CompanyId.
                objOleDbCommand.CommandType = CommandType.Text
                intCompanyId = objdataView.Table.Rows(count).Item("CompanyId")
                If intCompanyId <> 0 Then
                    objOleDbCommand.CommandText = "select CompanySName from Companies where CompanyId= " & intCompanyId
                    objOleDbDataReader = MyExecuteReader(objOleDbCommand)
                    If objOleDbDataReader.Read() Then
                        ' If the company row is not found, CompanySName stays DBNull for that
                        ' holiday.
                        objdataView.Table.Rows(count).Item("CompanySName") = CStr(objOleDbDataReader("CompanySName"))
                    End If
                    objOleDbDataReader.Close()
                Else
                    ' CompanyId 0 is shown as "All" without a lookup.
                    objdataView.Table.Rows(count).Item("CompanySName") = "All"
                End If
                count = count + 1
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the same data as GetHolidayDetails in one LEFT JOIN query. "All" is substituted
    ''' where no company row matches, which covers CompanyId 0.
    ''' </summary>
    Public Shared Sub GetHolidayDetailsWithFilterExperession(ByRef objdataview As DataView, ByVal AccessI As Boolean, ByVal CompaniesAllowedList As String, ByVal FilterExperession As String, ByRef objError As ErrorObj)
        Try
            Dim objDataSet As DataSet
            Dim count As Integer = 0
            setupDB()
            Dim objOleDbCommand As OleDbCommand = New OleDbCommand
            Dim objDataAdapter As OleDbDataAdapter = New OleDbDataAdapter
            CompaniesAllowedList = CompaniesAllowedList & "," & 0
            objOleDbCommand.CommandType = CommandType.Text
            ' The default text uses IIF(IsNull(...)) syntax. FilterExperession is inserted
            ' verbatim after "and", so it must be a complete, non-empty condition.
            objOleDbCommand.CommandText = "SELECT Holidays.HolidayName, Holidays.HolidayId, HolidayDate,Holidays.CompanyId,Holidays.HolidayGroups,Holidays.Description, IIF(IsNull( Companies.CompanySName),'All',Companies.CompanySName) AS CompanySName FROM Holidays LEFT JOIN Companies ON Holidays.CompanyId = Companies.CompanyId where Holidays.CompanyId in(" & CompaniesAllowedList & ") and " & FilterExperession & " order by HolidayDate"
            ' The null-substitution function is switched by provider name: IsNull(x,'All') for
            ' sqloledb and NVL for Oracle.
            If objOLEConnection.Provider = "sqloledb" Then
                objOleDbCommand.CommandText = "SELECT Holidays.HolidayName, Holidays.HolidayId, HolidayDate,Holidays.CompanyId,Holidays.HolidayGroups,Holidays.Description, IsNull( Companies.CompanySName,'All') AS CompanySName FROM Holidays LEFT JOIN Companies ON Holidays.CompanyId = Companies.CompanyId where Holidays.CompanyId in(" & CompaniesAllowedList & ") and " & FilterExperession & " order by HolidayDate"
            ElseIf objOLEConnection.Provider = "OraOLEDB.Oracle" Then

                objOleDbCommand.CommandText = "SELECT Holidays.HolidayName, Holidays.HolidayId, HolidayDate,Holidays.CompanyId,Holidays.HolidayGroups,Holidays.Description, NVL( Companies.CompanySName,'All') AS CompanySName FROM Holidays LEFT JOIN Companies ON Holidays.CompanyId = Companies.CompanyId where Holidays.CompanyId in(" & CompaniesAllowedList & ") and " & FilterExperession & "order by HolidayDate"
            End If
            objDataAdapter.SelectCommand = objOleDbCommand
            objDataSet = New DataSet
            ' The data set is filled through MyFill with the command itself.
            MyFill(objOleDbCommand, objDataSet)
            objdataview = objDataSet.Tables(0).DefaultView

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to the caller's list without clearing it. It lists holidays of all companies, sorted
    ''' by name.
    ''' </summary>
    Public Shared Sub GetHolidayNamesList(ByRef objHolidayList As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim objOleDbReader As OleDbDataReader
            Dim objOleDbCommand As OleDbCommand = New OleDbCommand
            Dim objRecordList As RecordList
            objOleDbCommand.CommandText = "select * from Holidays order by HolidayName"
            objOleDbReader = MyExecuteReader(objOleDbCommand)
            While objOleDbReader.Read
                objRecordList = New eTimeTrackLiteLibrary.Data.Common.RecordList
                objRecordList.Id = CInt(objOleDbReader("HolidayId"))
                ' The display text is the name followed by the date in brackets. The "yyy"
                ' specifier pads the year to at least three digits, so a four-digit year prints in
                ' full.
                objRecordList.Name = CStr(objOleDbReader("HolidayName")) & " (" & CDate(objOleDbReader("HolidayDate")).ToString("dd-MM-yyy") & ")"
                objHolidayList.Add(objRecordList)
                objRecordList = Nothing
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB(False)
        End Try
    End Sub
#End Region

#Region "Validation"

    ''' <summary>
    ''' Returns an empty string when the holiday is valid, otherwise the first problem found. The
    ''' name checks run before any database access.
    ''' </summary>
    Public Shared Function ValidateHoliday(ByVal objHoliday As eTimeTrackLiteLibrary.Data.Master.Holiday) As String
        If Trim(objHoliday.HolidayName) = "" Then
            Return "Please enter Holiday  Name."
        ElseIf Len(objHoliday.HolidayName) > 250 Then
            Return "Please enter Holiday Name with less than 250 characters."
        ElseIf CommonFunctions.CheckSpecialCharacters(objHoliday.HolidayName) Then
            Return "Special characters are not allowed. [  ] ' ! @ % #"
        End If

        Dim objOleDbReader As OleDbDataReader
        Dim objOleDbCommand As OleDbCommand
        Try
            setupDB()
            ' A duplicate means the same date and exactly the same CompanyId, excluding this
            ' holiday's own id. This lets an update keep its date. A company holiday on a date
            ' that already has an "All" holiday therefore passes this check.
            objOleDbCommand = New OleDbCommand("Select HolidayId From Holidays Where HolidayDate=  #" & CDate(objHoliday.HolidayDate).ToString("yyyy-MM-dd") & "# and CompanyId = " & objHoliday.CompanyId & " and HolidayId<> " & objHoliday.HolidayId & "")
            objOleDbReader = MyExecuteReader(objOleDbCommand)
            If objOleDbReader.Read Then
                ' Returning here still runs the Finally block, so the connection is unloaded.
                Return "Holiday already exists on that date for that Company "
            End If
        Catch ex As Exception
            ' A database error becomes the validation message, which makes the caller stop before
            ' writing.
            Return ex.Message
        Finally
            UnloadDB(False)
        End Try
        Return ""
    End Function

#End Region

End Class
