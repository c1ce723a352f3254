' Stands in for the DevComponents DotNetBar library (not served by any registry): PanelEx on WinForms' Panel, painting its Style.
Imports System.Drawing.Drawing2D

Namespace DevComponents.DotNetBar

    Public Class PanelEx
        Inherits Panel

        Public Property CanvasColor As Color = SystemColors.Control
        Public Property ColorSchemeStyle As eDotNetBarStyle = eDotNetBarStyle.StyleManagerControlled
        Public Property DisabledBackColor As Color = Color.Empty
        Public ReadOnly Property Style As New ElementStyle

        Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
            Dim Color1 As Color = If(Style.BackColor1.Color.IsEmpty, BackColor, Style.BackColor1.Color)
            Dim Color2 As Color = If(Style.BackColor2.Color.IsEmpty, Color1, Style.BackColor2.Color)
            If ClientRectangle.Width > 0 AndAlso ClientRectangle.Height > 0 Then
                Using Brush As New LinearGradientBrush(ClientRectangle, Color1, Color2, Style.GradientAngle)
                    e.Graphics.FillRectangle(Brush, ClientRectangle)
                End Using
            End If
            If Style.Border = eBorderType.SingleLine Then
                Using BorderPen As New Pen(If(Style.BorderColor.Color.IsEmpty, SystemColors.ControlDark, Style.BorderColor.Color))
                    e.Graphics.DrawRectangle(BorderPen, 0, 0, Width - 1, Height - 1)
                End Using
            End If
        End Sub
    End Class

End Namespace
