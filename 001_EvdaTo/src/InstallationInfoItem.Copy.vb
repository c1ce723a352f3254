''' <summary>
''' Wraps a single shop object, created empty with each instance.
''' </summary>
Public Class InstallationInfoItem
    Public Property Shop As New ShopItem
End Class
