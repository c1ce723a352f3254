' Part of the web stand-in (see Server.vb): the answer sent back; the connection closes after it.
Public Class Response
    Public Property Status As Integer
    Public Property Body As Byte()
    Public Property ContentType As String
    Public Property Location As String
    ''' <summary>A file sent as the body, streamed rather than read whole.</summary>
    Public Property FilePath As String

    Public Sub New(status As Integer, text As String, Optional contentType As String = "text/plain; charset=utf-8")
        Me.New(status, Encoding.UTF8.GetBytes(If(text, "")), contentType)
    End Sub

    Public Sub New(status As Integer, body As Byte(), contentType As String)
        Me.Status = status
        Me.Body = body
        Me.ContentType = contentType
    End Sub

    Public Shared Function Json(value As Object) As Response
        Return New Response(200, New Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.Serialize(value), "application/json; charset=utf-8")
    End Function

    Public Shared Function FromFile(filePath As String, contentType As String) As Response
        Return New Response(200, New Byte() {}, contentType) With {.FilePath = filePath}
    End Function

    Public Shared Function Redirect(url As String) As Response
        Return New Response(302, "") With {.Location = url}
    End Function

    Public Sub Write(stream As Stream)
        Dim head As New StringBuilder()
        head.Append("HTTP/1.1 ").Append(Status).Append(" ").Append(Reason()).Append(vbCrLf)
        head.Append("Content-Type: ").Append(ContentType).Append(vbCrLf)
        head.Append("Content-Length: ").Append(If(FilePath Is Nothing, Body.Length, New FileInfo(FilePath).Length)).Append(vbCrLf)
        If Location IsNot Nothing Then head.Append("Location: ").Append(Location).Append(vbCrLf)
        head.Append("Connection: close").Append(vbCrLf).Append(vbCrLf)
        Dim headBytes As Byte() = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(headBytes, 0, headBytes.Length)
        If FilePath Is Nothing Then
            stream.Write(Body, 0, Body.Length)
        Else
            Using content As FileStream = File.OpenRead(FilePath)
                content.CopyTo(stream)
            End Using
        End If
    End Sub

    Private Function Reason() As String
        Select Case Status
            Case 200 : Return "OK"
            Case 302 : Return "Found"
            Case 401 : Return "Unauthorized"
            Case 403 : Return "Forbidden"
            Case 404 : Return "Not Found"
            Case 405 : Return "Method Not Allowed"
            Case Else : Return "Error"
        End Select
    End Function
End Class
