Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Store the current commandline
        sCMD = Environment.GetCommandLineArgs

        'Check if apps needs to be updated
        CheckStatus()
    End Sub
    Private Sub bWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bWorker.DoWork
        'Check if there are new updates
        CheckForUpdate()
    End Sub
    Private Sub btnMessaging_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMessaging.Click
        MenuClick("messaging.exe")
    End Sub
    Private Sub btnCallerID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCallerID.Click
        MenuClick("CallerID.exe")
    End Sub
    Private Sub btnSupportTool_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSupportTool.Click
        MenuClick("SytaTo.exe")
    End Sub
End Class
