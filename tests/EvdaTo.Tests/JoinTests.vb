Imports System.Net
Imports EvdaTo

' The library as a program joins it: config.ini, the shop database over ODBC, the vendor web hosts (web stand-in as
' proxy) and the licence check.
Public Class JoinTests
    Implements IDisposable

    Private ReadOnly _web As String = Path.Combine(Path.GetTempPath(), "evdato-web-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As WebStandIn.Server
    Private ReadOnly _config As String = Utilities.AppPath() & "config.ini"

    Public Sub New()
        _server = WebStandIn.Server.Start(0, _web)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & _server.Port)
        File.Delete(_config)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(_config)
        _server.Stop()
    End Sub

    <Fact>
    Public Sub WebRequestsGoThroughTheProxy()
        Directory.CreateDirectory(Path.Combine(_web, "www.updates.example", "files"))
        File.WriteAllText(Path.Combine(_web, "www.updates.example", "files", "a.txt"), "served")
        Dim request As New WebRequestHelper
        Assert.Equal("served", request.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = "http://www.updates.example/files/a.txt", .Method = WebRequestHelper.RequestMethod.HttpGet}))
        Assert.Equal("", request.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = "http://www.updates.example/files/none.txt", .Method = WebRequestHelper.RequestMethod.HttpGet}))
        Assert.Contains("404", request.ErrorMessage)

        Assert.Equal("127.0.0.1", HttpHelper.ExecuteRalroVexApi("ipaddress", New List(Of KeyValuePair(Of String, String)), "(555) 555-0100", "KEY-1"))
        Assert.Contains(_server.State.Requests, Function(r) r.StartsWith("GET https://vendor.example/api/api.aspx?request=ipaddress&ShopPhone=5555550100&ProductKey=KEY-1&LocalTime="))
        Dim shortUrl As String = HttpHelper.UrlShorten(HttpHelper.UrlShorterType.ToYouAndMe, "https://shopservices.example/cal.ashx?id=1", False)
        Assert.StartsWith("https://shortener-one.example/", shortUrl)
        Assert.Equal("https://shopservices.example/cal.ashx?id=1", _server.State.ShortUrls(shortUrl.Split("/"c).Last))
    End Sub

    <Fact>
    Public Sub ConnectionConfigReadsWhatTheConnectionDialogWrites()
        INIHelper.WriteConfig("Vast", "BOT_VAST")
        Dim config As New ConnectionConfig
        Assert.Equal(ShopManagement.ManagementType.Vast, config.ShopManagementType)
        Assert.Equal("BOT_VAST", config.DSN)
        Assert.Equal("", config.Location)
        config.Location = "2"
        Assert.Equal("2", New ConnectionConfig().Location)
    End Sub

    <Fact>
    Public Sub ConnectionStringOpensTheShopDatabase()
        Dim settings As New DatabaseConnectionSettings("sytato", "sytato", "SytaToSample")
        Assert.Equal("DSN=SytaToSample;UID=sytato;PWD=sytato;", settings.ConnectionString)
        Assert.Equal("DSN=SytaToSample;", New DatabaseConnectionSettings("", "", "SytaToSample").ConnectionString)
        Assert.True(New DatabaseConnectionManager(settings).IsValidConnection())
        Assert.False(New DatabaseConnectionManager(New DatabaseConnectionSettings("sytato", "wrong", "SytaToSample")).IsValidConnection())
    End Sub

    ''' <summary>A shop whose database holds no settings yet.</summary>
    Private Class NewShop
        Inherits ShopManagementCymeRio
        Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
            Return SettingsDictionary
        End Function
    End Class

    <Fact>
    Public Sub SettingsStartFromTheirDefaults()
        Dim settings As New ShopManagement.SettingsManager(New NewShop)
        Assert.Equal(50, settings(SettingKey.DallalixCommissionThreshhold))
        Assert.Equal("[Confirmed]", settings("BOT.MessageManager.sConfirmedLabel"))
        Assert.Same(settings.Setting("BOT.MessageManager.sConfirmedLabel"), settings.Item("BOT.MessageManager.sConfirmedLabel"))
        Assert.Throws(Of KeyNotFoundException)(Function() settings("BOT.No.Such.Key"))
    End Sub

    <Fact>
    Public Sub NoLicenceWithoutAShopConnection()
        ' The connection dialog opens for the missing config.ini; the user cancels it.
        ShopManagement.DisposeInstance()
        Using cancel As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
            AddHandler cancel.Tick, Sub() System.Windows.Forms.Application.OpenForms.OfType(Of ConnectionDialog).ToList.ForEach(Sub(f) f.Close())
            Assert.False(New LicensingManager("Review Pro", "5555550100").IsLicensed())
            Assert.False(LicensingManager.IsModuleLicensed("Review Pro", True))
        End Using
        Assert.False(File.Exists(Utilities.AppPath() & "Review Pro.blf"))
    End Sub
End Class
