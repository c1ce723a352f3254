' Writes a SQL script of schema and data for every table whose name contains "BOT_" to a file
' named after the weekday in the application's Backup folder, using SQL Server Management Objects.
' BackupAsync queues Backup on the thread pool and returns at once. Errors during the backup are
' shown in a message box raised from that pool thread.
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.IO
Imports System.Threading


Public Class DataBackupHelper
    Public Shared Sub BackupAsync(Connection As DatabaseConnectionSettings)
        Try
            ' This Try only covers queuing the work item. Exceptions from Backup are caught inside
            ' Backup.
            ThreadPool.QueueUserWorkItem(Sub()
                                             Backup(Connection)
                                         End Sub)
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub Backup(Connection As DatabaseConnectionSettings)
        Try
            ' Nothing is done when no server name is configured.
            If Not Connection.GetServerAndInstanceName = "" Then
                Dim Folder = AppPath() & "Backup\"
                If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)

                ' The file is named by weekday, for example "Monday.txt". An existing file of the
                ' same name is removed first, and AppendToFile lets each table add to the new file.
                Dim Filename = DateTime.Today.DayOfWeek.ToString() + ".txt"
                If File.Exists(Folder & Filename) Then File.Delete(Folder & Filename)

                Dim Server As New Server(New ServerConnection(Connection.GetServerAndInstanceName, Connection.UserName, Connection.Password))
                Dim Database As Database = Server.Databases(Connection.GetDatabaseName)
                Dim Scripter As New ScriptingOptions()
                Scripter.ScriptData = True
                Scripter.ScriptSchema = True
                Scripter.FileName = Folder & Filename
                Scripter.EnforceScriptingOptions = True
                Scripter.IncludeHeaders = True
                Scripter.AppendToFile = True
                Scripter.Indexes = True
                Scripter.WithDependencies = True

                For Each t As Table In Database.Tables
                    ' ToUpper makes the match case-insensitive, and Contains matches anywhere in
                    ' the name, so "X_Bot_Y" is included.
                    If t.Name.ToUpper.Contains("BOT_") Then
                        t.EnumScript(Scripter)
                    End If
                Next

            End If
        Catch ex As Exception
            ' The box is shown on the pool thread, not the UI thread.
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
