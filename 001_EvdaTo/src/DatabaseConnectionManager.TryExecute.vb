Partial Public Class DatabaseConnectionManager

    ''' <summary>
    ''' Runs SQL like Execute, but reports whether it ran: False when it failed, for example when
    ''' a schema step finds its column already there. Used by ShopManagementMitchellSE's
    ''' CheckDatabaseTables.
    ''' </summary>
    Public Function TryExecute(SQL As String) As Boolean
        Dim Command As Data.Common.DbCommand
        Select Case _ConnectionInfo.ConnectionType
            Case DatabaseConnectionSettings.DatabaseConnectionType.SqlConnection
                Command = New SqlClient.SqlCommand(SQL)
            Case DatabaseConnectionSettings.DatabaseConnectionType.OleDbConnection
                Command = New OleDb.OleDbCommand(SQL)
            Case Else
                Command = New Odbc.OdbcCommand(SQL)
        End Select
        Try
            Execute(Command)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
