' Part of the web stand-in (see Server.vb): `mono WebStandIn.exe <port> <rootFolder>` runs it until it is stopped.
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: WebStandIn.exe <port> <rootFolder>")
            Environment.Exit(2)
        End If
        Dim server As Server = Server.Start(CInt(args(0)), args(1))
        Console.WriteLine("Web stand-in on 127.0.0.1:" & server.Port & ", files from " & server.RootFolder)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
