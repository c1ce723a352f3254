Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Public Class frmMain
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Store the current commandline
        sCMD = Environment.GetCommandLineArgs

        'Check if apps needs to be updated
        CheckStatus()

        'Execute the loading
        MenuClick("messaging.exe")
    End Sub
    Private Sub bWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bWorker.DoWork
        'Check if there are new updates
        CheckForUpdate()
    End Sub
    Private Sub bWorkerInstaller_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bWorkerInstaller.DoWork
        Dim sFileName As String = Replace(sExeLoad, ".exe", ".zip")
        Dim sFilePath As String = "private/update/" & sFileName

        'Kill all processes
        KillProcesses(Replace(sExeLoad, ".exe", ""))

        'Create the webclient
        Dim wcClient As New WebClient()
        Dim bStarted As Boolean = False

        Try
            'Set current step as DownloadingUpdates
            WriteCurrentStep("DownloadingUpdates")

            'Start the download process
            wcClient.DownloadFile(httpAddress & sFilePath, AppPath & sFileName)

            'Keep the existing GlassButton.dll out of the update
            If System.IO.File.Exists(AppPath & "GlassButton.dll") Then
                Using zfArchive As ZipFile = New ZipFile(AppPath & sFileName)
                    For iEntry As Int32 = 0 To (zfArchive.Count - 1)
                        Dim zeEntry As ZipEntry = zfArchive.EntryByIndex(iEntry)
                        If zeEntry.Name = "GlassButton.dll" Then
                            zfArchive.BeginUpdate()
                            zfArchive.Delete(zeEntry)
                            zfArchive.CommitUpdate()
                            Exit For
                        End If
                    Next
                End Using
            End If

            'Set current step as InstallingUpdates
            WriteCurrentStep("InstallingUpdates")

            'Extract the File from the Archive
            Dim FastZip As New FastZip
            FastZip.ExtractZip(AppPath & sFileName, AppPath, "")

            'Change the current version inside the data file
            ChangeCurrentVersion(Replace(sExeLoad, ".exe", ""))

            'Shell the installed update app
            Shell("""" & AppPath & sExeLoad & """ /startup", AppWinStyle.NormalFocus, False)
            bStarted = True

            'Delete the old archive
            Kill(AppPath & sFileName)
        Catch ex As Exception
            'Start the existing app if it was not started
            If Not bStarted Then
                Try
                    Shell("""" & AppPath & sExeLoad & """ /startup", AppWinStyle.NormalFocus, False)
                Catch
                End Try
            End If
        End Try

        'Set current step as Ready
        WriteCurrentStep("Ready")

        'Wrap it up
        End
    End Sub
End Class
