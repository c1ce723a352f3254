' Stands in for the DevComponents DotNetBar library (not served by any registry): Editors.ComboItem, an item of a ComboBoxEx.
Namespace DevComponents.Editors

    Public Class ComboItem
        Public Property Text As String = String.Empty
        Public Property Value As Object
        Public Property Tag As Object

        Public Sub New()
        End Sub

        Public Sub New(Text As String)
            Me.Text = Text
        End Sub

        ''' <summary>The combo box shows the item by its text.</summary>
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Namespace
