Imports Newtonsoft.Json

''' <summary>
''' Every call opens its own connection and disposes it before returning. Instances hold no open
''' connection, and the stored settings alone choose the provider.
''' </summary>
Public Class DatabaseConnectionManager

    Private _ConnectionInfo As DatabaseConnectionSettings
    ''' <summary>
    ''' Caps the ODBC lost-connection retries in FillDataSet. Each retry is a recursive call, so up
    ''' to 100 fills run in nested frames. The next call then returns an empty DataSet with no
    ''' error.
    ''' </summary>
    Const MAX_RETRY_ATTEMPTS As Integer = 100

    Public Sub New(ConnectionInfo As DatabaseConnectionSettings)
        _ConnectionInfo = ConnectionInfo
    End Sub

    Public ReadOnly Property ConnectionSettings As DatabaseConnectionSettings
        Get
            Return _ConnectionInfo
        End Get
    End Property

    ''' <summary>
    ''' Opens and closes a connection to test the settings. Any exception, such as a bad string or
    ''' an unreachable server, yields False instead of propagating.
    ''' </summary>
    Public Function IsValidConnection() As Boolean

        Dim Valid As Boolean = True

        Try
            Select Case _ConnectionInfo.ConnectionType
                Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                    Using cn As New System.Data.SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                        cn.Open()
                        cn.Close()
                    End Using
                Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                    Using cn As New System.Data.Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                        cn.Open()
                        cn.Close()
                    End Using
                Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                    Using cn As New System.Data.OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                        cn.Open()
                        cn.Close()
                    End Using
            End Select

        Catch ex As Exception
            Valid = False
        End Try

        Return Valid

    End Function

    Public Function FillDataSet(SQL As String) As DataSet
        Return FillDataSet(SQL, _ConnectionInfo.ConnectionString, 0)
    End Function

    ''' <summary>
    ''' The provider always comes from the stored settings, so a ConnectionString passed here must
    ''' be for that same provider. AttemptCount is retry state: at MAX_RETRY_ATTEMPTS or above
    ''' nothing is queried and an empty DataSet comes back.
    ''' </summary>
    Public Function FillDataSet(SQL As String, ConnectionString As String, Optional AttemptCount As Integer = 0) As DataSet

        'if connection string is empty, use the connectioninfo's
        If ConnectionString = String.Empty Then ConnectionString = _ConnectionInfo.ConnectionString

        'return data from SQL
        Dim ds As New DataSet
        If AttemptCount < MAX_RETRY_ATTEMPTS Then
            Select Case _ConnectionInfo.ConnectionType
                Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                    Using cn As New SqlClient.SqlConnection(ConnectionString)
                        Using cm As New SqlClient.SqlCommand(SQL, cn)
                            ' 300 seconds is five minutes, ten times the 30-second SqlCommand
                            ' default.
                            cm.CommandTimeout = 300
                            Dim da As New SqlClient.SqlDataAdapter(cm)
                            ' The connection is never opened here. Fill opens it itself and closes
                            ' it again because it found it closed.
                            da.Fill(ds)
                        End Using
                    End Using
                Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                    Dim ConnectionLost As Boolean = False
                    Using cn As New Odbc.OdbcConnection(ConnectionString)
                        Using cm As New Odbc.OdbcCommand(SQL, cn)
                            cm.CommandTimeout = 300
                            Dim da As New Odbc.OdbcDataAdapter(cm)
                            ' Only the ODBC path catches Fill errors. Any exception other than the
                            ' lost-connection message is swallowed, and whatever rows were read so
                            ' far are returned.
                            Try
                                da.Fill(ds)
                            Catch ex As Exception
                                ' This is a case-sensitive match on the message text, so a driver
                                ' that words this error differently is not retried.
                                If ex.Message.Contains("CONNECTION LOST TO DATABASE") Then
                                    ConnectionLost = True
                                End If
                            End Try
                        End Using
                    End Using
                    ' The retry runs after both Using blocks, so the failed connection is disposed
                    ' before a new one opens. The new call builds a fresh DataSet, which drops any
                    ' partial rows from this attempt.
                    If ConnectionLost Then
                        AttemptCount += 1
                        Return FillDataSet(SQL, ConnectionString, AttemptCount)

                    End If
                Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                    Using cn As New OleDb.OleDbConnection(ConnectionString)
                        Using cm As New OleDb.OleDbCommand(SQL, cn)
                            cm.CommandTimeout = 300
                            Dim da As New OleDb.OleDbDataAdapter(cm)
                            da.Fill(ds)
                        End Using
                    End Using
            End Select
        End If

        Return ds

    End Function

    Public Function FillDataTable(SQL As String) As DataTable
        Return FillDataTable(SQL, String.Empty)
    End Function

    ''' <summary>
    ''' An empty ConnectionString means the stored one. Only the first result table is returned. No
    ''' result set, or exhausted retries, gives a new empty table.
    ''' </summary>
    Public Function FillDataTable(SQL As String, ConnectionString As String) As DataTable

        'fill dataset
        Dim ds As DataSet = FillDataSet(SQL, ConnectionString, 0)

        'return table
        If ds.Tables.Count > 0 Then
            Return ds.Tables(0)
        End If
        Return New DataTable

    End Function

    ''' <summary>
    ''' Returns Nothing when the query yields no rows, so callers must check before indexing.
    ''' </summary>
    Public Function FillDataRow(SQL As String) As DataRow

        'fill dataset
        Dim tbl As DataTable = FillDataTable(SQL)

        'return row
        If tbl.Rows.Count > 0 Then
            Return tbl.Rows(0)
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Unlike Execute, errors propagate to the caller. ExecuteScalar gives Nothing when no row
    ''' comes back and DBNull when the first column is null.
    ''' </summary>
    Public Function Scalar(SQL As String) As Object

        Dim oReturn As New Object

        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Using cn As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                    Dim cm As New SqlClient.SqlCommand(SQL, cn)
                    cm.CommandTimeout = 300
                    cn.Open()
                    oReturn = cm.ExecuteScalar
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                Using cn As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                    Dim cm As New Odbc.OdbcCommand(SQL, cn)
                    cm.CommandTimeout = 300
                    cn.Open()
                    oReturn = cm.ExecuteScalar
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Using cn As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                    Dim cm As New OleDb.OleDbCommand(SQL, cn)
                    cm.CommandTimeout = 300
                    cn.Open()
                    oReturn = cm.ExecuteScalar
                    cn.Close()
                End Using
        End Select

        Return oReturn

    End Function

    ''' <summary>
    ''' Every exception is swallowed, so callers cannot tell a failed write from a successful one.
    ''' </summary>
    Public Sub Execute(SQL As String)

        Try
            'execute specified sql
            Select Case _ConnectionInfo.ConnectionType
                Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                    Using cn As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                        Using cm As New SqlClient.SqlCommand(SQL, cn)
                            cm.CommandTimeout = 300
                            cn.Open()
                            cm.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using
                Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                    Using cn As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                        Using cm As New Odbc.OdbcCommand(SQL, cn)
                            cm.CommandTimeout = 300
                            cn.Open()
                            cm.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using
                Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                    Using cn As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                        Using cm As New OleDb.OleDbCommand(SQL, cn)
                            cm.CommandTimeout = 300
                            cn.Open()
                            cm.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using
            End Select
        Catch ex As Exception
            'do nothing - error saving
        End Try

    End Sub

    ''' <summary>
    ''' Returns before the SQL runs, and because Execute hides errors nothing reports a failure. Two
    ''' calls made in a row may run in either order.
    ''' </summary>
    Public Sub ExecuteAsync(SQL As String)
        Dim t As New Threading.Thread(Sub() Execute(SQL))
        t.Start()
    End Sub

    Public Function FillKeyValuePairList(SQL As String) As List(Of KeyValuePair(Of String, String))

        'create list
        Dim l As New List(Of KeyValuePair(Of String, String))

        'retrieve data
        Dim tbl As DataTable = FillDataTable(SQL)

        If tbl.Columns.Count >= 2 Then
            For Each dr As DataRow In tbl.Rows
                ' Columns after the first two are ignored, and fewer than two yields an empty
                ' list. Values become String by implicit conversion, which relies on Option Strict
                ' being off.
                l.Add(New KeyValuePair(Of String, String)(dr(0), dr(1)))
            Next
        End If

        'return list
        Return l

    End Function

    Public Function FillList(SQL As String) As List(Of String)

        'create list
        Dim l As New List(Of String)

        'retrieve data
        Dim tbl As DataTable = FillDataTable(SQL)

        If tbl.Columns.Count >= 1 Then
            For Each dr As DataRow In tbl.Rows
                ' DBNull.ToString gives an empty string, so a null becomes "" rather than failing.
                ' Surrounding spaces are trimmed, e.g. "ABC  " becomes "ABC".
                l.Add(dr(0).ToString.Trim)
            Next
        End If

        'return list
        Return l

    End Function

    ''' <summary>
    ''' The command must be the provider type that matches ConnectionType, since it is attached to a
    ''' new connection of that type. Its Connection and CommandTimeout are overwritten. These
    ''' Command overloads have no lost-connection retry.
    ''' </summary>
    Public Function FillDataSet(Command As Data.Common.DbCommand) As DataSet

        'return data from SQL
        Dim ds As New DataSet
        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Using cn As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                    ' After the Using block the command still points at the disposed connection.
                    ' Each overload reassigns it, so the same command can be passed again.
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    Dim da As New SqlClient.SqlDataAdapter(Command)
                    da.Fill(ds)
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                Using cn As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    Dim da As New Odbc.OdbcDataAdapter(Command)
                    da.Fill(ds)
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Using cn As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    Dim da As New OleDb.OleDbDataAdapter(Command)
                    da.Fill(ds)
                End Using
        End Select

        Return ds

    End Function

    Public Function FillDataTable(Command As Data.Common.DbCommand) As DataTable

        'fill dataset
        Dim ds As DataSet = FillDataSet(Command)

        'return table
        If ds.Tables.Count > 0 Then
            Return ds.Tables(0)
        End If
        Return New DataTable

    End Function

    Public Function Scalar(Command As Data.Common.DbCommand) As Object

        Dim oReturn As New Object

        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Using cn As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    oReturn = Command.ExecuteScalar
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                Using cn As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    oReturn = Command.ExecuteScalar
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Using cn As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    oReturn = Command.ExecuteScalar
                    cn.Close()
                End Using
        End Select

        Return oReturn

    End Function

    Public Sub Execute(Command As Data.Common.DbCommand)

        'execute specified SQL
        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Using cn As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    Command.ExecuteNonQuery()
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                Using cn As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    Command.ExecuteNonQuery()
                    cn.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Using cn As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                    Command.Connection = cn
                    Command.CommandTimeout = 300
                    cn.Open()
                    Command.ExecuteNonQuery()
                    cn.Close()
                End Using
        End Select

    End Sub

    ''' <summary>
    ''' Returns at once while the thread uses Command later. The caller must not change or reuse
    ''' that command until it has run. As with ExecuteAsync(SQL), a failure is not reported.
    ''' </summary>
    Public Sub ExecuteAsync(Command As Data.Common.DbCommand)
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Execute(Command)
                                          Catch ex As Exception
                                              'do nothing - error saving
                                          End Try
                                      End Sub)
        t.Start()
    End Sub

    Public Function FillKeyValuePairList(Command As Data.Common.DbCommand) As List(Of KeyValuePair(Of String, String))

        'create list
        Dim l As New List(Of KeyValuePair(Of String, String))

        'retrieve data
        Dim tbl As DataTable = FillDataTable(Command)

        If tbl.Columns.Count >= 2 Then
            For Each dr As DataRow In tbl.Rows
                l.Add(New KeyValuePair(Of String, String)(dr(0), dr(1)))
            Next
        End If

        'return list
        Return l

    End Function

    Public Function FillList(Command As Data.Common.DbCommand) As List(Of String)

        'create list
        Dim l As New List(Of String)

        'retrieve data
        Dim tbl As DataTable = FillDataTable(Command)

        If tbl.Columns.Count >= 1 Then
            For Each dr As DataRow In tbl.Rows
                l.Add(dr(0).ToString.Trim)
            Next
        End If

        'return list
        Return l

    End Function

    ''' <summary>
    ''' Schema tables name their columns differently between providers, so the loop below picks
    ''' whichever columns are present. Only rows whose type is "TABLE", or SQL Server's "BASE TABLE",
    ''' are kept, which leaves views out.
    ''' </summary>
    Public Function GetTables(IncludeSchema As Boolean) As List(Of String)

        'build table list
        Dim lstTables As New List(Of String)

        'get schema
        Dim schemaTable As DataTable = Nothing

        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Using connection As New SqlClient.SqlConnection(_ConnectionInfo.ConnectionString)
                    connection.Open()
                    schemaTable = connection.GetSchema("Tables")
                    connection.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OdbcConnection
                Using connection As New Odbc.OdbcConnection(_ConnectionInfo.ConnectionString)
                    connection.Open()
                    schemaTable = connection.GetSchema("Tables")
                    connection.Close()
                End Using
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Using connection As New OleDb.OleDbConnection(_ConnectionInfo.ConnectionString)
                    connection.Open()
                    schemaTable = connection.GetSchema("Tables")
                    connection.Close()
                End Using
        End Select

        'format table and scheme
        If schemaTable IsNot Nothing Then

            Dim HasSchemaColumn As Boolean = False
            Dim typeCol As String = "TABLE_TYPE"
            Dim nameCol As String = "TABLE_NAME"

            For Each c As DataColumn In schemaTable.Columns
                ' TABLE_SCHEM is the ODBC column name. Without it no schema prefix is added, even
                ' when IncludeSchema is True.
                If c.ColumnName = "TABLE_SCHEM" Then
                    HasSchemaColumn = True
                ElseIf c.ColumnName = "TYPENAME" Then
                    typeCol = "TYPENAME"
                ElseIf c.ColumnName = "TABLENAME" Then
                    nameCol = "TABLENAME"
                End If
            Next

            For Each dr As DataRow In schemaTable.Rows
                If dr(typeCol) = "TABLE" OrElse dr(typeCol) = "BASE TABLE" Then
                    Dim tbl As String = dr(nameCol)
                    If IncludeSchema Then
                        If HasSchemaColumn Then
                            If Not IsDBNull(dr.Item("TABLE_SCHEM")) Then
                                ' Schema "dbo" with table "Orders" gives "dbo.Orders". A null or
                                ' empty schema leaves just "Orders".
                                If dr.Item("TABLE_SCHEM") <> String.Empty Then tbl = dr("TABLE_SCHEM") & "." & tbl
                            End If
                        End If
                    End If
                    lstTables.Add(tbl)
                End If
            Next

        End If

        Return lstTables

    End Function

    ''' <summary>
    ''' Obj is used only for its runtime type, which needs a public parameterless constructor. The
    ''' result is a List of that type, returned as Object. Columns map to properties by exact,
    ''' case-sensitive name, and columns with no matching property are skipped.
    ''' </summary>
    Public Function SQLToObjectList(SQL As String, Obj As Object)

        'retrieve data
        Dim tbl As DataTable = FillDataTable(SQL)

        'create list
        Dim oList As Object = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(Obj.GetType))


        For Each dr As DataRow In tbl.Rows
            Dim oItem As Object = Activator.CreateInstance(Obj.GetType)
            For Each dc As DataColumn In tbl.Columns
                Dim pi = oItem.GetType().GetProperty(dc.ColumnName)
                ' CTypeDynamic converts the cell to the property's type at run time. A value that
                ' cannot be converted throws and ends the whole call.
                If pi IsNot Nothing Then pi.SetValue(oItem, CTypeDynamic(dr.Item(dc), pi.PropertyType))
            Next
            oList.Add(oItem)
        Next

        Return oList

    End Function

End Class
