' Extends WebClient so cookies persist across requests: each outgoing HTTP request gets one shared
' CookieContainer, and each HTTP response's cookies, on both sync and async paths, are added back
' to it.
Imports System.Net

Public Class WebClientEx
    Inherits WebClient
    Private container As New CookieContainer()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Passing one container to several instances lets them share a cookie session.
    ''' </summary>
    Public Sub New(container As CookieContainer)
        Me.container = container
    End Sub

    Public Property CookieContainer() As CookieContainer
        Get
            Return container
        End Get
        Set(value As CookieContainer)
            container = value
        End Set
    End Property

    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        Dim r As WebRequest = MyBase.GetWebRequest(address)
        ' Non-HTTP requests, such as file URIs, fail the TryCast and go out without cookies.
        Dim request As HttpWebRequest = TryCast(r, HttpWebRequest)

        If request IsNot Nothing Then
            request.CookieContainer = container
        End If

        Return r
    End Function

    ''' <summary>
    ''' Without this async overload, async downloads would skip ReadCookies.
    ''' </summary>
    Protected Overrides Function GetWebResponse(request As WebRequest, result As IAsyncResult) As WebResponse
        Dim response As WebResponse = MyBase.GetWebResponse(request, result)
        ReadCookies(response)
        Return response
    End Function

    Protected Overrides Function GetWebResponse(request As WebRequest) As WebResponse
        Dim response As WebResponse = MyBase.GetWebResponse(request)
        ReadCookies(response)
        Return response
    End Function

    Private Sub ReadCookies(r As WebResponse)
        Dim response As HttpWebResponse = TryCast(r, HttpWebResponse)
        If response IsNot Nothing Then
            Dim cookies As CookieCollection = response.Cookies
            container.Add(cookies)
        End If
    End Sub
End Class
