' Stores the log-record export layout in the LogRecordFormat table, checks it, reads single format
' values back, reads a table name and a database file name from text files beside the executable,
' and works out a user's punch direction from DeviceLogs counts. SaveFormatSettings runs
' Validation, which calls ValidateForDistinctDataFieldName, before it touches the database, then
' replaces the table's contents with one row. Each database method pairs setupDB with UnloadDB
' from the inherited base class, so those calls must stay balanced. The database methods report
' failures through the by-reference ErrorObj rather than throwing, while the two file readers fall
' back to fixed defaults.
Imports System.Data.OleDb
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Data.Common
Imports System.IO
Partial Public Class DeviceManagement
    Inherits eTimeTrackLiteLibrary.DatabaseConnection

#Region " Data Tab   "

    ''' <summary>
    ''' Saves the settings as the only row of LogRecordFormat by deleting every row and then
    ''' inserting one. A failed delete only records its message and the insert still runs; a failed
    ''' insert replaces that message, so the caller sees the last error.
    ''' </summary>
    Public Shared Sub SaveFormatSettings(ByVal objFormatSettings As FormatSettings, ByRef objErrorObj As ErrorObj)

        Dim Query As String
        Dim cmd As New OleDbCommand()
        objErrorObj = New ErrorObj()
        ' Validation runs before setupDB, so an early exit leaves no connection that would need
        ' UnloadDB.
        If Validation(objFormatSettings, objErrorObj) = False Then
            Exit Sub
        End If
        setupDB()
        Dim str1 As String
        str1 = " Delete from LogRecordFormat "
        Try
            cmd = New OleDbCommand(str1)
            MyExecuteNonQuery(cmd)
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        End Try

        ' There are 32 columns and 32 placeholders. OleDb binds "?" markers by position, not by
        ' name, so the AddWithValue calls below must follow this exact column order.
        Query = "Insert into  LogRecordFormat(Status,FileName,PrefixFileName,FileFormat,Separator,DataField1,DataField2,DataField3,DataField4,DataField5,DataField6,DataField7,DataField8,DataField9,Format1,Format2,Format3,Format4,Format5,Format6,Format7,Format8,Format9,Lbl1,Lbl2,InDir,OutDir,BreakIn,BreakOut,SqlStatus,MSAccessStatus,OracleStatus)values(" & _
                "?,?,?,?,?,?,?,?," & _
                "?,?,?,?,?,?,?,?," & _
                "?,?,?,?,?,?,?,?," & _
                "?,?,?,?,?,?,?,?)"

        cmd = New OleDbCommand()
        Try
            cmd = New OleDbCommand(Query)
            ' In VB, comparing a String with Nothing is also true for "", so both null and empty
            ' values are stored as "" and no parameter is left null. IIf evaluates both branches
            ' every time.
            cmd.Parameters.AddWithValue("Status", IIf(objFormatSettings.UploadlogToTxtFile.ToString() = Nothing, "", objFormatSettings.UploadlogToTxtFile.ToString()))
            cmd.Parameters.AddWithValue("FileName", IIf(objFormatSettings.FileName = Nothing, "", objFormatSettings.FileName))
            cmd.Parameters.AddWithValue("PrefixFileName", IIf(objFormatSettings.PrefixFileName = Nothing, "", objFormatSettings.PrefixFileName))
            cmd.Parameters.AddWithValue("FileFormat", IIf(objFormatSettings.FileExtenstion = Nothing, "", objFormatSettings.FileExtenstion))
            cmd.Parameters.AddWithValue("Separator", IIf(objFormatSettings.FieldSeperator = Nothing, "", objFormatSettings.FieldSeperator))
            cmd.Parameters.AddWithValue("DataField1", IIf(objFormatSettings.Field_1_Name = Nothing, "", objFormatSettings.Field_1_Name))
            cmd.Parameters.AddWithValue("DataField2", IIf(objFormatSettings.Field_2_Name = Nothing, "", objFormatSettings.Field_2_Name))
            cmd.Parameters.AddWithValue("DataField3", IIf(objFormatSettings.Field_3_Name = Nothing, "", objFormatSettings.Field_3_Name))
            cmd.Parameters.AddWithValue("DataField4", IIf(objFormatSettings.Field_4_Name = Nothing, "", objFormatSettings.Field_4_Name))
            cmd.Parameters.AddWithValue("DataField5", IIf(objFormatSettings.Field_5_Name = Nothing, "", objFormatSettings.Field_5_Name))
            cmd.Parameters.AddWithValue("DataField6", IIf(objFormatSettings.Field_6_Name = Nothing, "", objFormatSettings.Field_6_Name))
            cmd.Parameters.AddWithValue("DataField7", IIf(objFormatSettings.Field_7_Name = Nothing, "", objFormatSettings.Field_7_Name))
            cmd.Parameters.AddWithValue("DataField8", IIf(objFormatSettings.Field_8_Name = Nothing, "", objFormatSettings.Field_8_Name))
            cmd.Parameters.AddWithValue("DataField9", IIf(objFormatSettings.Field_9_Name = Nothing, "", objFormatSettings.Field_9_Name))
            cmd.Parameters.AddWithValue("Format1", IIf(objFormatSettings.Field_1_Format = Nothing, "", objFormatSettings.Field_1_Format))
            cmd.Parameters.AddWithValue("Format2", IIf(objFormatSettings.Field_2_Format = Nothing, "", objFormatSettings.Field_2_Format))
            cmd.Parameters.AddWithValue("Format3", IIf(objFormatSettings.Field_3_Format = Nothing, "", objFormatSettings.Field_3_Format))
            cmd.Parameters.AddWithValue("Format4", IIf(objFormatSettings.Field_4_Format = Nothing, "", objFormatSettings.Field_4_Format))
            cmd.Parameters.AddWithValue("Format5", IIf(objFormatSettings.Field_5_Format = Nothing, "", objFormatSettings.Field_5_Format))
            cmd.Parameters.AddWithValue("Format6", IIf(objFormatSettings.Field_6_Format = Nothing, "", objFormatSettings.Field_6_Format))
            cmd.Parameters.AddWithValue("Format7", IIf(objFormatSettings.Field_7_Format = Nothing, "", objFormatSettings.Field_7_Format))
            cmd.Parameters.AddWithValue("Format8", IIf(objFormatSettings.Field_8_Format = Nothing, "", objFormatSettings.Field_8_Format))
            cmd.Parameters.AddWithValue("Format9", IIf(objFormatSettings.Field_9_Format = Nothing, "", objFormatSettings.Field_9_Format))
            cmd.Parameters.AddWithValue("Lbl1", IIf(objFormatSettings.Out_Dir_lbl_Name = Nothing, "", objFormatSettings.Out_Dir_lbl_Name))
            cmd.Parameters.AddWithValue("Lbl2", IIf(objFormatSettings.Out_Dir_txtBox_name = Nothing, "", objFormatSettings.Out_Dir_txtBox_name))
            cmd.Parameters.AddWithValue("InDir", IIf(objFormatSettings.In_Dir_txtbox_Value = Nothing, "", objFormatSettings.In_Dir_txtbox_Value))
            cmd.Parameters.AddWithValue("OutDir", IIf(objFormatSettings.Out_Dir_txtbox_Value = Nothing, "", objFormatSettings.Out_Dir_txtbox_Value))
            cmd.Parameters.AddWithValue("BreakIn", IIf(objFormatSettings.BreakIn_txtbx_value = Nothing, "", objFormatSettings.BreakIn_txtbx_value))
            cmd.Parameters.AddWithValue("BreakOut", IIf(objFormatSettings.BreakOut_txtbx_value = Nothing, "", objFormatSettings.BreakOut_txtbx_value))
            ' Both IIf branches are the same, so whichever way the test goes, the column receives
            ' the flag's ToString text. The next two lines work the same way.
            cmd.Parameters.AddWithValue("SqlStatus", IIf(Not objFormatSettings.SqlStatus, objFormatSettings.SqlStatus.ToString(), objFormatSettings.SqlStatus.ToString()))
            cmd.Parameters.AddWithValue("MSAccessStatus", IIf(Not objFormatSettings.MSAccessStatus, objFormatSettings.MSAccessStatus.ToString(), objFormatSettings.MSAccessStatus.ToString()))
            cmd.Parameters.AddWithValue("OracleStatus", IIf(Not objFormatSettings.OracleStatus, objFormatSettings.OracleStatus.ToString(), objFormatSettings.OracleStatus.ToString()))
            MyExecuteNonQuery(cmd)

        Catch ex As Exception
            objErrorObj.Message = ex.Message

        Finally
            ' This Finally also closes the connection opened before the delete, which has no
            ' cleanup of its own.
            UnloadDB()
        End Try

    End Sub

    ''' <summary>
    ''' Rules are checked in order and the first failure's message is returned. For example, "txt"
    ''' passes the extension checks and "json" fails the length rule.
    ''' </summary>
    Public Shared Function Validation(ByVal objFormatSettings As FormatSettings, ByRef objErrorObj As ErrorObj) As Boolean
        objErrorObj = New ErrorObj()


        ' Because = "" is also true when the extension is Nothing, a null extension stops here
        ' before .Length could be read from it.
        If objFormatSettings.FileExtenstion = "" Then
            objErrorObj.Message = "Please Enter File Extension."
            Return False
        End If

        If objFormatSettings.FileExtenstion.Length > 3 Then
            objErrorObj.Message = "File Extension Length must not be greater than 3"
            Return False
        End If

        If Not ValidateForDistinctDataFieldName(objFormatSettings, objErrorObj) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Counts how often certain field names appear among the first seven data fields. The result
    ''' depends only on the "Direction" count and on the direction values.
    ''' </summary>
    Public Shared Function ValidateForDistinctDataFieldName(ByVal objFormatSettings As FormatSettings, ByRef objErrorObj As ErrorObj) As Boolean
        Dim i As Integer = 0
        Dim Pdt As Integer = 0
        Dim Dir As Integer = 0
        Dim ec As Integer = 0
        Dim rf As Integer = 0
        Dim In_Dir_Flag As Integer = 0
        Dim Dv_Flag As Integer = 0
        Dim Dv_Name As Integer = 0
        Dim Time_In_Minutes As Integer = 0
        Dim Reserved_Field As Integer = 0

        objErrorObj = New ErrorObj()

        ' New String(6) makes seven elements, indices 0 to 6, holding Field_1 to Field_7. Fields 8
        ' and 9 are not examined.
        Dim Datafields() As String = New String(6) {objFormatSettings.Field_1_Name, objFormatSettings.Field_2_Name, objFormatSettings.Field_3_Name, objFormatSettings.Field_4_Name, objFormatSettings.Field_5_Name, objFormatSettings.Field_6_Name, objFormatSettings.Field_7_Name}

        While i < Datafields.Length

            If CStr(Datafields.GetValue(i)) = "Direction" Then
                Dir = Dir + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Punch DateTime" Then
                Pdt = Pdt + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Employee code" Then
                ec = ec + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Device Id" Then
                Dv_Flag = Dv_Flag + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Device Name" Then
                Dv_Name = Dv_Name + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Time In Minutes" Then
                Time_In_Minutes = Time_In_Minutes + 1
            End If
            If CStr(Datafields.GetValue(i)) = "Reserved Field" Then
                Reserved_Field = Reserved_Field + 1
            End If
            i = i + 1
        End While

        ' Example: two fields named "Direction" fail here. One "Direction" field with either
        ' direction value blank fails on the next branch. No "Direction" field passes, whatever
        ' the direction values are.
        If Dir > 1 Then
            objErrorObj.Message = "Please Select  distinct DIRECTION Data field."
            Return False
        ElseIf Dir = 1 AndAlso (objFormatSettings.Out_Dir_txtbox_Value = "" Or objFormatSettings.In_Dir_txtbox_Value = "") Then
            objErrorObj.Message = "In Direction Field Vlaue or Out Direction field Value Cannot be Blank."
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reads the FormatN column named by the sequence number from the first row. For example, "3"
    ''' selects Format3. Integer.Parse lets only numeric text into the SQL, and non-numeric input
    ''' throws, which is caught into the message. If there is no row, FieldValue keeps the value the
    ''' caller passed in.
    ''' </summary>
    Public Shared Sub GetFieldValueBySequenceNumber(ByVal SequenceNumber As String, ByRef FieldValue As String, ByRef objErrorObj As ErrorObj)
        objErrorObj = New ErrorObj()
        setupDB()
        Dim cmd As New OleDbCommand()
        Try
            cmd = New OleDbCommand("select  Format" & Integer.Parse(SequenceNumber).ToString() & " as FieldValue  from   LogRecordFormat ")
            Dim dr As OleDbDataReader = MyExecuteReader(cmd)
            If dr.Read Then
                ' A DBNull column comes back as "", so callers never get DBNull.
                FieldValue = IIf(IsDBNull(dr("FieldValue")) = True, "", dr("FieldValue"))
            End If
        Catch ex As Exception
            objErrorObj.Message = ex.Message
        Finally
            UnloadDB()
        End Try

    End Sub


    ''' <summary>
    ''' Takes the table name from the first line of TableName.txt in the application base directory.
    ''' Any read failure falls back to "LogRecords".
    ''' </summary>
    Public Shared Sub GetTableName(ByRef TableName As String)
        Dim LineItem As String = ""
        Try
            Using objReader As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "\TableName.txt")
                objReader.BaseStream.Seek(0, SeekOrigin.Begin)
                TableName = objReader.ReadLine()
            End Using
        Catch ex As Exception
            TableName = "LogRecords"
        End Try

        ' This also catches a blank first line or an empty file, because = Nothing is true for ""
        ' and ReadLine returns Nothing at end of file.
        If TableName = Nothing Then
            TableName = "LogRecords"
        End If

    End Sub

    ''' <summary>
    ''' The first line of MDBDatabaseSettings.txt must convert with CBool, for example "True". The
    ''' second line is the file name. If CBool fails, the Catch sets the default name even when the
    ''' second line is valid.
    ''' </summary>
    Public Shared Sub GetMDBFileLocation(ByRef FileName As String)

        Dim LineItem As String = ""
        Try
            Dim UseExeLocation As Boolean
            Using objReader As StreamReader = File.OpenText(AppDomain.CurrentDomain.BaseDirectory & "MDBDatabaseSettings.txt")
                objReader.BaseStream.Seek(0, SeekOrigin.Begin)
                UseExeLocation = CBool(objReader.ReadLine())
                FileName = objReader.ReadLine()
            End Using
        Catch ex As Exception
            FileName = "DB_Downloader.mdb"
        End Try

        ' An empty or missing second line also ends up as the default name.
        If FileName = Nothing Then
            FileName = "DB_Downloader.mdb"
        End If

    End Sub

#End Region


#Region "To get the in-direction or out-direction of the user(in case odd nummber of direction(IN OR OUT) is present in DeviceLogs"

    ''' <summary>
    ''' Counts the user's DeviceLogs rows from midnight of Logdate up to, but not including,
    ''' Logdate's own time. An odd count returns "in" and an even count returns "out". For example,
    ''' three earlier punches give "in" and none gives "out". On error it returns "". objError is
    ''' not created here, so the caller must pass an existing instance for the error message to be
    ''' set.
    ''' </summary>
    Public Shared Function GetLastDirection(ByVal Logdate As Date, ByVal UserId As String, ByRef objError As ErrorObj) As String
        Dim Direction As String = ""
        Dim DirectionCount As Integer

        Try
            setupDB()
            DirectionCount = 0
            Dim cmd As New OleDbCommand

            ' The dates are built into the SQL as #...# date literals, and only UserId is bound as
            ' a positional parameter. The upper bound uses "<", so a log at exactly Logdate's time
            ' is not counted.
            cmd.CommandText = "select Count(DeviceLogId) from  DeviceLogs where LogDate >= #" + Logdate.ToString("yyyy-MM-dd") + " 00:00# and LogDate < #" + Logdate.ToString("yyyy-MM-dd HH:mm:ss") + "# and UserId=?"
            cmd.Parameters.AddWithValue("UserId", If(UserId, ""))
            Dim dr As OleDbDataReader = MyExecuteReader(cmd)
            If dr.Read Then
                DirectionCount = CInt(dr(0))
            End If

            ' Mod 2 is not 0 only for odd counts, so one earlier punch gives "in".
            If Not (DirectionCount Mod 2) = 0 Then
                Direction = "in"
            Else
                Direction = "out"
            End If
        Catch ex As Exception

            objError.Message = ex.Message

        Finally
            UnloadDB(True)
        End Try

        Return Direction
    End Function

#End Region

End Class
