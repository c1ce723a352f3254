' Models a vehicle and turns its qualifiers into a URL query string. toQueryString first replaces
' a missing Qualifiers or AcesIds object with a new one, so calling it also changes the instance.
' Only the five qualifier fields reach the string, each passed through HttpHelper.UrlEncode.
Imports System.Text

Namespace ProDemand
Public Class Vehicle
    Public Property qualifiers As Qualifiers
    Public Property odometer As Integer
    Public Property odometerUnit As Integer
    Public Property acesIds As AcesIds
    Public Property m1VehicleId As Integer?
    Public Property vin As String
    Public Sub New()

    End Sub
    Public Function toQueryString() As String
        If qualifiers Is Nothing Then qualifiers = New Qualifiers
        If acesIds Is Nothing Then acesIds = New AcesIds

        Dim strb = New StringBuilder
        ' The parameters are always written in the order year, make, model, engine, submodel, and
        ' only the first has no leading ampersand.
        strb.Append("year=" & HttpHelper.UrlEncode(qualifiers.year))
        strb.Append("&make=" & HttpHelper.UrlEncode(qualifiers.make))
        strb.Append("&model=" & HttpHelper.UrlEncode(qualifiers.model))
        strb.Append("&engine=" & HttpHelper.UrlEncode(qualifiers.engine))
        strb.Append("&submodel=" & HttpHelper.UrlEncode(qualifiers.subModel))
        Return strb.ToString
    End Function
End Class
Public Class Qualifiers
    Public Property year As String
    Public Property make As String
    Public Property model As String
    Public Property engine As String
    Public Property subModel As String
    Public Sub New()

    End Sub
End Class
Public Class AcesIds
    Public Property vehicleId As Integer?
    Public Property engineConfigId As Integer?
    Public Sub New()

    End Sub
End Class
End Namespace
