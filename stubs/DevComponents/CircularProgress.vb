' Stands in for the DevComponents DotNetBar library (not served by any registry): CircularProgress on WinForms'
' ProgressBar; IsRunning turns the busy animation on and off.
Namespace DevComponents.DotNetBar.Controls

    Public Class CircularProgress
        Inherits ProgressBar

        Public Property IsRunning As Boolean
            Get
                Return Style = ProgressBarStyle.Marquee
            End Get
            Set(value As Boolean)
                Style = If(value, ProgressBarStyle.Marquee, ProgressBarStyle.Blocks)
                Visible = value
            End Set
        End Property
    End Class

End Namespace
