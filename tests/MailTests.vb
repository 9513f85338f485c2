Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage
Imports eTimeTrackLiteLibrary.Utilities

Public Class MailTests
    ''' <summary>
    ''' Builds valid settings for a server on the loopback address at the given port. The password
    ''' is kept in its Encryption64 form.
    ''' </summary>
    Private Shared Function Settings(ByVal Port As String) As MailDetails
        Return New MailDetails With {.email = "a@b.com", .SMTPHost = "127.0.0.1", .Port = Port, .EnableSSL = False,
                                     .SMTPUserName = "u", .SMTPPassword = Encryption64.Encrypt("p", "ENCRYPTION_KEY_PLACEHOLDER")}
    End Function

    ''' <summary>
    ''' Returns the message from saving, which is "" when the save succeeds.
    ''' </summary>
    Private Shared Function Saved(ByVal objMail As MailDetails) As String
        Dim objError As New ErrorObj With {.Message = ""}
        MailManagement.UpdateMailDetails(objMail, objError)
        Return objError.Message
    End Function

    <Fact>
    Public Sub TheSettingsAreSavedAndReadBack()
        Dim FileName As String = TestDatabase.Fresh()
        ' The spaces around the port are trimmed on save, so it reads back as "2525".
        Dim objMail As MailDetails = Settings(" 2525 ")
        Assert.Equal("", Saved(objMail))

        Dim objRead As New MailDetails
        Dim objError As New ErrorObj With {.Message = ""}
        MailManagement.GetMailDetails(objRead, objError)
        Assert.Equal("", objError.Message)
        ' The password comes back exactly as the encrypted string that was saved.
        Assert.Equal({"a@b.com", "127.0.0.1", "2525", "u", objMail.SMTPPassword},
                     {objRead.email, objRead.SMTPHost, objRead.Port, objRead.SMTPUserName, objRead.SMTPPassword})
        Assert.False(objRead.EnableSSL)
        Dim objTable As DataTable = TestDatabase.Query(FileName, "select count(*) as n, max(EnableSSL * 1) as ssl from MailDetails")
        ' Saving updates the single existing row rather than adding one, and false is stored as 0.
        Assert.Equal({1L, 0L}, {objTable.Rows(0)("n"), objTable.Rows(0)("ssl")})

        objMail.EnableSSL = True
        Assert.Equal("", Saved(objMail))
        MailManagement.GetMailDetails(objRead, objError)
        Assert.True(objRead.EnableSSL)
        ' True is stored as -1.
        Assert.Equal(-1L, TestDatabase.Query(FileName, "select EnableSSL * 1 from MailDetails").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub WrongSettingsAreRefusedAndTheRowStays()
        Dim FileName As String = TestDatabase.Fresh()
        ' Each key is the message expected when its change is applied to otherwise valid settings.
        ' The 51-character values are one past the 50 that the messages name.
        Dim Cases As New Dictionary(Of String, Action(Of MailDetails)) From {
            {"Please Enter email.", Sub(m) m.email = " "},
            {"Please Enter Valid email.", Sub(m) m.email = "a.b.com"},
            {"Please Enter SMTPHost.", Sub(m) m.SMTPHost = ""},
            {"Please Enter SMTPHost with less than 50 characters.", Sub(m) m.SMTPHost = New String("h"c, 51)},
            {"Please Enter Port No.", Sub(m) m.Port = ""},
            {"Please Enter Valid Port.", Sub(m) m.Port = "x"},
            {"Please Enter User Name.", Sub(m) m.SMTPUserName = ""},
            {"Please Enter Password with less than 50 characters.", Sub(m) m.SMTPPassword = New String("p"c, 51)}}
        For Each Item In Cases
            Dim objMail As MailDetails = Settings("2525")
            Item.Value.Invoke(objMail)
            Assert.Equal(Item.Key, Saved(objMail))
        Next
        ' None of the refused saves touched the row, so the port still holds the fresh database's
        ' 25.
        Assert.Equal("25", TestDatabase.Query(FileName, "select Port from MailDetails").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MailsGoThroughTheConfiguredServer()
        TestDatabase.Fresh()
        ' Binding to port 0 lets the system pick a free port, which is read and then released for
        ' the SMTP server to use.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Dim MailDir As String = Path.Combine(TestDatabase.Folder, "maildir")
        ' Clearing the mailbox folder means the file count below covers only this run.
        If Directory.Exists(MailDir) Then Directory.Delete(MailDir, True)
        ' The aiosmtpd Mailbox handler stores each accepted message as a file under MailDir's new
        ' folder, with X-MailFrom and X-RcptTo headers for the envelope addresses.
        Dim Server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            "-m aiosmtpd -n -l 127.0.0.1:" & Port & " -c aiosmtpd.handlers.Mailbox " & MailDir) With {.UseShellExecute = False})
        Try
            ' Tries up to 100 times, 100 ms apart (about ten seconds), until the server accepts a
            ' connection.
            For i As Integer = 1 To 100
                Try
                    Using objClient As New TcpClient("127.0.0.1", Port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Assert.Equal("", Saved(Settings(CStr(Port))))

            ' Sendmail returns "" on success and the error text otherwise. By default the body is
            ' HTML with normal priority.
            Assert.Equal("", MailManagement.Sendmail("x@y.com", "Late", "<b>hi</b>"))
            ' The two extra arguments give a plain-text body with high priority, as the checks
            ' below show.
            Assert.Equal("", MailManagement.Sendmail("z@y.com", "Absent", "plain text", False, True))
            ' A malformed address returns the framework's address-format error text instead of
            ' throwing.
            Assert.Equal("The specified string is not in the form required for an e-mail address.",
                         MailManagement.Sendmail("bad", "S", "body"))

            Dim Mails As String() = Directory.GetFiles(Path.Combine(MailDir, "new")).Select(Function(f) File.ReadAllText(f)).
                OrderBy(Function(m) m.Contains("x@y.com")).ToArray()
            Assert.Equal(2, Mails.Length)
            For Each Expected In {({Mails(1), "x@y.com", "Subject: Late", "text/html", "<b>hi</b>", "Priority: normal"}),
                                  ({Mails(0), "z@y.com", "Subject: Absent", "text/plain", "plain text", "X-Priority: 1"})}
                ' Both the From header and the envelope sender are the configured email.
                Assert.Contains(vbLf & "From: a@b.com" & vbLf & "To: " & Expected(1) & vbLf, Expected(0))
                Assert.Contains("X-MailFrom: a@b.com" & vbLf & "X-RcptTo: " & Expected(1) & vbLf, Expected(0))
                For Each Part In Expected.Skip(2)
                    Assert.Contains(Part, Expected(0))
                Next
            Next
            Assert.DoesNotContain("X-Priority: 1", Mails(1))

            Server.Kill()
            Server.WaitForExit()
            ' With the server gone, sending fails and returns its error text.
            Assert.NotEqual("", MailManagement.Sendmail("x@y.com", "Late", "hi"))
        Finally
            If Not Server.HasExited Then Server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub TheServerIsLoggedIntoWithTheStoredUserName()
        TestDatabase.Fresh()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Assert.Equal("", Saved(Settings(CStr(CType(Listener.LocalEndpoint, IPEndPoint).Port))))
            ' Sendmail runs on another task because it blocks on the dialog that this test plays
            ' by hand.
            Dim Sending As Task(Of String) = Task.Run(Function() MailManagement.Sendmail("x@y.com", "Late", "hi"))
            ' the server's side of the dialog, up to the user name that the client logs in with
            Using objClient As TcpClient = Listener.AcceptTcpClient()
                ' A ten-second read timeout makes a stalled client fail the test instead of
                ' hanging it.
                objClient.ReceiveTimeout = 10000
                Dim Reader As New StreamReader(objClient.GetStream())
                ' SMTP lines end in CR LF.
                Dim Writer As New StreamWriter(objClient.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                Writer.WriteLine("220 localhost")
                Reader.ReadLine()
                ' After the client's greeting line, sends a two-line reply that offers AUTH LOGIN.
                Writer.WriteLine("250-localhost" & vbCrLf & "250 AUTH LOGIN")
                Reader.ReadLine()
                ' The client answers this base64 prompt with its user name, also in base64.
                Writer.WriteLine("334 VXNlcm5hbWU6")
                Dim UserName As String = Text.Encoding.UTF8.GetString(Convert.FromBase64String(Reader.ReadLine()))
                ' Rejecting the login makes Sendmail end with a failure message, which is checked
                ' below.
                Writer.WriteLine("535 5.7.8 Authentication credentials invalid")
                Assert.Equal("u", UserName)
            End Using
            Assert.NotEqual("", Sending.Result)
        Finally
            Listener.Stop()
        End Try
    End Sub
End Class
