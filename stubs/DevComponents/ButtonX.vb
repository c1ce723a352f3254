' Stands in for the DevComponents DotNetBar library (not served by any registry): ButtonX on WinForms' Button,
' with a notification badge (NotificationMarkText) and a short highlight pulse (Pulse).
Namespace DevComponents.DotNetBar

    Public Class ButtonX
        Inherits Button

        Public Property ColorTable As eButtonColor = eButtonColor.OrangeWithBackground
        Public Property Style As eDotNetBarStyle = eDotNetBarStyle.StyleManagerControlled

        Private _NotificationMarkText As String = String.Empty
        ''' <summary>Text drawn in a badge at the top-right corner; empty hides the badge.</summary>
        Public Property NotificationMarkText As String
            Get
                Return _NotificationMarkText
            End Get
            Set(value As String)
                _NotificationMarkText = If(value, String.Empty)
                Invalidate()
            End Set
        End Property

        Private WithEvents _PulseTimer As Timer
        Private _PulseSteps As Integer
        Private _PulseBackColor As Color

        ''' <summary>Flashes the button's background a few times to draw the eye to it.</summary>
        Public Sub Pulse()
            If _PulseTimer Is Nothing Then
                _PulseTimer = New Timer With {.Interval = 250}
                _PulseBackColor = BackColor
            End If
            _PulseSteps = 8
            _PulseTimer.Start()
        End Sub

        Private Sub PulseTimer_Tick(sender As Object, e As EventArgs) Handles _PulseTimer.Tick
            _PulseSteps -= 1
            BackColor = If(_PulseSteps Mod 2 = 1, Color.Orange, _PulseBackColor)
            If _PulseSteps <= 0 Then _PulseTimer.Stop()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _NotificationMarkText <> String.Empty Then
                Dim Mark As SizeF = e.Graphics.MeasureString(_NotificationMarkText, Font)
                Dim Diameter As Integer = CInt(Math.Max(Mark.Width, Mark.Height)) + 2
                Dim Badge As New Rectangle(Width - Diameter - 1, 1, Diameter, Diameter)
                e.Graphics.FillEllipse(Brushes.Red, Badge)
                e.Graphics.DrawString(_NotificationMarkText, Font, Brushes.White, Badge.X + (Diameter - Mark.Width) / 2, Badge.Y + (Diameter - Mark.Height) / 2)
            End If
        End Sub
    End Class

End Namespace
