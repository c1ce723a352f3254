''' <summary>
''' Asks for the shop-management system and its ODBC data source and saves both to config.ini.
''' ShopManagement opens it again after each failed connection test, so the saved values are shown
''' as the starting choice.
''' </summary>
Public Class ConnectionDialog
    Public Property IsCancelled As Boolean = True

    Private Sub ConnectionDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ManagementComboBox.Items.AddRange(ShopManagement.GetManagementNames().ToArray())
        OdbcComboBox.Items.AddRange(Utilities.GetODBCs().ToArray())

        Dim Config As New ConnectionConfig
        ManagementComboBox.SelectedItem = ShopManagement.ManagementTypeToManagementName(Config.ShopManagementType)
        OdbcComboBox.Text = Config.DSN
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        If ManagementComboBox.SelectedItem Is Nothing OrElse OdbcComboBox.Text.Trim = String.Empty Then
            Dialogs.ShowMessageBox("Select the shop management system and its ODBC connection.", Text)
            Return
        End If
        INIHelper.WriteConfig(ManagementComboBox.SelectedItem, OdbcComboBox.Text.Trim)
        IsCancelled = False
        Close()
    End Sub
End Class
