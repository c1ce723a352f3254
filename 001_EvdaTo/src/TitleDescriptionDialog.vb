''' <summary>
''' Edits a title and description. OK returns a new item that keeps the ID of the one passed in.
''' </summary>
Public Class TitleDescriptionDialog
    Public Enum ExtraOption
        None
    End Enum

    Private _Item As TitleDescriptionItem
    Private _Extras As ExtraOption = ExtraOption.None
    Public Property IsCancelled As Boolean = True
    Public Property TitleDescription As TitleDescriptionItem = Nothing

    Public Sub New(Item As TitleDescriptionItem)
        InitializeComponent()
        _Item = Item
        TitleTextBox.Text = Item.Title
        DescriptionTextBox.Text = Item.Description
    End Sub

    Public Sub SetExtraOptions(Extras As ExtraOption)
        _Extras = Extras
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        TitleDescription = New TitleDescriptionItem(_Item.ID, TitleTextBox.Text, DescriptionTextBox.Text)
        IsCancelled = False
        Close()
    End Sub
End Class
