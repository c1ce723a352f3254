Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports LanviLia
Imports LanviLia.My.MyProject

''' <summary>
''' LanviLia's jobs through MenuClick and frmUpdate. A launch ends LanviLia with End, so each of those tests runs itself
''' again in a child runner (LANVILIA_JOB names the job, LANVILIA_ANSWER the update dialog's button, http_proxy points at
''' the web stand-in) and then checks what that run left in the program folder, the test's own folder: the stand-in
''' program copied there as messaging.exe records its start.
''' </summary>
Public Class JobTests
    Private Shared ReadOnly AppFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

    <Fact>
    Public Sub LaunchWithNoUpdate()
        RunJob("", False)
        Assert.Equal("messaging.exe /startup", WaitForStart())
        Assert.Equal("<update><messaging>5</messaging></update>", File.ReadAllText(AppFolder & "update.xml"))
        Assert.Equal("<version><messaging>4</messaging></version>", File.ReadAllText(AppFolder & "version.xml"))
        Assert.Equal("Ready", File.ReadAllText(AppFolder & "log.txt"))
    End Sub

    <Fact>
    Public Sub AcceptedUpdateIsInstalledAndStarted()
        RunJob("btnYes", True)
        Assert.Equal("messaging.exe /startup", WaitForStart())
        Assert.True(File.Exists(AppFolder & "messaging-5.txt"))
        Assert.False(File.Exists(AppFolder & "messaging.zip"))
        Assert.Contains("<messaging>5</messaging>", File.ReadAllText(AppFolder & "version.xml"))
        Assert.Equal("Ready", File.ReadAllText(AppFolder & "log.txt"))
    End Sub

    <Fact>
    Public Sub DeclinedUpdateStartsTheOldProgram()
        RunJob("btnNo", True)
        Assert.Equal("messaging.exe /startup", WaitForStart())
        Assert.False(File.Exists(AppFolder & "messaging-5.txt"))
        Assert.Contains("<messaging>4</messaging>", File.ReadAllText(AppFolder & "version.xml"))
    End Sub

    <Fact>
    Public Sub FailedUpdateStartsTheOldProgram()
        RunJob("btnYes", True)
        Assert.Equal("messaging.exe /startup", WaitForStart())
        Assert.Contains("<messaging>4</messaging>", File.ReadAllText(AppFolder & "version.xml"))
        Assert.Equal("Ready", File.ReadAllText(AppFolder & "log.txt"))
    End Sub

    <Fact>
    Public Sub ProgramNotInFolderShowsLicenceMessage()
        Dim caption As String = Nothing
        Dim closer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    Dim box As Form = Windows.Forms.Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(shown) shown.GetType().Name = "MessageBoxForm")
                                    If box IsNot Nothing Then caption = box.Text : box.Close()
                                End Sub
        closer.Start()
        File.Delete(AppFolder & "started.txt")
        MenuClick("CallerID.exe")
        closer.Stop()
        Assert.Equal("Sample Software", caption)
        Assert.False(File.Exists(AppFolder & "started.txt"))
    End Sub

    ''' <summary>Child: LanviLia as started with /startup (its Load's CheckStatus), Message Manager chosen, the update dialog answered; End ends it.</summary>
    Private Shared Sub ClickMessaging()
        Dim answer As String = Environment.GetEnvironmentVariable("LANVILIA_ANSWER")
        sCMD = {"LanviLia.exe", "/startup"}
        CheckStatus()
        Dim answerer As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler answerer.Tick, Sub()
                                      If Forms.frmUpdate.Visible Then
                                          answerer.Stop()
                                          CType(Forms.frmUpdate.panAsk.Controls(answer), Button).PerformClick()
                                      End If
                                  End Sub
        If answer <> "" Then answerer.Start()
        MenuClick("messaging.exe")
        Dim deadline As Date = Now.AddSeconds(30)
        While Now < deadline
            Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        End While
        Throw New TimeoutException("LanviLia did not end")
    End Sub

    ''' <summary>Parent: the update folder on the web stand-in (5 offered, 4 installed), the program folder, the child run.</summary>
    Private Shared Sub RunJob(answer As String, versionsKnown As Boolean, <CallerMemberName> Optional job As String = Nothing)
        If Environment.GetEnvironmentVariable("LANVILIA_JOB") = job Then
            'Child: xunit's domain names its folder without the separator that LanviLia puts the program name after
            AppDomain.CreateDomain(job, Nothing, New AppDomainSetup With {.ApplicationBase = AppFolder}).DoCallBack(AddressOf ClickMessaging)
        End If
        For Each name As String In {"log.txt", "update.xml", "version.xml", "started.txt", "messaging.exe", "messaging-5.txt", "messaging.zip"}
            File.Delete(AppFolder & name)
        Next
        File.Copy(AppFolder & "LaunchedProgram.exe", AppFolder & "messaging.exe")
        Dim web As String = Path.Combine(Path.GetTempPath(), "lanvilia-web-" & Guid.NewGuid().ToString("N"))
        Dim updateFolder As String = Path.Combine(web, "www.updates.example", "private", "update")
        Dim package As String = Path.Combine(web, "package")
        Directory.CreateDirectory(updateFolder)
        Directory.CreateDirectory(package)
        File.WriteAllText(Path.Combine(updateFolder, "update.xml"), "<update><messaging>5</messaging></update>")
        File.WriteAllText(Path.Combine(updateFolder, "version.xml"), "<version><messaging>4</messaging></version>")
        File.Copy(AppFolder & "LaunchedProgram.exe", Path.Combine(package, "messaging.exe"))
        File.WriteAllText(Path.Combine(package, "messaging-5.txt"), "5")
        If job <> NameOf(FailedUpdateStartsTheOldProgram) Then Call New FastZip().CreateZip(Path.Combine(updateFolder, "messaging.zip"), package, False, "")
        If versionsKnown Then
            File.Copy(Path.Combine(updateFolder, "update.xml"), AppFolder & "update.xml")
            File.Copy(Path.Combine(updateFolder, "version.xml"), AppFolder & "version.xml")
        End If

        Dim server As WebStandIn.Server = WebStandIn.Server.Start(0, web)
        'Short-lived processes keep ending meanwhile, as when other programs start and end: LanviLia counts the running ones at its start
        Dim ending As Process = Process.Start("sh", "-c ""for i in 1 2 3 4; do while kill -0 $$ 2>/dev/null; do sleep 0.01; done & done; exec sleep 60""")
        Try
            Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" -method ""{2}.{3}"" -noshadow -parallel none",
                Environment.GetCommandLineArgs()(0), GetType(JobTests).Assembly.Location, GetType(JobTests).FullName, job)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            info.EnvironmentVariables("LANVILIA_JOB") = job
            info.EnvironmentVariables("LANVILIA_ANSWER") = answer
            info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & server.Port
            Using child As Process = Process.Start(info)
                Dim output As String = child.StandardOutput.ReadToEnd()
                child.WaitForExit()
                Assert.True(child.ExitCode = 0, output)
            End Using
        Finally
            ending.Kill()
            server.Stop()
        End Try
    End Sub

    Private Shared Function WaitForStart() As String
        Dim deadline As Date = Now.AddSeconds(10)
        While Not File.Exists(AppFolder & "started.txt") AndAlso Now < deadline
            Thread.Sleep(100)
        End While
        Thread.Sleep(200)
        Return File.ReadAllText(AppFolder & "started.txt").Trim()
    End Function

End Class
