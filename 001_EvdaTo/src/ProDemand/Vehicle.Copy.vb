' Describes a vehicle for the ProDemand namespace. Qualifiers carries the descriptive text fields
' and AcesIds the optional numeric ids. toQueryString turns the qualifier text into a URL-encoded
' query string.
Namespace ProDemand
Public Class Vehicle
    Public Property qualifiers As Qualifiers
    Public Property odometer As Integer
    Public Property odometerUnit As Integer
    Public Property acesIds As AcesIds
    Public Property m1VehicleId As Integer?
    Public Property vin As String

    Public Function toQueryString() As String
        ' Missing sub-objects are created and kept on the instance, so calling this method changes
        ' the vehicle.
        If qualifiers Is Nothing Then qualifiers = New Qualifiers
        If acesIds Is Nothing Then acesIds = New AcesIds
        Dim sb As New System.Text.StringBuilder()
        ' Only the five qualifier fields are emitted. Odometer, acesIds, m1VehicleId and vin never
        ' appear in the string.
        sb.Append("year=" & HttpHelper.UrlEncode(qualifiers.year))
        sb.Append("&make=" & HttpHelper.UrlEncode(qualifiers.make))
        sb.Append("&model=" & HttpHelper.UrlEncode(qualifiers.model))
        sb.Append("&engine=" & HttpHelper.UrlEncode(qualifiers.engine))
        sb.Append("&submodel=" & HttpHelper.UrlEncode(qualifiers.subModel))
        Return sb.ToString()
    End Function
End Class
Public Class Qualifiers
    Public Property year As String
    Public Property make As String
    Public Property model As String
    Public Property engine As String
    Public Property subModel As String
End Class
Public Class AcesIds
    Public Property vehicleId As Integer?
    Public Property engineConfigId As Integer?
End Class
End Namespace
