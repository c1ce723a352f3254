''' <summary>
''' Lists the work in progress; SelectedWorkOrder stays Nothing unless one is chosen with OK.
''' </summary>
Public Class WorkOrdersDialog
    Public Property SelectedWorkOrder As WorkOrderItem = Nothing

    Private Sub WorkOrdersDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        WorkOrdersListBox.Items.AddRange(ShopManagement.Instance.GetWorkInProgress().ToArray())
    End Sub

    Private Sub WorkOrdersListBox_Format(sender As Object, e As ListControlConvertEventArgs) Handles WorkOrdersListBox.Format
        Dim WorkOrder As WorkOrderItem = e.ListItem
        If WorkOrder.Customer IsNot Nothing Then e.Value = WorkOrder.ToString & " - " & WorkOrder.Customer.ToString
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click, WorkOrdersListBox.DoubleClick
        If WorkOrdersListBox.SelectedItem Is Nothing Then Return
        SelectedWorkOrder = WorkOrdersListBox.SelectedItem
        Close()
    End Sub
End Class
