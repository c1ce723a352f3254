' Part of the web stand-in (see Server.vb): the sign-in of the repair-information service https://my.cymerio.com/ADAG/sso/.
' A plain stand-in: login with any non-blank username and password opens a session; profile names the user and links its
' access points (one per open session); relinquish and logout close sessions. Repair data (car-lookup, repair/ADConnect
' ...) is served as files from rootFolder/my.cymerio.com/ADAG/<path> like every other host.
Imports System.Web.Script.Serialization

Module RepairInfoService
    Private Const AccessPointsUrl As String = "https://my.cymerio.com/ADAG/sso/accessPoints"

    Public Function Answer(request As Request, state As State) As Response
        Dim Sessions As Dictionary(Of String, String) = state.RepairSessions
        SyncLock Sessions
            Select Case request.Path.Substring("/ADAG/sso/".Length)
                Case "login"
                    Dim login As Dictionary(Of String, Object) = New JavaScriptSerializer().DeserializeObject(request.BodyText)
                    Dim user As String = Convert.ToString(If(login.ContainsKey("username"), login("username"), ""))
                    Dim password As String = Convert.ToString(If(login.ContainsKey("password"), login("password"), ""))
                    Dim signedIn As Boolean = user <> "" AndAlso password <> ""
                    If signedIn Then
                        state.RepairUserName = user
                        Sessions(Guid.NewGuid().ToString("N")) = Convert.ToString(If(login.ContainsKey("devId"), login("devId"), ""))
                    End If
                    Return Response.Json(New With {.authenticationResult = signedIn, .temporaryPassword = False, .locked = False})
                Case "profile"
                    If Sessions.Count = 0 Then Return New Response(401, "Not signed in")
                    Return Response.Json(New Dictionary(Of String, Object) From {
                        {"userId", 1}, {"userName", state.RepairUserName},
                        {"_embedded", New Dictionary(Of String, Object) From {
                            {"profile", New Dictionary(Of String, Object) From {{"firstName", state.RepairUserName}, {"emailAddress", state.RepairUserName}}},
                            {"site", New Dictionary(Of String, Object) From {{"_links", New Dictionary(Of String, Object) From {{"accessPoints", New With {.href = AccessPointsUrl}}}}}}}}})
                Case "accessPoints"
                    Return Response.Json(Sessions.Select(Function(s) New With {.token = s.Key, .userName = state.RepairUserName, .productName = "Repair " & s.Value,
                                                                                 .idleTime = 0, .moduleMaxUsers = Sessions.Count, .moduleConsumedUsers = Sessions.Count}).ToList())
                Case "authenticatedUser/product/access/relinquish"
                    Dim release As Dictionary(Of String, Object) = New JavaScriptSerializer().DeserializeObject(request.BodyText)
                    Sessions.Remove(Convert.ToString(If(release.ContainsKey("accessTokenId"), release("accessTokenId"), "")))
                    Return New Response(200, "")
                Case "logout"
                    Sessions.Clear()
                    Return New Response(200, "")
                Case Else
                    Return New Response(404, "Not found")
            End Select
        End SyncLock
    End Function
End Module
