' Stands in for the DevComponents DotNetBar library (not served by any registry): the look of a PanelEx or LabelX background (colours, border, corners).
Namespace DevComponents.DotNetBar

    Public Class ElementStyle
        Public Property Alignment As StringAlignment = StringAlignment.Near
        Public ReadOnly Property BackColor1 As New ElementStyleColor
        Public ReadOnly Property BackColor2 As New ElementStyleColor
        Public ReadOnly Property BorderColor As New ElementStyleColor
        Public ReadOnly Property ForeColor As New ElementStyleColor
        Public Property Border As eBorderType = eBorderType.None
        Public Property GradientAngle As Integer
        Public Property CornerType As eCornerType = eCornerType.Square
    End Class

End Namespace
