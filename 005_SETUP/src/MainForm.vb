Imports EvdaTo

Public Class MainForm
    Private WithEvents Downloads As New DownloadManager

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The suite's programs from its download server, into this folder: Message Manager (messaging.exe), then its
        ' launcher JaltaLio, which is started once both are in place.
        Downloads.SetTreeView(DownloadTree)
        AddDownloadTask("Message Manager", "messaging.zip", DownloadTaskItem.PostDownloadActions.Unzip)
        AddDownloadTask("JaltaLio", "JaltaLio.zip", DownloadTaskItem.PostDownloadActions.UnzipAndRun)
        Downloads.Begin()
    End Sub

    Private Sub AddDownloadTask(Description As String, FileName As String, PostDownloadAction As DownloadTaskItem.PostDownloadActions)
        Downloads.AddDownloadTask(New DownloadTaskItem With {
            .Description = Description,
            .URL = URLConstants.DOWNLOAD & "/" & FileName,
            .FileName = AppDomain.CurrentDomain.BaseDirectory & FileName,
            .PostDownloadAction = PostDownloadAction})
    End Sub

    Private Sub Downloads_Finished() Handles Downloads.Finished
        Close()
    End Sub
End Class
