' Part of the web stand-in (see Server.vb): the service-history API https://api.shopservice.example/api/v1/.
' Internal/Authenticate?ProductKey= signs in (a token for any product key given); later calls carry the AuthToken header.
' Records posted to Internal/Shop/<type> are kept per product key and type (a record replaces the one with the same
' first ...ID field and LocationID; DELETE removes it) and come back from GET Internal/Shop/<type> or Partner/<type>. The insert queue is
' rootFolder/_standin/servicehistory/<product key>/InsertQueue.json (written by whoever stands for the portal); a POST of
' queue items removes them from it.
Imports System.Web.Script.Serialization

Module ServiceHistoryApi
    Public Function Answer(request As Request, state As State) As Response
        Dim Tokens As Dictionary(Of String, String) = state.ServiceHistoryTokens
        Dim route As String = request.Path.Substring("/api/v1/".Length)
        If route = "Internal/Authenticate" Then
            Dim productKey As String = request.Param("ProductKey")
            If String.IsNullOrEmpty(productKey) Then Return Response.Json(New With {.Token = "", .ErrorMessage = "Product key missing"})
            Dim token As String = Guid.NewGuid().ToString("N")
            SyncLock Tokens
                Tokens(token) = productKey
            End SyncLock
            Return Response.Json(New With {.Token = token, .ErrorMessage = ""})
        End If

        Dim sentToken As String = Nothing
        Dim productKeyOfToken As String = Nothing
        SyncLock Tokens
            If Not request.Headers.TryGetValue("AuthToken", sentToken) OrElse Not Tokens.TryGetValue(sentToken, productKeyOfToken) Then
                Return New Response(401, "Not signed in")
            End If
        End SyncLock
        Dim type As String = route.Substring(route.LastIndexOf("/"c) + 1)
        If Not (route.StartsWith("Internal/Shop/") OrElse route.StartsWith("Partner/")) OrElse type = "" Then Return New Response(404, "Unknown route")
        Dim store As String = Path.Combine(state.Folder, "servicehistory", New String(productKeyOfToken.Where(AddressOf Char.IsLetterOrDigit).ToArray()), type & ".json")
        Directory.CreateDirectory(Path.GetDirectoryName(store))

        SyncLock Tokens
            Dim records As List(Of Dictionary(Of String, Object)) = Load(store)
            Select Case request.Method
                Case "GET"
                    Return Response.Json(records)
                Case "POST", "DELETE"
                    Dim sent As List(Of Dictionary(Of String, Object)) = Parse(request.BodyText)
                    Dim sentKeys As New HashSet(Of String)(sent.Select(AddressOf KeyOf))
                    records.RemoveAll(Function(r) sentKeys.Contains(KeyOf(r)))
                    If request.Method = "POST" AndAlso type <> "InsertQueue" Then records.AddRange(sent)
                    File.WriteAllText(store, Serializer().Serialize(records))
                    Return Response.Json(New With {.Count = sent.Count})
                Case Else
                    Return New Response(405, "Method not allowed")
            End Select
        End SyncLock
    End Function

    ''' <summary>A record's identity: its first ...ID field (WorkOrderID, CustomerID, InsertQueueId ...) and its LocationID.</summary>
    Private Function KeyOf(record As Dictionary(Of String, Object)) As String
        Dim own As String = record.Keys.FirstOrDefault(Function(k) k.EndsWith("ID") OrElse k.EndsWith("Id"))
        Dim location As Object = Nothing
        record.TryGetValue("LocationID", location)
        Return own & "=" & Convert.ToString(If(own Is Nothing, Nothing, record(own))) & "|" & Convert.ToString(location)
    End Function

    Private Function Load(store As String) As List(Of Dictionary(Of String, Object))
        If Not File.Exists(store) Then Return New List(Of Dictionary(Of String, Object))
        Return Parse(File.ReadAllText(store))
    End Function

    Private Function Parse(json As String) As List(Of Dictionary(Of String, Object))
        If String.IsNullOrWhiteSpace(json) Then Return New List(Of Dictionary(Of String, Object))
        Dim value As Object = Serializer().DeserializeObject(json)
        If TypeOf value Is Dictionary(Of String, Object) Then Return New List(Of Dictionary(Of String, Object)) From {value}
        Return CType(value, Object()).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    Private Function Serializer() As JavaScriptSerializer
        Return New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
    End Function
End Module
