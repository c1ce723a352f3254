Imports EvdaTo

''' <summary>
''' Needs stubs/ShopDatabase/setup.sh: the kernel32 INI stand-in mapped in Mono's config, and the BOT_CYMERIO DSN on
''' this machine's PostgreSQL.
''' </summary>
Public Class ShopDatabaseTests

    Private Shared ReadOnly ConfigPath As String = Utilities.AppPath & "config.ini"

    Private Shared Function NewIni(text As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "shopdb-" & Guid.NewGuid().ToString("N") & ".ini")
        IO.File.WriteAllText(file, text)
        Return file
    End Function

    <Fact>
    Public Sub WriteChangesOneKeyAndReadReturnsIt()
        Dim file As String = NewIni("[Config]" & vbCrLf & "ShopManage = ""Vast""" & vbCrLf & "ODBC=BOT_VAST" & vbCrLf & "[Other]" & vbCrLf & "ODBC=x" & vbCrLf)
        Assert.Equal("Vast", INIHelper.Read(file, "config", "SHOPMANAGE"))
        INIHelper.Write(file, "Config", "ODBC", "BOT_CYMERIO")
        INIHelper.Write(file, "Config", "Location", "2")
        Assert.Equal("BOT_CYMERIO", INIHelper.Read(file, "Config", "ODBC"))
        Assert.Equal("2", INIHelper.Read(file, "Config", "Location"))
        Assert.Equal("x", INIHelper.Read(file, "Other", "ODBC"))
    End Sub

    <Fact>
    Public Sub ReadGivesTheDefaultForAMissingKeyOrFile()
        Assert.Equal("none", INIHelper.Read(NewIni("[Config]" & vbCrLf), "Config", "ODBC", "none"))
        Assert.Equal(String.Empty, INIHelper.Read(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")), "Config", "ODBC"))
    End Sub

    <Fact>
    Public Sub ConnectionConfigReadsWhatWriteConfigWrote()
        IO.File.Delete(ConfigPath)
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        Dim config As New ConnectionConfig
        Assert.Equal(ShopManagement.ManagementType.CymeRio, config.ShopManagementType)
        Assert.Equal("BOT_CYMERIO", config.DSN)
        config.Location = "7"
        Assert.Equal("7", New ConnectionConfig().Location)
    End Sub

    <Fact>
    Public Sub BackendLoginConnectsThroughTheConfiguredDsnAndRejectedQueriesComeBackEmpty()
        IO.File.Delete(ConfigPath)
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        ' GetShopManagement's steps up to its connection test.
        Dim config As New ConnectionConfig
        Dim settings As DatabaseConnectionSettings = ShopManagement.ManagementTypeToShopManagement(config.ShopManagementType).GetDatabaseConnectionSettings
        settings.DSN = config.DSN
        Dim connection As New DatabaseConnectionManager(settings)
        Assert.True(connection.IsValidConnection())
        Assert.Equal(0, connection.FillDataTable("SELECT TOP 1 ERCID FROM NoSuchTable").Columns.Count)
    End Sub

    <Fact>
    Public Sub AFailingCommandRunInTheBackgroundLeavesTheProgramRunning()
        Dim connection As New DatabaseConnectionManager(New DatabaseConnectionSettings("", "", "NO_SUCH_DSN"))
        connection.ExecuteAsync(New System.Data.Odbc.OdbcCommand("DELETE FROM NoSuchTable"))
        Threading.Thread.Sleep(2000)
    End Sub

End Class
