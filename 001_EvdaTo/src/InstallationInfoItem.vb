''' <summary>
''' Holds a single ShopItem, created in the constructor so that Shop starts out set rather than
''' Nothing.
''' </summary>
Public Class InstallationInfoItem
    Public Sub New()
        Shop = New ShopItem
    End Sub
    Public Property Shop() As ShopItem
End Class
