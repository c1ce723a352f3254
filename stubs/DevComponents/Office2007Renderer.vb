' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.Office2007Renderer and its colours.
Namespace DevComponents.DotNetBar.Rendering

    Public Class Office2007Renderer
        Public Property ColorTable As New Office2007ColorTable
    End Class

End Namespace
