''' <summary>
''' Tells what changed in this version. VersionNumber 0 (the default of ShowWhatsNewForm) means
''' the version whose notes were recorded last in My.Settings.LastVersionWhatsNewShown.
''' FirstTimeViewingMultiChoiceStep is True on the first start after an update.
''' </summary>
Public Class WhatsNewForm
    Public Sub New(VersionNumber As Integer, FirstTimeViewingMultiChoiceStep As Boolean)
        InitializeComponent()
        If VersionNumber = 0 Then VersionNumber = My.Settings.LastVersionWhatsNewShown
        NotesLabel.Text = String.Format("Message Manager version {0}.", VersionNumber)
        If FirstTimeViewingMultiChoiceStep Then NotesLabel.Text &= vbCrLf & "This is the first start since the update."
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub
End Class
