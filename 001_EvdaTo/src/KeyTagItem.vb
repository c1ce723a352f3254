' Carries key tag details for a vehicle and converts them to and from a JSON object, plus a
' readable multi-line text form. The JSON constructor fills the fields through FromJsonString.
' Vehicle travels under the key VehicleYMM in both directions.
Imports Newtonsoft.Json.Linq

Public Class KeyTagItem
    Public Property Customer As String = String.Empty
    Public Property Vehicle As String = String.Empty
    Public Property VIN As String = String.Empty
    Public Property License As String = String.Empty
    Public Property Other As String = String.Empty

    Public Sub New()
    End Sub

    Public Sub New(ByVal JsonText As String)
        FromJsonString(JsonText)
    End Sub

    Public Function ToJsonString() As String
        Dim json = New JObject()
        json.Add(New JProperty("Customer", Customer))
        ' The key differs from the property name, and FromJsonString reads the same key, so both
        ' must change together.
        json.Add(New JProperty("VehicleYMM", Vehicle))
        json.Add(New JProperty("VIN", VIN))
        json.Add(New JProperty("License", License))
        json.Add(New JProperty("Other", Other))
        Return json.ToString
    End Function

    Public Sub FromJsonString(ByVal JsonText As String)
        Try
            ' Parse errors are swallowed. Fields assigned before a failure keep their new values
            ' and later ones keep their old values. A missing key gives Nothing, not an empty
            ' string.
            Dim json As Newtonsoft.Json.Linq.JObject = JObject.Parse(JsonText)
            Customer = json("Customer")
            Vehicle = json("VehicleYMM")
            VIN = json("VIN")
            License = json("License")
            Other = json("Other")
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Dim output As String = String.Empty
        output &= "Customer: " & Customer & Environment.NewLine
        output &= "Vehicle: " & Vehicle & Environment.NewLine
        output &= "VIN: " & VIN & Environment.NewLine
        output &= "License: " & License & Environment.NewLine
        output &= "Other: " & Other & Environment.NewLine
        ' The date is taken at call time rather than stored, and it has no trailing newline.
        output &= "Date: " & DateTime.Now.ToString
        Return output
    End Function
End Class
