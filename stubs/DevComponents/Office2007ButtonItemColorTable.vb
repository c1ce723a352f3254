' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.Office2007ButtonItemColorTable.
Namespace DevComponents.DotNetBar.Rendering

    ''' <summary>The colours of a button in each of its states.</summary>
    Public Class Office2007ButtonItemColorTable
        Public Property [Default] As New Office2007ButtonItemStateColorTable
        Public Property MouseOver As New Office2007ButtonItemStateColorTable
        Public Property Pressed As New Office2007ButtonItemStateColorTable
    End Class

End Namespace
