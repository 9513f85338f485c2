Imports eTimeTrackLiteLibrary.Utilities.Encryption64
Imports eTimeTrackLiteLibrary.Data
Imports eTimeTrackLiteLibrary.Utilities.CommonFunctions
Imports System.Net.Mail
Imports System.Net
Imports System.Data.OleDb

Public Class MailManagement
    Inherits DatabaseConnection

    ''' <summary>
    ''' Validation runs before any database work, so a bad setting returns its message in objError
    ''' without opening a connection. The UPDATE has no WHERE clause, so it rewrites every row of
    ''' MailDetails. GetMailDetails reads only the first row, so the table is used as a single
    ''' settings record.
    ''' </summary>
    Public Shared Sub UpdateMailDetails(ByRef ObjMailDetails As Data.Master.MailDetails, ByRef objError As Data.Common.ErrorObj)
        ' objError must already be an object here, because its Message is set directly rather than
        ' on a new ErrorObj.
        objError.Message = ValidateMailSettings(ObjMailDetails)

        If objError.Message <> "" Then
            Exit Sub
        End If

        Try
            DatabaseConnection.setupDB()
            Dim Myobjcmd As OleDbCommand
            ' Port and EnableSSL are joined into the SQL text; the other four values go in as ?
            ' parameters. In VB, CInt(True) is -1 and CInt(False) is 0, so EnableSSL is stored as
            ' -1 or 0.
            Myobjcmd = New OleDbCommand("Update MailDetails set email=?,SMTPHost=?" & _
                                        ",Port='" & Trim(ObjMailDetails.Port) & "',EnableSSL=" & CInt(ObjMailDetails.EnableSSL) & _
                                        ",SMTPUserName=?,SMTPPassword=?")
            ' OleDb fills ? markers by position, not by name. These four AddWithValue calls must
            ' stay in the same order as the markers: email, SMTPHost, SMTPUserName, SMTPPassword.
            Myobjcmd.Parameters.AddWithValue("@email", Trim(ObjMailDetails.email))
            Myobjcmd.Parameters.AddWithValue("@SMTPHost", Trim(ObjMailDetails.SMTPHost))
            Myobjcmd.Parameters.AddWithValue("@SMTPUserName", Trim(ObjMailDetails.SMTPUserName))
            Myobjcmd.Parameters.AddWithValue("@SMTPPassword", Trim(ObjMailDetails.SMTPPassword))

            DatabaseConnection.MyExecuteNonQuery(Myobjcmd)

        Catch ex As Exception
            ' A new ErrorObj replaces the caller's through ByRef, so the caller sees only the
            ' exception text.
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the first row is read. If the table is empty, ObjMailDetails and objError are left as
    ''' they were. A NULL column makes CStr or CInt throw, and that exception's message comes back
    ''' in objError.
    ''' </summary>
    Public Shared Sub GetMailDetails(ByRef ObjMailDetails As Data.Master.MailDetails, ByRef objError As Data.Common.ErrorObj)

        Try
            DatabaseConnection.setupDB()
            Dim Reader As OleDbDataReader
            Dim Myobjcmd As New OleDbCommand
            Myobjcmd.CommandText = "select * from MailDetails"

            Reader = DatabaseConnection.MyExecuteReader(Myobjcmd)
            If Reader.Read Then

                ObjMailDetails.email = CStr(Reader.Item("email"))
                ObjMailDetails.SMTPHost = CStr(Reader.Item("SMTPHost"))
                ObjMailDetails.Port = CInt(Reader.Item("Port"))
                ObjMailDetails.EnableSSL = CBool(Reader.Item("EnableSSL"))
                ObjMailDetails.SMTPUserName = CStr(Reader.Item("SMTPUserName"))
                ' The password is returned as stored; Sendmail runs it through Decrypt before
                ' using it.
                ObjMailDetails.SMTPPassword = CStr(Reader.Item("SMTPPassword"))
            End If

        Catch ex As Exception
            objError = New Data.Common.ErrorObj
            objError.Message = ex.Message
        Finally
            DatabaseConnection.UnloadDB(False)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run in order and return the first failing message, or "" when all pass. The
    ''' password may be empty; only its length is checked. The length checks use untrimmed values,
    ''' so a 48-character host followed by 3 spaces (51) fails. The limit test is &gt; 50, so
    ''' exactly 50 characters passes.
    ''' </summary>
    Public Shared Function ValidateMailSettings(ByRef ObjMailDetails As Data.Master.MailDetails)

        If Trim(ObjMailDetails.email) = "" Then
            Return "Please Enter email."
        End If

        If IsValidEMailAddress(Trim(ObjMailDetails.email)) = False Then
            Return "Please Enter Valid email."
        End If

        If Trim(ObjMailDetails.SMTPHost) = "" Then
            Return "Please Enter SMTPHost."
        End If

        If Len(ObjMailDetails.SMTPHost) > 50 Then
            Return "Please Enter SMTPHost with less than 50 characters."
        End If

        If Trim(ObjMailDetails.Port) = "" Then
            Return "Please Enter Port No."
        End If

        If ValidateInteger(ObjMailDetails.Port) = False Then
            Return "Please Enter Valid Port."
        End If

        If Trim(ObjMailDetails.SMTPUserName) = "" Then
            Return "Please Enter User Name."
        End If

        If Len(ObjMailDetails.SMTPUserName) > 50 Then
            Return "Please Enter UserName with less than 50 characters."
        End If

        If Len(ObjMailDetails.SMTPPassword) > 50 Then
            Return "Please Enter Password with less than 50 characters."
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Returns "" on success, or else an error text. The settings are reloaded on every call, so a
    ''' change saved by UpdateMailDetails applies to the next send.
    ''' </summary>
    Public Shared Function Sendmail(ByVal toMail As String, ByVal subject As String, ByVal Content As String, Optional ByVal IsHTML As Boolean = True, Optional ByVal IsHighPriority As Boolean = False) As String
        Dim ObjMailmsg As MailMessage
        Dim errorMessage As String

        errorMessage = ""
        Dim ObjMailDetails As New eTimeTrackLiteLibrary.Data.Master.MailDetails
        Dim objError As New eTimeTrackLiteLibrary.Data.Common.ErrorObj
        Manage.MailManagement.GetMailDetails(ObjMailDetails, objError)
        ' Any settings error is returned before an SMTP client is created.
        If objError.Message <> "" Then Return objError.Message

        Try
            Dim client As New SmtpClient(ObjMailDetails.SMTPHost, ObjMailDetails.Port)
            If ObjMailDetails.EnableSSL Then
                client.EnableSsl = True
            Else
                client.EnableSsl = False
            End If

            ' The user name goes in as stored. The stored password is decrypted with Decrypt from
            ' Encryption64 first.
            Dim basicauth As New NetworkCredential(ObjMailDetails.SMTPUserName, Decrypt(ObjMailDetails.SMTPPassword, "ENCRYPTION_KEY_PLACEHOLDER"))
            client.Credentials = basicauth

            ' The sender is the configured email address. The MailMessage constructor throws on a
            ' malformed address, and that message becomes the return value.
            ObjMailmsg = New MailMessage(ObjMailDetails.email, toMail)

            With ObjMailmsg
                .Subject = subject
                .Body = Content
                .IsBodyHtml = IsHTML

                If IsHighPriority = True Then
                    .Priority = MailPriority.High
                Else
                    .Priority = MailPriority.Normal
                End If
            End With

            ' Send is synchronous, so any SMTP failure lands in the Catch below and is returned as
            ' text.
            client.Send(ObjMailmsg)
            ObjMailmsg.Dispose()

        Catch ex As Exception
            ' The message is disposed on the failure path as well as after a successful send.
            If ObjMailmsg IsNot Nothing Then
                ObjMailmsg.Dispose()
            End If
            errorMessage = ex.Message
            Return errorMessage
        End Try

        Return errorMessage

    End Function


End Class
