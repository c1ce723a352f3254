' Stands in for the DevComponents DotNetBar library (not served by any registry): AdvTree on WinForms' TreeView; the
' control a Node hosts (Node.HostedControl) is shown over that node's row.
Namespace DevComponents.AdvTree

    Public Class AdvTree
        Inherits TreeView

        Public Shadows Sub ExpandAll()
            MyBase.ExpandAll()
            PlaceHostedControls(Nodes)
        End Sub

        Protected Overrides Sub OnAfterExpand(e As TreeViewEventArgs)
            MyBase.OnAfterExpand(e)
            PlaceHostedControls(Nodes)
        End Sub

        Protected Overrides Sub OnAfterCollapse(e As TreeViewEventArgs)
            MyBase.OnAfterCollapse(e)
            PlaceHostedControls(Nodes)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            PlaceHostedControls(Nodes)
        End Sub

        Private Sub PlaceHostedControls(Items As TreeNodeCollection)
            For Each Item As TreeNode In Items
                Dim Hosted As Control = If(TypeOf Item Is Node, DirectCast(Item, Node).HostedControl, Nothing)
                If Hosted IsNot Nothing Then
                    If Hosted.Parent IsNot Me Then Controls.Add(Hosted)
                    Dim Row As Rectangle = Item.Bounds
                    Hosted.SetBounds(Row.X, Row.Y + (Row.Height - Hosted.Height) \ 2, Math.Max(ClientSize.Width - Row.X - 4, 0), Hosted.Height)
                    Hosted.Visible = Item.IsVisible
                End If
                PlaceHostedControls(Item.Nodes)
            Next
        End Sub
    End Class

End Namespace
