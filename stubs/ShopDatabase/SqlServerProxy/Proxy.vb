' Part of the SQL Server host stand-in (see Program.vb): one connection from the ODBC driver is one connection to
' PostgreSQL; the driver's messages pass through, the SQL text of Query ('Q') and Parse ('P') messages rewritten.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class Proxy

    Private ReadOnly _ListenPort As Integer
    Private ReadOnly _ServerPort As Integer
    ' SQLSERVERPROXY_LOG=1 writes each rewritten query to standard error.
    Private Shared ReadOnly Logging As Boolean = Environment.GetEnvironmentVariable("SQLSERVERPROXY_LOG") = "1"

    Public Sub New(ListenPort As Integer, ServerPort As Integer)
        _ListenPort = ListenPort
        _ServerPort = ServerPort
    End Sub

    Public Sub Run()
        Dim Listener As New TcpListener(IPAddress.Loopback, _ListenPort)
        Listener.Start()
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(Client As TcpClient)
        Dim Server As TcpClient = Nothing
        Try
            Dim FromClient As NetworkStream = Client.GetStream()
            Dim Startup As Byte() = ReadStartup(FromClient)
            ' The driver may ask for TLS first; the stand-in speaks plain text only.
            Do While Startup.Length = 8 AndAlso (ReadInt32(Startup, 4) = 80877103 OrElse ReadInt32(Startup, 4) = 80877104)
                FromClient.WriteByte(AscW("N"c))
                Startup = ReadStartup(FromClient)
            Loop
            Dim Parameters As Dictionary(Of String, String) = StartupParameters(Startup)
            Dim Database As String = If(Parameters.ContainsKey("database"), Parameters("database"), Parameters("user"))
            Dim Names As Catalog = Catalog.ForDatabase(Database, _ServerPort)

            Server = New TcpClient("127.0.0.1", _ServerPort)
            Dim ToServer As NetworkStream = Server.GetStream()
            ToServer.Write(Startup, 0, Startup.Length)
            Dim Back As New Thread(Sub() Pump(Server, Client)) With {.IsBackground = True}
            Back.Start()

            Do
                Dim Type As Integer = FromClient.ReadByte()
                If Type < 0 Then Exit Do
                Dim Header As Byte() = ReadExactly(FromClient, 4)
                Dim Body As Byte() = ReadExactly(FromClient, ReadInt32(Header, 0) - 4)
                Dim IsDefinition As Boolean = False
                If Type = AscW("Q"c) Then
                    Dim Sql As String = ReadCString(Body, 0, Nothing)
                    IsDefinition = Catalog.ChangesNames(Sql)
                    Body = CString(TSqlTranslator.Translate(Sql, Names))
                ElseIf Type = AscW("P"c) Then
                    Dim Offset As Integer = 0
                    Dim Name As String = ReadCString(Body, 0, Offset)
                    Dim Sql As String = ReadCString(Body, Offset, Offset)
                    IsDefinition = Catalog.ChangesNames(Sql)
                    Dim Rest As Byte() = Body.Skip(Offset).ToArray()
                    Body = CString(Name).Concat(CString(TSqlTranslator.Translate(Sql, Names))).Concat(Rest).ToArray()
                End If
                If Logging AndAlso (Type = AscW("Q"c) OrElse Type = AscW("P"c)) Then Console.Error.WriteLine(ChrW(Type) & " " & Encoding.UTF8.GetString(Body).Replace(ChrW(0), " | "))
                Dim Message As New MemoryStream
                Message.WriteByte(CByte(Type))
                Message.Write(Int32Bytes(Body.Length + 4), 0, 4)
                Message.Write(Body, 0, Body.Length)
                ToServer.Write(Message.ToArray(), 0, CInt(Message.Length))
                If IsDefinition Then Names.Invalidate()
                If Type = AscW("X"c) Then Exit Do
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            Client.Close()
            If Server IsNot Nothing Then Server.Close()
        End Try
    End Sub

    Private Shared Sub Pump(Source As TcpClient, Target As TcpClient)
        Try
            Source.GetStream().CopyTo(Target.GetStream())
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            Target.Close()
        End Try
    End Sub

    Private Shared Function ReadStartup(Stream As Stream) As Byte()
        Dim Header As Byte() = ReadExactly(Stream, 4)
        Return Header.Concat(ReadExactly(Stream, ReadInt32(Header, 0) - 4)).ToArray()
    End Function

    Private Shared Function StartupParameters(Startup As Byte()) As Dictionary(Of String, String)
        Dim Parameters As New Dictionary(Of String, String)
        Dim Offset As Integer = 8
        Do While Offset < Startup.Length AndAlso Startup(Offset) <> 0
            Dim Key As String = ReadCString(Startup, Offset, Offset)
            Parameters(Key) = ReadCString(Startup, Offset, Offset)
        Loop
        Return Parameters
    End Function

    Friend Shared Function ReadExactly(Stream As Stream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Dim n As Integer = Stream.Read(Buffer, Done, Count - Done)
            If n <= 0 Then Throw New IOException("connection closed")
            Done += n
        Loop
        Return Buffer
    End Function

    Friend Shared Function ReadInt32(Bytes As Byte(), Offset As Integer) As Integer
        Return (CInt(Bytes(Offset)) << 24) Or (CInt(Bytes(Offset + 1)) << 16) Or (CInt(Bytes(Offset + 2)) << 8) Or Bytes(Offset + 3)
    End Function

    Friend Shared Function Int32Bytes(Value As Integer) As Byte()
        Return {CByte((Value >> 24) And 255), CByte((Value >> 16) And 255), CByte((Value >> 8) And 255), CByte(Value And 255)}
    End Function

    Friend Shared Function ReadCString(Bytes As Byte(), Offset As Integer, ByRef NextOffset As Integer) As String
        Dim EndAt As Integer = Array.IndexOf(Bytes, CByte(0), Offset)
        NextOffset = EndAt + 1
        Return Encoding.UTF8.GetString(Bytes, Offset, EndAt - Offset)
    End Function

    Friend Shared Function CString(Text As String) As Byte()
        Return Encoding.UTF8.GetBytes(Text).Concat({CByte(0)}).ToArray()
    End Function

End Class
