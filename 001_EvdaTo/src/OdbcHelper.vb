Imports EvdaTo.Win32Helper

Public Class OdbcHelper
    ''' <summary>
    ''' Each attribute is a key=value pair ended by Chr(0), concatenated into one string, and the
    ''' driver name selects which installed ODBC driver receives them.
    ''' </summary>
    Public Shared Sub CreateSQLServerODBC(ByVal OdbcName As String, ByVal Server As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String)
        SQLConfigDataSourceW(0, 4, "SQL Server", "DSN=" & OdbcName & Chr(0) & "Description=Connector" & Chr(0) & "Trusted_Connection=No" & Chr(0) & "Server=" & Server & Chr(0) & "Database=" & Database & Chr(0))
    End Sub
    Public Shared Sub CreateAccessODBC(ByVal OdbcName As String, ByVal Database As String)
        SQLConfigDataSourceW(0, 4, "Microsoft Access Driver (*.MDB)", "DSN=" & OdbcName & Chr(0) & "DBQ=" & Database & Chr(0))
    End Sub
    Public Shared Sub CreateAccessODBC(ByVal OdbcName As String, ByVal Database As String, ByVal Password As String)
        SQLConfigDataSourceW(0, 4, "Microsoft Access Driver (*.MDB)", "DSN=" & OdbcName & Chr(0) & "DBQ=" & Database & Chr(0) & "pwd=" & Password & Chr(0))
    End Sub
    Public Shared Sub CreateFireBirdODBC(ByVal OdbcName As String, ByVal Database As String, ByVal UserName As String, ByVal Password As String)
        ' A UNC path such as \\srv\data\x.fdb becomes server:path form: the text between the
        ' leading backslashes and the next one (srv) is the server, and the rest (\data\x.fdb)
        ' gets \SOLDEMEX prefixed unless it already contains that folder in any case, giving
        ' srv:c:\SOLDEMEX\data\x.fdb.
        If Database.StartsWith("\\") AndAlso Database.IndexOf("\", 2) > 0 Then
            Dim ServerName As String = Database.Substring(2, Database.IndexOf("\", 2) - 2)
            Dim DatabaseName As String = Database.Substring(Database.IndexOf("\", 2), Database.Length - Database.IndexOf("\", 2))
            If Not DatabaseName.ToLower.Contains("\soldemex") Then DatabaseName = "\SOLDEMEX" & DatabaseName
            Database = ServerName & ":c:" & DatabaseName
        End If
        Dim ODBC_CLIENT As String = "DSN=" & OdbcName & Chr(0) & "Client=" & Chr(0)
        Dim ODBC_DATABASE_AND_USER As String = "Dbname=" & Database & Chr(0) & "User=" & UserName & Chr(0) & "Password=" & Password & Chr(0)
        Dim ODBC_OTHER_PARAMETERS As String = "CHARSET=NONE" & Chr(0) & "PAGESIZE=8192" & Chr(0) & "DIALECT=1" & Chr(0)

        ' The driver counts as installed when its folder under Program Files (x86) exists;
        ' otherwise the installer in the Install folder is used, downloaded first if it is absent.
        If Not IO.Directory.Exists(Utilities.FormatPath(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)) & "Firebird\Firebird_ODBC") Then
            Dim FireBirdODBC As String = Utilities.AppPath() & "Install\firebird_odbc.exe"
            If Not IO.File.Exists(FireBirdODBC) Then
                If Not IO.Directory.Exists(Utilities.AppPath() & "\Install\") Then IO.Directory.CreateDirectory(Utilities.AppPath() & "\Install\")
                Dim wd As WaitingDialog = New WaitingDialog("Downloading Framework. . .") : wd.Show()
                HttpHelper.DownloadFile("https://downloads.example/files/firebird_odbc.exe", FireBirdODBC)
                wd.Close()
            End If
            If IO.File.Exists(FireBirdODBC) Then
                ' Shell waits for the installer to exit, so the DSN is created only after it
                ' finishes; if launching fails the user is told and the DSN call below still runs.
                Try : Shell("""" & FireBirdODBC & """", AppWinStyle.NormalFocus, True) : Catch : Dialogs.ShowMessageBox("ERROR: Cannot launch the required firebird_odbc.exe installation, please run it manually before proceeding.") : End Try
            End If
        End If

        SQLConfigDataSourceW(0, 4, "Firebird/InterBase(r) driver", ODBC_CLIENT & ODBC_DATABASE_AND_USER & ODBC_OTHER_PARAMETERS)
    End Sub
End Class
