' Stands in for the web hosts the suite calls (vendor API, URL shorteners, update/download servers, image services,
' service-history API, rewards service, repair-information service, inspection-statistics post). It answers on 127.0.0.1
' as an HTTP proxy: plain requests arrive with the absolute URI in the request line, https requests through CONNECT,
' after which it ends TLS itself with the certificate made by setup.sh (trusted by Mono there).
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Public Class Server
    Private ReadOnly _listener As TcpListener
    Private ReadOnly _certificate As X509Certificate2
    Private _running As Boolean

    Public ReadOnly Property Port As Integer
    Public ReadOnly Property RootFolder As String
    Public ReadOnly Property State As State

    Private Sub New(port As Integer, rootFolder As String)
        Me.RootFolder = Path.GetFullPath(rootFolder)
        Directory.CreateDirectory(Me.RootFolder)
        State = New State(Me.RootFolder)
        Dim pfx As String = CertificatePath()
        If File.Exists(pfx) Then _certificate = New X509Certificate2(pfx, "", X509KeyStorageFlags.Exportable)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Me.Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
    End Sub

    ''' <summary>The certificate setup.sh made: WEBSTANDIN_PFX, else ~/.webstandin/server.pfx.</summary>
    Public Shared Function CertificatePath() As String
        Dim fromEnv As String = Environment.GetEnvironmentVariable("WEBSTANDIN_PFX")
        If Not String.IsNullOrEmpty(fromEnv) Then Return fromEnv
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".webstandin", "server.pfx")
    End Function

    ''' <summary>Starts answering on 127.0.0.1:port (0 picks a free port, see Port); files come from rootFolder/host/path.</summary>
    Public Shared Function Start(port As Integer, rootFolder As String) As Server
        Dim server As New Server(port, rootFolder)
        server._running = True
        Dim acceptThread As New Thread(AddressOf server.AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
        Return server
    End Function

    Public Sub [Stop]()
        _running = False
        _listener.Stop()
        State.Dispose()
    End Sub

    Private Sub AcceptLoop()
        While _running
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch
                Exit While
            End Try
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        End While
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim request As Request = Request.Read(stream, "http", Nothing)
                If request Is Nothing Then Return
                If request.Method = "CONNECT" Then
                    ' https through the proxy: agree to the tunnel, then end TLS here and read the request inside it
                    Dim connectHost As String = request.Target.Split(":"c)(0)
                    Dim reply As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(reply, 0, reply.Length)
                    If _certificate Is Nothing Then Return
                    Dim tls As New SslStream(stream, False)
                    tls.AuthenticateAsServer(_certificate, False, System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls11 Or System.Security.Authentication.SslProtocols.Tls, False)
                    stream = tls
                    request = Request.Read(stream, "https", connectHost)
                    If request Is Nothing Then Return
                End If
                Dim response As Response
                Try
                    response = Route(request)
                Catch ex As Exception
                    response = New Response(500, ex.Message)
                End Try
                response.Write(stream)
                stream.Flush()
            End Using
        Catch
            ' the caller went away
        End Try
    End Sub

    Private Shared ReadOnly ImageHosts As String() = {"download.example", "mediastore.example", "images.example", "media.example"}

    Private Function Route(request As Request) As Response
        State.Record(request)
        Dim host As String = request.Host
        If host = "vendor.example" AndAlso request.Path = "/api/api.aspx" Then Return VendorApi.Answer(request, State)
        If host.StartsWith("shortener-") AndAlso host.EndsWith(".example") Then Return Shortener.Answer(request, State)
        If (host = "api.example" OrElse host = "shopservice.example") AndAlso request.Path = "/api/api.aspx" Then
            Return ImageService.Answer(request, State)
        End If
        If host = "api.shopservice.example" AndAlso request.Path.StartsWith("/api/v1/") Then Return ServiceHistoryApi.Answer(request, State)
        If (host = "www.mycarcarerewards.com" OrElse host = "www.mccrdev.com") AndAlso request.Path.StartsWith("/api/v2") Then
            Return RewardsService.Answer(request, State)
        End If
        If host = "my.cymerio.com" AndAlso request.Path.StartsWith("/ADAG/sso/") Then Return RepairInfoService.Answer(request, State)
        If request.Path.Contains("/inbound/reportmpistats.asp") Then Return State.Store("mpistats", request)
        If request.Method = "GET" AndAlso ImageHosts.Contains(host) Then
            Dim stored As Response = ImageService.Serve(request, State)
            If stored IsNot Nothing Then Return stored
        End If
        Return ServeFile(request)
    End Function

    ''' <summary>GET http(s)://host/path answers rootFolder/host/path.</summary>
    Private Function ServeFile(request As Request) As Response
        If request.Method <> "GET" AndAlso request.Method <> "HEAD" Then Return New Response(405, "Method not allowed")
        Dim relative As String = Uri.UnescapeDataString(request.Path).TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar)
        Dim full As String = Path.GetFullPath(Path.Combine(RootFolder, request.Host, relative))
        If Not full.StartsWith(RootFolder) OrElse Not File.Exists(full) Then Return New Response(404, "Not found")
        Return Response.FromFile(full, ContentTypeOf(full))
    End Function

    Private Shared Function ContentTypeOf(fileName As String) As String
        Select Case Path.GetExtension(fileName).ToLowerInvariant()
            Case ".xml" : Return "text/xml"
            Case ".png" : Return "image/png"
            Case ".html", ".htm" : Return "text/html"
            Case ".json" : Return "application/json"
            Case ".txt" : Return "text/plain"
            Case ".pdf" : Return "application/pdf"
            Case ".mp4" : Return "video/mp4"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
End Class
