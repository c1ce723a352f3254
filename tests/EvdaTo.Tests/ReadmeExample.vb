Imports EvdaTo

' The README's example of a program calling the library; compiled here so the build proves it.
Public Module ReadmeExample
    Public Sub ListWorkInProgress()
        Dim shop As ShopManagement = ShopManagement.Instance    ' config.ini -> backend -> shop database, settings loaded
        If shop Is Nothing Then Return                           ' the user cancelled the connection dialog
        For Each order As WorkOrderItem In shop.GetWorkInProgress()
            Dim phone As PhoneNumberItem = PhoneNumberItem.GetFirstSMSnumber(shop.GetCustomerPhones(order.Customer))
            Console.WriteLine(order.WorkOrderNumber & " " & If(phone Is Nothing, "", phone.ToString))
        Next
    End Sub
End Module
