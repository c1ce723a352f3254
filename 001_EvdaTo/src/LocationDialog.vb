''' <summary>
''' Lets the user pick the shop location of a multi-location system from its GetShops list.
''' </summary>
Public Class LocationDialog
    Private _ShopManagement As ShopManagement
    Public Property IsCancelled As Boolean = True
    Public Property LocationID As String = String.Empty

    Public Sub New(ShopManagement As ShopManagement)
        InitializeComponent()
        _ShopManagement = ShopManagement
    End Sub

    Private Sub LocationDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LocationListBox.Items.AddRange(_ShopManagement.GetShops().ToArray())
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click, LocationListBox.DoubleClick
        If LocationListBox.SelectedItem Is Nothing Then Return
        LocationID = CType(LocationListBox.SelectedItem, ShopItem).LocationID
        IsCancelled = False
        Close()
    End Sub
End Class
