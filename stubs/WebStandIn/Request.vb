' Part of the web stand-in (see Server.vb): one HTTP request as it reached the proxy.
Imports System.Collections.Specialized
Imports System.Web

Public Class Request
    Public Property Method As String
    Public Property Target As String
    Public Property Scheme As String
    Public Property Host As String
    Public Property Path As String
    Public Property Query As NameValueCollection
    Public Property Form As NameValueCollection
    Public Property Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Body As Byte() = New Byte() {}

    Public ReadOnly Property BodyText As String
        Get
            Return Encoding.UTF8.GetString(Body)
        End Get
    End Property

    Public ReadOnly Property Url As String
        Get
            Return Scheme & "://" & Host & Path & If(Query.Count > 0, "?" & Query.ToString(), "")
        End Get
    End Property

    ''' <summary>A value from the query string, else from a form-encoded body.</summary>
    Public Function Param(name As String) As String
        Dim value As String = Query(name)
        If value Is Nothing AndAlso Form IsNot Nothing Then value = Form(name)
        Return value
    End Function

    ''' <summary>Reads one request: the absolute URI of a proxied request, or a path with Host inside a CONNECT tunnel.</summary>
    Public Shared Function Read(stream As Stream, scheme As String, tunnelHost As String) As Request
        Dim requestLine As String = ReadLine(stream)
        If String.IsNullOrEmpty(requestLine) Then Return Nothing
        Dim parts As String() = requestLine.Split(" "c)
        Dim request As New Request With {.Method = parts(0).ToUpperInvariant(), .Target = parts(1), .Scheme = scheme}
        Dim line As String = ReadLine(stream)
        While Not String.IsNullOrEmpty(line)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then request.Headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
            line = ReadLine(stream)
        End While
        If request.Method = "CONNECT" Then Return request

        Dim pathAndQuery As String = request.Target
        If request.Target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse request.Target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Dim uri As New Uri(request.Target)
            request.Scheme = uri.Scheme
            request.Host = uri.Host
            pathAndQuery = uri.PathAndQuery
        ElseIf tunnelHost IsNot Nothing Then
            request.Host = tunnelHost
        ElseIf request.Headers.ContainsKey("Host") Then
            request.Host = request.Headers("Host").Split(":"c)(0)
        End If
        request.Host = request.Host.ToLowerInvariant()
        Dim mark As Integer = pathAndQuery.IndexOf("?"c)
        request.Path = If(mark < 0, pathAndQuery, pathAndQuery.Substring(0, mark))
        request.Query = HttpUtility.ParseQueryString(If(mark < 0, "", pathAndQuery.Substring(mark + 1)))

        request.Body = ReadBody(stream, request.Headers)
        Dim contentType As String = Nothing
        If request.Headers.TryGetValue("Content-Type", contentType) AndAlso contentType.StartsWith("application/x-www-form-urlencoded") Then
            request.Form = HttpUtility.ParseQueryString(request.BodyText)
        End If
        Return request
    End Function

    Private Shared Function ReadBody(stream As Stream, headers As Dictionary(Of String, String)) As Byte()
        Dim body As New MemoryStream()
        Dim value As String = Nothing
        If headers.TryGetValue("Transfer-Encoding", value) AndAlso value.ToLowerInvariant().Contains("chunked") Then
            Do
                Dim size As Integer = Convert.ToInt32(ReadLine(stream).Split(";"c)(0).Trim(), 16)
                If size = 0 Then
                    ReadLine(stream)
                    Exit Do
                End If
                CopyExactly(stream, body, size)
                ReadLine(stream)
            Loop
        ElseIf headers.TryGetValue("Content-Length", value) Then
            CopyExactly(stream, body, CInt(value))
        End If
        Return body.ToArray()
    End Function

    Private Shared Sub CopyExactly(stream As Stream, target As Stream, count As Integer)
        Dim buffer(8191) As Byte
        While count > 0
            Dim got As Integer = stream.Read(buffer, 0, Math.Min(buffer.Length, count))
            If got <= 0 Then Throw New EndOfStreamException()
            target.Write(buffer, 0, got)
            count -= got
        End While
    End Sub

    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.UTF8.GetString(bytes.ToArray()))
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function
End Class
