' Gates the main form behind a password check, run from both the button click and Enter in the
' text box.
Imports System
Public Class PasswordEntryForm

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        Login()
    End Sub

    Private Sub txtPW_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtPW.KeyDown
        If e.KeyCode = Keys.Enter Then
            Login()
        End If
    End Sub

    Private Sub Login()
        ' A mismatch does nothing and leaves this form open.
        If txtPW.Text = "YOUR_PASSWORD" Then
            MainForm.Show()
            Me.Close()
        End If
    End Sub
End Class
