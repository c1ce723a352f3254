''' <summary>
''' Sets up the review manager: the shop's Google and Facebook review pages, which the review
''' download reads and the review links point to.
''' </summary>
Public Class ReviewWizardForm

    Private Sub ReviewWizardForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GoogleUrlTextBox.Text = EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.GoogleUrl")
        FacebookUrlTextBox.Text = EvdaTo.ShopManagement.Instance.Settings.Setting("BOT.MessageManager.FacebookUrl")
    End Sub

    Private Sub FinishButton_Click(sender As Object, e As EventArgs) Handles FinishButton.Click
        With EvdaTo.ShopManagement.Instance.Settings
            .SetSettingAndSave("BOT.MessageManager.GoogleUrl", GoogleUrlTextBox.Text.Trim)
            .SetSettingAndSave("BOT.MessageManager.FacebookUrl", FacebookUrlTextBox.Text.Trim)
        End With
        Close()
    End Sub
End Class
