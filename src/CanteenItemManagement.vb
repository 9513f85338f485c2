' Manages rows of the CanteenItems table: adding, updating, deleting and reading items, either as
' a list, a single record or a sorted view. Add and Update first call ValidateCanteenItem, which
' checks the fields and then queries the table for duplicates, and they stop before touching the
' database if it returns any message. Each method opens the connection with setupDB and releases
' it with UnloadDB in a Finally block. Failures are reported by copying the exception text into
' objError.Message rather than by throwing.
Imports System.Data.OleDb
Imports System.Math
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Public Class CanteenItemManagement

  Inherits DatabaseConnection

#Region "DataBaseFunctions"


  ''' <summary>
  ''' Stores a validated item, then writes the new row's id back into the caller's object. For
  ''' example, if the highest CanteenItemId after the insert is 7, objCanteenItem.CanteenItemId
  ''' becomes 7.
  ''' </summary>
  Public Shared Sub AddCanteenItem(ByRef objCanteenItem As CanteenItem, ByRef objError As ErrorObj)

    objError.Message = ValidateCanteenItem(objCanteenItem)

    If objError.Message <> "" Then Exit Sub

    Dim dr As OleDbDataReader

    Try
      Call setupDB()
      Dim oleCmd As OleDbCommand
      ' OleDb binds the ? placeholders by position, not by name, so the AddWithValue calls below
      ' must stay in the same order as the column list.
      oleCmd = New OleDbCommand("Insert into CanteenItems(CanteenItemName,CanteenItemCode,CanteenItemSName,EmployeeContribution,EmployerContribution) values(?,?,?,?,?)")
      oleCmd.Parameters.AddWithValue("@CanteenItemName", Trim(objCanteenItem.CanteenItemName))
      oleCmd.Parameters.AddWithValue("@CanteenItemCode", Trim(objCanteenItem.CanteenItemCode))
      oleCmd.Parameters.AddWithValue("@CanteenItemSName", Trim(objCanteenItem.CanteenItemSName))
      oleCmd.Parameters.AddWithValue("@EmployeeContribution", Trim(objCanteenItem.EmployeeContribution))
      oleCmd.Parameters.AddWithValue("@EmployerContribution", Trim(objCanteenItem.EmployerContribution))
      Call MyExecuteNonQuery(oleCmd)
      ' The new id is taken as the largest CanteenItemId in the table, read right after the insert
      ' on the same opened connection.
      oleCmd = New OleDbCommand("Select max(CanteenItemId) From CanteenItems")
      dr = MyExecuteReader(oleCmd)
      If dr.Read Then
        objCanteenItem.CanteenItemId = dr(0)
      End If
      dr.Close()

    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Overwrites all five editable columns of the row whose id is held in the object. The id itself
  ''' is never changed.
  ''' </summary>
  Public Shared Sub UpdateCanteenItem(ByRef objCanteenItem As CanteenItem, ByRef objError As ErrorObj)

    objError.Message = ValidateCanteenItem(objCanteenItem)

    If objError.Message <> "" Then Exit Sub
    Try
      Call setupDB()
      Dim oleCmd As OleDbCommand
      ' Only the id is placed into the SQL text directly. The five values go through parameters
      ' whose order must match the placeholders.
      oleCmd = New OleDbCommand("Update  CanteenItems set CanteenItemName=?, CanteenItemCode=?,CanteenItemSName= ?,EmployeeContribution= ? ,EmployerContribution= ? where CanteenItemId=  " & objCanteenItem.CanteenItemId & "")
      oleCmd.Parameters.AddWithValue("@CanteenItemName", Trim(objCanteenItem.CanteenItemName))
      oleCmd.Parameters.AddWithValue("@CanteenItemCode", Trim(objCanteenItem.CanteenItemCode))
      oleCmd.Parameters.AddWithValue("@CanteenItemSName", Trim(objCanteenItem.CanteenItemSName))
      oleCmd.Parameters.AddWithValue("@EmployeeContribution", Trim(objCanteenItem.EmployeeContribution))
      oleCmd.Parameters.AddWithValue("@EmployerContribution", Trim(objCanteenItem.EmployerContribution))
      Call MyExecuteNonQuery(oleCmd)
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub
  ''' <summary>
  ''' Removes the row with the given id without any validation. The ByRef id is only read, never
  ''' assigned.
  ''' </summary>
  Public Shared Sub DeleteCanteenItem(ByRef CanteenItemId As Integer, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Try
      Call setupDB()
      oleCmd = New OleDbCommand("Delete From CanteenItems where CanteenItemId= " & CanteenItemId & "")
      Call MyExecuteNonQuery(oleCmd)
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Appends one RecordList per table row to the caller's list without clearing it first, so the
  ''' list must already exist.
  ''' </summary>
  Public Shared Sub GetCanteenItemNamesList(ByRef objCanteenItemList As ArrayList, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim dr As OleDbDataReader
    Dim objCanteenItem As RecordList
    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      oleCmd.CommandText = "select * from CanteenItems "
      dr = MyExecuteReader(oleCmd)
      While dr.Read
        objCanteenItem = New RecordList
        ' Id receives the item code, not CanteenItemId. CanteenTimings.DefaultItem holds this
        ' code, as the join in GetCanteenTimingDetails shows.
        objCanteenItem.Id = dr("CanteenItemCode")
        objCanteenItem.Name = dr("CanteenItemSName")
        objCanteenItemList.Add(objCanteenItem)
        objCanteenItem = Nothing
      End While
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub
  ''' <summary>
  ''' Fills the caller's object from the row matching its CanteenItemId. The id must be set before
  ''' the call.
  ''' </summary>
  Public Shared Sub GetCanteenItemDetailsById(ByRef objCanteenItem As CanteenItem, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim dr As OleDbDataReader
    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      oleCmd.CommandText = "select * from CanteenItems where CanteenItemId= " & objCanteenItem.CanteenItemId
      dr = MyExecuteReader(oleCmd)
      ' When no row matches, the object is left unchanged and no error message is set.
      If dr.Read Then
        objCanteenItem.CanteenItemName = dr("CanteenItemName")
        objCanteenItem.CanteenItemCode = dr("CanteenItemCode")
        objCanteenItem.CanteenItemSName = dr("CanteenItemSName")
        objCanteenItem.EmployeeContribution = dr("EmployeeContribution")
        objCanteenItem.EmployerContribution = dr("EmployerContribution")
      End If
    Catch ex As Exception
      objError.Message = ex.Message
    Finally
      Call UnloadDB(False)
    End Try

  End Sub

  ''' <summary>
  ''' Returns the default view of the first table filled by MyFill, ordered by short name. On
  ''' failure objdataView keeps whatever it held before.
  ''' </summary>
  Public Shared Sub GetCanteenItemDetails(ByRef objdataView As DataView, ByRef objError As ErrorObj)

    Dim oleCmd As OleDbCommand
    Dim objDataSet As DataSet

    Try
      Call setupDB()
      oleCmd = New OleDbCommand
      oleCmd.CommandText = "select * from CanteenItems order By CanteenItemSName"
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
  ''' Returns the first failing rule's message, or "" when all pass. Field checks run in a fixed
  ''' order before any database access: name, name length, code, short name, code length, then the
  ''' numeric checks.
  ''' </summary>
  Public Shared Function ValidateCanteenItem(ByVal objCanteenItem As CanteenItem) As String

    If Trim(objCanteenItem.CanteenItemName) = "" Then
      Return "Please enter Canteen Item Name."
    End If
    If Len(objCanteenItem.CanteenItemName) > 250 Then
      Return "Please enter Canteen Item Name with less than 250 characters."
    End If
    If Trim(objCanteenItem.CanteenItemCode) = "" Then
      Return "Please enter Item code."
    End If
    If Trim(objCanteenItem.CanteenItemSName) = "" Then
      Return "Please enter Item Short Name."
    End If
    If Len(objCanteenItem.CanteenItemCode) > 50 Then
      Return "Please enter Item code with less than 50 characters."
    End If
    ' The item code must pass the same numeric check as both contributions.
    If Not Utilities.CommonFunctions.ValidateNumeric(objCanteenItem.CanteenItemCode) Then
      Return "Please Enter Employee Canteen Item Code is Numeric only."
    End If
    If Not Utilities.CommonFunctions.ValidateNumeric(objCanteenItem.EmployeeContribution) Then
      Return "Please Enter Employee Contirbution is Numeric only."
    End If
    If Not Utilities.CommonFunctions.ValidateNumeric(objCanteenItem.EmployerContribution) Then
      Return "Please Enter Employer Contribution  is Numeric only."
    End If

    Dim dr As OleDbDataReader

    Try
      Call setupDB()

      Dim oleCmd As OleDbCommand
      ' Any other row sharing the name, code or short name counts as a duplicate. Excluding the
      ' object's own id lets an update keep its current values without matching itself.
      oleCmd = New OleDbCommand("Select CanteenItemId From CanteenItems Where ( CanteenItemName=  ? or CanteenItemCode=  ? or CanteenItemSName=  ?) and CanteenItemId <> " & objCanteenItem.CanteenItemId)
      oleCmd.Parameters.AddWithValue("@CanteenItemName", Trim(objCanteenItem.CanteenItemName))
      oleCmd.Parameters.AddWithValue("@CanteenItemCode", Trim(objCanteenItem.CanteenItemCode))
      oleCmd.Parameters.AddWithValue("@CanteenItemSName", Trim(objCanteenItem.CanteenItemSName))
      dr = MyExecuteReader(oleCmd)
      If dr.Read Then
        Return "Canteen Item Name or Code already exists."
      End If

      Return ""
    Catch ex As Exception
      Return ex.Message
    Finally
      Call UnloadDB(False)
    End Try
  End Function

#End Region


End Class
