' Part of the web stand-in (see Server.vb): what the stand-in keeps between requests, under rootFolder/_standin:
' requests.log (every request), <kind>.log (posted logs), sent.txt (texts sent), phones/<smsnumber>.txt (texts the phones
' send to a shop's number, one "from|body[|mediaurl]" line each, read as soon as a line is written).
Imports System.Threading

Public Class State
    Implements IDisposable

    Public Class TextMessage
        Public Property SmsNumber As String
        Public Property Phone As String
        Public Property Body As String
        Public Property MediaUrl As String
        Public Property Guid As String
        Public Property DateSentUtc As Date
    End Class

    Private ReadOnly _lock As New Object
    Private ReadOnly _watcher As FileSystemWatcher
    Private ReadOnly _linesRead As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Folder As String
    Public ReadOnly Property PhonesFolder As String
    Public ReadOnly Property Requests As New List(Of String)
    Public ReadOnly Property SentTexts As New List(Of TextMessage)
    Public ReadOnly Property ReceivedTexts As New List(Of TextMessage)
    Public ReadOnly Property ShortUrls As New Dictionary(Of String, String)
    Public ReadOnly Property ServiceHistoryFlags As New Dictionary(Of String, Dictionary(Of String, Boolean))
    Public ReadOnly Property ServiceHistoryTokens As New Dictionary(Of String, String)
    Friend ReadOnly Property RewardsMembers As New List(Of RewardsService.Member)
    Public ReadOnly Property RepairSessions As New Dictionary(Of String, String)
    Public Property RepairUserName As String = ""

    Public Sub New(rootFolder As String)
        Folder = Path.Combine(rootFolder, "_standin")
        PhonesFolder = Path.Combine(Folder, "phones")
        Directory.CreateDirectory(PhonesFolder)
        ReadPhones()
        _watcher = New FileSystemWatcher(PhonesFolder, "*.txt")
        AddHandler _watcher.Changed, Sub(sender, e) ReadPhones()
        AddHandler _watcher.Created, Sub(sender, e) ReadPhones()
        _watcher.EnableRaisingEvents = True
    End Sub

    Public ReadOnly Property SentCount As Integer
        Get
            SyncLock _lock
                Return SentTexts.Count
            End SyncLock
        End Get
    End Property

    Public Sub Record(request As Request)
        SyncLock _lock
            Requests.Add(request.Method & " " & request.Url)
            File.AppendAllText(Path.Combine(Folder, "requests.log"), request.Method & " " & request.Url & vbLf)
        End SyncLock
    End Sub

    ''' <summary>Keeps a posted log entry (query and body) in kind.log; the callers read no answer.</summary>
    Public Function Store(kind As String, request As Request) As Response
        SyncLock _lock
            File.AppendAllText(Path.Combine(Folder, kind & ".log"), request.Url & vbLf & request.BodyText & vbLf & vbLf)
        End SyncLock
        Return New Response(200, "1")
    End Function

    Public Sub AddSent(text As TextMessage)
        SyncLock _lock
            SentTexts.Add(text)
            File.AppendAllText(Path.Combine(Folder, "sent.txt"), text.SmsNumber & "|" & text.Phone & "|" & text.Body.Replace(vbLf, " ") & vbLf)
        End SyncLock
    End Sub

    ''' <summary>The texts sent to a shop's number, newest first.</summary>
    Public Function Inbox(smsNumber As String) As List(Of TextMessage)
        ReadPhones()
        SyncLock _lock
            Return ReceivedTexts.Where(Function(t) t.SmsNumber = smsNumber).OrderByDescending(Function(t) t.DateSentUtc).ToList()
        End SyncLock
    End Function

    ''' <summary>Takes the lines added to phones/*.txt since the last read as texts received now.</summary>
    Private Sub ReadPhones()
        SyncLock _lock
            For Each phoneFile As String In Directory.GetFiles(PhonesFolder, "*.txt")
                Dim lines As String()
                Try
                    lines = File.ReadAllText(phoneFile).Split(ControlChars.Lf)
                Catch ex As IOException
                    Continue For
                End Try
                ' the piece after the last line end is still being written
                Dim complete As Integer = lines.Length - 1
                Dim done As Integer = 0
                _linesRead.TryGetValue(phoneFile, done)
                For i As Integer = done To complete - 1
                    Dim parts As String() = lines(i).TrimEnd(ControlChars.Cr).Split("|"c)
                    If parts.Length < 2 Then Continue For
                    ReceivedTexts.Add(New TextMessage With {
                        .SmsNumber = Path.GetFileNameWithoutExtension(phoneFile), .Phone = parts(0), .Body = parts(1),
                        .MediaUrl = If(parts.Length > 2, parts(2), ""), .Guid = System.Guid.NewGuid().ToString(),
                        .DateSentUtc = Date.UtcNow.AddTicks(i)})
                Next
                _linesRead(phoneFile) = Math.Max(done, complete)
            Next
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _watcher.Dispose()
    End Sub
End Class
