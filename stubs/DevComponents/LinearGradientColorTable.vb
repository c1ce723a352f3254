' Stands in for the DevComponents DotNetBar library (not served by any registry): Rendering.LinearGradientColorTable.
Namespace DevComponents.DotNetBar.Rendering

    ''' <summary>A gradient from Start to End; one colour gives a plain fill.</summary>
    Public Class LinearGradientColorTable
        Public Property Start As Color
        Public Property [End] As Color

        Public Sub New(Color As Color)
            Start = Color
            [End] = Color
        End Sub
    End Class

End Namespace
