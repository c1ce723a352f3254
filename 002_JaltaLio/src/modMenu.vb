Imports System.Xml

Module modMenu
    Public httpAddress As String = "http://www.updates.example/"
    Public AppPath As String = AppDomain.CurrentDomain.BaseDirectory
    Public LogFileName As String = "log.txt"

    Public bDownloadingUpdateCheck As Boolean

    ''' <summary>
    ''' Overwrites log.txt with the given text, because the StreamWriter is opened without append.
    ''' No newline is written, so ReadCurrentStep's ReadLine returns the whole text. Errors are
    ''' swallowed, and a failed write leaves the previous step in place.
    ''' </summary>
    Public Sub WriteCurrentStep(ByVal sText As String)
        Try
            Dim file As System.IO.StreamWriter
            file = New System.IO.StreamWriter(AppPath & "log.txt")
            file.Write(sText)
            file.Close()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first line of log.txt, which holds the current step. A missing file is first
    ''' created as "Ready", so a fresh folder reads "Ready". Any read error gives "", which matches
    ''' neither "Ready" nor "CheckUpdates" in the callers.
    ''' </summary>
    Public Function ReadCurrentStep() As String
        Try
            If Not System.IO.File.Exists(AppPath & "log.txt") Then
                WriteCurrentStep("Ready")
            End If

            Dim file As New System.IO.StreamReader(AppPath & "log.txt")
            Dim line As String = ""
            line = file.ReadLine
            file.Close()

            Return line
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public sCMD() As String

    ''' <summary>
    ''' Matches names without regard to case. Process.ProcessName has no ".exe", which is why
    ''' MenuClick strips it. Each match is killed and busy-waited until it exits. The inner Try
    ''' skips a process that can't be read or killed, so the scan goes on.
    ''' </summary>
    Public Sub KillProcesses(ByVal sProcessName As String)
        Try
            Dim pList() As System.Diagnostics.Process
            Dim p As System.Diagnostics.Process

            pList = System.Diagnostics.Process.GetProcesses
            For i As Integer = 0 To pList.Length - 1
                p = pList(i)
                Try
                    If LCase(p.ProcessName) = LCase(sProcessName) Then
                        p.Kill()
                        Do Until p.HasExited = True
                        Loop
                    End If
                Catch

                End Try
            Next
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Counts running "lanvilia" processes. With fewer than two, the step is reset to "Ready", so a
    ''' "CheckUpdates" marker does not outlive a check that is no longer running alongside this one.
    ''' </summary>
    Public Sub CheckStatus()
        Dim iInstances As Integer = 0
        Dim pList() As System.Diagnostics.Process
        Dim p As System.Diagnostics.Process

        pList = System.Diagnostics.Process.GetProcesses
        For i As Integer = 0 To pList.Length - 1
            p = pList(i)
            Try
                If LCase(p.ProcessName) = LCase("lanvilia") Then
                    iInstances = iInstances + 1
                End If
            Catch ex As InvalidOperationException
            End Try
        Next

        If iInstances < 2 Then
            If Not ReadCurrentStep() = "Ready" Then
                WriteCurrentStep("Ready")
            End If
        End If
    End Sub

    Public sExeLoad As String

    ''' <summary>
    ''' Copies the element named sNode from update.xml into /version/sNode of version.xml and saves
    ''' it. Afterwards IsUpdateAvailable returns False for that name. If version.xml lacks the node,
    ''' SelectSingleNode gives Nothing, the assignment throws, and the file stays unchanged.
    ''' </summary>
    Public Sub ChangeCurrentVersion(ByVal sNode As String)
        Try
            sNode = LCase(sNode)
            Dim versionNode As XmlNode
            Dim sValue As String
            Dim xmlDoc As XmlDocument
            Dim txtRead As Xml.XmlTextReader = New XmlTextReader(AppPath & "update.xml")
            txtRead.WhitespaceHandling = System.Xml.WhitespaceHandling.None

            ' ReadToFollowing stops at the first element with this name at any depth, not only
            ' under the root.
            txtRead.ReadToFollowing(sNode)
            sValue = txtRead.ReadElementContentAsString
            txtRead.Close()

            xmlDoc = New XmlDocument()
            xmlDoc.Load(AppPath & "version.xml")
            versionNode = xmlDoc.SelectSingleNode("/version/" & sNode)
            versionNode.InnerText = sValue
            xmlDoc.Save(AppPath & "version.xml")
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Compares the same element from both files as integers. For example, update "12" against
    ''' local "9" gives 12 &gt; 9, so True; a string comparison would have said False. A missing
    ''' file or element, or non-numeric text, ends in the Catch and returns False.
    ''' </summary>
    Public Function IsUpdateAvailable(ByVal sNode As String) As Boolean
        Dim txtRead As Xml.XmlTextReader = Nothing
        Try
            sNode = LCase(sNode)

            Dim updateVER As String 'VERSION FROM THE UPDATE SERVER
            Dim APPVER As String 'VERSION OF THIS SITE

            txtRead = New XmlTextReader(AppPath & "update.xml")
            txtRead.WhitespaceHandling = System.Xml.WhitespaceHandling.None

            txtRead.ReadToFollowing(sNode)
            updateVER = txtRead.ReadElementContentAsString
            txtRead.Close()

            txtRead = New XmlTextReader(AppPath & "version.xml")
            txtRead.WhitespaceHandling = System.Xml.WhitespaceHandling.None

            txtRead.ReadToFollowing(sNode)
            APPVER = txtRead.ReadElementContentAsString
            txtRead.Close()

            If CInt(updateVER) > CInt(APPVER) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            ' Closes the reader when an exception interrupts a read; after a normal path it is
            ' already closed.
            If txtRead IsNot Nothing Then
                txtRead.Close()
            End If
        End Try
    End Function

    Public sFriendlyName As String
    ''' <summary>
    ''' For example, "game.exe" becomes "game", used both as the process name and as the XML element
    ''' name. If the file is not in the base directory, the application ends.
    ''' </summary>
    Public Sub MenuClick(ByVal sExeName As String)
        Dim sExeNameNoExt As String = Replace(sExeName, ".exe", "")

        sExeLoad = sExeName

        If Not Dir(System.AppDomain.CurrentDomain.BaseDirectory & sExeName) = "" Then
            'Here we can check if the file exist and kill all processes running
            KillProcesses(sExeNameNoExt)
            ' While an update check is marked as running, the version comparison is skipped. The
            ' program starts directly with /startup, and End stops this menu process.
            If ReadCurrentStep() = "CheckUpdates" Then
                KillProcesses(sExeNameNoExt)
                Shell("""" & AppPath & sExeLoad & """ /startup", AppWinStyle.NormalFocus)
                End
            Else
                ' If an update exists, the installer worker runs. Otherwise the program is
                ' launched and the menu form is hidden.
                If IsUpdateAvailable(sExeNameNoExt) = True Then
                    'Here we can do something to update
                    frmMain.bWorkerInstaller.RunWorkerAsync()
                Else
                    'No update available, we can run the program
                    frmMain.bWorker.RunWorkerAsync()
                    KillProcesses(sExeNameNoExt)
                    Shell("""" & AppPath & sExeLoad & """ /startup", AppWinStyle.NormalFocus)
                    frmMain.Hide()
                End If
            End If
        Else
            End
        End If
    End Sub

    ''' <summary>
    ''' Sets the step to "CheckUpdates" for the duration of the download, so MenuClick skips version
    ''' comparison meanwhile. update.xml is always refreshed. version.xml is fetched only when
    ''' absent, so the local version record is never overwritten. The step returns to "Ready" on
    ''' success or failure, then End terminates the application.
    ''' </summary>
    Public Sub CheckForUpdate()
        Dim UpdateFile As String = "http://www.updates.example/private/update/update.xml"
        Dim VersionFile As String = "http://www.updates.example/private/update/version.xml"

        Dim client As New System.Net.WebClient

        Try
            WriteCurrentStep("CheckUpdates")
            client.DownloadFile(UpdateFile, AppPath & "update.xml")
            If Dir(AppPath & "version.xml") = "" Then
                client.DownloadFile(VersionFile, AppPath & "version.xml")
            End If
            WriteCurrentStep("Ready")
        Catch
            WriteCurrentStep("Ready")
        End Try

        End

    End Sub
End Module
