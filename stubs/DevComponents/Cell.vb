' Stands in for the DevComponents DotNetBar library (not served by any registry): AdvTree.Cell, one column of a Node.
Namespace DevComponents.AdvTree

    Public Class Cell
        Public Property Text As String

        Public Sub New(Text As String)
            Me.Text = Text
        End Sub
    End Class

End Namespace
