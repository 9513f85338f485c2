Imports System.IO
Imports eTimeTrackLiteLibrary.Data.Common
Imports eTimeTrackLiteLibrary.Data.Master
Imports eTimeTrackLiteLibrary.Manage

Public Class SettingsTests
    ''' <summary>
    ''' Reads back the saved connection settings into the ByRef arguments and asserts the read
    ''' itself raised no error. The arguments passed as "" and False are not examined.
    ''' </summary>
    Private Shared Sub ReadSettings(ByRef Provider As String, ByRef Server As String, ByRef DataSource As String, ByRef User As String, ByRef Password As String)
        Dim objError As New ErrorObj With {.Message = ""}
        SettingsManagement.GetDBSettings(Provider, Server, DataSource, "", False, User, Password, "", "", objError)
        Assert.Equal("", objError.Message)
    End Sub

    ''' <summary>
    ''' Lists building locations through whichever database the current settings select. It returns
    ''' the count, or the error text when that database cannot be reached, so the result shows which
    ''' database the next call would use.
    ''' </summary>
    Private Shared Function LocationCount() As String
        Dim objError As New ErrorObj With {.Message = ""}
        Dim objList As New ArrayList
        BuildingLocationManagement.GetBuildingLocationList(objList, objError)
        Return If(objError.Message = "", CStr(objList.Count), objError.Message)
    End Function

    <Fact>
    Public Sub TheNextSetupUsesTheSavedSettings()
        Dim FileName As String = TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        ' One location goes into the database Fresh created, so a count of "1" later identifies
        ' that file.
        BuildingLocationManagement.AddBuildingLocation(New BuildingLocation With {.BuildingLocationName = "Gate", .BuildingLocationType = "", .Description = ""}, objError)
        ' A second database file is created to stand in as the SQL Server data source. Its count
        ' of "0" shows the next listing reads it instead of the first file.
        Dim SqlFile As String = Path.Combine(TestDatabase.Folder, "sqlserver.db")
        TestDatabase.CreateDatabase(SqlFile)

        SettingsManagement.SaveSqlDBSettings("MS SQL Server", "localhost", SqlFile, "SQL Server Authentication", "sa", "s3cret", objError)
        Dim Provider, Server, DataSource, User, Password As String
        ReadSettings(Provider, Server, DataSource, User, Password)
        Assert.Equal({"MS SQL Server", "localhost", SqlFile, "sa", "s3cret"}, {Provider, Server, DataSource, User, Password})
        ' The password is read back as given but does not appear as plain text in the settings
        ' file.
        Assert.DoesNotContain("s3cret", File.ReadAllText(Path.Combine(TestDatabase.Folder, "DatabaseSettings.txt")))
        Assert.Equal("0", LocationCount())

        SettingsManagement.SaveOracleDBSettings("Oracle", "localhost", "scott", "tiger", "1521", "ORCL", objError)
        ReadSettings(Provider, Server, DataSource, User, Password)
        Assert.Equal({"Oracle", "localhost", "scott", "tiger"}, {Provider, Server, User, Password})
        ' Under the Oracle settings the listing fails, and its error names the Oracle OLE DB
        ' provider, showing the switch took effect.
        Assert.Contains("OraOLEDB.Oracle", LocationCount())

        SettingsManagement.SaveDBSettings("MS Access", FileName, "True", "pw", objError)
        ReadSettings(Provider, Server, DataSource, User, Password)
        Assert.Equal({"MS Access", FileName, "pw"}, {Provider, DataSource, Password})
        ' Saving the first file again brings back its single location.
        Assert.Equal("1", LocationCount())
    End Sub

    <Fact>
    Public Sub ASqlServerWithoutANameIsRefused()
        TestDatabase.Fresh()
        Dim objError As New ErrorObj With {.Message = ""}
        SettingsManagement.SaveSqlDBSettings("MS SQL Server", "", "attendance", "Windows Authentication", "", "", objError)
        Assert.Equal("Please enter server name", objError.Message)
        Dim Provider, Server, DataSource, User, Password As String
        ReadSettings(Provider, Server, DataSource, User, Password)
        Assert.Equal("MS Access", Provider)
    End Sub

    <Fact>
    Public Sub TheSchedulerLoginIsKeptWithItsPasswordEncrypted()
        ' The file shipped beside the program has both off; the test leaves it so.
        Dim FileName As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SchedularLoginSettings.txt")
        Dim IsAutoLogin, IsRememberPassword As Boolean
        Dim UserName As String = "x", Password As String = "x"
        ' UserName and Password start as "x", so the empty strings read back prove they were
        ' overwritten from the file.
        SettingsManagement.getSchedularLoginSettings(IsAutoLogin, IsRememberPassword, UserName, Password)
        Assert.Equal({"False", "False", "", ""}, {CStr(IsAutoLogin), CStr(IsRememberPassword), UserName, Password})
        ' Finally writes both flags off and empty credentials back, restoring the file whether or
        ' not an assertion fails.
        Try
            SettingsManagement.SaveSchedularLoginSettings("True", "False", "admin", "p@ss")
            Assert.DoesNotContain("p@ss", File.ReadAllText(FileName))
            SettingsManagement.getSchedularLoginSettings(IsAutoLogin, IsRememberPassword, UserName, Password)
            Assert.Equal({True, False}, {IsAutoLogin, IsRememberPassword})
            Assert.Equal({"admin", "p@ss"}, {UserName, Password})
        Finally
            SettingsManagement.SaveSchedularLoginSettings("False", "False", "", "")
        End Try
    End Sub
End Class
