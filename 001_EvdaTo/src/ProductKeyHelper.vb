''' <summary>
''' The product key is the one entered for the shop (setting BOT.General.ProductKey). Nothing here
''' makes or repairs a key.
''' </summary>
Public Class ProductKeyHelper

    Public Shared Function GetProductKey() As String
        Return CStr(ShopManagement.Instance.Settings("BOT.General.ProductKey"))
    End Function

    ''' <summary>
    ''' Throws when no product key is entered.
    ''' </summary>
    Public Shared Sub ValidateProductKey()
        If String.IsNullOrWhiteSpace(GetProductKey()) Then
            Throw New InvalidOperationException("No product key is entered.")
        End If
    End Sub
End Class
