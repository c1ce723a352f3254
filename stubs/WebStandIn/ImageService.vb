' Part of the web stand-in (see Server.vb): the image services. Uploads (request=imageupload, an XML root with shopphone,
' itemid, type and base64 image) to https://api.example/api/api.aspx and https://shopservice.example/api/api.aspx are kept
' under rootFolder/_standin/files and answered with their GUID; request=imagedelete&GUID= removes one. They are served back at
' http://download.example/{images|diagnostics|pdf}/<guid><ext>, https://mediastore.example/{images|videos}/<guid><ext> and
' https://{images,media}.example/imageget.aspx?id=<guid>.
Imports System.Xml

Module ImageService
    Public Function Answer(request As Request, state As State) As Response
        Select Case LCase(request.Param("request"))
            Case "imageupload"
                Dim document As New XmlDocument()
                document.LoadXml(request.BodyText)
                Dim type As Integer = CInt(document.SelectSingleNode("/root/type").InnerText)
                Dim data As Byte() = Convert.FromBase64String(document.SelectSingleNode("/root/image").InnerText)
                Dim id As String = Guid.NewGuid().ToString()
                File.WriteAllBytes(Path.Combine(FilesFolder(state), id & ExtensionOf(type)), data)
                Return New Response(200, id)
            Case "imagedelete"
                Dim stored As String = Find(state, request.Param("GUID"))
                If stored Is Nothing Then Return New Response(404, "0")
                File.Delete(stored)
                Return New Response(200, "1")
            Case Else
                Return New Response(404, "Unknown request")
        End Select
    End Function

    ''' <summary>GET of a stored upload by any of its addresses; Nothing when the request is not one.</summary>
    Public Function Serve(request As Request, state As State) As Response
        Dim id As String
        If request.Path = "/imageget.aspx" Then
            id = request.Param("id")
        Else
            id = Path.GetFileNameWithoutExtension(request.Path)
        End If
        Dim stored As String = Find(state, id)
        If stored Is Nothing Then Return Nothing
        Return Response.FromFile(stored, "application/octet-stream")
    End Function

    ' Diagnostic (7) is html, PDF (9) and Report (11) are pdf, Video (10) is mp4, every other type a png.
    Private Function ExtensionOf(type As Integer) As String
        Select Case type
            Case 7 : Return ".html"
            Case 9, 11 : Return ".pdf"
            Case 10 : Return ".mp4"
            Case Else : Return ".png"
        End Select
    End Function

    Private Function FilesFolder(state As State) As String
        Dim folder As String = Path.Combine(state.Folder, "files")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function Find(state As State, id As String) As String
        Dim parsed As Guid
        If Not Guid.TryParse(id, parsed) Then Return Nothing
        Return Directory.GetFiles(FilesFolder(state), parsed.ToString() & ".*").FirstOrDefault()
    End Function
End Module
