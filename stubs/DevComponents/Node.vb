' Stands in for the DevComponents DotNetBar library (not served by any registry): AdvTree.Node on WinForms' TreeNode.
Namespace DevComponents.AdvTree

    ''' <summary>
    ''' A tree node with columns: Cells(0) is the node's own text, further cells are the next columns.
    ''' </summary>
    Public Class Node
        Inherits TreeNode

        Public ReadOnly Property Cells As New List(Of Cell)
        Public Property CheckBoxVisible As Boolean
        ''' <summary>A control shown over the node's row by the AdvTree.</summary>
        Public Property HostedControl As Control

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        Public Sub New(Text As String)
            MyBase.New(Text)
            Cells.Add(New Cell(Text))
        End Sub
    End Class

End Namespace
