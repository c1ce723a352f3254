''' <summary>
''' Checks any number of key/value pairs (the values are shown). The search box filters the list
''' without losing the checks made on hidden entries.
''' </summary>
Public Class MultiSelectDialog
    Public Class MultiSelectDialogParameters
        Public Property ItemList As New List(Of MultiSelectItem)
        Public Property Title As String = String.Empty
        Public Property IsSearchBoxHidden As Boolean = False
        Public Property IsTopMost As Boolean = False
    End Class

    Public Class MultiSelectItem
        Public Property KeyValue As KeyValuePair(Of String, String)
        Public Property IsChecked As Boolean = False

        Public Sub New(KeyValue As KeyValuePair(Of String, String))
            Me.KeyValue = KeyValue
        End Sub

        Public Overrides Function ToString() As String
            Return KeyValue.Value
        End Function
    End Class

    Private _Parameters As MultiSelectDialogParameters
    Public Property IsCancelled As Boolean = True
    Public Property SelectionKeyValueList As List(Of KeyValuePair(Of String, String)) = Nothing

    Public Sub New(Parameters As MultiSelectDialogParameters)
        InitializeComponent()
        _Parameters = Parameters
        Text = Parameters.Title
        TopMost = Parameters.IsTopMost
        SearchTextBox.Visible = Not Parameters.IsSearchBoxHidden
        ShowItems(String.Empty)
    End Sub

    Private Sub ShowItems(SearchText As String)
        ItemsCheckedListBox.Items.Clear()
        For Each Item In _Parameters.ItemList
            If Item.KeyValue.Value.IndexOf(SearchText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ItemsCheckedListBox.Items.Add(Item, Item.IsChecked)
            End If
        Next
    End Sub

    Private Sub SearchTextBox_TextChanged(sender As Object, e As EventArgs) Handles SearchTextBox.TextChanged
        ShowItems(SearchTextBox.Text)
    End Sub

    Private Sub ItemsCheckedListBox_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles ItemsCheckedListBox.ItemCheck
        CType(ItemsCheckedListBox.Items(e.Index), MultiSelectItem).IsChecked = (e.NewValue = CheckState.Checked)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        SelectionKeyValueList = _Parameters.ItemList.Where(Function(Item) Item.IsChecked).Select(Function(Item) Item.KeyValue).ToList()
        IsCancelled = False
        Close()
    End Sub
End Class
