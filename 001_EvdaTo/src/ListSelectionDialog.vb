''' <summary>
''' Picks one entry of a list of key/value pairs (the values are shown) or of plain strings.
''' </summary>
Public Class ListSelectionDialog
    Public Property IsCancelled As Boolean = True
    Public Property SelectionKeyValue As KeyValuePair(Of String, String)
    Public Property SelectionValue As String = Nothing

    Public Sub New(Title As String, KeyValueList As List(Of KeyValuePair(Of String, String)))
        InitializeComponent()
        Text = Title
        SelectionListBox.DisplayMember = "Value"
        SelectionListBox.Items.AddRange(KeyValueList.Cast(Of Object).ToArray())
    End Sub

    Public Sub New(Title As String, ValueList As List(Of String))
        InitializeComponent()
        Text = Title
        SelectionListBox.Items.AddRange(ValueList.ToArray())
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click, SelectionListBox.DoubleClick
        Dim Selection As Object = SelectionListBox.SelectedItem
        If Selection Is Nothing Then Return
        If TypeOf Selection Is KeyValuePair(Of String, String) Then
            SelectionKeyValue = Selection
            SelectionValue = SelectionKeyValue.Value
        Else
            SelectionValue = Selection
        End If
        IsCancelled = False
        Close()
    End Sub
End Class
