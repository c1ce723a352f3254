' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.GlobalManager, the renderer shared by all bars.
Namespace DevComponents.DotNetBar.Rendering

    Public Class GlobalManager
        Public Shared Property Renderer As Office2007Renderer = New Office2007Renderer
    End Class

End Namespace
