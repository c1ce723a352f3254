' Part of the web stand-in (see Server.vb): the URL shorteners https://shortener-{one,two,three}.example.
' shorten.aspx?url=<long> answers a code; GET /<code> redirects to the long URL.
Module Shortener
    Public Function Answer(request As Request, state As State) As Response
        Dim code As String = request.Path.TrimStart("/"c)
        SyncLock state.ShortUrls
            If request.Path = "/shorten.aspx" Then
                Dim longUrl As String = request.Param("url")
                If String.IsNullOrEmpty(longUrl) Then Return New Response(404, "No url")
                code = request.Host.Split("."c)(0) & "-" & (state.ShortUrls.Count + 1).ToString()
                code = Convert.ToBase64String(Encoding.ASCII.GetBytes(code)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
                state.ShortUrls(code) = longUrl
                Return New Response(200, code)
            End If
            If state.ShortUrls.ContainsKey(code) Then Return Response.Redirect(state.ShortUrls(code))
        End SyncLock
        Return New Response(404, "Unknown code")
    End Function
End Module
