''' <summary>
''' Holds a shop location's name, contact details and address as strings that all start empty. It
''' formats the address two ways: ToString joins the name and address parts with single spaces,
''' while GetFullAddress builds a mailing-style line that skips blank parts.
''' </summary>
Public Class ShopItem
    Public Sub New()
        LocationID = String.Empty
        Name = String.Empty
        Address = String.Empty
        City = String.Empty
        State = String.Empty
        Zip = String.Empty
        Email = String.Empty
        Manager = String.Empty
    End Sub
    Public Property LocationID As String
    Public Property Name As String
    Public Property Address As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property Email As String
    Public Property Manager As String

    Private _Phone As String = String.Empty

    Property Phone As String
        Get
            ' The setter keeps the raw value, which is filtered through Utilities.RemoveNonNumeric
            ' only when read.
            Return Utilities.RemoveNonNumeric(_Phone)
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    Overrides Function ToString() As String
        ' Spaces are added even around empty parts, so a blank City leaves two spaces in a row.
        Return Name & " " & Address & " " & City & " " & State & " " & Zip
    End Function

    Public Function GetFullAddress() As String
        Dim CombinedAddress As String = String.Empty

        CombinedAddress = CombinedAddress & Address
        ' Each separator is added only when text precedes it. Address "1 Main", City "Troy", State
        ' "NY" and Zip "12180" give "1 Main Troy, NY 12180", while State and Zip alone give "NY
        ' 12180". A part set to Nothing equals String.Empty here and is skipped.
        If City <> String.Empty Then
            If CombinedAddress <> String.Empty Then CombinedAddress = CombinedAddress & " "
            CombinedAddress = CombinedAddress & City
        End If
        If State <> String.Empty Then
            If CombinedAddress <> String.Empty Then CombinedAddress = CombinedAddress & ", "
            CombinedAddress = CombinedAddress & State
        End If
        If Zip <> String.Empty Then
            If CombinedAddress <> String.Empty Then CombinedAddress = CombinedAddress & " "
            CombinedAddress = CombinedAddress & Zip
        End If
        Return CombinedAddress
    End Function

End Class
