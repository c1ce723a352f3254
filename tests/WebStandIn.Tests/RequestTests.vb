Imports System.Net
Imports EvdaTo
Imports Newtonsoft.Json.Linq

' Each request type the suite sends, through its own HttpHelper/WebRequestHelper, answered by the web stand-in as proxy.
Public Class RequestTests
    Implements IDisposable

    Private Const ShopPhone As String = "5550001111"
    Private ReadOnly _web As String = Path.Combine(Path.GetTempPath(), "webstandin-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _server As WebStandIn.Server

    Public Sub New()
        _server = WebStandIn.Server.Start(0, _web)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & _server.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
        Directory.Delete(_web, True)
    End Sub

    Private Shared Function Vendor(requestType As String, ParamArray pairs As String()) As String
        Dim list As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To pairs.Length - 1 Step 2
            list.Add(New KeyValuePair(Of String, String)(pairs(i), pairs(i + 1)))
        Next
        Return HttpHelper.ExecuteRalroVexApi(requestType, list, ShopPhone, "KEY-1")
    End Function

    Private Shared Function Send(url As String, method As WebRequestHelper.RequestMethod, Optional data As String = "", Optional token As String = Nothing) As WebRequestHelper.RequestResponse
        Dim parameters As New WebRequestHelper.RequestParameters With {.Url = url, .Method = method, .Data = data, .AllowRedirect = True}
        If token IsNot Nothing Then parameters.Headers = New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("AuthToken", token)}
        Return New WebRequestHelper().MakeWebRequest(parameters)
    End Function

    <Fact>
    Public Sub LicenceCheckListsNoActiveModule()
        Dim licences As JArray = JArray.Parse(Vendor("licensecheck"))
        Assert.DoesNotContain(licences, Function(l) CStr(l("active")) = "True")
    End Sub

    <Fact>
    Public Sub SentTextIsKeptAndCounted()
        Assert.Equal("1", Vendor("sendtextmessage", "smsnumber", "5550002222", "key", "k", "to", "5550003333", "message", "Your car is ready & washed"))
        Assert.Equal(1, _server.State.SentCount)
        Assert.Equal("5550003333", _server.State.SentTexts(0).Phone)
        Assert.Equal("Your car is ready & washed", _server.State.SentTexts(0).Body)
    End Sub

    <Fact>
    Public Sub SmsCheckGivesTheShopsTextsNewestFirst()
        Assert.Equal("0", Vendor("smscheck", "smsnumber", "5550002222", "key", "k"))
        Dim phones As String = Path.Combine(_web, "_standin", "phones", "5550002222.txt")
        File.AppendAllText(phones, "5550003333|C" & vbLf)
        Threading.Thread.Sleep(1100)
        File.AppendAllText(phones, "5555550100|Thanks [CustomerID=12]|https://mediastore.example/images/a.png" & vbLf)

        Dim texts As JArray = JArray.Parse(Vendor("smscheck", "smsnumber", "5550002222", "key", "k"))
        Assert.Equal(2, texts.Count)
        Assert.Equal("Thanks [CustomerID=12]", CStr(texts(0)("body")))
        Assert.Equal("5550003333", CStr(texts(1)("from")))
        Dim usEnglish As New Globalization.CultureInfo("en-US", False)
        Assert.True(Convert.ToDateTime(texts(0)("datesent"), usEnglish.DateTimeFormat) > Convert.ToDateTime(texts(1)("datesent"), usEnglish.DateTimeFormat))
        Assert.Equal("0", Vendor("smscheck", "smsnumber", "5550009999", "key", "k"))
    End Sub

    <Fact>
    Public Sub PostedLogIsKept()
        HttpHelper.ExecuteRalroVexApi(New HttpHelper.RalroVexApiParameters With {.RequestType = "reviewsinsert", .PostData = "[{""Source"":""GOOGLE""}]", .ShopPhone = ShopPhone, .ProductKey = "KEY-1"})
        Assert.Contains("[{""Source"":""GOOGLE""}]", File.ReadAllText(Path.Combine(_web, "_standin", "reviewsinsert.log")))
    End Sub

    <Fact>
    Public Sub ServiceHistoryFlagsFollowTheShopsUpdates()
        Assert.False(Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceHistoryAPI)(Vendor("shopgetservicehistory")).ServiceHistoryInitialUploadCompleted)
        Vendor("shopupdateservicehistoryinitialuploadcompleted")
        Assert.True(Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceHistoryAPI)(Vendor("shopgetservicehistory")).ServiceHistoryInitialUploadCompleted)
    End Sub

    <Fact>
    Public Sub ShortUrlLeadsToTheLongOne()
        Directory.CreateDirectory(Path.Combine(_web, "shopservices.example", "api"))
        File.WriteAllText(Path.Combine(_web, "shopservices.example", "api", "ReviewRedirect.aspx"), "review page")
        Dim shortUrl As String = HttpHelper.UrlShorten(HttpHelper.UrlShorterType.ReveiwMe, "https://shopservices.example/api/ReviewRedirect.aspx?shopphone=5550001111", False)
        Assert.StartsWith("https://shortener-three.example/", shortUrl)
        Assert.Equal("review page", Send(shortUrl, WebRequestHelper.RequestMethod.HttpGet).Response)
    End Sub

    <Fact>
    Public Sub UploadedImageIsServedBackUntilDeleted()
        Dim png As New MemoryStream()
        Using logo As New Drawing.Bitmap(20, 10)
            logo.Save(png, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim upload As String = String.Format("<?xml version=""1.0"" encoding=""utf-8""?><root><shopphone>{0}</shopphone><itemid>{3}</itemid><type>{2}</type><image>{1}</image></root>", ShopPhone, Convert.ToBase64String(png.ToArray()), 0, "7")
        Dim id As String = New WebRequestHelper().MakeRequest(New WebRequestHelper.RequestParameters With {.Url = "https://shopservice.example/api/api.aspx", .Data = upload,
            .QueryStringParameters = New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("request", "imageupload")}})

        Assert.Equal(New Drawing.Size(20, 10), ImageHelper.GetMobileImage(id).Size)
        ImageHelper.DeleteImage(New ImageItem With {.ImageUnique = id})
        Assert.Throws(Of WebException)(Function() ImageHelper.GetMobileImage(id))
    End Sub

    <Fact>
    Public Sub ServiceHistoryApiKeepsRecordsAfterSignIn()
        Const Api As String = "https://api.shopservice.example/api/v1/"
        Assert.Contains("401", Send(Api & "Internal/Shop/WorkOrderHistory", WebRequestHelper.RequestMethod.HttpGet).ErrorMessage)
        Dim token As String = JObject.Parse(Send(Api & "Internal/Authenticate?ProductKey=KEY-1", WebRequestHelper.RequestMethod.HttpGet).Response)("Token")
        Dim orders As New List(Of WorkOrderItem) From {New WorkOrderItem With {.WorkOrderID = "1"}, New WorkOrderItem With {.WorkOrderID = "2"}}

        Send(Api & "Internal/Shop/WorkOrderHistory", WebRequestHelper.RequestMethod.HttpPost, ServiceHistoryUtilities.Serialize(orders.ToArray()), token)
        Send(Api & "Internal/Shop/WorkOrderHistory", WebRequestHelper.RequestMethod.HttpDelete, ServiceHistoryUtilities.Serialize(orders.Take(1).ToArray()), token)

        Dim kept As JArray = JArray.Parse(Send(Api & "Internal/Shop/WorkOrderHistory", WebRequestHelper.RequestMethod.HttpGet, token:=token).Response)
        Assert.Equal({"2"}, kept.Select(Function(o) CStr(o("WorkOrderID"))))
    End Sub

    <Fact>
    Public Sub RewardsMemberEarnsPointsOnAVehicle()
        Dim rewards As New BayIQHelper("user@shop.example", "secret", "1")
        Assert.True(rewards.RegisterCustomer(New BayIQHelper.CustomerData With {.customer = New BayIQHelper.Customer With {.first_name = "Ann", .phone = "5550003333"}}).IsSuccess)
        Dim car As BayIQHelper.VehicleResponse = rewards.RegisterVehicle(New BayIQHelper.VehicleData With {.vehicle = New BayIQHelper.Vehicle With {.name = "Ann's", .year = 2010, .make = "Ford"}, .user_id = 1})
        Dim sale As New BayIQHelper.TransactionData
        sale.transaction.amount = 120.5
        sale.transaction.vehicle.vehicle_id = car.id
        Assert.True(rewards.RegisterTransaction(sale).IsSuccess)

        Dim member As BayIQHelper.CustomerResponse = rewards.SearchCustomer("5550003333")
        Assert.Equal("120", member.points)
        Assert.Equal("Ford", member.vehicles.Single().make)
    End Sub

    <Fact>
    Public Sub RepairInfoSessionsCanBeReleased()
        Const Sso As String = "https://my.cymerio.com/ADAG/sso/"
        Dim login As JObject = JObject.Parse(Send(Sso & "login", WebRequestHelper.RequestMethod.HttpPost, "{""devId"":""web-1"",""username"":""tech"",""password"":""pw""}").Response)
        Assert.True(CBool(login("authenticationResult")))
        Dim accessPoints As String = JObject.Parse(Send(Sso & "profile", WebRequestHelper.RequestMethod.HttpGet).Response)("_embedded")("site")("_links")("accessPoints")("href")
        Dim token As String = JArray.Parse(Send(accessPoints, WebRequestHelper.RequestMethod.HttpGet).Response).Single()("token")

        Send(Sso & "authenticatedUser/product/access/relinquish", WebRequestHelper.RequestMethod.HttpPut, "{""userName"":""tech"",""accessTokenId"":""" & token & """,""relinquishType"":""ADMIN_FORCE""}")
        Assert.Empty(JArray.Parse(Send(accessPoints, WebRequestHelper.RequestMethod.HttpGet).Response))
    End Sub
End Class
