' Stands in for the SQL Server hosts of the shop programs' SQL Server backends: the DSNs of those backends
' point here, and every query arrives in SQL Server's dialect over PostgreSQL's wire protocol from the ODBC driver.
' It is rewritten to PostgreSQL's dialect (TSqlTranslator) and sent on to this machine's PostgreSQL.
' Usage: SqlServerProxy.exe <listen port> <PostgreSQL port>
Public Module Program

    Public Sub Main(args As String())
        Dim ListenPort As Integer = If(args.Length > 0, CInt(args(0)), 14330)
        Dim ServerPort As Integer = If(args.Length > 1, CInt(args(1)), 5432)
        Dim Listener As New Proxy(ListenPort, ServerPort)
        Listener.Run()
    End Sub

End Module
