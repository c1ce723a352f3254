Imports Microsoft.Win32

Public Class WebBrowserControlEmulation
    Private Const InternetExplorerRootKey As String = "Software\Microsoft\Internet Explorer"
    Private Const BrowserEmulationKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"

    Public Shared Function ProgramName() As String
        ' Only the executable's file name, e.g. "App.exe", is used as the registry value name.
        Return IO.Path.GetFileName(IO.Path.GetFileName(Reflection.Assembly.GetEntryAssembly.Location))
    End Function

    ''' <summary>
    ''' Gets the major version of the installed Internet Explorer.
    ''' </summary>
    ''' <returns>Major version number of installed Internet Explorer or zero on error.</returns>
    Public Shared Function GetInstalledIEmajorVersion() As Integer
        Dim ieVer As Integer = 0
        Try
            Using rkInternetExplorer As RegistryKey = Registry.LocalMachine.OpenSubKey(InternetExplorerRootKey)
            If rkInternetExplorer IsNot Nothing Then
                ' svcVersion takes precedence. Version is used only when svcVersion is absent.
                Dim ieRawVer As Object = If(rkInternetExplorer.GetValue("svcVersion", Nothing), rkInternetExplorer.GetValue("Version", Nothing))
                If ieRawVer IsNot Nothing Then
                    Dim ieVerStr As String = ieRawVer.ToString()
                    Dim firstPeriod As Integer = ieVerStr.IndexOf("."c)
                    If firstPeriod <> -1 Then
                        ' "11.0.9600" gives 11. A value with no period, or a failed parse, leaves
                        ' 0.
                        Integer.TryParse(ieVerStr.Substring(0, firstPeriod), ieVer)
                    End If
                End If
            End If
            End Using
        Catch ex As System.Security.SecurityException
        Catch ex As UnauthorizedAccessException
        End Try
        Return ieVer
    End Function

    Public Shared Function GetReportProBrowserEmulationVersion() As Integer
        Dim browserEmulationStartVersion As Integer = 0
        Try
            Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(BrowserEmulationKey, False)
            If regKey IsNot Nothing Then
                ' A missing value makes GetValue return Nothing, so ToString throws and the Catch
                ' returns 0.
                Integer.TryParse(regKey.GetValue(ProgramName()).ToString(), browserEmulationStartVersion)
            End If
            End Using
        Catch ex As Exception
        End Try
        Return browserEmulationStartVersion
    End Function

    ''' <summary>
    ''' Tests if application runs in a system version that can set the WebBrowser Control Emulation mode, and sets the emulation version.
    ''' </summary>
    ''' <returns>Whether browser emulation registry key for this application exists or was created and the emulation is set to at least the highest possible (for this WebBrowser Control).</returns>
    Public Shared Function SetWebbrowserEmulation() As Boolean
        Dim browserEmulationSet As Boolean = False
        Dim ieVer As Integer = GetInstalledIEmajorVersion()
        ' Major version 11 becomes 11000, the emulation value that is written.
        ieVer *= 1000
        Dim browserEmulationStartVersion As Integer = GetReportProBrowserEmulationVersion()

        ' Writes only for IE 9 or later, and only when the stored value is lower. An equal or
        ' higher stored value is left as it is.
        If ieVer >= 9000 AndAlso browserEmulationStartVersion < ieVer Then
            Try
                ' This is under HKCU, so it applies to the current user only and needs no
                ' elevation.
                Dim regKey As RegistryKey = Registry.CurrentUser.OpenSubKey(BrowserEmulationKey, True)
                If regKey Is Nothing Then
                    ' CreateSubKey creates any missing parent keys along the path.
                    Registry.CurrentUser.CreateSubKey(BrowserEmulationKey).Close()
                    regKey = Registry.CurrentUser.OpenSubKey(BrowserEmulationKey, True)
                End If
                Using regKey
                    regKey.SetValue(ProgramName(), ieVer, RegistryValueKind.DWord)
                End Using
                browserEmulationSet = True
            Catch ex As System.Security.SecurityException
            Catch ex As UnauthorizedAccessException
            End Try
        ElseIf browserEmulationStartVersion >= 9000 Then
            browserEmulationSet = True
        End If

        Return browserEmulationSet
    End Function
End Class
