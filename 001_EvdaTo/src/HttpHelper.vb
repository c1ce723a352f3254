' Wraps outgoing web work: fire-and-forget URL calls, string and file downloads, opening support
' and achievement pages in the browser, calls to a vendor API and URL shortening. Every
' ExecuteRalroVexApi overload builds a RalroVexApiParameters and ends in the one that takes it.
' That method fills in the shop phone and product key, adds the local time, merges query
' parameters and hands the request to WebRequestHelper. Most methods catch and discard exceptions,
' so failures come back as an empty string, False, or simply no action. The async variants start a
' new thread and discard the result.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Web
Imports System.Web.UI
''' <summary>
''' Only shared members are used, so there is no per-instance state to set up.
''' </summary>
Public Class HttpHelper

    Public Const MobileUserAgent As String = "User-Agent: Mozilla/5.0 (Windows NT 10.0; WOW64; rv:53.0) Gecko/20100101 Firefox/53.0"

    Private _CookieContainer As CookieContainer

    ''' <summary>
    ''' Declares the native cookie-setting function exported by wininet.dll. The empty body is
    ''' replaced by the platform call at run time.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("wininet.dll", EntryPoint:="InternetSetCookie", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Public Shared Function InternetSetCookie(lpszUrlName As String, lbszCookieName As String, lpszCookieData As String) As Boolean
    End Function

    ''' <summary>
    ''' Selects which base host UrlShorten calls.
    ''' </summary>
    Public Enum UrlShorterType
        ToYouAndMe
        VehTime
        ReveiwMe
    End Enum

    ''' <summary>
    ''' WebClient.UploadString sends a POST with an empty body. Any response and any error are
    ''' discarded.
    ''' </summary>
    Public Shared Sub ExecuteUrl(URL As String)
        Try
            Using Bot As New WebClient
                Bot.UploadString(URL, String.Empty)
            End Using
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub ExecuteUrlAsync(URL As String)
        ' A plain Thread is a foreground thread, so the process stays alive until the request
        ' finishes.
        Dim thread As System.Threading.Thread = New System.Threading.Thread(Sub() ExecuteUrl(URL))
        thread.Start()
    End Sub

    ''' <summary>
    ''' The user-agent header is added only when one is given. Any failure returns an empty string,
    ''' which looks the same as an empty response body.
    ''' </summary>
    Public Shared Function DownloadUrl(URL As String, Optional UserAgent As String = "") As String
        Dim Result As String = String.Empty
        Try
            Using Bot As New WebClient
                If UserAgent <> String.Empty Then
                    Bot.Headers.Add("user-agent", UserAgent)
                End If
                Result = Bot.DownloadString(URL)
            End Using
        Catch ex As Exception
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' InputBox returns an empty string on cancel, and no session is opened then.
    ''' </summary>
    Public Shared Sub OpenSupportTicket(ModuleName As String)
        Dim Description As String = InputBox("Please enter a description of your request", ModuleName)
        If Description = String.Empty Then Exit Sub
        OpenSupportTicket(ModuleName, Description)
    End Sub

    ''' <summary>
    ''' Shop name, shop phone and "Module - Description" are URL-encoded into the query string, then
    ''' the URL is opened with Process.Start. Launch errors are ignored.
    ''' </summary>
    Public Shared Sub OpenSupportTicket(ModuleName As String, Description As String)
        Dim Shop = ShopManagement.Instance.GetShop
        Dim URL As String = "https://secure.logmeinrescue.com/Customer/Download.aspx?entryid=YOUR_ENTRY_ID&name={0}&comment2={1}&comment1={2}"
        URL = String.Format(URL, HttpUtility.UrlEncode(Shop.Name), HttpUtility.UrlEncode(Shop.Phone), HttpUtility.UrlEncode(ModuleName & " - " & Description))
        Try
            Process.Start(URL)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The license key comes from the BOT.MessageManager.sKey setting. Without a key, only a
    ''' message is shown and no page opens.
    ''' </summary>
    Public Shared Sub LaunchAchievementWebpage()
        Dim phone = ShopManagement.Instance.GetShop.Phone
        Dim Key As String = ShopManagement.Instance.Settings("BOT.MessageManager.sKey")
        If Key <> String.Empty Then
            Dim URL As String = "https://vendor.example/shop/achievements.aspx?shopphone={0}&txtlicensekey={1}"
            URL = String.Format(URL,
                                HttpUtility.UrlEncode(phone),
                                HttpUtility.UrlEncode(Key))
            Try
                Process.Start(URL)
            Catch ex As Exception
            End Try
        Else
            Dialogs.ShowMessageBox("Message Manager is required to view this feature...")
        End If
    End Sub

    Public Shared Function ExecuteRalroVexApi(RequestType As String) As Object
        Return ExecuteRalroVexApi(RequestType, String.Empty)
    End Function

    Public Shared Function UrlEncode(Value As String) As String
        Return HttpUtility.UrlEncode(Value)
    End Function

    Public Shared Function UrlDecode(Value As String) As String
        Return HttpUtility.UrlDecode(Value)
    End Function

    ''' <summary>
    ''' An empty RequestType returns an empty string without sending anything. RequestType goes into
    ''' the URL as it is, without encoding. The method changes the Parameters object it receives, so
    ''' its properties and list differ after the call.
    ''' </summary>
    Public Shared Function ExecuteRalroVexApi(Parameters As RalroVexApiParameters) As String
        Dim Result As String = String.Empty
        If Parameters.RequestType <> String.Empty Then
            Dim url As String = "https://vendor.example/api/api.aspx?request={0}"
            url = String.Format(url, Parameters.RequestType)

            ' An empty phone falls back to the current shop's phone, and either way only the
            ' digits are kept.
            If Parameters.ShopPhone = String.Empty Then
                Parameters.ShopPhone = ShopManagement.Instance.GetShop.Phone
            End If
            Parameters.ShopPhone = Utilities.RemoveNonNumeric(Parameters.ShopPhone)

            ' An empty key falls back to ProductKeyHelper.GetProductKey.
            If Parameters.ProductKey = String.Empty Then
                Parameters.ProductKey = ProductKeyHelper.GetProductKey()
            End If

            ' The list overload passes a copy of the caller's list, so the caller does not see
            ' these additions.
            Parameters.AdditionalParametersList.Add(New Generic.KeyValuePair(Of String, String)("ShopPhone", Parameters.ShopPhone))
            Parameters.AdditionalParametersList.Add(New Generic.KeyValuePair(Of String, String)("ProductKey", Parameters.ProductKey))
            ' The local time is sent as text in the machine's current culture format.
            Parameters.AdditionalParametersList.Add(New Generic.KeyValuePair(Of String, String)("LocalTime", Date.Now.ToString()))

            If Parameters.AdditionalParameters <> String.Empty Then
                ' A string such as "&a=1&b=2" is rewritten to start with "?". ParseQueryString
                ' drops a leading "?".
                If Parameters.AdditionalParameters.StartsWith("&") Then
                    Parameters.AdditionalParameters = "?" & ParseHelper.GetStringFrom(Parameters.AdditionalParameters, "&")
                End If

                Dim params As System.Collections.Specialized.NameValueCollection = Nothing
                Try
                    params = HttpUtility.ParseQueryString(Parameters.AdditionalParameters)
                Catch ex As Exception
                End Try
                If params IsNot Nothing Then
                    ' Entries with no "=" (such as "flag" in "?flag&a=1") get a null key and are
                    ' skipped here, so only named pairs are added.
                    For Each val As String In params
                        If Not String.IsNullOrEmpty(val) Then
                            Parameters.AdditionalParametersList.Add(New KeyValuePair(Of String, String)(val, params(val)))
                        End If
                    Next
                End If
            End If

            Dim Request As New WebRequestHelper
            Dim RequestType = WebRequestHelper.RequestMethod.HttpPost
            ' Blank or whitespace-only PostData makes the call a GET; anything else is sent as a
            ' POST body.
            If Parameters.PostData.Trim = String.Empty Then
                RequestType = WebRequestHelper.RequestMethod.HttpGet
            End If

            Result = Request.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = url, .Method = RequestType, .Data = Parameters.PostData, .QueryStringParameters = Parameters.AdditionalParametersList})

        End If
        Return Result
    End Function

    Public Shared Function ExecuteRalroVexApi(RequestType As String, AdditionalParameters As String) As String
        Return ExecuteRalroVexApi(New RalroVexApiParameters With {.RequestType = RequestType, .AdditionalParameters = AdditionalParameters})
    End Function

    ''' <summary>
    ''' Empty ShopPhone or ProductKey arguments are filled in later by the main overload.
    ''' </summary>
    Public Shared Function ExecuteRalroVexApi(RequestType As String, AdditionalParameters As List(Of KeyValuePair(Of String, String)), Optional ShopPhone As String = "", Optional ProductKey As String = "") As String
        Return ExecuteRalroVexApi(New RalroVexApiParameters With {.RequestType = RequestType, .AdditionalParametersList = New List(Of KeyValuePair(Of String, String))(AdditionalParameters), .ShopPhone = ShopPhone, .ProductKey = ProductKey})
    End Function

    Public Shared Sub ExecuteRalroVexApiAsync(Parameters As RalroVexApiParameters)
        ' Runs on a new foreground thread and discards the result. The shared Parameters object is
        ' changed on that thread.
        Dim thread As System.Threading.Thread = New System.Threading.Thread(Sub() ExecuteRalroVexApi(Parameters))
        thread.Start()
    End Sub

    Public Shared Sub ExecuteRalroVexApiAsync(RequestType As String, AdditionalParameters As List(Of KeyValuePair(Of String, String)))
        ' Copies the list before the thread starts, so changes the caller makes after this returns
        ' cannot affect the request.
        Dim ParametersCopy As New List(Of KeyValuePair(Of String, String))(AdditionalParameters)
        Dim thread As System.Threading.Thread = New System.Threading.Thread(Sub() ExecuteRalroVexApi(RequestType, ParametersCopy))
        thread.Start()
    End Sub

    Public Shared Function ExecuteRalroVexApiWithPostData(RequestType As String, PostData As String) As String
        Return ExecuteRalroVexApi(New RalroVexApiParameters With {.RequestType = RequestType, .PostData = PostData})
    End Function

    ''' <summary>
    ''' Returns the API's response text for the "ipaddress" request as it is.
    ''' </summary>
    Public Shared Function GetPublicIP() As String
        Return ExecuteRalroVexApi("ipaddress")
    End Function

    Public Shared Function ToYouAndMeShortener(URLToShorten As String) As String
        Return UrlShorten(UrlShorterType.ToYouAndMe, URLToShorten, False)
    End Function

    Public Shared Function VehTimeShortener(URLToShorten As String) As String
        Return UrlShorten(UrlShorterType.VehTime, URLToShorten, False)
    End Function

    ''' <summary>
    ''' On success, the response body is appended to the base URL, e.g. a body of "abc" gives
    ''' BaseUrl/abc. A non-empty ErrorMessage from WebRequestHelper counts as failure. With
    ''' ReturnNonShortenedOnError set, the original URL is then returned.
    ''' </summary>
    Public Shared Function UrlShorten(Type As UrlShorterType, URLToShorten As String, ReturnNonShortenedOnError As Boolean) As String
        Dim BaseUrl As String = String.Empty
        Select Case Type
            Case UrlShorterType.ToYouAndMe
                BaseUrl = "https://shortener-one.example"
            Case UrlShorterType.VehTime
                BaseUrl = "https://shortener-two.example"
            Case UrlShorterType.ReveiwMe
                BaseUrl = "https://shortener-three.example"
        End Select

        Dim Result As String = String.Empty
        Try
            Dim Url = String.Format("{0}/shorten.aspx?url={1}", BaseUrl, HttpUtility.UrlEncode(URLToShorten))
            Dim Request As New WebRequestHelper
            Result = Request.MakeRequest(New WebRequestHelper.RequestParameters With {.Url = Url})
            If Request.ErrorMessage <> String.Empty Then Throw New WebException(Request.ErrorMessage)
            Result = String.Format("{0}/{1}", BaseUrl, Result)
        Catch ex As Exception
            If ReturnNonShortenedOnError = True Then Result = URLToShorten
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds a POST through WebRequestHelper with the given URL, data and headers.
    ''' </summary>
    <Obsolete("This method is deprecated, use WebRequestHelper instead.", False)>
    Public Shared Function HttpPost(URL As String, Data As String, Optional ContentType As String = "application/xml", Optional Headers As List(Of KeyValuePair(Of String, String)) = Nothing) As String
        Dim Request As New WebRequestHelper
        Return Request.MakeRequest(New WebRequestHelper.RequestParameters With {.Method = WebRequestHelper.RequestMethod.HttpPost, .Url = URL, .Data = Data, .Headers = Headers})
    End Function

    ''' <summary>
    ''' Returns True only when WebClient.DownloadFile finishes without an exception; any error gives
    ''' False.
    ''' </summary>
    Public Shared Function DownloadFile(URL As String, FileName As String) As Boolean
        Dim Status As Boolean = False
        Try
            Using WC As New WebClient
                WC.DownloadFile(URL, FileName)
                Status = True
            End Using
        Catch ex As Exception
        End Try
        Return Status
    End Function

    ''' <summary>
    ''' All string properties start as String.Empty rather than Nothing, so ExecuteRalroVexApi can
    ''' compare and Trim them directly. Each instance gets its own list.
    ''' </summary>
    Public Class RalroVexApiParameters
        Public Property RequestType As String = String.Empty
        Public Property AdditionalParameters As String = String.Empty
        Public Property AdditionalParametersList As New List(Of KeyValuePair(Of String, String))
        Public Property ShopPhone As String = String.Empty
        Public Property ProductKey As String = String.Empty
        Public Property PostData As String = String.Empty
    End Class

End Class
