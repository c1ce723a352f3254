' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.Office2007ColorTable.
Namespace DevComponents.DotNetBar.Rendering

    Public Class Office2007ColorTable
        ''' <summary>One colour table per application button style; the first is the default style.</summary>
        Public ReadOnly Property ApplicationButtonColors As New List(Of Office2007ButtonItemColorTable) From {New Office2007ButtonItemColorTable}
    End Class

End Namespace
