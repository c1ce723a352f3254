Public Class OdbcHelper
    Public Shared Sub CreateSQLServerODBC(OdbcName As String, Server As String, Database As String, UserName As String, Password As String)
        Win32Helper.SQLConfigDataSourceW(0, 4, "SQL Server", "DSN=" & OdbcName & Chr(0) &
                        "Description=BOT" & Chr(0) &
                        "Trusted_Connection=" & "No" & Chr(0) &
                        "Server=" & Server & Chr(0) &
                        "Database=" & Database & Chr(0))
    End Sub
    Public Shared Sub CreateAccessODBC(OdbcName As String, Database As String)
        Win32Helper.SQLConfigDataSourceW(0, 4, "Microsoft Access Driver (*.MDB)", "DSN=" & OdbcName & Chr(0) &
                        "DBQ=" & Database & Chr(0))
    End Sub
    Public Shared Sub CreateAccessODBC(OdbcName As String, Database As String, Password As String)
        Win32Helper.SQLConfigDataSourceW(0, 4, "Microsoft Access Driver (*.MDB)", "DSN=" & OdbcName & Chr(0) &
                        "DBQ=" & Database & Chr(0) &
                        "pwd=" & Password & Chr(0))
    End Sub
    Public Shared Sub CreateFireBirdODBC(OdbcName As String, Database As String, UserName As String, Password As String)
        If Database.StartsWith("\\") Then
            If Database.IndexOf("\", 2) > 0 Then
                Dim Server As String = Database.Substring(2, Database.IndexOf("\", 2) - 2)

                Dim Path As String = Database.Substring(Database.IndexOf("\", 2), Database.Length - Database.IndexOf("\", 2))

                If Not Path.ToLower.Contains("\soldemex") Then
                    Path = "\SOLDEMEX" & Path
                End If

                Database = Server & ":c:" & Path
            End If
        End If

        If Not System.IO.Directory.Exists(FormatPath(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)) & "Firebird\Firebird_ODBC") Then
            Dim FireBirdPath As String = AppPath() & "Install\firebird_odbc.exe"

            If Not IO.File.Exists(FireBirdPath) Then

                If Not System.IO.Directory.Exists(AppPath() & "\Install\") Then
                    System.IO.Directory.CreateDirectory(AppPath() & "\Install\")
                End If

                Dim DownloadForm As New WaitingDialog("Downloading Framework. . .")
                DownloadForm.Show()
                HttpHelper.DownloadFile("https://downloads.example/files/firebird_odbc.exe", FireBirdPath)
                DownloadForm.Close()
            End If

            If IO.File.Exists(FireBirdPath) Then
                Try
                    Shell("""" & FireBirdPath & """", AppWinStyle.NormalFocus, True)
                Catch
                    ShowMessageBox("ERROR: Cannot launch the required firebird_odbc.exe installation, please run it manually before proceeding.")
                End Try
            End If

        End If

        Win32Helper.SQLConfigDataSourceW(0, 4, "Firebird/InterBase(r) driver", "DSN=" & OdbcName & Chr(0) &
                        "Client=" & Chr(0) &
                        "Dbname=" & Database & Chr(0) &
                        "User=" & UserName & Chr(0) &
                        "Password=" & Password & Chr(0) &
                        "CHARSET=NONE" & Chr(0) &
                        "PAGESIZE=8192" & Chr(0) &
                        "DIALECT=1" & Chr(0))
    End Sub
End Class
