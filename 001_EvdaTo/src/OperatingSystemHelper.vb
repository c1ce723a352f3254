Imports System.Runtime.InteropServices
Imports System.Security.AccessControl

Public Class OperatingSystemHelper
    ''' <summary>
    ''' Lists only files directly in Path, not in subfolders, and returns an empty list when the
    ''' directory does not exist.
    ''' </summary>
    Public Shared Function GetAllFilesInDirectory(ByVal Path As String, ByVal GetFileNamesOnly As Boolean) As List(Of String)
        Dim Result As New List(Of String)
        If IO.Directory.Exists(Path) Then
            For Each FileName As String In IO.Directory.GetFiles(Path)
                If GetFileNamesOnly Then
                    Result.Add(IO.Path.GetFileName(FileName))
                Else : Result.Add(FileName) : End If
            Next
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Returns False only when creating the shortcut throws; an existing shortcut with the same
    ''' title, or no start-up folder at all, leaves it True without writing anything.
    ''' </summary>
    Public Shared Function AddShortCutToStartUp(ByVal SourceFileAndPath As String, ByVal Title As String) As Boolean
        Dim Result As Boolean = True
        Dim StartUpPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Startup)
        ' Falls back to the all-users start-up folder when the per-user one cannot be resolved.
        If StartUpPath = String.Empty Then StartUpPath = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
        If Not StartUpPath = String.Empty Then
            StartUpPath = Utilities.FormatPath(StartUpPath)
            Dim ShortCutFileAndPath As String = StartUpPath & Title & ".lnk"
            If Not IO.File.Exists(ShortCutFileAndPath) Then
                Try
                    Dim WshShell As IWshRuntimeLibrary.WshShell = New IWshRuntimeLibrary.WshShell
                    Dim ShortCut As IWshRuntimeLibrary.IWshShortcut = WshShell.CreateShortcut(ShortCutFileAndPath)
                    With ShortCut
                        .TargetPath = SourceFileAndPath
                        .WindowStyle = 1
                        .Description = Title
                        ' The ", 0" suffix picks the first icon embedded in the target file.
                        .IconLocation = SourceFileAndPath & ", 0"
                        .Arguments = String.Empty
                        .Save()
                    End With
                Catch ex As Exception : Result = False : End Try
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Kills every process whose name matches case-insensitively, after removing ".exe" because
    ''' process names exclude the extension. It returns False at the first process that cannot be
    ''' killed, leaving later matches running.
    ''' </summary>
    Public Shared Function KillProcess(ProcessName As String)
        If ProcessName.Contains(".exe") Then ProcessName = ProcessName.Replace(".exe", "")
        For Each p As Process In Process.GetProcesses
            If p.ProcessName.ToLower = ProcessName.ToLower Then
                Try
                    p.Kill()
                    p.WaitForExit(5000)
                    ' After WaitForExit, polls HasExited every 10 ms for at most 501 rounds, about
                    ' five more seconds, before moving to the next process.
                    Dim i As Integer = 0 : Do : p.Refresh() : i += 1 : Threading.Thread.Sleep(10) : Loop Until p.HasExited Or i > 500
                Catch : Return False : End Try
            End If
        Next
        Return True
    End Function
    Public Shared Function IsCurrentProcessRunningMultipleInstances() As Boolean
        ' The running instance counts itself, so more than one match means another copy exists;
        ' this relies on the process name equalling the assembly name.
        Return GetRunningProcessCount(My.Application.Info.AssemblyName) > 1
    End Function
    Public Shared Function IsProcessRunning(ProcessName As String) As Boolean
        Return GetRunningProcessCount(ProcessName) > 0
    End Function
    Public Shared Function GetRunningProcessCount(ProcessName As String) As Integer
        ' Like KillProcess, strips ".exe" and compares names ignoring case.
        Dim Result As Integer = 0 : If ProcessName.Contains(".exe") Then ProcessName = ProcessName.Replace(".exe", "")
        For Each p As Process In Process.GetProcesses
            If p.ProcessName.ToLower = ProcessName.ToLower Then Result += 1
        Next
        Return Result
    End Function
    Public Shared Sub KillOtherInstancesOfThisProcess()
        Try
            Dim CurrentProcess As Process = Process.GetCurrentProcess
            For Each p As Process In Process.GetProcesses
                ' Here names are compared exactly and the current process is skipped by Id; a
                ' failure on one process is ignored so the rest are still tried.
                If p.ProcessName = CurrentProcess.ProcessName Then
                    If Not p.Id = CurrentProcess.Id Then
                        Try
                            p.Kill()
                            p.WaitForExit(5000)
                            Dim i As Integer = 0 : Do : p.Refresh() : i += 1 : Threading.Thread.Sleep(10) : Loop Until p.HasExited Or i > 500
                        Catch : End Try
                    End If
                End If
            Next
        Catch ex As Exception : End Try
    End Sub
    Public Shared Sub RelaunchSelf()
        ' Nothing starts when the rebuilt path AppPath & AssemblyName & ".exe" does not exist,
        ' since LaunchProgram checks for the file first.
        LaunchProgram(GetCurrentApplicationFullPath())
    End Sub
    Public Shared Function GetCurrentApplicationFullPath() As String
        Return Utilities.AppPath() & My.Application.Info.AssemblyName & ".exe"
    End Function
    Public Shared Sub LaunchProgram(ByVal FullFileName As String)
        LaunchProgram(FullFileName, False)
    End Sub
    Public Shared Sub LaunchProgram(ByVal FullFileName As String, ByVal WaitExit As Boolean)
        LaunchProgram(FullFileName, WaitExit, String.Empty)
    End Sub
    Public Shared Sub LaunchProgram(ByVal FullFileName As String, ByVal WaitExit As Boolean, ByVal Arguments As String)
        DebugHelper.WriteLog("Launching: " & FullFileName)
        If IO.File.Exists(FullFileName) Then
            ' Arguments not already starting with a quote are wrapped in quotes, so a b becomes "a
            ' b" and reaches the program as one argument.
            If Arguments.Length > 0 AndAlso Not Arguments.Substring(0, 1) = Chr(34) Then Arguments = Chr(34) & Arguments & Chr(34)
            Dim p As New Process
            With p
                .StartInfo.FileName = FullFileName
                .StartInfo.UseShellExecute = False
                .StartInfo.Arguments = Arguments
                Try
                    .Start()
                Catch ex As Exception
                    Try
                        DebugHelper.WriteLog("Launch Error: " & ex.Message)
                        ' If the direct start throws, the same file is retried through the shell.
                        .StartInfo.UseShellExecute = True : .Start()
                    Catch ex2 As Exception
                        DebugHelper.WriteLog("Launch Error2: " & ex2.Message)
                        ' Clearing WaitExit keeps WaitForExit from being called on a process that
                        ' never started.
                        WaitExit = False
                    End Try
                End Try
                If WaitExit Then .WaitForExit()
            End With
        End If
    End Sub
    Public Shared Sub ExitApplication()
        ' Killing the current process ends it at once without running form closing handlers or
        ' Finally blocks; Application.Exit is used only if that kill throws.
        Try : Process.GetCurrentProcess.Kill() : Catch ex As Exception : Try : Application.Exit() : Catch : End Try : End Try
    End Sub
    Public Shared Sub LaunchWebsite(ByVal Url As String)
        ' Only strings beginning with lowercase http are passed on, and any failure to open them
        ' is ignored.
        If Url IsNot Nothing AndAlso Url.StartsWith("http") Then
            Try : Process.Start(Url) : Catch : End Try
        End If
    End Sub
    ''' <summary>
    ''' Adds an Allow rule for the Everyone group granting Modify and Synchronize on the directory,
    ''' inherited by its files and subfolders; returns False if reading or writing the access
    ''' control list throws.
    ''' </summary>
    Public Shared Function SetAdminPermissions(ByVal Path As String) As Boolean
        Dim Result As Boolean = True
        Try
            Dim DirectoryAccessControl As DirectorySecurity = IO.Directory.GetAccessControl(Path)
            Dim identity As New System.Security.Principal.SecurityIdentifier( _
                                                          System.Security.Principal.WellKnownSidType.WorldSid,
                                                          Nothing)
            Dim accessRule As FileSystemAccessRule = New FileSystemAccessRule(identity,
                    FileSystemRights.Modify Or FileSystemRights.Synchronize,
                    InheritanceFlags.ObjectInherit Or InheritanceFlags.ContainerInherit,
                    PropagationFlags.None,
                    AccessControlType.Allow)
            DirectoryAccessControl.AddAccessRule(accessRule)
            System.IO.Directory.SetAccessControl(Path, DirectoryAccessControl)
        Catch ex As Exception : Result = False : End Try
        Return Result
    End Function
    ''' <summary>
    ''' Builds user names from the last segment of each ProfileImagePath under the machine's
    ''' ProfileList key, so every profile folder there is listed, and returns an empty list if the
    ''' key cannot be opened.
    ''' </summary>
    Public Shared Function GetUsers(ByVal IncludeGuestAccount As Boolean) As List(Of String)
        Dim Result As New List(Of String)
        Dim keyLocation As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList"
        Using RegKey_ProfileList As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyLocation)
        If RegKey_ProfileList IsNot Nothing Then
            Dim subkeyNames() As String = RegKey_ProfileList.GetSubKeyNames()
            For Each skName As String In subkeyNames
                Using subKey As Microsoft.Win32.RegistryKey = RegKey_ProfileList.OpenSubKey(skName)
                    Dim value As String = CStr(subKey.GetValue("ProfileImagePath"))
                    Dim UserName As String = IO.Path.GetFileNameWithoutExtension(value)
                    Result.Add(UserName)
                End Using
            Next
            ' Guest is added once when requested, otherwise its first occurrence is removed,
            ' before the list is sorted.
            If IncludeGuestAccount Then
                If Not Result.Contains("Guest") Then Result.Add("Guest")
            Else : Result.Remove("Guest") : End If
            Result.Sort()
        End If
        End Using
        Return Result
    End Function
    Public Shared Function IsAdministrator() As Boolean
        Dim Result As Boolean = False
        Try
            Using WinIdentity As Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
                Dim WinPrincipal As Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(WinIdentity)
                ' Under UAC, a process running without elevation gets False even for a member of
                ' Administrators.
                Result = WinPrincipal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
            End Using
        Catch ex As Exception : End Try
        Return Result
    End Function
    Public Shared Function GetTempPath()
        Return GetTempPath("")
    End Function
    ''' <summary>
    ''' A non-empty SubfolderName is appended with a trailing backslash and created if missing, so
    ''' callers can write into it straight away.
    ''' </summary>
    Public Shared Function GetTempPath(SubfolderName As String)
        Dim Result As String = Utilities.FormatPath(System.IO.Path.GetTempPath())
        If Not SubfolderName = String.Empty Then
            Result = Result & SubfolderName & "\"
            If Not IO.Directory.Exists(Result) Then IO.Directory.CreateDirectory(Result)
        End If
        Return Result
    End Function
    Public Shared Sub ExecuteBatchCode(ByVal BatchCode As String)
        ' A GUID name keeps concurrent calls from overwriting each other's batch file.
        Dim BatchFileAndPath As String = GetTempPath() & System.Guid.NewGuid().ToString() & ".bat"
        IO.File.WriteAllText(BatchFileAndPath, BatchCode)
        ' Waiting for exit means the file is deleted only after the batch finishes; if both launch
        ' attempts fail, the wait is skipped and the file is deleted at once.
        OperatingSystemHelper.LaunchProgram(BatchFileAndPath, True)
        IO.File.Delete(BatchFileAndPath)
    End Sub
End Class
