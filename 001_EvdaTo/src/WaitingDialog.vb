''' <summary>
''' Shown without a message loop while a long call runs on the UI thread, so it paints itself as
''' soon as it becomes visible.
''' </summary>
Public Class WaitingDialog

    Public Sub New(Message As String)
        InitializeComponent()
        MessageLabel.Text = Message
    End Sub

    Private Sub WaitingDialog_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        If Visible Then Refresh()
    End Sub
End Class
