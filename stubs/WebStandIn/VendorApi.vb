' Part of the web stand-in (see Server.vb): the vendor API https://vendor.example/api/api.aspx?request=<type>.
' The licence server always refuses (licensecheck lists no active module).
Module VendorApi
    Public Function Answer(request As Request, state As State) As Response
        Select Case LCase(request.Param("request"))
            Case "licensecheck"
                Return Response.Json(New Object() {})
            Case "sendtextmessage"
                Dim toPhone As String = request.Param("to")
                Dim message As String = request.Param("message")
                If String.IsNullOrEmpty(toPhone) OrElse String.IsNullOrEmpty(message) Then Return New Response(200, "0")
                state.AddSent(New State.TextMessage With {.SmsNumber = request.Param("smsnumber"), .Phone = toPhone, .Body = message,
                                                          .Guid = Guid.NewGuid().ToString(), .DateSentUtc = Date.UtcNow})
                Return New Response(200, "1")
            Case "smscheck"
                Dim texts As List(Of State.TextMessage) = state.Inbox(request.Param("smsnumber"))
                If texts.Count = 0 Then Return New Response(200, "0")
                Dim usEnglish As New Globalization.CultureInfo("en-US", False)
                Return Response.Json(texts.Select(Function(t) New Dictionary(Of String, String) From {
                    {"smsguid", t.Guid}, {"from", t.Phone}, {"body", t.Body},
                    {"datesent", t.DateSentUtc.ToString(usEnglish)}, {"mediaurl", t.MediaUrl}}).ToList())
            Case "ipaddress"
                Return New Response(200, "127.0.0.1")
            Case "shopgetservicehistory"
                Return Response.Json(ServiceHistoryFlags(request, state))
            Case "shopupdateservicehistoryresendallhistory"
                ServiceHistoryFlags(request, state)("ServiceHistoryResendAllHistory") = False
                Return New Response(200, "1")
            Case "shopupdateservicehistoryinitialuploadcompleted"
                ServiceHistoryFlags(request, state)("ServiceHistoryInitialUploadCompleted") = True
                Return New Response(200, "1")
            Case "errorlog", "temporarylog", "updatelog", "reviewsinsert", "shopinsertworkorderstatus"
                Return state.Store(LCase(request.Param("request")), request)
            Case Else
                Return New Response(404, "Unknown request")
        End Select
    End Function

    ''' <summary>A shop's service-history flags: a new shop has its initial upload ahead of it.</summary>
    Private Function ServiceHistoryFlags(request As Request, state As State) As Dictionary(Of String, Boolean)
        Dim shop As String = If(request.Param("ShopPhone"), "")
        SyncLock state.ServiceHistoryFlags
            If Not state.ServiceHistoryFlags.ContainsKey(shop) Then
                state.ServiceHistoryFlags(shop) = New Dictionary(Of String, Boolean) From {
                    {"ServiceHistoryInitialUploadCompleted", False}, {"ServiceHistoryUploadNeeded", True},
                    {"ServiceHistoryResendAllHistory", False}, {"ServiceHistoryFullLoggingNeeded", False}}
            End If
            Return state.ServiceHistoryFlags(shop)
        End SyncLock
    End Function
End Module
