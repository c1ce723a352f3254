''' <summary>
''' Asks for the user name and password of an outside service and saves them in the shop settings
''' under the given keys. IsSuccess is True once both are saved.
''' </summary>
Public Class LoginDialog
    Private _UserNameKey As String
    Private _PasswordKey As String
    Public Property IsSuccess As Boolean = False

    Public Sub New(Title As String, UserNameKey As String, PasswordKey As String, Logo As Image, IsTopMost As Boolean)
        InitializeComponent()
        Text = Title
        _UserNameKey = UserNameKey
        _PasswordKey = PasswordKey
        LogoPictureBox.Image = Logo
        TopMost = IsTopMost
        UserNameTextBox.Text = ShopManagement.Instance.Settings(UserNameKey)
        PasswordTextBox.Text = ShopManagement.Instance.Settings(PasswordKey)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        If UserNameTextBox.Text.Trim = String.Empty OrElse PasswordTextBox.Text = String.Empty Then
            Dialogs.ShowMessageBox("Enter the user name and the password.", Text)
            Return
        End If
        ShopManagement.Instance.Settings.SetSettingAndSave(_UserNameKey, UserNameTextBox.Text.Trim)
        ShopManagement.Instance.Settings.SetSettingAndSave(_PasswordKey, PasswordTextBox.Text)
        IsSuccess = True
        Close()
    End Sub
End Class
