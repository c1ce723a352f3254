' Converts colors between System.Drawing.Color, an HSV form (hue in degrees, saturation and value
' from 0 to 1), hex or HTML strings and packed ARGB integers, and derives darker or lighter
' shades. Darken and Lighten convert with ColorToHSV, shift saturation and value, then rebuild the
' color through ColorHSV.toColor, which calls HSVToColor. Alpha is not carried through: ColorToHSV
' ignores it, HSVToColor returns alpha 255, and ToHexString writes only red, green and blue.
Imports System.Drawing


Public Class ColorHelper
    Public Class ColorHSV
        Public Property Hue As Double
        Public Property Saturation As Double
        Public Property Value As Double

        Public Sub New()
        End Sub

        Public Sub New(Hue As Double, Saturation As Double, Value As Double)
            Me.Hue = Hue
            Me.Saturation = Saturation
            Me.Value = Value
        End Sub

        Public Function toColor() As System.Drawing.Color
            Return HSVToColor(Me)
        End Function
    End Class

    Public Shared Function ColorToHSV(InputColor As System.Drawing.Color) As ColorHSV
        Dim hsv_color As New ColorHSV
        Dim max As Integer = Math.Max(InputColor.R, Math.Max(InputColor.G, InputColor.B))
        Dim min As Integer = Math.Min(InputColor.R, Math.Min(InputColor.G, InputColor.B))

        hsv_color.Hue = InputColor.GetHue
        ' Saturation is 1 - min/max, and black (max 0) is mapped to 0 to avoid dividing by zero;
        ' for (200,100,50), max 200 and min 50 give 0.75, and Value is 200/255 ≈ 0.784.
        hsv_color.Saturation = If((max = 0), 0, 1.0 - (1.0 * min / max))
        hsv_color.Value = max / 255.0
        Return hsv_color
    End Function

    Public Shared Function HSVToColor(InputHSV As ColorHSV) As Drawing.Color
        ' hi picks the 60-degree sector of the hue, and Mod 6 folds a hue of 360 back into sector
        ' 0; f is the position inside the sector, so hue 90 gives hi 1 and f 0.5.
        Dim hi As Integer = Convert.ToInt32(Math.Floor(InputHSV.Hue / 60)) Mod 6
        Dim f As Double = InputHSV.Hue / 60 - Math.Floor(InputHSV.Hue / 60)

        Dim scaledValue As Double = InputHSV.Value * 255
        ' Convert.ToInt32 rounds to the nearest integer with ties to even. Value and Saturation
        ' must stay within 0..1, or the channels leave 0..255 and FromArgb throws.
        Dim v As Integer = Convert.ToInt32(scaledValue)
        Dim p As Integer = Convert.ToInt32(scaledValue * (1 - InputHSV.Saturation))
        Dim q As Integer = Convert.ToInt32(scaledValue * (1 - f * InputHSV.Saturation))
        Dim t As Integer = Convert.ToInt32(scaledValue * (1 - (1 - f) * InputHSV.Saturation))

        ' Each sector places v (the largest channel), p (the smallest) and the falling q or rising
        ' t; for hue 90, saturation 0.5 and value 1, sector 1 gives (191, 255, 128).
        If hi = 0 Then
            Return System.Drawing.Color.FromArgb(255, v, t, p)
        ElseIf hi = 1 Then
            Return System.Drawing.Color.FromArgb(255, q, v, p)
        ElseIf hi = 2 Then
            Return System.Drawing.Color.FromArgb(255, p, v, t)
        ElseIf hi = 3 Then
            Return System.Drawing.Color.FromArgb(255, p, q, v)
        ElseIf hi = 4 Then
            Return System.Drawing.Color.FromArgb(255, t, p, v)
        Else
            Return System.Drawing.Color.FromArgb(255, v, p, q)
        End If
    End Function

    Public Shared Function Darken(InputColor As Color, Optional Factor As Double = 0.15) As Color
        Dim HSV As ColorHSV = ColorToHSV(InputColor)
        ' Darken raises saturation and lowers value by the same factor, both clamped; with the
        ' default 0.15, value 0.784 becomes about 0.634.
        HSV.Saturation = Math.Min(HSV.Saturation + Factor, 1)
        HSV.Value = Math.Max(HSV.Value - Factor, 0)
        Return HSV.toColor
    End Function

    Public Shared Function Lighten(InputColor As Color, Optional Factor As Double = 0.15) As Color
        Dim HSV As ColorHSV = ColorToHSV(InputColor)
        HSV.Value = Math.Min(HSV.Value + Factor, 1)
        ' Saturation is floored at 0.01 rather than 0 when lightening.
        HSV.Saturation = Math.Max(HSV.Saturation - Factor, 0.01)
        Return HSV.toColor
    End Function

    Public Shared Function ToHexString(c As System.Drawing.Color) As String
        ' X2 gives two uppercase hex digits per channel, so (255,128,0) becomes "FF8000", whatever
        ' the alpha.
        Return String.Format("{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B)
    End Function

    Public Shared Function ColorToHtml(ColorInput As System.Drawing.Color, IncludeHashTag As Boolean) As String
        Dim Output As String = ""
        If IncludeHashTag Then
            Output = "#"
        End If
        Return Output & ToHexString(ColorInput)
    End Function

    Public Shared Function IntegerToColor(ColorInput As Integer) As System.Drawing.Color
        ' FromArgb(Integer) reads alpha from the high byte, so an integer without it gives a
        ' transparent color.
        Return System.Drawing.Color.FromArgb(ColorInput)
    End Function

    Public Shared Function IntegerToHtml(ColorInput As Integer, IncludeHashTag As Boolean) As String
        Return ColorToHtml(System.Drawing.Color.FromArgb(ColorInput), IncludeHashTag)
    End Function

    Public Shared Function HtmlToColor(ColorInput As String) As System.Drawing.Color
        ' A "#" is added when missing so bare hex such as "FF8000" parses. A null input throws
        ' here.
        If Not ColorInput.StartsWith("#") Then
            ColorInput = "#" & ColorInput
        End If
        Return System.Drawing.ColorTranslator.FromHtml(ColorInput)
    End Function

    Public Shared Function HtmlToInteger(ColorInput As String) As Integer
        ' A six-digit hex string gives an opaque color, so the result has alpha FF and is
        ' negative, as with &HFFFF8000 for "FF8000".
        Return HtmlToColor(ColorInput).ToArgb
    End Function
End Class
