''' <summary>
''' Asks for one line of text; Input is set only when OK is pressed.
''' </summary>
Public Class BasicInputForm
    Public Property IsCancelled As Boolean = True
    Public Property Input As String = Nothing

    Public Sub New(Title As String, Description As String, DefaultValue As String, IsPassword As Boolean)
        InitializeComponent()
        Text = Title
        DescriptionLabel.Text = Description
        InputTextBox.Text = DefaultValue
        InputTextBox.UseSystemPasswordChar = IsPassword
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        Input = InputTextBox.Text
        IsCancelled = False
        Close()
    End Sub
End Class
