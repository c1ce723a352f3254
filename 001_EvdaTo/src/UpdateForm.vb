''' <summary>
''' Tells the user that a new version of the product is available; ShowDialog returns Yes to
''' update now and No for later.
''' </summary>
Public Class UpdateForm

    Public Sub New(ProductName As String)
        InitializeComponent()
        Text = ProductName & " Update"
        MessageLabel.Text = "A new version of " & ProductName & " is available. Update now?"
    End Sub
End Class
