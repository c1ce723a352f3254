Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Public Class frmUpdate
    'The version offered, set by IsUpdateAvailable
    Public NewVersion As String

    Private Sub frmUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        lblAsk.Text = "Version " & NewVersion & " of " & sExeLoad & " is available. Do you want to install it now?"
    End Sub
    Private Sub btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnYes.Click
        panInstall.BringToFront()
        bWorkerInstaller.RunWorkerAsync()
    End Sub
    Private Sub btnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNo.Click
        'Run the program as it is
        StartProgram()
        End
    End Sub
    Private Sub bWorkerInstaller_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bWorkerInstaller.DoWork
        Dim sFileName As String = Replace(sExeLoad, ".exe", ".zip")

        'Kill all processes
        KillProcesses(Replace(sExeLoad, ".exe", ""))

        'Create the webclient
        Dim wcClient As New WebClient()
        Dim bStarted As Boolean = False

        Try
            'Set current step as DownloadingUpdates
            WriteCurrentStep("DownloadingUpdates")

            'Download the update from the same folder as update.xml
            wcClient.DownloadFile(httpAddress & "private/" & DownloadChannel & "/" & sFileName, AppPath & sFileName)

            'Set current step as InstallingUpdates
            WriteCurrentStep("InstallingUpdates")

            'Extract the File from the Archive
            Dim FastZip As New FastZip
            FastZip.ExtractZip(AppPath & sFileName, AppPath, "")

            'Change the current version inside the data file
            ChangeCurrentVersion(Replace(sExeLoad, ".exe", ""))

            'Run the updated program
            StartProgram()
            bStarted = True

            'Delete the old archive
            Kill(AppPath & sFileName)
        Catch ex As Exception
            'Run the installed program if the updated one was not started
            If Not bStarted Then
                Try
                    StartProgram()
                Catch
                End Try
            End If
        End Try

        'Set current step as Ready
        WriteCurrentStep("Ready")

        'Wrap it up
        End
    End Sub
    Private Sub StartProgram()
        'Start it the way MenuClick does, passing on the first argument
        If UBound(sCMD) > 0 Then
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeLoad & " " & sCMD(1), AppWinStyle.NormalFocus)
        Else
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeLoad, AppWinStyle.NormalFocus)
        End If
    End Sub
End Class
