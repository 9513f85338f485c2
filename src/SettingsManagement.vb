Option Strict Off
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Utilities
Imports System.IO
''' <summary>
''' Each method here returns problems through objError.Message rather than as a thrown exception.
''' The scheduler login settings are kept in a text file in the application's base directory.
''' </summary>
Public Class SettingsManagement
    Inherits DatabaseConnection
    ''' <summary>
    ''' Fills the ByRef arguments through DatabaseConnection.GetDBSettings. Any exception is caught,
    ''' and its message is stored in objError.
    ''' </summary>
    Public Shared Sub GetDBSettings(ByRef Provider As String, ByRef Server As String, ByRef DataSource As String, ByRef Authentication As String, ByRef IsPasswordProtected As Boolean, ByRef User As String, ByRef password As String, ByRef Port As String, ByRef Service As String, ByRef objError As ErrorObj)
        Try
            DatabaseConnection.GetDBSettings(Provider, Server, DataSource, Authentication, IsPasswordProtected, User, password, Port, Service)
        Catch ex As Exception
            objError.Message = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' IsPasswordProtected arrives as text and goes through CBool, so it must read as a boolean
    ''' such as "True" or "False". Other text makes CBool throw, and that message ends up in
    ''' objError.
    ''' </summary>
    Public Shared Sub SaveDBSettings(ByVal Provider As String, ByVal DataSource As String, ByVal IsPasswordProtected As String, ByVal password As String, ByRef objError As ErrorObj)
        Try
            ' The save runs only when the caller passes in an empty message. If a message is
            ' already set, the method returns without saving and adds nothing to the error.
            If objError.Message = ("") Then
                DatabaseConnection.SaveDBSettings(Provider, DataSource, CBool(IsPasswordProtected), password)
                ' Each successful save in this class is followed by UnloadDB(True). The shift
                ' calendar methods unload with False instead.
                DatabaseConnection.UnloadDB(True)
            Else
                Exit Sub
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        End Try
    End Sub
    Public Shared Sub SaveSqlDBSettings(ByVal Provider As String, ByVal Server As String, ByVal Database As String, ByVal Authentication As String, ByVal User As String, ByVal password As String, ByRef objError As ErrorObj)
        Try
            ' The checks run in order and only the first missing field is reported. User and
            ' password are not checked here.
            If Server = "" Then
                objError.Message = "Please enter server name"
            ElseIf Database = "" Then
                objError.Message = "Please enter database name"
            ElseIf Authentication = "" Then
                objError.Message = "Please enter Authentication type"
            End If
            ' A message set by the checks above, or one the caller passed in, blocks the save.
            If objError.Message = ("") Then
                DatabaseConnection.SaveSqlDBSettings(Provider, Server, Database, Authentication, User, password)
                DatabaseConnection.UnloadDB(True)
            Else
                Exit Sub
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        End Try
    End Sub
    Public Shared Sub SaveOracleDBSettings(ByVal Provider As String, ByVal Server As String, ByVal UserName As String, ByVal Password As String, ByVal Port As String, ByVal Service As String, ByRef objError As ErrorObj)
        Try
            ' All five Oracle fields are required. For example, an empty Port with Server,
            ' UserName and Password filled gives only the port message.
            If Server = "" Then
                objError.Message = "Please enter server name"
            ElseIf UserName = "" Then
                objError.Message = "Please enter Database UserName"
            ElseIf Password = "" Then
                objError.Message = "Please enter  Database Password"
            ElseIf Port = "" Then
                objError.Message = "Please enter  Port Number"
            ElseIf Service = "" Then
                objError.Message = "Please enter Database Service"
            End If
            If objError.Message = ("") Then
                DatabaseConnection.SaveOracleDBSettings(Provider, Server, UserName, Password, Port, Service)
                DatabaseConnection.UnloadDB(True)
            Else
                Exit Sub
            End If
        Catch ex As Exception
            objError.Message = ex.Message
        End Try
    End Sub
    Public Shared Sub SaveSchedularLoginSettings(ByVal IsAutoLogin As String, ByVal IsRememberPassword As String, ByVal UserName As String, ByVal Password As String)
        Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory & "\SchedularLoginSettings.txt"
        ' FileMode.Truncate needs the file to already exist, and it discards the old contents.
        ' There is no Try here, so a missing file raises an exception straight to the caller.
        Dim myStr As FileStream = New FileStream(path, FileMode.Truncate, FileAccess.Write)


        Dim mywriter As StreamWriter = New StreamWriter(myStr)
        ' After truncation the stream is empty, so seeking to the end is the same as starting at
        ' position zero.
        mywriter.BaseStream.Seek(0, SeekOrigin.End)
        ' Four lines are written in a fixed order: auto-login flag, remember-password flag, user
        ' name, then password. getSchedularLoginSettings reads them back in exactly this order.
        mywriter.WriteLine(IsAutoLogin)
        mywriter.WriteLine(IsRememberPassword)
        mywriter.WriteLine(UserName)
        With New Encryption64
            ' The password is written only in encrypted form. It uses the same key string that
            ' getSchedularLoginSettings passes to Decrypt.
            Password = Encryption64.Encrypt(Password, "ENCRYPTION_KEY_PLACEHOLDER")
        End With
        mywriter.WriteLine(Password)

        ' Closing the writer flushes the buffered lines to disk before the stream is closed.
        mywriter.Close()
        myStr.Close()
    End Sub
    Public Shared Sub getSchedularLoginSettings(ByRef IsAutoLogin As Boolean, ByRef IsRememberPassword As Boolean, ByRef UserName As String, ByRef Password As String)
        Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory & "\SchedularLoginSettings.txt"
        ' File.OpenText needs the file to exist. Nothing is caught here, so a missing file raises
        ' an exception to the caller.
        Using objFile As StreamReader = File.OpenText(path)
            objFile.BaseStream.Seek(0, SeekOrigin.Begin)
            IsAutoLogin = CBool(objFile.ReadLine)
            IsRememberPassword = CBool(objFile.ReadLine)

            ' The user name and password lines are read only when either flag is True. With both
            ' flags False, both outputs come back empty even if the file still holds credentials.
            If IsAutoLogin Or IsRememberPassword Then
                UserName = objFile.ReadLine
                With New Encryption64
                    Password = Encryption64.Decrypt(objFile.ReadLine, "ENCRYPTION_KEY_PLACEHOLDER")
                End With
            Else
                UserName = ""
                Password = ""
            End If
            objFile.Close()

        End Using
    End Sub
End Class
