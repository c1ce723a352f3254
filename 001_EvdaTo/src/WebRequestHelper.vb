Imports System.IO
Imports System.Net
Imports System.Web

''' <summary>
''' Every HTTP call of the library goes through here. One instance keeps its cookies between
''' requests, and the proxy is WebRequest.DefaultWebProxy.
''' </summary>
Public Class WebRequestHelper

    Public Enum RequestMethod
        HttpGet
        HttpPost
        HttpPut
        HttpDelete
    End Enum

    Public Enum RequestContentType
        Json
        TextHtml
    End Enum

    ''' <summary>
    ''' A request that sets only Url is a POST of Data (empty when not set). A GET sends no body.
    ''' </summary>
    Public Class RequestParameters
        Public Property Url As String = String.Empty
        Public Property Method As RequestMethod = RequestMethod.HttpPost
        Public Property ContentType As RequestContentType = RequestContentType.Json
        Public Property Data As String = String.Empty
        Public Property QueryStringParameters As List(Of KeyValuePair(Of String, String))
        Public Property Headers As New List(Of KeyValuePair(Of String, String))
        Public Property AllowRedirect As Boolean = False
        Public Property AllowUnsafeHeaderParsing As Boolean = False
        Public Property KeepAlive As Boolean = True
        Public Property IsDownload As Boolean = False
        Public Property Referer As String = String.Empty
        Public Property Accept As String = String.Empty
        Public Property DownloadPathAndFileName As String = String.Empty
    End Class

    Public Class RequestResponse
        Public Property Response As String = String.Empty
        Public Property ErrorMessage As String = String.Empty
    End Class

    Private _CookieContainer As New CookieContainer

    ''' <summary>
    ''' The error of the last request, empty when it succeeded.
    ''' </summary>
    Public Property ErrorMessage As String = String.Empty

    ''' <summary>
    ''' Returns the response body, or with IsDownload the number of bytes written to
    ''' DownloadPathAndFileName. On an error it returns an empty string and sets ErrorMessage.
    ''' </summary>
    Public Function MakeRequest(Parameters As RequestParameters) As String
        Return MakeWebRequest(Parameters).Response
    End Function

    Public Function MakeWebRequest(Parameters As RequestParameters) As RequestResponse
        Dim Result As New RequestResponse
        ErrorMessage = String.Empty
        Try
            If Parameters.AllowUnsafeHeaderParsing Then SetAllowUnsafeHeaderParsing()
            Dim Request As HttpWebRequest = CType(WebRequest.Create(GetUrl(Parameters)), HttpWebRequest)
            Request.CookieContainer = _CookieContainer
            Request.AllowAutoRedirect = Parameters.AllowRedirect
            Request.KeepAlive = Parameters.KeepAlive
            Request.Method = {"GET", "POST", "PUT", "DELETE"}(Parameters.Method)
            Request.ContentType = If(Parameters.ContentType = RequestContentType.Json, "application/json", "text/html")
            If Parameters.Referer <> String.Empty Then Request.Referer = Parameters.Referer
            If Parameters.Accept <> String.Empty Then Request.Accept = Parameters.Accept
            If Parameters.Headers IsNot Nothing Then
                For Each Header In Parameters.Headers
                    Request.Headers.Add(Header.Key, Header.Value)
                Next
            End If
            If Parameters.Method <> RequestMethod.HttpGet Then
                Dim Body As Byte() = Text.Encoding.UTF8.GetBytes(If(Parameters.Data, String.Empty))
                Request.ContentLength = Body.Length
                Using RequestStream As Stream = Request.GetRequestStream()
                    RequestStream.Write(Body, 0, Body.Length)
                End Using
            End If
            Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                Using ResponseStream As Stream = Response.GetResponseStream()
                    If Parameters.IsDownload Then
                        Using FileStream As New FileStream(Parameters.DownloadPathAndFileName, FileMode.Create)
                            ResponseStream.CopyTo(FileStream)
                            Result.Response = FileStream.Length.ToString
                        End Using
                    Else
                        Using Reader As New StreamReader(ResponseStream)
                            Result.Response = Reader.ReadToEnd()
                        End Using
                    End If
                End Using
            End Using
        Catch ex As Exception
            Result.Response = String.Empty
            Result.ErrorMessage = ex.Message
            ErrorMessage = ex.Message
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Appends the query string pairs, URL-encoded, after any query the Url already has.
    ''' </summary>
    Private Shared Function GetUrl(Parameters As RequestParameters) As String
        Dim Url As String = Parameters.Url
        If Parameters.QueryStringParameters IsNot Nothing Then
            For Each Pair In Parameters.QueryStringParameters
                Url &= If(Url.Contains("?"), "&", "?") & HttpUtility.UrlEncode(Pair.Key) & "=" & HttpUtility.UrlEncode(Pair.Value)
            Next
        End If
        Return Url
    End Function

    ''' <summary>
    ''' Turns on the framework's useUnsafeHeaderParsing setting, which has no public setter.
    ''' </summary>
    Private Shared Sub SetAllowUnsafeHeaderParsing()
        Dim SettingsType As Type = GetType(System.Net.Configuration.SettingsSection).Assembly.GetType("System.Net.Configuration.SettingsSectionInternal")
        If SettingsType Is Nothing Then Exit Sub
        Dim Section As Object = SettingsType.InvokeMember("Section", Reflection.BindingFlags.Static Or Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.NonPublic, Nothing, Nothing, New Object() {})
        Dim Field As Reflection.FieldInfo = SettingsType.GetField("useUnsafeHeaderParsing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If Section IsNot Nothing AndAlso Field IsNot Nothing Then Field.SetValue(Section, True)
    End Sub
End Class
