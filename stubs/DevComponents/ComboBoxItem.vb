' Stands in for the DevComponents DotNetBar library (not served by any registry): ComboBoxItem, a combo box entry of a bar.
Namespace DevComponents.DotNetBar

    Public Class ComboBoxItem
        Public Property Text As String = String.Empty
        Public Property Tag As Object

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

End Namespace
