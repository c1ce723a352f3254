Imports EvdaTo
''' <summary>
''' What a call popup opens, and the number of popups on screen (the next popup's slot).
''' </summary>
Public Class ProCallHelper
    Public Shared PopupCount As Integer = 0

    ''' <summary>
    ''' The customer's name, address, e-mail, phones and note, and the call that brought them up.
    ''' </summary>
    Public Shared Sub DisplayCustomerInformationForm(Customer As CustomerItem, PhoneCall As PhoneCallItem)
        Dim Lines As New List(Of String) From {Customer.GetCustomerCompany(), Customer.GetFullAddress(), Customer.Email}
        For Each Phone As PhoneNumberItem In ShopManagement.Instance.GetCustomerPhones(Customer)
            Lines.Add(Phone.toStringWithType())
        Next
        Lines.Add(Customer.Note)
        Lines.Add("Call " & PhoneCall.CallDate.ToString("g") & " from " & PhoneCall.GetFormattedPhoneNumber() & " on line " & PhoneCall.LineNumber)
        ShowTextForm("Customer Information - " & Customer.GetCustomerCompany(), Lines)
    End Sub

    ''' <summary>
    ''' The greeting to answer the call with, in the shop's name.
    ''' </summary>
    Public Shared Sub DisplayCallScript()
        Dim Shop As ShopItem = ShopManagement.Instance.GetShop()
        ShowTextForm("Call Script", {"Thank you for calling" & If(Shop Is Nothing OrElse Shop.Name = String.Empty, "", " " & Shop.Name) & ".", "How may I help you?"})
    End Sub

    Private Shared Sub ShowTextForm(Title As String, Lines As IEnumerable(Of String))
        Dim TextForm As New Form With {.Text = Title, .Size = New Size(420, 260), .StartPosition = FormStartPosition.CenterScreen}
        TextForm.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical,
                                                .Text = String.Join(Environment.NewLine, Lines.Where(Function(Line) Not String.IsNullOrEmpty(Line)))})
        TextForm.Show(MainFormNew)
    End Sub
End Class
