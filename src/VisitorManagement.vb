Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common

''' <summary>
''' Groups shared data-access routines for visitor records, their fingerprint templates and their
''' visit logs. Every routine builds its SQL as text, opens the connection with setupDB and calls
''' UnloadDB in a Finally block. Failures are reported by putting the exception text into the
''' caller's ErrorObj instead of raising them. Callers treat an empty Message as success.
''' </summary>
Public Class VisitorManagement
    Inherits DatabaseConnection

    ''----------------------------------VisitorLogs---------------------------------

    ' date    : 18-Aug-2011
    ' action  : add VisitorLogs 
    Public Shared Sub AddVisitorLogs(ByRef objVisitorLogs As Master.VisitorLogs, ByRef objError As Common.ErrorObj)
        ' Validation runs before setupDB, so a rejected record returns with only the validation
        ' message set. In that case no connection is opened and no Finally block runs.
        objError.Message = ValidateVisitorLogs(objVisitorLogs)
        If objError.Message <> "" Then Exit Sub
        Dim objCommand As OleDbCommand
        Dim MyReader As OleDbDataReader
        Dim objCommandMaxID As OleDbCommand
        Try
            setupDB()
            ' Quotes in text fields are doubled so the value stays inside its SQL literal; for
            ' example, Gate 'A' is written as 'Gate ''A'''. Both times use a year-first 24-hour
            ' layout such as 2011-08-18 14:05:00. Numeric ids and AccessCardId are concatenated
            ' unquoted, so they must be numbers.
            objCommand = New OleDbCommand("Insert into VisitorLogs(VisitorId,EmployeeId,Purpose,VisitorIntime,VisitorOutTime,GateNo,IsAlone,VehicleType,VechileRegNo,VisitorLogRemarks,VisitorStatus,IdCard,NoofPeople,BadgeValidity,MaterialCarried,AccessCardId) values(" & objVisitorLogs.VisitorId & "," & objVisitorLogs.EmployeeId & ",'" & Replace(Trim(objVisitorLogs.Purpose), "'", "''") & "','" & objVisitorLogs.VisitorIntime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & objVisitorLogs.VisitorOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "','" & Replace(Trim(objVisitorLogs.GateNo), "'", "''") & "'," & objVisitorLogs.IsAlone * (1) & ",'" & Replace(objVisitorLogs.VehicleType, "'", "''") & "','" & Replace(objVisitorLogs.VechileRegNo, "'", "''") & "','" & Replace(objVisitorLogs.VisitorLogRemarks, "'", "''") & "','" & Replace(objVisitorLogs.VisitorStatus, "'", "''") & "','" & Replace(objVisitorLogs.IdCard, "'", "''") & "','" & Replace(objVisitorLogs.NoofPeople, "'", "''") & "','" & Replace(objVisitorLogs.BadgeValidity, "'", "''") & "','" & Replace(objVisitorLogs.MaterialCarried, "'", "''") & "'," & objVisitorLogs.AccessCardId & ")")
            MyExecuteNonQuery(objCommand)

            ' The new row's id is read back as the highest VisitorLogId in the table. It is copied
            ' into the caller's object, which is passed ByRef for this purpose.
            objCommandMaxID = New OleDbCommand("Select max(VisitorLogId) From VisitorLogs")
            MyReader = MyExecuteReader(objCommandMaxID)
            If MyReader.Read Then
                objVisitorLogs.VisitorLogId = MyReader.Item(0)
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date    : 18-Aug-2011
    ' action  : Update VisitorLogs 
    Public Shared Sub UpdateVisitorLogs(ByRef objVisitorLogs As Master.VisitorLogs, ByRef objError As Common.ErrorObj)
        ' Uses the same three checks as AddVisitorLogs. An update with no visitor, no employee or
        ' a blank purpose is refused before any SQL runs.
        objError.Message = ValidateVisitorLogs(objVisitorLogs)
        If objError.Message <> "" Then Exit Sub
        Dim cmd As OleDbCommand
        Try
            setupDB()
            ' Rewrites every editable column of the row picked by VisitorLogId. Unlike the insert,
            ' all text fields are trimmed here, so surrounding spaces are dropped on update. If no
            ' row has that id, nothing changes and no error is reported.
            cmd = New OleDbCommand("update VisitorLogs set VisitorId=" & objVisitorLogs.VisitorId & ",EmployeeId=" & objVisitorLogs.EmployeeId & " ,Purpose='" & Replace(Trim(objVisitorLogs.Purpose), "'", "''") & "',GateNo='" & Replace(Trim(objVisitorLogs.GateNo), "'", "''") & "',IsAlone=" & objVisitorLogs.IsAlone * (1) & ",VehicleType='" & Replace(Trim(objVisitorLogs.VehicleType), "'", "''") & "',VechileRegNo='" & Replace(Trim(objVisitorLogs.VechileRegNo), "'", "''") & "',VisitorLogRemarks='" & Replace(Trim(objVisitorLogs.VisitorLogRemarks), "'", "''") & "', VisitorStatus='" & Replace(Trim(objVisitorLogs.VisitorStatus), "'", "''") & "',VisitorIntime='" & objVisitorLogs.VisitorIntime.ToString("yyyy-MM-dd HH:mm:ss") & "',VisitorOutTime='" & objVisitorLogs.VisitorOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "',IdCard= '" & Replace(Trim(objVisitorLogs.IdCard), "'", "''") & "', NoofPeople='" & Replace(Trim(objVisitorLogs.NoofPeople), "'", "''") & "', MaterialCarried='" & Replace(Trim(objVisitorLogs.MaterialCarried), "'", "''") & "', BadgeValidity='" & Replace(Trim(objVisitorLogs.BadgeValidity), "'", "''") & "',AccessCardId=" & objVisitorLogs.AccessCardId & " where VisitorLogId= " & objVisitorLogs.VisitorLogId)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 25-Aug-2011
    ' action : update VisitorLog badgevalidity
    Public Shared Sub UpdateVisitorLogBadgeValidity(ByRef objVisitorLogs As VisitorLogs, ByRef objError As ErrorObj)
        ' The full validation still runs, even though only BadgeValidity is written. The caller's
        ' object must therefore carry a visitor, an employee and a purpose, not just the id and
        ' badge value.
        objError.Message = ValidateVisitorLogs(objVisitorLogs)
        If objError.Message <> "" Then Exit Sub
        Try
            setupDB()
            ' Only the BadgeValidity column of the matching log changes. The value is not trimmed,
            ' unlike UpdateVisitorLogs.
            Dim cmd As OleDbCommand = New OleDbCommand("update VisitorLogs set BadgeValidity='" & Replace(objVisitorLogs.BadgeValidity, "'", "''") & "' " & "where VisitorLogId= " & objVisitorLogs.VisitorLogId)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date    : 18-Aug-2011
    Public Shared Sub DeleteVisitorLogs(ByRef VisitorLogId As Integer, ByRef objError As Common.ErrorObj)
        ' Removes the log row outright, unlike DeleteVisitors, which only marks the visitor
        ' inactive. A missing id deletes nothing and reports no error.
        Try
            setupDB()
            Dim cmd As OleDbCommand = New OleDbCommand("Delete From VisitorLogs " & " where VisitorLogId= " & VisitorLogId)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date    : 18-Aug-2011
    ' action  : Get VistorLogs Details By Id
    Public Shared Sub GetVistorLogsDetailsById(ByRef objVisitorLogs As Master.VisitorLogs, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim cmd As OleDbCommand = New OleDbCommand
            ' Reads through the vw_VisitorLogs query text, which supplies joined visitor and
            ' employee columns. Only rows with RecordStatus=1 are returned. If nothing matches,
            ' the object keeps its previous values and no error is set.
            cmd.CommandText = "select * from (" & vw_VisitorLogs & " ) a where  RecordStatus=1 and VisitorLogId= " & objVisitorLogs.VisitorLogId
            MyReader = MyExecuteReader(cmd)
            If MyReader.Read Then
                objVisitorLogs.VisitorId = MyReader.Item("VisitorId")
                ' EmployeeId is converted through a string to an Integer, so a value the
                ' conversion rejects raises an error that ends up in objError.
                objVisitorLogs.EmployeeId = CInt(CStr(MyReader.Item("EmployeeId")))
                objVisitorLogs.Purpose = MyReader.Item("Purpose")
                objVisitorLogs.VisitorName = MyReader.Item("VisitorName")
                objVisitorLogs.VisitorCompany = MyReader.Item("VisitorCompany")
                objVisitorLogs.EmployeeCompany = MyReader.Item("CompanySName")
                objVisitorLogs.EmployeeDepartment = MyReader.Item("DepartmentSName")
                objVisitorLogs.EmployeeDesignation = MyReader.Item("Designation")
                objVisitorLogs.BadgeValidity = MyReader.Item("BadgeValidity")
                objVisitorLogs.VisitorIntime = MyReader.Item("VisitorIntime")
                objVisitorLogs.VisitorOutTime = MyReader.Item("VisitorOutTime")
                objVisitorLogs.GateNo = MyReader.Item("GateNo")
                objVisitorLogs.IsAlone = MyReader.Item("IsAlone")
                objVisitorLogs.VehicleType = MyReader.Item("VehicleType")
                objVisitorLogs.VechileRegNo = MyReader.Item("VechileRegNo")
                objVisitorLogs.IdCard = MyReader.Item("IdCard")
                objVisitorLogs.NoofPeople = MyReader.Item("NoofPeople")
                objVisitorLogs.VisitorLogRemarks = MyReader.Item("VisitorLogRemarks")
                objVisitorLogs.VisitorStatus = MyReader.Item("VisitorStatus")
                ' A log without an access card reads back as AccessCardId 0, not as a database
                ' null.
                If IsDBNull(MyReader.Item("AccessCardId")) Then
                    objVisitorLogs.AccessCardId = 0
                Else
                    objVisitorLogs.AccessCardId = CInt(CStr(MyReader.Item("AccessCardId")))
                End If
                objVisitorLogs.MaterialCarried = MyReader.Item("MaterialCarried")
                ' The display name joins code and name with a colon. For example, code 101 and
                ' name Ravi give "101:Ravi".
                objVisitorLogs.EmployeeName = MyReader.Item("EmployeeCode") & ":" & MyReader.Item("EmployeeName")

                ' The same command object is reused for a second query on the Employees table,
                ' keyed by the EmployeeId just read. The first reader is closed before the second
                ' query executes.
                cmd.CommandText = "select WorkPlace,ExtensionNO from Employees a where  RecordStatus=1 and EmployeeId= " & objVisitorLogs.EmployeeId
                MyReader.Close()
                MyReader = MyExecuteReader(cmd)
                If MyReader.Read Then
                    ' WorkPlace and ExtensionNo may be null in Employees. Null becomes an empty
                    ' string so the string properties never receive DBNull.
                    If IsDBNull(MyReader.Item("WorkPlace")) Then
                        objVisitorLogs.EmployeeWorkPlace = ""
                    Else
                        objVisitorLogs.EmployeeWorkPlace = MyReader.Item("WorkPlace")
                    End If
                    If IsDBNull(MyReader.Item("ExtensionNo")) Then
                        objVisitorLogs.EmployeeExtensionNo = ""
                    Else
                        objVisitorLogs.EmployeeExtensionNo = MyReader.Item("ExtensionNo")
                    End If

                End If


            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 18-Aug-2011
    ' action  : Get VisitorLogs Details with filter expression
    Public Shared Sub GetVisitorLogsWithFilterExperession(ByRef objdataview As DataView, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand
            ' FilterExperession is pasted in as the whole WHERE condition, so it must be a valid
            ' SQL predicate over the view's columns, such as "VisitorStatus='In'". No RecordStatus
            ' filter is added here. Rows come back newest check-in first, with ties broken by the
            ' later check-out.
            objCommand.CommandText = "select * from (" & vw_VisitorLogs & " ) a where " & FilterExperession & " order by VisitorInTime desc , VisitorOutTime Desc"
            Dim Ds As New DataSet
            MyFill(objCommand, Ds)
            ' The caller receives the default view of the first table filled into a fresh DataSet.
            objdataview = Ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    Public Shared Sub getVisitorCount(ByRef VisitorCount As Integer, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As New OleDbCommand
            ' Counts distinct combinations of name, company, phone and email across all Visitors
            ' rows, inactive ones included. Two rows that agree on all four values count once. A
            ' soft-deleted visitor carries the del_ prefix, so it counts apart from an active row
            ' with otherwise identical values.
            objCommand.CommandText = "select count(1) from (select distinct Visitorname ,VisitorCompany ,VisitorPhoneNo,VisitorEmail from  Visitors)  a "
            MyReader = MyExecuteReader(objCommand)
            If MyReader.Read Then
                ' If the query returns no row, VisitorCount keeps whatever value the caller passed
                ' in.
                VisitorCount = MyReader.Item(0)
            End If
            MyReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    ' date	: 18-Aug-2011
    Public Shared Function ValidateVisitorLogs(objVisitorLogs As VisitorLogs) As String

        ' Checks run in order and the first failure is returned. For example, a log missing both
        ' visitor and purpose reports only the visitor message. A return of "" means every check
        ' passed.
        If objVisitorLogs.VisitorId = 0 Then
            Return "Please Select Visitor."
        End If
        If objVisitorLogs.EmployeeId = 0 Then
            Return "Please select To meet Employee Name."
        End If
        If Trim(objVisitorLogs.Purpose) = "" Then
            Return "Please enter Purpose."
        End If
        Return ""
    End Function

    ' date  : 9-Aug-2011
    ' action  : Get EmployeeDetails with filter expression
    Public Shared Sub GetToMeetEmployees(ByRef objdataview As DataView, ByVal ObjCompanyIdList As String, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj, ByVal AscDesc As String)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand
            ' ObjCompanyIdList goes inside IN(...) as given, so it must be a comma-separated id
            ' list such as "1,4". AscDesc is glued directly after StringCode, so a non-empty value
            ' needs a leading space, as in " desc". Employees sort by StringCode, then by
            ' NumericCode, both in that direction.
            objCommand.CommandText = "select  EmployeeId, EmployeeName ,EmployeeCode ,CompanySName,Designation,DepartmentSName,WorkPlace,ExtensionNo from  ( " & vw_EmployeeDetails & " )  a  where RecordStatus=1 and CompanyId In(" & ObjCompanyIdList & ") and " & FilterExperession & " order by StringCode" & AscDesc & " ,NumericCode " & AscDesc
            Dim Ds As New DataSet
            MyFill(objCommand, Ds)
            objdataview = Ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 1-Sep-2011
    ' action  : Get VisitorDetails in Dataset with filter expression
    Public Shared Sub GetVisitorDetailsInDataSetWithFilterExperession(ByRef dsSet As DataSet, ByVal ObjCompanyIdList As String, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand
            ' Fills the DataSet the caller passes in rather than creating one, so the results land
            ' in whatever tables that DataSet already has or adds. Only active log rows are
            ' included, newest check-in first.
            objCommand.CommandText = "select * from ( " & vw_VisitorLogs & " ) a where  RecordStatus=1 and " & FilterExperession & " order by VisitorInTime desc , VisitorOutTime Desc"
            MyFill(objCommand, dsSet)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 22-Sep-2011
    ' action  : Function To get latest VisitorLogId by given filter string
    Public Shared Sub GetVisitorLogIdWithFilterExperession(ByRef VisitorLogId As Integer, ByVal ObjCompanyIdList As String, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Queries the base VisitorLogs table rather than the view, so the filter may only name
            ' columns of VisitorLogs. Only the first row is read, which is the log with the latest
            ' check-in. When nothing matches, VisitorLogId keeps its incoming value.
            objCommand.CommandText = "select VisitorLogId from  VisitorLogs where  " & FilterExperession & " order by VisitorInTime desc , VisitorOutTime Desc"
            MyReader = MyExecuteReader(objCommand)
            If MyReader.Read Then
                VisitorLogId = MyReader.Item("VisitorLogId")
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 009-Oct-2011
    Public Shared Sub SaveVisitorLogFPtemplate(ByVal VisitorLogId As Integer, ByVal FPtemplate As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            ' Stores a single template string on one log row. The template is not trimmed, and
            ' quotes in it are doubled before it is embedded.
            Dim cmd As OleDbCommand = New OleDbCommand("update VisitorLogs set FPtemplate='" & Replace(FPtemplate, "'", "''") & "' where VisitorLogId= " & VisitorLogId)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 16-Nov-2011
    Public Shared Sub GetFingerprint(ByRef ArrVisitorFP As ArrayList, ByRef objError As ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim cmd As OleDbCommand = New OleDbCommand("select VisitorId,FPTemplate1,FPTemplate2 from VisitorFingerprints ")
            MyReader = MyExecuteReader(cmd)
            ' A new list replaces whatever the caller passed in, so earlier contents are discarded
            ' even if the query then fails.
            ArrVisitorFP = New ArrayList
            While MyReader.Read
                Dim objVisitors As New Visitors
                ' Each fingerprint row yields one Visitors object. VisitorId is set only when at
                ' least one template is non-empty, so a row with both templates empty or null is
                ' still added but keeps the default id.
                If Not IsDBNull(MyReader.Item("FPTemplate1")) AndAlso MyReader.Item("FPTemplate1") <> "" Then
                    objVisitors.FpTemplate1 = MyReader.Item("FPTemplate1")
                    objVisitors.VisitorId = CInt(CStr(MyReader.Item("VisitorId")))
                End If
                If Not IsDBNull(MyReader.Item("FPTemplate2")) AndAlso MyReader.Item("FPTemplate2") <> "" Then
                    objVisitors.FpTemplate2 = MyReader.Item("FPTemplate2")
                    objVisitors.VisitorId = CInt(CStr(MyReader.Item("VisitorId")))
                End If
                ArrVisitorFP.Add(objVisitors)
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    '------------------Visitors---------------------------------


    ' date	: 18-Aug-2011
    ' action : add Visitors 
    Public Shared Sub AddVisitors(ByRef objVisitors As Master.Visitors, ByRef objError As Common.ErrorObj)
        ' ValidateVisitors opens and closes its own connection for the duplicate check. That
        ' connection is finished before setupDB runs below.
        objError.Message = ValidateVisitors(objVisitors)
        If objError.Message <> "" Then Exit Sub
        Dim objCommand As OleDbCommand
        Dim MyReader As OleDbDataReader
        Dim objCommandMaxID As OleDbCommand
        Try
            setupDB()
            ' New visitors are always inserted with RecordStatus 1. All text fields are trimmed
            ' and quote-doubled. The two flag fields are multiplied by 1 so they are written as
            ' numbers in the SQL text.
            objCommand = New OleDbCommand("Insert into Visitors(VisitorName,VisitorCompany,VisitorLocation,VisitorAddress,VisitorPhoneNo,VisitorMobileNo,VisitorEmail,VisitorType,VisitorRemarks,IsRegularVisitor,IsVIPVisitor,VisitorDesignation,RecordStatus) values('" & Replace(Trim(objVisitors.VisitorName), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorCompany), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorLocation), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorAddress), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorPhoneNo), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorMobileNo), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorEmail), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorType), "'", "''") & "','" & Replace(Trim(objVisitors.VisitorRemarks), "'", "''") & "'," & objVisitors.IsRegularVisitor * (1) & "," & objVisitors.IsVIPVisitor * (1) & ",'" & Replace(Trim(objVisitors.VisitorDesignation), "'", "''") & "',1)")
            MyExecuteNonQuery(objCommand)

            ' As with visit logs, the new VisitorId is taken as the table's highest id and written
            ' back into the caller's object.
            objCommandMaxID = New OleDbCommand("Select max(VisitorId) From Visitors")
            MyReader = MyExecuteReader(objCommandMaxID)
            If MyReader.Read Then
                objVisitors.VisitorId = MyReader.Item(0)
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 18-Aug-2011
    ' action : Update Visitors 
    Public Shared Sub UpdateVisitors(ByRef objVisitors As Visitors, ByRef objError As ErrorObj)
        ' For an update, the duplicate check compares the new name and company against every other
        ' VisitorId. Renaming a visitor to match another visitor's name and company is therefore
        ' refused.
        objError.Message = ValidateVisitors(objVisitors)
        If objError.Message <> "" Then Exit Sub
        Dim cmd As OleDbCommand
        Try
            setupDB()
            ' Every field except RecordStatus and the fingerprints is overwritten for the row with
            ' this VisitorId.
            cmd = New OleDbCommand("update Visitors set VisitorName='" & Replace(Trim(objVisitors.VisitorName), "'", "''") & "',VisitorCompany='" & Replace(Trim(objVisitors.VisitorCompany), "'", "''") & "',VisitorLocation='" & Replace(Trim(objVisitors.VisitorLocation), "'", "''") & "',VisitorAddress='" & Replace(Trim(objVisitors.VisitorAddress), "'", "''") & "',VisitorPhoneNo='" & Replace(Trim(objVisitors.VisitorPhoneNo), "'", "''") & "',VisitorMobileNo='" & Replace(Trim(objVisitors.VisitorMobileNo), "'", "''") & "',VisitorEmail='" & Replace(Trim(objVisitors.VisitorEmail), "'", "''") & "',VisitorType='" & Replace(Trim(objVisitors.VisitorType), "'", "''") & "',VisitorRemarks= '" & Replace(Trim(objVisitors.VisitorRemarks), "'", "''") & "',IsRegularVisitor=" & objVisitors.IsRegularVisitor * (1) & ",IsVIPVisitor=" & objVisitors.IsVIPVisitor * (1) & ",VisitorDesignation ='" & Replace(Trim(objVisitors.VisitorDesignation), "'", "''") & "' where VisitorId= " & objVisitors.VisitorId)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date    : 18-Aug-2011
    Public Shared Sub DeleteVisitors(ByRef VisitorId As Integer, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            ' The delete is soft: the row is marked inactive and its name is prefixed with del_.
            ' For example, "Asha" becomes "del_Asha". Because ValidateVisitors does not filter on
            ' RecordStatus, the prefix is what lets a new visitor reuse the same name and company.
            Dim cmd As OleDbCommand = New OleDbCommand("Update Visitors set RecordStatus=0, VisitorName= 'del_'+ VisitorName where VisitorId= " & VisitorId & "")
            MyExecuteNonQuery(cmd)
            ' Fingerprint rows are removed for good. This statement runs only if the status update
            ' succeeded, since an exception skips straight to Catch.
            Dim cmd2 As OleDbCommand = New OleDbCommand("delete from VisitorFingerPrints " & " where VisitorId= " & VisitorId)
            MyExecuteNonQuery(cmd2)
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 18-Aug-2011
    Public Shared Function ValidateVisitors(objVisitors As Visitors) As String
        ' All three required fields are checked before the database is touched. Whitespace-only
        ' values count as blank.
        If Trim(objVisitors.VisitorName) = "" Then
            Return "Please enter Visitor Name."
        End If
        If Trim(objVisitors.VisitorCompany) = "" Then
            Return "Please enter Visitor Company."
        End If
        If Trim(objVisitors.VisitorMobileNo) = "" Then
            Return "Please enter Visitor Contact Number."
        End If
        Try
            setupDB()
            Dim cmd As OleDbCommand
            Dim MyReader1 As OleDbDataReader
            ' A new visitor usually has VisitorId 0, so every existing row is compared. On update,
            ' the visitor's own row is excluded. The match is on exact trimmed name plus company,
            ' regardless of RecordStatus.
            cmd = New OleDbCommand("Select VisitorId From Visitors Where ( VisitorName=  '" & Replace(Trim(objVisitors.VisitorName), "'", "''") & "' and VisitorCompany=  '" & Replace(Trim(objVisitors.VisitorCompany), "'", "''") & "') and VisitorId <> " & objVisitors.VisitorId)
            MyReader1 = MyExecuteReader(cmd)
            If MyReader1.Read Then
                Return "Visitor already exists."
            End If
        Catch ex As Exception
            ' A database error during the duplicate check is returned as the validation message.
            ' The caller then stops just as it would for a real validation failure.
            Return ex.Message
        Finally
            ' The Finally block also runs after the Return statements inside Try, so the
            ' connection is released on every path.
            UnloadDB()
        End Try
        Return ""
    End Function

    ' date    : 18-Aug-2011
    Public Shared Sub GetVisitorsDetailsById(ByRef objVisitors As Visitors, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader1, MyReader2 As OleDbDataReader
            Dim cmd As OleDbCommand = New OleDbCommand
            ' Reads the visitor row whatever its RecordStatus, so a soft-deleted visitor can still
            ' be loaded by id. If the id is missing, the object's fields are left as they were.
            cmd.CommandText = "select * from Visitors where VisitorId= " & objVisitors.VisitorId
            MyReader1 = MyExecuteReader(cmd)
            If MyReader1.Read Then
                objVisitors.VisitorName = MyReader1.Item("VisitorName")
                objVisitors.VisitorCompany = MyReader1.Item("VisitorCompany")
                objVisitors.VisitorLocation = MyReader1.Item("VisitorLocation")
                objVisitors.VisitorAddress = MyReader1.Item("VisitorAddress")
                objVisitors.VisitorPhoneNo = MyReader1.Item("VisitorPhoneNo")
                objVisitors.VisitorMobileNo = MyReader1.Item("VisitorMobileNo")
                objVisitors.VisitorEmail = MyReader1.Item("VisitorEmail")
                objVisitors.VisitorType = MyReader1.Item("VisitorType")
                objVisitors.VisitorRemarks = MyReader1.Item("VisitorRemarks")
                objVisitors.VisitorDesignation = MyReader1.Item("VisitorDesignation")
                objVisitors.IsRegularVisitor = MyReader1.Item("IsRegularVisitor")
                objVisitors.IsVIPVisitor = MyReader1.Item("IsVIPVisitor")
            End If
            MyReader1.Close()

            ' Fingerprints live in a separate table with at most one row per visitor, as
            ' SaveVisitorsFPtemplate keeps it. When there is no row, both template properties keep
            ' their previous values.
            cmd.CommandText = "select * from VisitorFingerPrints where VisitorId= " & objVisitors.VisitorId
            MyReader2 = MyExecuteReader(cmd)
            If MyReader2.Read Then
                objVisitors.FpTemplate1 = MyReader2.Item("FPTemplate1")
                objVisitors.FpTemplate2 = MyReader2.Item("FPTemplate2")
            End If
            MyReader2.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    Public Shared Sub GetVisitorIdByAccessCaerdId(ByRef VisitorId As String, ByVal AccessCardId As Integer, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim cmd1 As OleDbCommand = New OleDbCommand()
            ' Several logs can share one access card. Sorting by VisitorLogId descending makes the
            ' first row the most recently created log. The result is its VisitorId, stored into a
            ' String parameter. If the card was never used, VisitorId is left unchanged.
            cmd1.CommandText = "select VisitorId from VisitorLogs where AccessCardId= " & AccessCardId & " order by VisitorLogId desc"
            MyReader = MyExecuteReader(cmd1)
            If MyReader.Read Then
                VisitorId = MyReader.Item("VisitorId")
            End If
            MyReader.Close()
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 19-Aug-2011
    ' action  : Get VisitorDetails with filter expression
    Public Shared Sub GetVisitorsDetailWithFilterExperession(ByRef objdataview As DataView, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim objCommand As New OleDbCommand
            ' Only active visitors are returned, sorted by name. The filter is appended after
            ' "and", so it must be a complete SQL condition over Visitors columns.
            objCommand.CommandText = "select * from  Visitors where  RecordStatus=1 and " & FilterExperession & " order by VisitorName"
            Dim Ds As New DataSet
            MyFill(objCommand, Ds)
            objdataview = Ds.Tables(0).DefaultView
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 26-Sep-2011
    ' action  : Function To get Visitors in arraylist by given filter string
    Public Shared Sub GetarrVisitorIdWithFilterExperession(ByRef arrVisitors As ArrayList, ByVal FilterExperession As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Results are appended to the caller's list without clearing it, so the list must
            ' already exist. Calling twice with the same list duplicates entries.
            objCommand.CommandText = "select VisitorId,VisitorName,VisitorCompany,VisitorDesignation,VisitorLocation,VisitorPhoneNo,VisitorMobileNo,VisitorEMail,VisitorType,VisitorRemarks from  Visitors where  Recordstatus=1 and " & FilterExperession & " order by VisitorName"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                Dim objVisitors As New Visitors
                objVisitors.VisitorId = MyReader.Item("VisitorId")
                objVisitors.VisitorName = MyReader.Item("VisitorName")
                objVisitors.VisitorCompany = MyReader.Item("VisitorCompany")
                objVisitors.VisitorLocation = MyReader.Item("VisitorLocation")
                objVisitors.VisitorDesignation = MyReader.Item("VisitorDesignation")
                objVisitors.VisitorType = MyReader.Item("VisitorType")
                objVisitors.VisitorRemarks = MyReader.Item("VisitorRemarks")
                objVisitors.VisitorMobileNo = MyReader.Item("VisitorMobileNo")
                objVisitors.VisitorPhoneNo = MyReader.Item("VisitorPhoneNo")
                objVisitors.VisitorEmail = MyReader.Item("VisitorEmail")
                arrVisitors.Add(objVisitors)
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date	: 22-Aug-2011
    Public Shared Sub SaveVisitorsFPtemplate(ByVal VisitorId As Integer, ByVal FPtemplate1 As String, ByVal FPtemplate2 As String, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim cmd As OleDbCommand
            Dim MyReader As OleDbDataReader
            Dim cmdFP As OleDbCommand
            ' Keeps one fingerprint row per visitor. If a row exists, both templates are
            ' overwritten in place. Otherwise a new row is inserted with the visitor id.
            cmd = New OleDbCommand("select VisitorFingerPrintId from VisitorFingerPrints  where VisitorId= " & VisitorId)
            MyReader = MyExecuteReader(cmd)
            If MyReader.Read Then
                ' The update targets the existing row's own VisitorFingerPrintId, taken from the
                ' first column of the lookup just read.
                cmdFP = New OleDbCommand("update VisitorFingerPrints " & "set FPTemplate1='" & Replace(Trim(FPtemplate1), "'", "''") & "',FPTemplate2='" & Replace(Trim(FPtemplate2), "'", "''") & "' " & "where VisitorFingerPrintId=" & MyReader.Item(0))
                MyExecuteNonQuery(cmdFP)
            Else
                cmdFP = New OleDbCommand("Insert into VisitorFingerPrints (VisitorId,FPTemplate1,FPTemplate2) " & " values(" & VisitorId & ",'" & Replace(Trim(FPtemplate1), "'", "''") & "','" & Replace(Trim(FPtemplate2), "'", "''") & "')")
                MyExecuteNonQuery(cmdFP)
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub


    '------------------=Others=-------------------------

    ' date	: 18-Nov-2011
    ' action : get distinct visitor type
    Public Shared Sub GetDistinctVisitorType(ByRef VisitorTypeList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As New OleDbCommand
            ' Builds a pick list of visitor types from active visitors only, skipping empty
            ' strings and sorted alphabetically. The caller's list is appended to, not replaced.
            objCommand.CommandText = "select Distinct VisitorType from  Visitors where RecordStatus=1 and VisitorType <> '' order by VisitorType"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                VisitorTypeList.Add(CStr(MyReader.Item("VisitorType")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 1-Sep-2011
    ' action  : Function To get distinct purpose in arraylist
    Public Shared Sub GetDistinctPurpose(ByRef ToMeetDepartmentList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Despite the parameter's name, the list receives the distinct Purpose values from all
            ' logs. No RecordStatus filter applies, and empty purposes are skipped.
            objCommand.CommandText = "select Distinct Purpose from  VisitorLogs where Purpose <> '' order by Purpose"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                ToMeetDepartmentList.Add(CStr(MyReader.Item("Purpose")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 1-Sep-2011
    ' action  : Function To get distinct LocationArrayList in arraylist
    Public Shared Sub GetDistinctLocation(ByRef LocationList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Locations come only from active visitors, so a location used only by soft-deleted
            ' visitors drops out of the list.
            objCommand.CommandText = "select Distinct VisitorLocation from  Visitors  where  RecordStatus=1 and VisitorLocation <>'' order by VisitorLocation"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                LocationList.Add(CStr(MyReader.Item("VisitorLocation")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 1-Sep-2011
    ' action  : Function To get distinct VehicleTypeArrayList in arraylist
    Public Shared Sub GetDistinctVehicleType(ByRef VehicleTypeList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Vehicle types are gathered from every log row, with empty values excluded, and
            ' returned in alphabetical order.
            objCommand.CommandText = "select Distinct VehicleType from  VisitorLogs where VehicleType <> '' order by VehicleType"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                VehicleTypeList.Add(CStr(MyReader.Item("VehicleType")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 23-Sep-2011
    ' action  : Function To get distinct GateNoArrayList in arraylist
    Public Shared Sub GetDistinctGateNo(ByRef GateNoList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Gate numbers are stored as text and sorted as text. For example, "10" sorts before
            ' "2".
            objCommand.CommandText = "select Distinct GateNo from  VisitorLogs  where GateNo <>'' order by GateNo"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                GateNoList.Add(CStr(MyReader.Item("GateNo")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

    ' date  : 1-Sep-2011
    ' action  : Function To get distinct VisitorCompanyArrayList in arraylist
    Public Shared Sub GetDistinctVisitorCompany(ByRef VisitorCompanyList As ArrayList, ByRef objError As Common.ErrorObj)
        Try
            setupDB()
            Dim MyReader As OleDbDataReader
            Dim objCommand As OleDbCommand = New OleDbCommand
            ' Companies come only from active visitors. The result is appended to the caller's
            ' existing list, in alphabetical order.
            objCommand.CommandText = "select Distinct VisitorCompany from  Visitors  where RecordStatus=1 and VisitorCompany <>'' order by VisitorCompany"
            MyReader = MyExecuteReader(objCommand)
            While MyReader.Read
                VisitorCompanyList.Add(CStr(MyReader.Item("VisitorCompany")))
            End While
        Catch ex As Exception
            objError.Message = ex.Message
        Finally
            UnloadDB()
        End Try
    End Sub

End Class
