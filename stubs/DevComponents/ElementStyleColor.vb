' Stands in for the DevComponents DotNetBar library (not served by any registry): one colour of an ElementStyle, either fixed or taken from the colour scheme.
Namespace DevComponents.DotNetBar

    Public Class ElementStyleColor
        Public Property Color As Color = Color.Empty
        Public Property ColorSchemePart As eColorSchemePart = eColorSchemePart.None
    End Class

End Namespace
