''' <summary>
''' Searches the shop's customers with GetCustomers(SearchText); SelectedCustomer stays Nothing
''' unless one is chosen with OK.
''' </summary>
Public Class CustomerSearchDialog
    Public Property SelectedCustomer As CustomerItem = Nothing

    Private Sub SearchButton_Click(sender As Object, e As EventArgs) Handles SearchButton.Click
        CustomersListBox.Items.Clear()
        CustomersListBox.Items.AddRange(ShopManagement.Instance.GetCustomers(SearchTextBox.Text.Trim).ToArray())
    End Sub

    Private Sub CustomersListBox_Format(sender As Object, e As ListControlConvertEventArgs) Handles CustomersListBox.Format
        e.Value = CType(e.ListItem, CustomerItem).toNameAddressKeyValuePair().Value
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click, CustomersListBox.DoubleClick
        If CustomersListBox.SelectedItem Is Nothing Then Return
        SelectedCustomer = CustomersListBox.SelectedItem
        Close()
    End Sub
End Class
