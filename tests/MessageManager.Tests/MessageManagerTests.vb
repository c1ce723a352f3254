Imports System.Windows.Forms
Imports EvdaTo
Imports MessageManager

''' <summary>
''' Starts the web stand-in (stubs/WebStandIn) for each test and makes it the HTTP proxy, so the
''' vendor API and the URL shorteners are answered here; what it was asked is in State.Requests.
''' </summary>
Public MustInherit Class WebStandInTest
    Implements IDisposable

    Private ReadOnly _Web As WebStandIn.Server
    Private ReadOnly _WebRoot As String = Path.Combine(Path.GetTempPath(), "mm-tests-" & Guid.NewGuid.ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(_WebRoot)
        _Web = WebStandIn.Server.Start(0, _WebRoot)
        System.Net.WebRequest.DefaultWebProxy = New System.Net.WebProxy("http://127.0.0.1:" & _Web.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Web.Stop()
    End Sub

    ''' <summary>How many vendor API requests of this type reached the stand-in.</summary>
    Protected Function VendorRequests(Type As String) As Integer
        SyncLock _Web.State.Requests
            Return _Web.State.Requests.Where(Function(r) r.ToLower.Contains("request=" & Type)).Count
        End SyncLock
    End Function

    ''' <summary>The long URL that a link from a stand-in shortener stands for.</summary>
    Protected Function LongUrl(ShortLink As String) As String
        SyncLock _Web.State.ShortUrls
            Return _Web.State.ShortUrls(ShortLink.Substring(ShortLink.LastIndexOf("/"c) + 1))
        End SyncLock
    End Function
End Class

''' <summary>
''' Message Manager's jobs, called the way MainForm calls them, that need no shop database. The
''' licence and activation checks stay in force: no key is made, so the messaging number is never
''' valid and Review Pro is never licensed; the tests start behind them.
''' </summary>
<Collection("MessageManager")>
Public Class MessageManagerTests
    Inherits WebStandInTest

    ' --- Start-up: a JaltaLio update left as JaltaLio_new.exe replaces JaltaLio.exe ---
    <Fact>
    Public Sub IsLoadedOnStartup_InstallsPendingJaltaLio()
        Dim NewCopy As String = Utilities.AppPath & "JaltaLio_new.exe"
        Dim Current As String = Utilities.AppPath & "JaltaLio.exe"
        File.WriteAllText(Current, "old")
        File.WriteAllText(NewCopy, "new")
        Try
            Assert.False(MessageManagerHelper.IsLoadedOnStartup())
            Assert.Equal("new", File.ReadAllText(Current))
            Assert.False(File.Exists(NewCopy))
        Finally
            File.Delete(Current)
        End Try
    End Sub

    ' --- Compose and send: what SendTextMessage drops before it reaches the API ---
    <Theory>
    <InlineData("(555) 123-456", "Your car is ready")>
    <InlineData("555-123-45678", "Your car is ready")>
    <InlineData("(555) 123-4567", "   ")>
    Public Sub SendTextMessage_DropsBadNumberOrEmptyText(Phone As String, Text As String)
        MessageManagerHelper.SendTextMessage(Phone, Text, Nothing)
        Assert.Equal(0, VendorRequests("sendtextmessage"))
    End Sub

    ' --- Review monitoring and review requests stop at the Review Pro licence ---
    <Fact>
    Public Sub ReviewJobs_StopWithoutReviewProLicence()
        Globals.IsReviewLicensed = False
        MessageManagerReviewHelper.Instance.DownloadReviews(True)
        MessageManagerReviewHelper.Instance.PopulateQueue()
        Assert.Equal(0, VendorRequests("reviewsinsert"))
        Assert.Equal(0, VendorRequests("licensecheck"))
    End Sub

    ' --- Settings and theme ---
    <Fact>
    Public Sub SetTheme_MapsOnlyZeroAndOne()
        MessageManagerHelper.SetTheme(1)
        Assert.Equal(DevComponents.DotNetBar.eStyle.Office2010Black, MessageManagerHelper.Theme.ManagerStyle)
        MessageManagerHelper.SetTheme(7)
        Assert.Equal(DevComponents.DotNetBar.eStyle.Office2010Black, MessageManagerHelper.Theme.ManagerStyle)
        MessageManagerHelper.SetTheme(0)
        Assert.Equal(DevComponents.DotNetBar.eStyle.Office2010Silver, MessageManagerHelper.Theme.ManagerStyle)
    End Sub

    ' --- What's New: shown once per version; nothing is reported again once 102 is recorded ---
    <Fact>
    Public Sub ShowWhatsNewForm_OnlyOncePerVersion()
        MessageManager.My.MySettings.Default.LastVersionWhatsNewShown = 102
        MessageManagerHelper.ShowWhatsNewForm(True)
        Assert.Equal(0, VendorRequests("updatelog"))
        Assert.Empty(Application.OpenForms.OfType(Of WhatsNewForm))
    End Sub
End Class

<CollectionDefinition("MessageManager", DisableParallelization:=True)>
Public Class MessageManagerCollection
End Class
