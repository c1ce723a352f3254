' Stands in for the programs the launchers start (messaging.exe, CallerID.exe, SytaTo.exe): copied under such a name, it
' appends "<its file name> <arguments>" to started.txt in its own folder and exits.
Module Program
    Sub Main(args As String())
        Dim exePath As String = Reflection.Assembly.GetEntryAssembly().Location
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(exePath), "started.txt"),
                           Path.GetFileName(exePath) & " " & String.Join(" ", args) & Environment.NewLine)
    End Sub
End Module
