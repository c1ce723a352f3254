''' <summary>
''' Extracts a zip archive into the folder that holds it and then deletes the archive. It can
''' download the archive first or run the work on a thread-pool thread. Both extracting paths go
''' through ExtractWithinFolder, which checks that every entry resolves inside the target folder
''' before anything is written, and then overwrites existing files. Exceptions are swallowed and
''' reported as False, and the asynchronous path discards even that result.
''' </summary>
Public Class ZipHelper


    Public Shared Function DownloadAndUnzip(ByVal URL As String, ByVal DesinationFileAndPath As String) As Boolean

        Dim ReturnValue As Boolean = False
        Dim Downloaded As Boolean = HttpHelper.DownloadFile(URL, DesinationFileAndPath)

        If Downloaded Then

            Try

                Using zip As New Ionic.Zip.ZipFile(DesinationFileAndPath)
                    ExtractWithinFolder(zip, System.IO.Path.GetDirectoryName(DesinationFileAndPath))
                End Using

                ' This line is reached only after extraction succeeds, so a failed or rejected
                ' archive stays on disk.
                System.IO.File.Delete(DesinationFileAndPath)

                ReturnValue = True

            Catch ex As Exception

            End Try

        End If

        Return ReturnValue

    End Function


    Public Shared Function Unzip(ByVal FileAndPath As String) As Boolean

        Dim ReturnValue As Boolean = False

        Try

            Using zip As New Ionic.Zip.ZipFile(FileAndPath)
                ExtractWithinFolder(zip, System.IO.Path.GetDirectoryName(FileAndPath))
            End Using

            System.IO.File.Delete(FileAndPath)

            ReturnValue = True

        Catch ex As Exception

        End Try

        Return ReturnValue

    End Function


    Private Shared Sub ExtractWithinFolder(ByVal zip As Ionic.Zip.ZipFile, ByVal TargetFolder As String)

        ' A bare file name gives an empty directory, which is mapped here to the current folder.
        ' The trailing separator keeps the prefix check exact: with base C:\data\, an entry
        ' resolving to C:\data2\x fails the check.
        Dim BaseFolder As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(TargetFolder), ".", TargetFolder))
        If Not BaseFolder.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString) Then
            BaseFolder &= System.IO.Path.DirectorySeparatorChar
        End If

        ' Every entry is checked before ExtractAll runs, so one bad entry means nothing is
        ' extracted.
        For Each Entry As Ionic.Zip.ZipEntry In zip
            Dim EntryPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(BaseFolder, Entry.FileName))
            If Not EntryPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New System.IO.IOException("Archive entry lies outside the target folder: " & Entry.FileName)
            End If
        Next

        zip.ExtractAll(TargetFolder, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)

    End Sub


    Public Shared Sub UnzipAsync(ByVal FileAndPath As String)

        Dim WorkItem As New Threading.WaitCallback(Function() Unzip(FileAndPath))

        System.Threading.ThreadPool.QueueUserWorkItem(WorkItem)

    End Sub

End Class
