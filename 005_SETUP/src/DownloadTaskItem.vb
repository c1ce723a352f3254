Imports DevComponents.AdvTree
Imports System.Net
''' <summary>
''' Wraps one WebClient download from URL into FileName. It carries a tree node whose single child
''' hosts a progress bar, and it raises DownloadComplete whether the download succeeds or not.
''' </summary>
Public Class DownloadTaskItem
    Public Event DownloadComplete()

    Property URL As String = String.Empty
    Property FileName As String = String.Empty
    Property Arguments As String = String.Empty
    Property PostDownloadAction As PostDownloadActions = PostDownloadActions.Run
    Property ItemNode As Node
    Property DownloadProgressBar As New ProgressBar
    Private _Description As String = String.Empty
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
            ' Guards against a cleared node; the constructor always creates one.
            If ItemNode IsNot Nothing Then
                ItemNode.Text = value
            End If
        End Set
    End Property
    Private _IsComplete As Boolean = False
    Public ReadOnly Property IsComplete As Boolean
        Get
            Return _IsComplete
        End Get
    End Property
    Private _Client As New WebClient
    Public Enum PostDownloadActions
        None
        Run
        Unzip
        UnzipAndRun
    End Enum
    Public Sub New()
        ' A thin 4-pixel bar with Maximum 100 matches the whole-number percent computed in
        ' ClientProgressChanged.
        DownloadProgressBar.Height = 4
        ItemNode = New Node
        Dim HostedNode As New Node
        HostedNode.HostedControl = DownloadProgressBar
        ItemNode.Nodes.Add(HostedNode)
        DownloadProgressBar.Maximum = 100
    End Sub
    Public Sub Begin()
        ' Handlers are added on every call, so calling Begin twice would duplicate progress and
        ' completion events.
        AddHandler _Client.DownloadProgressChanged, AddressOf ClientProgressChanged
        AddHandler _Client.DownloadFileCompleted, AddressOf ClientDownloadCompleted
        _Client.DownloadFileAsync(New Uri(URL), FileName)
    End Sub
    Private Sub ClientProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        Dim Recieved As Double = e.BytesReceived
        Dim Total As Double = e.TotalBytesToReceive
        ' For example, 512000 of 1024000 bytes gives 50. When the total is unknown (-1), the
        ' result is negative, and the bar rejects it inside the Try below.
        Dim Percent As Integer = Recieved / Total * 100
        Try
            DownloadProgressBar.Value = Percent
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ClientDownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            ' After an error or cancellation, the action is cleared so the manager neither runs
            ' nor unzips a bad file. The task still counts as complete, so Finished can still
            ' fire.
            PostDownloadAction = PostDownloadActions.None
        End If
        _IsComplete = True
        RaiseEvent DownloadComplete()
    End Sub
End Class
