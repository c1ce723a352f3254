Imports DevComponents.AdvTree

''' <summary>
''' Collects download tasks and shows each task's node in a tree control. It starts all tasks
''' together. When every task reports completion, it runs each task's post-download action in list
''' order and then raises Finished.
''' </summary>
Public Class DownloadManager
    Private _DownloadTaskList As New List(Of DownloadTaskItem)
    Public Delegate Sub FinishedEventHandler()
    Public Event Finished As FinishedEventHandler
    ''' <summary>
    ''' SetTreeView replaces this default tree, so call it before AddDownloadTask or earlier task
    ''' nodes stay in the discarded tree.
    ''' </summary>
    Private _TreeView As New DevComponents.AdvTree.AdvTree
    Public Sub SetTreeView(Tree As DevComponents.AdvTree.AdvTree)
        _TreeView = Tree
    End Sub
    Public Sub AddDownloadTask(DownloadTask As DownloadTaskItem)
        _TreeView.Nodes.Add(DownloadTask.ItemNode)
        _DownloadTaskList.Add(DownloadTask)
        ' The handler is attached once per call, so adding the same task twice lists it twice and
        ' subscribes twice.
        AddHandler DownloadTask.DownloadComplete, AddressOf TaskDownloadComplete
    End Sub
    Public Sub Begin()
        If _DownloadTaskList.Count > 0 Then
            _TreeView.ExpandAll()
            For Each Task In _DownloadTaskList
                Task.Begin()
            Next
        Else
            ' With no tasks, Finished fires at once and synchronously, so callers still get one
            ' completion signal.
            RaiseEvent Finished()
        End If
    End Sub
    ''' <summary>
    ''' This runs on each task's completion, but only a call that finds every task complete goes on
    ''' to the post-download actions.
    ''' </summary>
    Private Sub TaskDownloadComplete()
        Dim CheckFinished As Boolean = True
        For Each Task In _DownloadTaskList
            If Not Task.IsComplete Then CheckFinished = False : Exit For
        Next
        If CheckFinished Then
            For Each Task In _DownloadTaskList
                Select Case Task.PostDownloadAction
                    Case DownloadTaskItem.PostDownloadActions.Run
                        Dim Process As New Process
                        Process.StartInfo.Arguments = Task.Arguments
                        Process.StartInfo.FileName = Task.FileName
                        Process.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                        Process.StartInfo.UseShellExecute = False
                        Try
                            Process.Start()
                        Catch ex As Exception
                            ' If a direct start throws, for example because the file is not an
                            ' executable, the retry goes through the shell so the file's
                            ' associated program can open it.
                            Process.StartInfo.UseShellExecute = True
                            Process.Start()
                        End Try
                        ' Run actions are waited on, so they execute one after another before
                        ' later tasks are handled; UnzipAndRun launches are not awaited.
                        Process.WaitForExit()

                    Case DownloadTaskItem.PostDownloadActions.Unzip
                        ' The unzip result is ignored here, unlike in UnzipAndRun.
                        EvdaTo.ZipHelper.Unzip(Task.FileName)

                    Case DownloadTaskItem.PostDownloadActions.UnzipAndRun
                        If EvdaTo.ZipHelper.Unzip(Task.FileName) Then
                            ' The executable path comes from the archive name, e.g.
                            ' C:\tmp\tool.zip gives C:\tmp\tool.exe. Replace is case-sensitive and
                            ' changes every ".zip" in the path, and the program is launched only
                            ' if that file exists.
                            Dim ExeLocation = Task.FileName.Replace(".zip", ".exe")
                            If IO.File.Exists(ExeLocation) Then
                                Dim Process As New Process
                                Process.StartInfo.Arguments = Task.Arguments
                                Process.StartInfo.FileName = ExeLocation
                                Process.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                                Process.StartInfo.UseShellExecute = False
                                Try
                                    Process.Start()
                                Catch ex As Exception
                                    Process.StartInfo.UseShellExecute = True
                                    Process.Start()
                                End Try
                            End If
                        End If

                End Select
            Next
            ' Finished is raised only after every task's action has been handled.
            RaiseEvent Finished()
        End If
    End Sub
End Class
