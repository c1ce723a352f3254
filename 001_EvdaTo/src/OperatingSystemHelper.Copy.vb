Imports System.Drawing.Printing
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Newtonsoft.Json

Public Class OperatingSystemHelper
    Public Shared Function GetAllFilesInDirectory(Path As String, GetFileNamesOnly As Boolean) As List(Of String)
        Dim ReturnList As New List(Of String)

        If System.IO.Directory.Exists(Path) Then
            For Each file As String In System.IO.Directory.GetFiles(Path)
                If GetFileNamesOnly Then
                    ReturnList.Add(System.IO.Path.GetFileName(file))
                Else
                    ReturnList.Add(file)
                End If
            Next
        End If

        Return ReturnList
    End Function
    Public Shared Function AddShortCutToStartUp(SourceFileAndPath As String, Title As String) As Boolean
        Dim Result As Boolean = True

        Dim Start As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)

        If Start = String.Empty Then
            Start = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
        End If

        If Start <> String.Empty Then
            Start = FormatPath(Start)

            Dim ShortcutLocation As String = Start & Title & ".lnk"

            If Not File.Exists(ShortcutLocation) Then
                Try
                    Dim wsh As New IWshRuntimeLibrary.WshShell
                    Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut
                    MyShortcut = CType(wsh.CreateShortcut(ShortcutLocation), IWshRuntimeLibrary.IWshShortcut)

                    With MyShortcut
                        ' The target path of the program
                        .TargetPath = SourceFileAndPath
                        ' Open normal
                        .WindowStyle = 1
                        ' Description of the shortcut
                        .Description = Title
                        ' Location of the icon inside the target.
                        .IconLocation = SourceFileAndPath & ", 0"
                        ' Arguments if any are passed
                        .Arguments = String.Empty
                        ' Saves the new shortcut
                        .Save()
                    End With
                Catch ex As Exception
                    Result = False
                End Try
            End If
        End If

        Return Result
    End Function
    Public Shared Function KillProcess(ProcessName As String)
        If ProcessName.Contains(".exe") Then
            ProcessName = ProcessName.Replace(".exe", "")
        End If

        For Each myProcess As Process In Process.GetProcesses
            If myProcess.ProcessName.ToLower = ProcessName.ToLower Then
                Try
                    myProcess.Kill()
                    System.Threading.Thread.Sleep(100)
                    Do
                        If myProcess.HasExited Then
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    Return False
                End Try
            End If
        Next

        Return True
    End Function
    Public Shared Function IsCurrentProcessRunningMultipleInstances() As Boolean
        Return GetRunningProcessCount(My.Application.Info.AssemblyName) > 1
    End Function
    Public Shared Function IsProcessRunning(ProcessName As String) As Boolean
        Return GetRunningProcessCount(ProcessName) > 0
    End Function
    Public Shared Function GetRunningProcessCount(ProcessName As String) As Integer
        Dim Result As Integer = 0

        If ProcessName.Contains(".exe") Then
            ProcessName = ProcessName.Replace(".exe", "")
        End If

        For Each myProcess As Process In Process.GetProcesses
            If myProcess.ProcessName.ToLower = ProcessName.ToLower Then
                Result += 1
            End If
        Next

        Return Result
    End Function
    Public Shared Sub KillOtherInstancesOfThisProcess()
        Try
            Dim CurrentProcess As Process = Process.GetCurrentProcess

            For Each RunningProcess As Process In Process.GetProcesses()
                Try
                If RunningProcess.ProcessName = CurrentProcess.ProcessName Then
                    If RunningProcess.Id <> CurrentProcess.Id Then
                        RunningProcess.Kill()

                        Dim Attempts As Integer = 0

                        Do
                            Attempts += 1
                            System.Threading.Thread.Sleep(10)
                        Loop Until RunningProcess.HasExited Or Attempts > 500

                        Attempts += 0
                    End If
                End If
                Catch exKill As Exception
                    WriteLog("Kill Error: " & exKill.Message)
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub RelaunchSelf()
        LaunchProgram(GetCurrentApplicationFullPath())
    End Sub
    Public Shared Function GetCurrentApplicationFullPath() As String
        Return AppPath() & My.Application.Info.AssemblyName & ".exe"
    End Function
    Public Shared Sub LaunchProgram(FullFileName As String)
        LaunchProgram(FullFileName, False)
    End Sub
    Public Shared Sub LaunchProgram(FullFileName As String, WaitExit As Boolean)
        LaunchProgram(FullFileName, WaitExit, String.Empty)
    End Sub
    Public Shared Sub LaunchProgram(FullFileName As String, WaitExit As Boolean, Arguments As String)
        WriteLog("Launching: " & FullFileName)

        If System.IO.File.Exists(FullFileName) Then
            If Arguments.Length > 0 Then
                If Arguments.Substring(0, 1) <> """" Then
                    Arguments = """" & Arguments & """"
                End If
            End If

            Dim ProcessToLaunch As New Process
            ProcessToLaunch.StartInfo.FileName = FullFileName
            ProcessToLaunch.StartInfo.UseShellExecute = False
            ProcessToLaunch.StartInfo.Arguments = Arguments

            Try
                ProcessToLaunch.Start()
            Catch ex As Exception
                Try
                    WriteLog("Launch Error: " & ex.Message)
                    ProcessToLaunch.StartInfo.UseShellExecute = True
                    ProcessToLaunch.Start()
                Catch exNew As Exception
                    WriteLog("Launch Error2: " & exNew.Message)
                    WaitExit = False
                End Try
            End Try

            If WaitExit Then
                ProcessToLaunch.WaitForExit()
            End If
        End If
    End Sub
    Public Shared Sub ExitApplication()
        Try
            System.Diagnostics.Process.GetCurrentProcess().Kill()
        Catch ex As Exception
            Try
                Application.Exit()
            Catch ex2 As Exception

            End Try
        End Try
    End Sub
    Public Shared Sub LaunchWebsite(Url As String)
        If Not Url Is Nothing Then
            If Url.StartsWith("http") Then
                Try
                    System.Diagnostics.Process.Start(Url)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    Public Shared Function SetAdminPermissions(Path As String) As Boolean
        Dim Result As Boolean = True

        Try
            Dim Permissions As DirectorySecurity = Directory.GetAccessControl(Path)

            Dim Identifier As New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing)

            Permissions.AddAccessRule(New FileSystemAccessRule(Identifier,
                                                            FileSystemRights.ReadAndExecute Or
                                                            FileSystemRights.Modify Or
                                                            FileSystemRights.Write Or
                                                            FileSystemRights.Read Or
                                                            FileSystemRights.ExecuteFile Or
                                                            FileSystemRights.Delete,
                                                            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))

            Directory.SetAccessControl(Path, Permissions)
        Catch ex As Exception
            Result = False
        End Try

        Return Result
    End Function
    Public Shared Function GetUsers(IncludeGuestAccount As Boolean) As List(Of String)
        Dim Result As New List(Of String)

        Dim key As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList")

        If key IsNot Nothing Then
            For Each user In key.GetSubKeyNames
                Using subKey As RegistryKey = key.OpenSubKey(user)
                    Dim profilePath As String = CStr(subKey.GetValue("ProfileImagePath"))
                    Dim userName As String = System.IO.Path.GetFileNameWithoutExtension(profilePath)
                    Result.Add(userName)
                End Using
            Next

            If IncludeGuestAccount Then
                If Not Result.Contains("Guest") Then
                    Result.Add("Guest")
                End If
            Else
                Result.Remove("Guest")
            End If

            Result.Sort()
            key.Close()
        End If

        Return Result
    End Function
    Public Shared Function IsAdministrator() As Boolean
        Dim Results As Boolean = False

        Try
            Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim principal = New WindowsPrincipal(identity)
                Results = principal.IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch
        End Try

        Return Results
    End Function
End Class
