Imports System.Management
Imports System.IO
Imports System.Xml
Imports System.Net
Module modMenu
  Public AppPath As String = System.AppDomain.CurrentDomain.BaseDirectory
  Public httpAddress As String = "http://www.updates.example/"
  Public ftpFolder As String
  Public DownloadChannel As String = "update"
  Public sExeLoad, sFriendlyName As String
  Public sCMD() As String
  Public bDownloadingUpdateCheck As Boolean
  Public LogFileName As String = "log.txt"

  Sub WriteCurrentStep(ByVal sText As String)
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function adds the current status of where we are in the process when run
    '       to help detect problems we run into. By acknowledging what step we're on we can run 
    '       through the file to see where it stopped.
    '
    '
    ' ****************************************************************************************************
    Try
      Dim outFile As New StreamWriter(AppPath & "log.txt")

      outFile.Write(sText)
      outFile.Close()

    Catch
    End Try
  End Sub

  Function ReadCurrentStep() As String
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function reads the string located in the log.txt file, which represents
    '       where the program is at in its routine
    '
    '
    ' ****************************************************************************************************    
    Try
      'Check if log.txt file exists
      If Not File.Exists(AppPath & "log.txt") Then
        WriteCurrentStep("Ready")
      End If

      Dim inFile As New StreamReader(AppPath & "log.txt")

      Dim lineOfText As String = ""

      lineOfText = inFile.ReadLine
      inFile.Close()

      Return lineOfText
    Catch ex As Exception
      Return ""
    End Try
  End Function

  Public Sub KillProcesses(ByVal sProcessName As String)
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function makes sure the process itself is not currently running by
    '       killing it. Every once in a while we do utilize force handling, however,
    '       we can't force delete open EXE files.
    '
    ' ****************************************************************************************************
    Dim batchFile As String
    batchFile = sProcessName.Replace(".exe", "")
    batchFile = batchFile & ".bat"
    'First instantiate the fileexist variable
    Dim FileExist As Boolean = File.Exists(AppPath & batchFile)
    'Then check its existence
    If FileExist = True Then
      Shell(AppPath & batchFile, AppWinStyle.Hide, True)
    End If

    KillProcessByName(sProcessName & ".exe")
  End Sub

  Public Function KillProcessByName(ByVal processName As String, _
          Optional ByVal currentUserOnly As Boolean = True) As Boolean
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function actually kills the process that you request of it.
    '
    '
    ' ****************************************************************************************************
    Dim allKilled As Boolean = True
    Try
      Dim currentUserName As String = Nothing
      If currentUserOnly Then
        Dim identity = System.Security.Principal.WindowsIdentity.GetCurrent()
        currentUserName = identity.Name
      End If
      Dim safeName As String = If(processName, "").Replace("\", "\\").Replace("'", "\'")
      Dim searcher As New ManagementObjectSearcher( _
          String.Format("Select * from Win32_Process where Name='{0}'", safeName))
      Dim processList = searcher.Get()
      If processList.Count = 0 Then Return False
      For Each item In processList
        Try
          Dim moProcess = DirectCast(item, ManagementObject)
          Dim pid = Convert.ToInt32(moProcess("ProcessId"))
          Dim process As Process = Process.GetProcessById(pid)
          If currentUserOnly Then
            Dim param(1) As Object
            moProcess.InvokeMethod("GetOwner", param)
            Dim userName As String = CStr(param(0))
            Dim domain As String = CStr(param(1))
            If Not String.IsNullOrEmpty(domain) Then
              userName = String.Format("{0}\{1}", domain, userName)
            End If
            If String.CompareOrdinal(userName, currentUserName) = 0 Then
              process.Kill()
            End If
          Else
            process.Kill()
          End If
        Catch ex As ArgumentException
          'The process has already exited
        Catch ex As Exception
          allKilled = False
        End Try
      Next
    Catch ex As Exception
      Return False
    End Try
    Return allKilled
  End Function

  Public Sub CheckStatus()
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function watches the processes currently running on the system to
    '       try and ensure there is not more than one bot running at any given time.
    '       It also assures that the update routines do not build up files in the folder
    '       if they are run by mistake. it also makes sure that the current process is set to 
    '       READY and ready for updating
    '
    '
    ' ****************************************************************************************************
    Dim iProcessCount As Integer = 0

    For Each p As System.Diagnostics.Process In _
        System.Diagnostics.Process.GetProcesses()
      Try
        If LCase(p.ProcessName) = LCase("lanvilia") Then
          iProcessCount = iProcessCount + 1
        End If
      Catch ex As InvalidOperationException
      End Try
    Next

    'Ready, keep it.
    If iProcessCount < 2 Then
      If Not ReadCurrentStep() = "Ready" Then
        WriteCurrentStep("Ready")
      End If

      Try
        Dim infoReader As System.IO.FileInfo
        infoReader = New System.IO.FileInfo(AppPath & "update.xml")
        If infoReader.Length = 0 Then
          File.Delete(AppPath & "update.xml")
        End If
      Catch
      End Try
    End If
  End Sub

  Public Sub ChangeCurrentVersion(ByVal sNode As String)
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function changes the current value of the version of the program to be used
    '       to check against an update. 
    '
    '
    ' ****************************************************************************************************

    Try
      sNode = LCase(sNode)

      Dim nNewVersion As String
      Dim currentXmlNode As XmlNode

      Using reader As New XmlTextReader(AppPath & "update.xml")
        reader.XmlResolver = Nothing
        reader.WhitespaceHandling = WhitespaceHandling.None
        reader.ReadToFollowing(sNode)
        nNewVersion = reader.ReadElementContentAsString
      End Using

      'setup the document from the update url to find the value
      Dim nXMLDocument = New Xml.XmlDocument
      nXMLDocument.XmlResolver = Nothing
      'read the document
      nXMLDocument.Load(AppPath & "version.xml")
      'get the node
      currentXmlNode = nXMLDocument.SelectSingleNode("/version/" & sNode)
      'change the new version's value
      currentXmlNode.InnerText = nNewVersion
      'save
      nXMLDocument.Save(AppPath & "version.xml")
    Catch
    End Try

  End Sub

  Public Function IsUpdateAvailable(ByVal sNode As String) As Boolean
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function checks to see if an update is available and returns true if so
    '       or false if an update isn't available.
    '
    '
    ' ****************************************************************************************************
    Try
      sNode = LCase(sNode)
      Dim nNewVersion, nCurrentVersion As String

      'get new version number
      Using updateReader As New XmlTextReader(AppPath & "update.xml")
        updateReader.XmlResolver = Nothing
        updateReader.WhitespaceHandling = WhitespaceHandling.None
        updateReader.ReadToFollowing(sNode)
        nNewVersion = updateReader.ReadElementContentAsString
      End Using

      'get current version number
      Using versionReader As New XmlTextReader(AppPath & "version.xml")
        versionReader.XmlResolver = Nothing
        versionReader.WhitespaceHandling = WhitespaceHandling.None
        versionReader.ReadToFollowing(sNode)
        nCurrentVersion = versionReader.ReadElementContentAsString
      End Using

      frmUpdate.NewVersion = (nNewVersion)

      'Compare new version vs current version
      If CInt(nNewVersion) > CInt(nCurrentVersion) Then
        Return True
      End If

    Catch ex As Exception
    End Try
    Return False
  End Function

  Sub MenuClick(ByVal sExeName As String)
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This is the main menu click function. It's responsible for which button loads
    '       what application and whether to check for updates.
    '
    '
    ' ****************************************************************************************************
    Dim sExeNameNoEXE As String
    sExeNameNoEXE = Replace(sExeName, ".exe", "")
    sExeLoad = sExeName

    Dim FileExist As Boolean = Not Dir(AppDomain.CurrentDomain.BaseDirectory & sExeName) = ""
    If FileExist = True Then
      KillProcesses(sExeNameNoEXE)
      If ReadCurrentStep() = "CheckUpdates" Then
        KillProcesses(sExeNameNoEXE)
        Try
          If UBound(sCMD) > 0 Then
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeName & " " & sCMD(1), AppWinStyle.NormalFocus)
          Else
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeName, AppWinStyle.NormalFocus)
          End If
        Catch
          ' Create a new instance of Process.
          Dim exeProcess As New System.Diagnostics.Process()

          ' Set the process start info.
          With exeProcess
            ' Set not to use the operating system shell.
            .StartInfo.UseShellExecute = False
            .StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & sExeName
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            .Start()
          End With
        End Try

        End
      ElseIf IsUpdateAvailable(sExeNameNoEXE) Then
        frmUpdate.panAsk.BringToFront()
        frmUpdate.ShowDialog()
      Else
        KillProcesses(sExeNameNoEXE)
        Try
          If UBound(sCMD) > 0 Then
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeName & " " & sCMD(1), AppWinStyle.NormalFocus)
          Else
            Shell(AppDomain.CurrentDomain.BaseDirectory & sExeName, AppWinStyle.NormalFocus)
          End If
        Catch
          ' Create a new instance of Process.
          Dim exeProcess As New System.Diagnostics.Process()

          ' Set the process start info.
          With exeProcess
            ' Set not to use the operating system shell.
            .StartInfo.UseShellExecute = False
            .StartInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & sExeName
            .StartInfo.WindowStyle = ProcessWindowStyle.Normal
            .Start()
          End With
        End Try
        frmMain.Hide()
        frmMain.bWorker.RunWorkerAsync()
      End If
    Else
      MsgBox("Please call 555-0100 to license this product!", MsgBoxStyle.OkOnly, "Sample Software")
    End If
  End Sub

  Sub CheckForUpdate()
    ' ****************************************************************************************************
    '
    '
    '   PURPOSE:
    '       This function checks for an update online and downloads the update.xml file so that
    '       we can compare values to determine if updates are available.
    '
    '
    ' ****************************************************************************************************
    Dim downloadUpdateXML As String = "http://www.updates.example/private/" & DownloadChannel & "/update.xml"
    Dim downloadVersionXML As String = "http://www.updates.example/private/" & DownloadChannel & "/version.xml"
    Dim client As New WebClient
    Try
      WriteCurrentStep("CheckUpdates")
      'We must refresh the update file to get the most current information
      client.DownloadFile(downloadUpdateXML, AppPath & "update.xml")
      If Dir(AppPath & "version.xml") = "" Then
        client.DownloadFile(downloadVersionXML, AppPath & "version.xml")
      End If
      WriteCurrentStep("Ready")
    Catch
      WriteCurrentStep("Ready")
    End Try
    End
  End Sub
End Module
