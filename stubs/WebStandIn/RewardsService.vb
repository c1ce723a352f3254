' Part of the web stand-in (see Server.vb): the car-care rewards service (https://www.mycarcarerewards.com/api/v2 and its
' sandbox http://www.mccrdev.com/api/v2). A plain stand-in: any non-blank username and password sign in. The posted field
' "input" is base64 JSON {username, password, action, data}; members registered here are searched, get vehicles and
' earn a point per dollar of a processed transaction. Answers {status, message[, results]} or {status, error}.
Imports System.Web.Script.Serialization

Module RewardsService
    Public Class Member
        Public Id As Integer
        Public Card As String
        Public Customer As Dictionary(Of String, Object)
        Public Points As Double
        Public Vehicles As New Dictionary(Of String, Dictionary(Of String, Object))
    End Class

    Public Function Answer(request As Request, state As State) As Response
        Dim input As Dictionary(Of String, Object)
        Try
            ' The code posts "input=<base64>" unencoded (and labelled as JSON); an encoded body is decoded first.
            Dim encoded As String = request.BodyText.Substring(request.BodyText.IndexOf("input=") + "input=".Length)
            If encoded.Contains("%") Then encoded = Web.HttpUtility.UrlDecode(encoded)
            input = New JavaScriptSerializer().DeserializeObject(Encoding.UTF8.GetString(Convert.FromBase64String(encoded)))
        Catch
            Return Fail("Bad input")
        End Try
        If String.IsNullOrEmpty(Text(input, "username")) OrElse String.IsNullOrEmpty(Text(input, "password")) Then Return Fail("Invalid username/password")
        Dim data As Dictionary(Of String, Object) = If(TryCast(Value(input, "data"), Dictionary(Of String, Object)), New Dictionary(Of String, Object))

        Dim Members As List(Of Member) = state.RewardsMembers
        SyncLock Members
            Select Case Text(input, "action")
                Case "search"
                    Dim wanted As String = Text(data, "search").ToLowerInvariant()
                    Dim found = Members.Where(Function(m) m.Card.ToLowerInvariant() = wanted OrElse
                        m.Customer.Values.Any(Function(v) wanted <> "" AndAlso Convert.ToString(v).ToLowerInvariant() = wanted)).ToList()
                    If found.Count = 0 Then Return Success("No members found", Nothing)
                    Dim results As New Dictionary(Of String, Object)
                    For Each m In found
                        results(m.Id.ToString()) = New Dictionary(Of String, Object) From {
                            {"card", m.Card},
                            {"rewards", New Dictionary(Of String, Object) From {{"points", Math.Floor(m.Points).ToString()}, {"point_dollar", (Math.Floor(m.Points) / 100).ToString("0.00", Globalization.CultureInfo.InvariantCulture)},
                                                                                 {"bonuses", New Object() {}}, {"promotions", New Object() {}}}},
                            {"vehicles", m.Vehicles}}
                    Next
                    Return Success(found.Count & " found", results)
                Case "register"
                    Dim member As New Member With {.Id = Members.Count + 1, .Customer = If(TryCast(Value(data, "customer"), Dictionary(Of String, Object)), New Dictionary(Of String, Object))}
                    member.Card = If(String.IsNullOrEmpty(Text(data, "card")), (7000000000L + member.Id).ToString(), Text(data, "card"))
                    Members.Add(member)
                    Return Success("Member registered:" & member.Id, Nothing)
                Case "addVehicle"
                    Dim member As Member = Members.FirstOrDefault(Function(m) m.Id.ToString() = Text(data, "user_id"))
                    If member Is Nothing Then Return Fail("Unknown member")
                    Dim vehicle As Dictionary(Of String, Object) = If(TryCast(Value(data, "vehicle"), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
                    vehicle("id") = Members.Sum(Function(m) m.Vehicles.Count) + 1
                    member.Vehicles(vehicle("id").ToString()) = vehicle
                    Return Success("Vehicle added:" & vehicle("id"), Nothing)
                Case "processTransaction"
                    Dim transaction As Dictionary(Of String, Object) = If(TryCast(Value(data, "transaction"), Dictionary(Of String, Object)), New Dictionary(Of String, Object))
                    Dim vehicleId As String = Text(TryCast(Value(transaction, "vehicle"), Dictionary(Of String, Object)), "vehicle_id")
                    Dim member As Member = Members.FirstOrDefault(Function(m) m.Vehicles.ContainsKey(vehicleId))
                    If member Is Nothing Then Return Fail("Unknown vehicle")
                    Dim rewards As Dictionary(Of String, Object) = TryCast(Value(transaction, "rewards"), Dictionary(Of String, Object))
                    Dim spent As Double = Convert.ToDouble(If(Value(rewards, "point_dollar"), 0)) * 100
                    If spent > Math.Floor(member.Points) Then Return Fail("Not enough points")
                    member.Points += Convert.ToDouble(If(Value(transaction, "amount"), 0)) - spent
                    Return Success("Transaction processed", Nothing)
                Case "redeemGiftCard"
                    Dim member As Member = Members.FirstOrDefault(Function(m) m.Id.ToString() = Text(data, "user_id"))
                    If member Is Nothing OrElse String.IsNullOrEmpty(Text(data, "card")) Then Return Fail("Unknown member or card")
                    member.Card = Text(data, "card")
                    Return Success("Gift card redeemed", Nothing)
                Case "import"
                    state.Store("rewardsimport", request)
                    Return Success("Imported", Nothing)
                Case Else
                    Return Fail("Unknown action")
            End Select
        End SyncLock
    End Function

    Private Function Value(map As Dictionary(Of String, Object), key As String) As Object
        If map Is Nothing OrElse Not map.ContainsKey(key) Then Return Nothing
        Return map(key)
    End Function

    Private Function Text(map As Dictionary(Of String, Object), key As String) As String
        Return Convert.ToString(If(Value(map, key), ""))
    End Function

    Private Function Success(message As String, results As Object) As Response
        Dim answer As New Dictionary(Of String, Object) From {{"status", "success"}, {"message", message}}
        If results IsNot Nothing Then answer("results") = results
        Return Response.Json(answer)
    End Function

    Private Function Fail(message As String) As Response
        Return Response.Json(New Dictionary(Of String, Object) From {{"status", "error"}, {"error", message}})
    End Function
End Module
