Imports System.IO.Compression
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports SETUP

''' <summary>
''' DownloadManager as MainForm drives it: tasks for files on the suite's download server (answered by the web stand-in),
''' begun on a thread with the WinForms synchronization context, which is pumped until Finished.
''' </summary>
Public Class DownloadManagerTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "setup-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly ServerFolder As String = Path.Combine(Folder, "web", "download.vendor.example")
    Private ReadOnly Server As WebStandIn.Server
    Private ReadOnly Manager As New DownloadManager
    Private ReadOnly Tasks As New List(Of DownloadTaskItem)
    Private FinishedCount As Integer
    Private CompleteAtFinish As Boolean

    Public Sub New()
        Directory.CreateDirectory(ServerFolder)
        Server = WebStandIn.Server.Start(0, Path.Combine(Folder, "web"))
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Server.Port)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Manager.SetTreeView(New DevComponents.AdvTree.AdvTree())
        AddHandler Manager.Finished, Sub()
                                         FinishedCount += 1
                                         CompleteAtFinish = Tasks.All(Function(Task) Task.IsComplete)
                                     End Sub
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    <Fact>
    Public Sub SeveralDownloadsEachRunAsTheirTaskSays()
        ServeProgram("tool.exe")
        ServeZip("pkg.zip", "readme.txt")
        ServeZip("app.zip", "app.exe")
        AddTask("tool.exe", DownloadTaskItem.PostDownloadActions.Run, "/quiet now")
        AddTask("pkg.zip", DownloadTaskItem.PostDownloadActions.Unzip)
        AddTask("app.zip", DownloadTaskItem.PostDownloadActions.UnzipAndRun, "/first")
        BeginAndWait()
        Assert.True(CompleteAtFinish)
        'Run waits for the program, so its start is recorded by the time Finished is raised
        Assert.Equal("tool.exe /quiet now", File.ReadAllLines(Folder & "started.txt")(0))
        Assert.True(File.Exists(Folder & "readme.txt"))
        Assert.False(File.Exists(Folder & "pkg.zip"))
        Assert.False(File.Exists(Folder & "app.zip"))
        Assert.Equal("app.exe /first", WaitForLine(1))
        Assert.All(Tasks, Sub(Task) Assert.Equal(100, Task.DownloadProgressBar.Value))
    End Sub

    <Fact>
    Public Sub NoTasksFinishesAtOnce()
        Manager.Begin()
        Assert.Equal(1, FinishedCount)
    End Sub

    <Fact>
    Public Sub FailedDownloadStillCompletes()
        ServeZip("pkg.zip", "readme.txt")
        AddTask("missing.zip", DownloadTaskItem.PostDownloadActions.Unzip)
        AddTask("pkg.zip", DownloadTaskItem.PostDownloadActions.Unzip)
        BeginAndWait()
        Assert.True(CompleteAtFinish)
        Assert.True(File.Exists(Folder & "readme.txt"))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsNotRun()
        ServeZip("pkg.zip", "readme.txt")
        AddTask("missing.exe", DownloadTaskItem.PostDownloadActions.Run)
        AddTask("pkg.zip", DownloadTaskItem.PostDownloadActions.Unzip)
        'starting the empty file WebClient leaves would throw, and Finished would never be raised
        BeginAndWait()
        Assert.True(File.Exists(Folder & "readme.txt"))
    End Sub

    Private Sub AddTask(FileName As String, Action As DownloadTaskItem.PostDownloadActions, Optional Arguments As String = "")
        Dim Task As New DownloadTaskItem With {.Description = FileName, .URL = EvdaTo.URLConstants.DOWNLOAD & "/" & FileName,
                                               .FileName = Folder & FileName, .PostDownloadAction = Action, .Arguments = Arguments}
        Tasks.Add(Task)
        Manager.AddDownloadTask(Task)
    End Sub

    Private Sub BeginAndWait()
        Manager.Begin()
        Dim Deadline As Date = Now.AddSeconds(30)
        While FinishedCount = 0 AndAlso Now < Deadline
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.Equal(1, FinishedCount)
    End Sub

    Private Sub ServeProgram(Name As String)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LaunchedProgram.exe"), Path.Combine(ServerFolder, Name))
    End Sub

    Private Sub ServeZip(Name As String, Entry As String)
        Using Zip As ZipArchive = ZipFile.Open(Path.Combine(ServerFolder, Name), ZipArchiveMode.Create)
            Zip.CreateEntryFromFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LaunchedProgram.exe"), Entry)
        End Using
    End Sub

    Private Function WaitForLine(Index As Integer) As String
        Dim Deadline As Date = Now.AddSeconds(10)
        While File.ReadAllLines(Folder & "started.txt").Length <= Index AndAlso Now < Deadline
            Thread.Sleep(100)
        End While
        Return File.ReadAllLines(Folder & "started.txt")(Index)
    End Function

End Class
