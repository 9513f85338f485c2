' Manages rows of the CanteenTimings table, where each timing has a name, a code, begin and end
' times and a default item code. Add and Update run ValidateCanteenTiming first and stop if it
' returns a message. That validation checks the fields, parses both times, rejects a duplicate
' name or code, and rejects a time range that overlaps any other stored timing. The readers return
' a list, a single record, or a view joined to CanteenItems through the default item code. Every
' method opens the connection with setupDB, closes it with UnloadDB in Finally, and reports
' exceptions through objError.Message.
Imports System.Data.OleDb
Imports System.Math
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common

Public Class CanteenTimingManagement

  Inherits DatabaseConnection

#Region "DataBaseFunctions"


  ''' <summary>
  ''' Inserts a validated timing and copies the highest CanteenTimingId back into the caller's
  ''' object as its new id.
  ''' </summary>
  Public Shared Sub AddCanteenTiming(ByRef objCanteenTiming As CanteenTiming, ByRef objError As ErrorObj)

    objError.Message = ValidateCanteenTiming(objCanteenTiming)

    If objError.Message <> "" Then Exit Sub

    Dim dr As OleDbDataReader

    Try
      Call setupDB()
      Dim oleCmd As OleDbCommand
      oleCmd = New OleDbCommand("Insert into CanteenTimings(CanteenTimingName,CanteenTimingCode,BeginTime,EndTime,DefaultItem) values(?,?,?,?,?)")
      oleCmd.Parameters.AddWithValue("@CanteenTimingName", Trim(objCanteenTiming.CanteenTimingName))
      oleCmd.Parameters.AddWithValue("@CanteenTimingCode", Trim(objCanteenTiming.CanteenTimingCode))
      oleCmd.Parameters.AddWithValue("@BeginTime", Trim(objCanteenTiming.BeginTime))
      oleCmd.Parameters.AddWithValue("@EndTime", objCanteenTiming.EndTime)
      ' A DefaultItem of Nothing is stored as an empty string. Such a row then has no match in the
      ' inner join used by GetCanteenTimingDetails.
      oleCmd.Parameters.AddWithValue("@DefaultItem", If(objCanteenTiming.DefaultItem, ""))
      Call MyExecuteNonQuery(oleCmd)
      ' The new id is taken as the largest id in the table right after the insert.
      oleCmd = New OleDbCommand("Select max(CanteenTimingId) From CanteenTimings")
      dr = MyExecuteReader(oleCmd)
      If dr.Read Then
        objCanteenTiming.CanteenTimingId = dr(0)
      End If
      dr.Close()

    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Rewrites all editable columns of the row with the object's CanteenTimingId. The parameter
  ''' order must match the ? placeholders, because OleDb binds them by position.
  ''' </summary>
  Public Shared Sub UpdateCanteenTiming(ByRef objCanteenTiming As CanteenTiming, ByRef objError As ErrorObj)

    objError.Message = ValidateCanteenTiming(objCanteenTiming)

    If objError.Message <> "" Then Exit Sub
    Try
      Call setupDB()
      Dim oleCmd As OleDbCommand
      oleCmd = New OleDbCommand("Update  CanteenTimings set CanteenTimingName=?, CanteenTimingCode=?,BeginTime= ? ,EndTime= ?,DefaultItem = ? where CanteenTimingId=  " & objCanteenTiming.CanteenTimingId & "")
      oleCmd.Parameters.AddWithValue("@CanteenTimingName", Trim(objCanteenTiming.CanteenTimingName))
      oleCmd.Parameters.AddWithValue("@CanteenTimingCode", Trim(objCanteenTiming.CanteenTimingCode))
      oleCmd.Parameters.AddWithValue("@BeginTime", objCanteenTiming.BeginTime)
      oleCmd.Parameters.AddWithValue("@EndTime", objCanteenTiming.EndTime)
      oleCmd.Parameters.AddWithValue("@DefaultItem", If(objCanteenTiming.DefaultItem, ""))
      Call MyExecuteNonQuery(oleCmd)
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub
  ''' <summary>
  ''' Deletes by id with no validation. The id is written into the SQL text.
  ''' </summary>
  Public Shared Sub DeleteCanteenTiming(ByRef CanteenTimingId As Integer, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Try
      Call setupDB()
      oleCmd = New OleDbCommand("Delete From CanteenTimings where CanteenTimingId= " & CanteenTimingId & "")
      Call MyExecuteNonQuery(oleCmd)
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Id holds CanteenTimingId and Name holds the timing code, ordered by code. Entries are appended
  ''' to the caller's existing list.
  ''' </summary>
  Public Shared Sub GetCanteenTimingNamesList(ByRef objCanteenTimingList As ArrayList, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim dr As OleDbDataReader
    Dim objCanteenTiming As RecordList
    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      oleCmd.CommandText = "select * from CanteenTimings order by CanteenTimingCode"
      dr = MyExecuteReader(oleCmd)
      While dr.Read
        objCanteenTiming = New RecordList
        objCanteenTiming.Id = dr("CanteenTimingId")
        objCanteenTiming.Name = dr("CanteenTimingCode")
        objCanteenTimingList.Add(objCanteenTiming)
        objCanteenTiming = Nothing
      End While
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub
  ''' <summary>
  ''' Loads the row for the object's preset id. If no row matches, the object stays unchanged and no
  ''' error is set.
  ''' </summary>
  Public Shared Sub GetCanteenTimingDetailsById(ByRef objCanteenTiming As CanteenTiming, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim dr As OleDbDataReader
    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      oleCmd.CommandText = "select * from CanteenTimings where CanteenTimingId= " & objCanteenTiming.CanteenTimingId
      dr = MyExecuteReader(oleCmd)
      If dr.Read Then
        objCanteenTiming.CanteenTimingName = dr("CanteenTimingName")
        objCanteenTiming.CanteenTimingCode = dr("CanteenTimingCode")
        objCanteenTiming.DefaultItem = dr("DefaultItem")
        objCanteenTiming.BeginTime = dr("BeginTime")
        objCanteenTiming.EndTime = dr("EndTime")
      End If
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Builds a view of timings ordered by name, together with the short name and contributions of
  ''' each timing's default item.
  ''' </summary>
  Public Shared Sub GetCanteenTimingDetails(ByRef objdataView As DataView, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim objDataSet As DataSet

    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      ' Because this is an inner join on CanteenItemCode = DefaultItem, timings whose default item
      ' matches no item code are left out of the view.
      oleCmd.CommandText = "SELECT CanteenItems.CanteenItemSName,CanteenTimings.CanteenTimingId, CanteenTimings.CanteenTimingName,CanteenItems.EmployeeContribution, CanteenItems.EmployerContribution, CanteenTimings.CanteenTimingCode, CanteenTimings.BeginTime, CanteenTimings.EndTime, CanteenTimings.DefaultItem FROM CanteenItems INNER JOIN CanteenTimings ON CanteenItems.CanteenItemCode = CanteenTimings.DefaultItem  order by CanteenTimingName "
      objDataSet = New DataSet
      Call MyFill(oleCmd, objDataSet)
      objdataView = objDataSet.Tables(0).DefaultView
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Returns the first failing rule's message, or "" when the timing is acceptable. Field checks
  ''' come first, then two parse checks, then database checks for duplicates and time overlap.
  ''' </summary>
  Public Shared Function ValidateCanteenTiming(ByVal objCanteenTiming As CanteenTiming) As String

    If Trim(objCanteenTiming.CanteenTimingName) = "" Then
      Return "Please enter Canteen Timing Name."
    End If
    If Len(objCanteenTiming.CanteenTimingName) > 250 Then
      Return "Please enter Canteen Timing Name with less than 250 characters."
    End If
    If Trim(objCanteenTiming.CanteenTimingCode) = "" Then
      Return "Please enter Timing code."
    End If
    If Len(objCanteenTiming.CanteenTimingCode) > 50 Then
      Return "Please enter Timing code with less than 50 characters."
    End If

    ' Treats a time as blank when removing " :" leaves a single space. For example, " : " becomes
    ' " " and is rejected.
    If objCanteenTiming.BeginTime.Replace(" :", "") = " " Then
      Return "Please enter Begin Time. "
    End If
    If objCanteenTiming.EndTime.Replace(" :", "") = " " Then
      Return "Please enter End Time. "
    End If
    Dim startTime As DateTime

    ' Assigning the string to a DateTime performs the conversion. A conversion failure lands here,
    ' and startTime is reused only as a parse target.
    Try
      startTime = objCanteenTiming.BeginTime
    Catch ex As Exception
      Return "Please enter valid Begin Time."
    End Try

    Try
      startTime = objCanteenTiming.EndTime
    Catch ex As Exception
      Return "Please enter valid End Time. "
    End Try

    Dim dr As OleDbDataReader
    Dim dr1 As OleDbDataReader
    Try
      Call setupDB()

      Dim oleCmd As OleDbCommand
      ' A name or code shared with any other row is rejected. Excluding the object's own id lets
      ' an update pass against itself.
      oleCmd = New OleDbCommand("Select CanteenTimingId From CanteenTimings Where ( CanteenTimingName=  ? or CanteenTimingCode=  ?) and CanteenTimingId <> " & objCanteenTiming.CanteenTimingId)
      oleCmd.Parameters.AddWithValue("@CanteenTimingName", Trim(objCanteenTiming.CanteenTimingName))
      oleCmd.Parameters.AddWithValue("@CanteenTimingCode", Trim(objCanteenTiming.CanteenTimingCode))
      dr = MyExecuteReader(oleCmd)
      If dr.Read Then
        Return "Canteen Timing Name or Code already exists."
      End If
      dr.Close()
      Dim oleCmd1 As OleDbCommand
      ' Loads the time range of every other timing so the new range can be compared with each one.
      oleCmd1 = New OleDbCommand("Select BeginTime,EndTime From CanteenTimings where  CanteenTimingId <> " & objCanteenTiming.CanteenTimingId)
      dr1 = MyExecuteReader(oleCmd1)

      ' Both times are placed on today's date so that only the time of day matters in the
      ' comparisons.
      Dim CheckTime As DateTime = DateAndTime.Now.ToString("yyyy-MM-dd") & " " & objCanteenTiming.BeginTime
      Dim CheckTime1 As DateTime = DateAndTime.Now.ToString("yyyy-MM-dd") & " " & objCanteenTiming.EndTime
      Dim beginTime As DateTime
      Dim endTime As DateTime

      While dr1.Read()
        beginTime = DateAndTime.Now.ToString("yyyy-MM-dd") & " " & dr1("BeginTime")
        endTime = DateAndTime.Now.ToString("yyyy-MM-dd") & " " & dr1("EndTime")

        ' The begin time clashes when it lies within an existing range, ends included. For
        ' example, against an existing 12:00–14:00, a begin of 13:00 or 14:00 is rejected.
        If CheckTime >= beginTime And CheckTime <= endTime Then
          Return "Begin Time is Clashing."
        End If

        ' Otherwise the range clashes when the new end reaches the existing begin while the new
        ' begin is not after the existing end. For example, 11:00–12:30 against 12:00–14:00 is
        ' rejected here, since 12:30 ≥ 12:00 and 11:00 ≤ 14:00.
        If CheckTime1 >= beginTime And CheckTime <= endTime Then
          Return "End Time is Clashing."
        End If
      End While
      dr1.Close()


      ' Reached only when no stored timing overlaps and no duplicate exists.
      Return ""
    Catch ex As Exception
      Return ex.Message
    Finally
      Call UnloadDB(False)
    End Try
  End Function




#End Region


End Class
