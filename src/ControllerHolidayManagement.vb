' Manages holiday rows in the ControllerHolidays table through shared methods, each of which opens
' the connection with setupDB, runs an OleDb command through the inherited My* helpers and calls
' UnloadDB in a Finally block. No method throws; each reports validation text or an exception
' message through objError.Message, which the caller checks after the call. Add and Update first
' call ValidateControllerHoliday, which opens and unloads its own connection. Deletion is soft,
' and the listing, lookup and duplicate check only see rows with RecordStatus 1.
Imports System.Web

Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Public Class ControllerHolidayManagement
    Inherits DatabaseConnection
#Region "Controller holiday Management"
    Public Shared Sub GetControllerHolidays(ByRef objdataView As DataView, ByRef objError As Data.Common.ErrorObj)
        Try
            setupDB()
            Dim cmdCont As New OleDb.OleDbCommand
            Dim dsCont As DataSet
            cmdCont.CommandText = "select * from ControllerHolidays  where  RecordStatus=1 order by HolidayName"
            dsCont = New DataSet
            MyFill(cmdCont, dsCont)
            ' Only the first table of the filled DataSet is used; if the fill fails, objdataView
            ' keeps whatever the caller passed in.
            objdataView = dsCont.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub
    Public Shared Sub AddControllerHoliday(ByRef objHoliday As ControllerHoliday, ByRef objError As Data.Common.ErrorObj)


        ' Validation runs outside this method's Try block because it calls setupDB and UnloadDB
        ' itself; any non-empty message stops the insert.
        objError.Message = ValidateControllerHoliday(objHoliday)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try
            setupDB()

            ' OleDb binds parameters by position, so the four AddWithValue calls below must match
            ' the order of the ? marks. IsAnnualCycle is concatenated as CInt of a Boolean, so
            ' True is written as -1 and False as 0.
            Dim sqlinsert As String = "Insert into ControllerHolidays(HolidayName,HolidayType,HolidayTypeId,HolidayDate,IsAnnualCycle,RecordStatus) values(?,?,?,?,'" _
                                & CInt(objHoliday.IsAnnualCycle) & "',1)"
            Dim cmdtostaff As New OleDb.OleDbCommand(sqlinsert)
            cmdtostaff.Parameters.AddWithValue("?", Trim(objHoliday.HolidayName))
            cmdtostaff.Parameters.AddWithValue("?", If(objHoliday.HolidayType, ""))
            cmdtostaff.Parameters.AddWithValue("?", objHoliday.HolidayTypeId)
            cmdtostaff.Parameters.AddWithValue("?", objHoliday.HolidayDate)
            MyExecuteNonQuery(cmdtostaff)

            ' The new row's id is taken as the highest HolidayId in the table, including
            ' soft-deleted rows, and is written back into objHoliday.
            Dim cmdtosel As New OleDb.OleDbCommand("Select max(HolidayId) From ControllerHolidays")
            Dim drid As OleDb.OleDbDataReader

            drid = MyExecuteReader(cmdtosel)

            If drid.Read Then
                objHoliday.HolidayId = drid(0)

            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally

            UnloadDB()

        End Try

    End Sub
    Public Shared Sub UpdateControllerHoliday(ByRef objHoliday As ControllerHoliday, ByRef objError As ErrorObj)

        objError.Message = ValidateControllerHoliday(objHoliday)
        If objError.Message <> "" Then
            Exit Sub
        End If
        Try

            setupDB()

            ' HolidayId is concatenated rather than bound, so only the four ? marks take
            ' parameters. RecordStatus is not changed, so updating a deleted id keeps it hidden.
            Dim Sqlupd As String = "Update ControllerHolidays set HolidayName=?,HolidayType=?" _
                    & ",HolidayTypeId=?,HolidayDate=?,IsAnnualCycle='" & CInt(objHoliday.IsAnnualCycle) & "' where HolidayId=  " & objHoliday.HolidayId & ""

            Dim cmdcatupd As New OleDb.OleDbCommand(Sqlupd)
            cmdcatupd.Parameters.AddWithValue("?", Trim(objHoliday.HolidayName))
            cmdcatupd.Parameters.AddWithValue("?", If(objHoliday.HolidayType, ""))
            cmdcatupd.Parameters.AddWithValue("?", objHoliday.HolidayTypeId)
            cmdcatupd.Parameters.AddWithValue("?", Trim(objHoliday.HolidayDate))
            MyExecuteNonQuery(cmdcatupd)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally

            UnloadDB()

        End Try

    End Sub

    Public Shared Sub GetControllerHolidayDetailsById(ByRef objHoliday As ControllerHoliday, ByRef objError As ErrorObj)
        Try
            setupDB()

            Dim drcons As OleDb.OleDbDataReader

            ' If no active row matches, objHoliday keeps its previous values and no error is set.
            Dim Sqlview As String = "select * from ControllerHolidays where HolidayId= " & objHoliday.HolidayId & " and RecordStatus=1 "

            Dim cmdgsid As New OleDb.OleDbCommand
            cmdgsid.CommandText = Sqlview
            drcons = MyExecuteReader(cmdgsid)

            If drcons.Read Then
                objHoliday.HolidayName = drcons("HolidayName")
                objHoliday.HolidayType = drcons("HolidayType")
                objHoliday.HolidayDate = drcons("HolidayDate")
                ' Any non-zero stored value, such as the -1 written by Add, reads back as True.
                objHoliday.IsAnnualCycle = CInt(drcons("IsAnnualCycle")) <> 0
                objHoliday.HolidayTypeId = drcons("HolidayTypeId")
            End If

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()

        End Try

    End Sub

    Public Shared Sub DeleteControllerHoliday(ByRef HolidayId As Integer, ByRef objError As ErrorObj)

        Try
            ' A message already in objError skips the delete entirely.
            If objError.Message <> "" Then
                Exit Sub
            End If
            setupDB()

            ' Soft delete: RecordStatus 0 hides the row from the other queries, and the name gains
            ' a prefix, so "Diwali" becomes "del_Diwali".
            Dim SqlUpt As String = "Update ControllerHolidays set RecordStatus=0, HolidayName= 'del_'+ HolidayName   where HolidayId= " & HolidayId & ""
            Dim cmdupt As New OleDb.OleDbCommand(SqlUpt)
            MyExecuteNonQuery(cmdupt)

        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Returns an empty string when valid, otherwise a message. The length check counts untrimmed
    ''' characters, so a 51-character name with padding is rejected.
    ''' </summary>
    Public Shared Function ValidateControllerHoliday(ByVal objHoliday As ControllerHoliday) As String
        If Trim(objHoliday.HolidayName) = "" Then
            Return "Please enter Holiday Name."
        ElseIf Len(objHoliday.HolidayName) > 50 Then
            Return "Please enter Holiday Name with less than 50 characters."
        End If
        Try
            setupDB()

            Dim drShift As OleDb.OleDbDataReader
            ' Excluding the holiday's own id lets an update keep its name and date. A match on
            ' either the name or the date is rejected, though the message only mentions the date.
            Dim cmnd As New OleDb.OleDbCommand("Select HolidayId From ControllerHolidays where ((HolidayName =?) or (HolidayDate=? )) and HolidayId<>" & objHoliday.HolidayId & " and  RecordStatus = 1")
            cmnd.Parameters.AddWithValue("?", Trim(objHoliday.HolidayName))
            cmnd.Parameters.AddWithValue("?", objHoliday.HolidayDate)
            drShift = MyExecuteReader(cmnd)

            If drShift.Read Then
                Return "Holiday exists on that date."
            End If

        Catch ex As Exception
            ' A database failure comes back as the message, so Add and Update stop without
            ' writing.
            Return ex.Message
        Finally
            UnloadDB()
        End Try
        Return ""
    End Function

End Class
