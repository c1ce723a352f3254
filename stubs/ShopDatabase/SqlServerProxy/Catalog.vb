' Part of the SQL Server host stand-in (see Program.vb). SQL Server matches table and column names whatever their
' case and keeps the case they were created with; this reads the names a PostgreSQL database holds (tables, views,
' columns, schemas), so a name written in any case is sent in the case it was created with. It logs in as the role
' "shopproxy", which setup.sh lets in from 127.0.0.1 without a password.
Imports System.Net.Sockets

Public Class Catalog

    Private Shared ReadOnly _Catalogs As New Dictionary(Of String, Catalog)
    Private ReadOnly _Database As String
    Private ReadOnly _ServerPort As Integer
    Private _Names As Dictionary(Of String, String)
    Private _Exact As HashSet(Of String)

    Private Const NamesSql As String = "SELECT n.nspname FROM pg_namespace n WHERE n.nspname NOT LIKE 'pg\_%'
UNION ALL SELECT c.relname FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE c.relkind IN ('r','v','m','p','f') AND n.nspname NOT LIKE 'pg\_%'
UNION ALL SELECT a.attname FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace WHERE a.attnum > 0 AND NOT a.attisdropped AND c.relkind IN ('r','v','m','p','f') AND n.nspname NOT LIKE 'pg\_%'"

    Private Sub New(Database As String, ServerPort As Integer)
        _Database = Database
        _ServerPort = ServerPort
    End Sub

    Public Shared Function ForDatabase(Database As String, ServerPort As Integer) As Catalog
        SyncLock _Catalogs
            If Not _Catalogs.ContainsKey(Database) Then _Catalogs(Database) = New Catalog(Database, ServerPort)
            Return _Catalogs(Database)
        End SyncLock
    End Function

    ''' <summary>True for SQL that may create, rename or drop a name.</summary>
    Public Shared Function ChangesNames(Sql As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(Sql, "\b(CREATE|ALTER|DROP|sp_rename)\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Public Sub Invalidate()
        SyncLock Me
            _Names = Nothing
        End SyncLock
    End Sub

    ''' <summary>The name as the database holds it, or Nothing when it holds no such name in any case.</summary>
    Public Function Resolve(Name As String) As String
        SyncLock Me
            If _Names Is Nothing Then Load()
            If _Exact.Contains(Name) Then Return Name
            Dim Found As String = Nothing
            If _Names.TryGetValue(Name, Found) Then Return Found
            Return Nothing
        End SyncLock
    End Function

    Private Sub Load()
        _Names = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _Exact = New HashSet(Of String)(StringComparer.Ordinal)
        Try
            For Each Name As String In Query(NamesSql)
                _Exact.Add(Name)
                If Not _Names.ContainsKey(Name) Then _Names.Add(Name, Name)
            Next
        Catch ex As Exception
            Console.Error.WriteLine("SqlServerProxy: names of " & _Database & " not read: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Runs one query over PostgreSQL's simple query protocol and gives the first column of each row.</summary>
    Private Function Query(Sql As String) As List(Of String)
        Dim Values As New List(Of String)
        Using Connection As New TcpClient("127.0.0.1", _ServerPort)
            Dim Stream As NetworkStream = Connection.GetStream()
            Dim Startup As Byte() = New Byte() {0, 3, 0, 0}.Concat(Proxy.CString("user")).Concat(Proxy.CString("shopproxy")) _
                .Concat(Proxy.CString("database")).Concat(Proxy.CString(_Database)).Concat({CByte(0)}).ToArray()
            Stream.Write(Proxy.Int32Bytes(Startup.Length + 4), 0, 4)
            Stream.Write(Startup, 0, Startup.Length)
            ReadUntilReady(Stream, Values)
            Dim Body As Byte() = Proxy.CString(Sql)
            Stream.WriteByte(AscW("Q"c))
            Stream.Write(Proxy.Int32Bytes(Body.Length + 4), 0, 4)
            Stream.Write(Body, 0, Body.Length)
            ReadUntilReady(Stream, Values)
            Stream.Write({AscW("X"c), 0, 0, 0, 4}.Select(Function(b) CByte(b)).ToArray(), 0, 5)
        End Using
        Return Values
    End Function

    Private Shared Sub ReadUntilReady(Stream As NetworkStream, Values As List(Of String))
        Do
            Dim Type As Char = ChrW(Stream.ReadByte())
            Dim Body As Byte() = Proxy.ReadExactly(Stream, Proxy.ReadInt32(Proxy.ReadExactly(Stream, 4), 0) - 4)
            Select Case Type
                Case "R"c
                    If Proxy.ReadInt32(Body, 0) <> 0 Then Throw New IOException("role shopproxy must log in without a password")
                Case "E"c
                    Throw New IOException(Encoding.UTF8.GetString(Body).Replace(ChrW(0), " "))
                Case "D"c
                    Dim Length As Integer = Proxy.ReadInt32(Body, 2)
                    If Length >= 0 Then Values.Add(Encoding.UTF8.GetString(Body, 6, Length))
                Case "Z"c
                    Return
            End Select
        Loop
    End Sub

End Class
