Imports System.Net
Imports EvdaTo

' The library as a program joins it: config.ini, the shop database over ODBC, the vendor web hosts (web stand-in as
' proxy) with the web jobs (texts, short links, service-history sync, rewards, repair-information sign-in) and the
' licence check.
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
    End Sub

    ''' <summary>The shop as a program connects to it: CymeRio on the shop database stand-in.</summary>
    Private Shared Function Shop() As ShopManagement
        INIHelper.WriteConfig("CymeRio Manage", "BOT_CYMERIO")
        Return ShopManagement.Instance
    End Function

    Private Shared Function Pair(Key As String, Value As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(Key, Value)
    End Function

    <Fact>
    Public Sub TextIsSentAsMessageManagerSendsIt()
        CymeRioTables.Create(Shop().DatabaseConnection)    ' the shop's phone goes with the text
        Dim text As New List(Of KeyValuePair(Of String, String)) From {Pair("smsnumber", "5550002222"), Pair("key", "k"), Pair("to", "5550003333"), Pair("message", "Your car is ready & washed")}
        Assert.Equal("1", HttpHelper.ExecuteRalroVexApi("sendtextmessage", text, "", ""))
        Assert.Equal("Your car is ready & washed", _server.State.SentTexts.Single().Body)
    End Sub

    <Fact>
    Public Sub ShortLinkLeadsToThePageAndFailedShorteningGivesWhatTheCatchGives()
        Const Calendar As String = "https://shopservices.example/api/cal.ashx?phone=5550001111"
        Directory.CreateDirectory(Path.Combine(_web, "shopservices.example", "api"))
        File.WriteAllText(Path.Combine(_web, "shopservices.example", "api", "cal.ashx"), "calendar")
        Dim shortUrl As String = HttpHelper.UrlShorten(HttpHelper.UrlShorterType.VehTime, Calendar, True)
        Assert.StartsWith("https://shortener-two.example/", shortUrl)
        Assert.Equal("calendar", New WebRequestHelper().MakeRequest(New WebRequestHelper.RequestParameters With {.Url = shortUrl, .Method = WebRequestHelper.RequestMethod.HttpGet, .AllowRedirect = True}))

        _server.Stop()    ' the shortener does not answer
        Assert.Equal(Calendar, HttpHelper.UrlShorten(HttpHelper.UrlShorterType.VehTime, Calendar, True))
        Assert.Equal("", HttpHelper.ToYouAndMeShortener(Calendar))
    End Sub

    Private Shared Function ReadBack(Of T)(Sync As ServiceHistoryApiHelper, Type As ShopManagement.ServiceHistoryObjectType) As String
        Dim stored As String = Sync.MakeServiceHistoryGetRequest(Type, New List(Of KeyValuePair(Of String, String))).Response
        Return ServiceHistoryUtilities.Serialize(Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of T))(stored, ServiceHistoryUtilities.GetJsonSettings()))
    End Function

    <Fact>
    Public Sub ServiceHistorySyncUploadsTheShopsRecordsOnce()
        ' CymeRio's own tables, as far as its employees and categories read them (an existing table stays)
        Dim database As DatabaseConnectionManager = Shop().DatabaseConnection
        database.Execute("CREATE TABLE dbo.Employee (EmployeeID int, UserEmployeeID int, Name nvarchar(50), DeletedBy int)")
        database.Execute("CREATE TABLE dbo.ServiceCategory (ServiceCategoryId int, Name nvarchar(50))")
        database.Execute("DELETE FROM dbo.Employee")
        database.Execute("DELETE FROM dbo.ServiceCategory")
        database.Execute(NewCommand("INSERT INTO dbo.Employee (EmployeeID, Name) VALUES (?, ?), (?, ?)", 1, "ADA BRAKE", 2, "BO CLUTCH"))
        database.Execute(NewCommand("INSERT INTO dbo.ServiceCategory (ServiceCategoryId, Name) VALUES (?, ?)", 7, "Brakes"))
        ' its work orders: an invoice, posted (dbo.ERCHistory) and as GetWorkOrder reads it (dbo.ERC); dbo.ERC as every
        ' test makes it; and one coming appointment, with no canned jobs.
        CymeRioTables.Create(database)
        database.Execute("CREATE TABLE dbo.ERCHistory (ERCID int, EstimateNumber nvarchar(10), RONumber nvarchar(10), CustomerID int, VehicleID int, MileageIn int, MileageOut int, ERCType nvarchar(3), PostedDate datetime)")
        database.Execute("DELETE FROM dbo.ERCHistory")
        database.Execute("DELETE FROM dbo.Appointment")
        database.Execute(NewCommand("INSERT INTO dbo.Appointment (AppointmentID, JobName, AppointmentDate, StartTime, EndTime, Deleted) VALUES (?, ?, ?, ?, ?, ?)",
                                    901, "OIL CHANGE", Today.AddDays(2), Today.AddDays(2).AddHours(9), Today.AddDays(2).AddHours(10), 0))
        database.Execute(NewCommand("DELETE FROM dbo.ERC WHERE ERCID = ?; INSERT INTO dbo.ERC (ERCID, RONumber, MileageIn, MileageOut, ERCType) VALUES (?, ?, ?, ?, ?); " &
            "INSERT INTO dbo.ERCHistory (ERCID, RONumber, MileageIn, MileageOut, ERCType, PostedDate) SELECT ERCID, RONumber, MileageIn, MileageOut, ?, ? FROM dbo.ERC WHERE ERCID = ?",
            6001, 6001, "6001", 81200, 81210, 87, "ROI", Today.AddDays(-3), 6001))

        Dim sync As New ServiceHistoryApiHelper("KEY-1")
        Assert.True(sync.IsAuthenticated)
        sync.InvalidateCache()
        sync.UploadHistory()
        Assert.Equal(2, Shop().GetEmployees().Count)
        Assert.Equal(ServiceHistoryUtilities.Serialize(Shop().GetEmployees()), ReadBack(Of EmployeeItem)(sync, ShopManagement.ServiceHistoryObjectType.Employee))
        Assert.Equal(ServiceHistoryUtilities.Serialize(Shop().GetCategoryItems()), ReadBack(Of CategoryItem)(sync, ShopManagement.ServiceHistoryObjectType.Category))
        Dim order As WorkOrderItem = Shop().GetWorkOrders(Now.AddYears(-10), Now).Single()
        Assert.Equal(ServiceHistoryUtilities.Serialize({Shop().GetWorkOrder(order)}), ReadBack(Of WorkOrderItem)(sync, ShopManagement.ServiceHistoryObjectType.WorkOrder))    ' as filled for the upload
        Assert.Contains("""OIL CHANGE""", ReadBack(Of AppointmentItem)(sync, ShopManagement.ServiceHistoryObjectType.Appointment))

        Dim before As Integer = _server.State.Requests.Count
        sync.UploadHistory()    ' nothing changed: nothing is sent again
        Assert.DoesNotContain(_server.State.Requests.ToArray.Skip(before), Function(r) r.StartsWith("POST https://api.shopservice.example/"))
    End Sub

    <Fact>
    Public Sub WorkOrderWhoseCustomerAndVehicleAreGoneStillFillsForTheUpload()
        Dim database As DatabaseConnectionManager = Shop().DatabaseConnection
        CymeRioTables.Create(database)
        database.Execute(NewCommand("DELETE FROM dbo.Customer WHERE CustomerID = ?; DELETE FROM dbo.Vehicle WHERE VehicleID = ?; DELETE FROM dbo.ERC WHERE ERCID = ?; " &
            "INSERT INTO dbo.ERC (ERCID, RONumber, CustomerID, VehicleID, ERCType) VALUES (?, ?, ?, ?, ?)", 987654, 987654, 6002, 6002, "6002", 987654, 987654, 86))
        Try
            Dim order As WorkOrderItem = (New WorkOrderItem With {.WorkOrderID = "6002"}).Clone(True)    ' as the sync fills it
            Assert.Equal("6002", order.WorkOrderNumber)
            Assert.Null(order.Customer)
            Assert.Null(order.Vehicle)
        Finally
            database.Execute(NewCommand("DELETE FROM dbo.ERC WHERE ERCID = ?", 6002))
        End Try
    End Sub

    <Fact>
    Public Sub RewardsTransactionEarnsPoints()
        Dim rewards As New BayIQHelper("user@shop.example", "secret", "1")
        Assert.True(rewards.RegisterCustomer(New BayIQHelper.CustomerData With {.customer = New BayIQHelper.Customer With {.first_name = "Ann", .phone = "5550003333"}}).IsSuccess)
        Dim sale As New BayIQHelper.TransactionData
        sale.transaction.amount = 120.5
        sale.transaction.vehicle.vehicle_id = rewards.RegisterVehicle(New BayIQHelper.VehicleData With {.vehicle = New BayIQHelper.Vehicle With {.name = "Ann's", .year = 2010, .make = "Ford"}, .user_id = 1}).id
        Assert.True(rewards.RegisterTransaction(sale).IsSuccess)
        Assert.Equal("120", CType(rewards.SearchCustomer("5550003333"), BayIQHelper.CustomerResponse).points)
    End Sub

    <Fact>
    Public Sub RepairInformationSignsInWithTheShopsLogin()
        Shop().Settings(SettingKey.CymeRioRepairUserName) = "tech"
        Shop().Settings(SettingKey.CymeRioRepairPassword) = "pw"
        Assert.True(New CymeRioHelper().Login())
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
