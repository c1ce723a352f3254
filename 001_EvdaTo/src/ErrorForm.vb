''' <summary>
''' Shows an unhandled exception with its stack trace.
''' </summary>
Public Class ErrorForm

    Public Sub New(Exception As Exception)
        InitializeComponent()
        ErrorTextBox.Text = Exception.ToString()
    End Sub
End Class
