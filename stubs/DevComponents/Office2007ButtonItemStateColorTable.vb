' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.Office2007ButtonItemStateColorTable.
Namespace DevComponents.DotNetBar.Rendering

    Public Class Office2007ButtonItemStateColorTable
        Public Property Background As LinearGradientColorTable
    End Class

End Namespace
