' Stand-in for the DevComponents DotNetBar library (not served by any registry): ToastNotification as a Label laid over the parent control for a few seconds.
Namespace DevComponents.DotNetBar

    Public Class ToastNotification
        Public Shared Sub Show(parent As Control, text As String)
            Show(parent, text, Nothing)
        End Sub

        Public Shared Sub Show(parent As Control, text As String, image As Image)
            Dim toast As New Label With {.Text = text, .Image = image, .ImageAlign = ContentAlignment.MiddleLeft, .TextAlign = ContentAlignment.MiddleCenter,
                .AutoSize = False, .BackColor = Color.FromArgb(64, 64, 64), .ForeColor = Color.White, .Height = 40, .Dock = DockStyle.Bottom}
            parent.Controls.Add(toast)
            toast.BringToFront()
            Dim timer As New Timer With {.Interval = 3000}
            AddHandler timer.Tick, Sub()
                                       timer.Stop()
                                       timer.Dispose()
                                       parent.Controls.Remove(toast)
                                       toast.Dispose()
                                   End Sub
            timer.Start()
        End Sub
    End Class

End Namespace
