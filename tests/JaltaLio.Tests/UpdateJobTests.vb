Imports System.Diagnostics
Imports System.IO.Compression
Imports JaltaLio

' modMenu and frmMain's workers end the process (End), so each job runs JaltaLio from its start in its own process,
' beside a messaging.exe that records its start, with the update server answered by the web stand-in.
Public Class UpdateJobTests
    Implements IDisposable

    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "jaltalio-job-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _app As String = Path.Combine(_root, "app") & Path.DirectorySeparatorChar
    Private ReadOnly _update As String = Path.Combine(_root, "web", "www.updates.example", "private", "update")
    Private ReadOnly _server As WebStandIn.Server

    Public Sub New()
        Directory.CreateDirectory(_app)
        Directory.CreateDirectory(_update)
        Dim built As String = Path.GetDirectoryName(GetType(modMenu).Assembly.Location)
        For Each name As String In Directory.GetFiles(built, "JaltaLio.exe*").Concat(Directory.GetFiles(built, "ICSharpCode.*.dll")).Concat(Directory.GetFiles(built, "System.*.dll"))
            File.Copy(name, _app & Path.GetFileName(name))
        Next
        _server = WebStandIn.Server.Start(0, Path.Combine(_root, "web"))
    End Sub

    Private Sub WriteMessagingExe(folder As String, tag As String)
        Dim script As String = folder & "messaging.exe"
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo """ & tag & " $*"" >> ""$(dirname ""$0"")/ran.txt""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
    End Sub

    Private Sub RunJaltaLio()
        Dim start As New ProcessStartInfo("mono", """" & _app & "JaltaLio.exe""") With {.UseShellExecute = False, .WorkingDirectory = _app}
        start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & _server.Port
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Short-lived processes keep ending meanwhile, as when other programs start and end: JaltaLio counts the running ones at its start.
        Using ending As Process = Process.Start("sh", "-c ""for i in 1 2 3 4; do while kill -0 $$ 2>/dev/null; do sleep 0.01; done & done; exec sleep 60"""), jaltaLio As Process = Process.Start(start)
            Assert.True(jaltaLio.WaitForExit(60000))
            ending.Kill()
        End Using
    End Sub

    Private Function Ran() As String
        For i As Integer = 1 To 50
            If File.Exists(_app & "ran.txt") Then Return File.ReadAllText(_app & "ran.txt").Trim()
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub NoUpdateStartsMessaging()
        File.WriteAllText(Path.Combine(_update, "update.xml"), "<update><messaging>3</messaging></update>")
        File.WriteAllText(Path.Combine(_update, "version.xml"), "<version><messaging>3</messaging></version>")
        WriteMessagingExe(_app, "old")

        RunJaltaLio()

        Assert.Equal("old /startup", Ran())
        Assert.Equal("Ready", File.ReadAllText(_app & "log.txt"))
        Assert.Contains("<messaging>3</messaging>", File.ReadAllText(_app & "update.xml"))
        Assert.Contains("<messaging>3</messaging>", File.ReadAllText(_app & "version.xml"))
    End Sub

    <Fact>
    Public Sub UpdateInstallsMessagingZip()
        File.WriteAllText(_app & "update.xml", "<update><messaging>5</messaging></update>")
        File.WriteAllText(_app & "version.xml", "<version><messaging>3</messaging></version>")
        File.WriteAllText(_app & "GlassButton.dll", "kept")
        WriteMessagingExe(_app, "old")
        Dim content As String = Path.Combine(_root, "zip") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(content)
        WriteMessagingExe(content, "new")
        File.WriteAllText(content & "GlassButton.dll", "replaced")
        File.WriteAllText(content & "readme.txt", "5")
        ZipFile.CreateFromDirectory(content, Path.Combine(_update, "messaging.zip"))

        RunJaltaLio()

        Assert.Equal("new /startup", Ran())
        Assert.Equal("kept", File.ReadAllText(_app & "GlassButton.dll"))
        Assert.Equal("5", File.ReadAllText(_app & "readme.txt"))
        Assert.Contains("<messaging>5</messaging>", File.ReadAllText(_app & "version.xml"))
        Assert.False(File.Exists(_app & "messaging.zip"))
        Assert.Equal("Ready", File.ReadAllText(_app & "log.txt"))
    End Sub

    <Fact>
    Public Sub FailedUpdateStartsInstalledMessaging()
        File.WriteAllText(_app & "update.xml", "<update><messaging>5</messaging></update>")
        File.WriteAllText(_app & "version.xml", "<version><messaging>3</messaging></version>")
        WriteMessagingExe(_app, "old")

        RunJaltaLio()

        Assert.Equal("old /startup", Ran())
        Assert.Contains("<messaging>3</messaging>", File.ReadAllText(_app & "version.xml"))
        Assert.Equal("Ready", File.ReadAllText(_app & "log.txt"))
    End Sub

    <Fact>
    Public Sub MissingMessagingStartsNothing()
        File.WriteAllText(Path.Combine(_update, "update.xml"), "<update><messaging>3</messaging></update>")

        RunJaltaLio()

        Assert.Empty(_server.State.Requests)
        Assert.False(File.Exists(_app & "update.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
        Directory.Delete(_root, True)
    End Sub
End Class
