' Holds a shop location's contact and address fields, all starting as empty strings, which
' GetFullAddress's emptiness checks and ToString's concatenation read from a new instance. Phone
' keeps whatever was set and is filtered on every read.
Imports Newtonsoft.Json

Public Class ShopItem

    Public Property LocationID As String
    Public Property Name As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Email As String
    Public Property Manager As String

    Private _Phone As String

    Public Property Phone As String
        Get
            ' Only reads go through RemoveNonNumeric, so the raw value stays stored and is
            ' reprocessed on each get.
            Return Utilities.RemoveNonNumeric(_Phone)
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Fields are joined with single spaces even when empty, unlike GetFullAddress.
        Return Name & " " & Address & " " & City & " " & State & " " & Zip
    End Function

    Public Function GetFullAddress() As String
        ' A separator is added only when text already precedes it, so Address "1 Main", City "",
        ' State "OH", Zip "44000" gives "1 Main, OH 44000".
        Dim FullAddress As String = String.Empty
        FullAddress += Address
        If City <> String.Empty Then
            If FullAddress <> String.Empty Then FullAddress += " "
            FullAddress += City
        End If
        If State <> String.Empty Then
            If FullAddress <> String.Empty Then FullAddress += ", "
            FullAddress += State
        End If
        If Zip <> String.Empty Then
            If FullAddress <> String.Empty Then FullAddress += " "
            FullAddress += Zip
        End If
        Return FullAddress
    End Function

    Public Sub New()
        LocationID = String.Empty
        Name = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        Email = String.Empty
        Manager = String.Empty
        _Phone = String.Empty
    End Sub
End Class
