Imports Microsoft.Win32

''' <summary>
''' Credentials and DSN of a shop database. The DSN's own settings (server, database) are read
''' from its ODBC.INI registry key.
''' </summary>
Public Class DatabaseConnectionSettings

    Public Enum DatabaseConnectionType
        SqlConnection
        OdbcConnection
        OleDbConnection
    End Enum

    Public Property UserName As String = String.Empty
    Public Property Password As String = String.Empty
    Public Property DSN As String = String.Empty
    Public Property ConnectionType As DatabaseConnectionType = DatabaseConnectionType.OdbcConnection

    Public Sub New()
    End Sub

    Public Sub New(UserName As String, Password As String)
        Me.UserName = UserName
        Me.Password = Password
    End Sub

    Public Sub New(UserName As String, Password As String, DSN As String)
        Me.New(UserName, Password)
        Me.DSN = DSN
    End Sub

    ''' <summary>
    ''' For example DSN "BOT_VAST", user "sa", password "pw" gives "DSN=BOT_VAST;UID=sa;PWD=pw;"
    ''' over ODBC. A blank user name leaves the credentials to the DSN.
    ''' </summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Dim Credentials As String = String.Empty
            Select Case ConnectionType
                Case DatabaseConnectionType.SqlConnection
                    If UserName <> String.Empty Then Credentials = String.Format("User ID={0};Password={1};", UserName, Password) Else Credentials = "Integrated Security=True;"
                    Return String.Format("Data Source={0};Initial Catalog={1};", GetServerAndInstanceName(), GetDatabaseName()) & Credentials
                Case DatabaseConnectionType.OleDbConnection
                    If UserName <> String.Empty Then Credentials = String.Format("User ID={0};Password={1};", UserName, Password)
                    Return String.Format("Provider=MSDASQL;DSN={0};", DSN) & Credentials
                Case Else
                    If UserName <> String.Empty Then Credentials = String.Format("UID={0};PWD={1};", UserName, Password)
                    Return String.Format("DSN={0};", DSN) & Credentials
            End Select
        End Get
    End Property

    Public Function GetServerAndInstanceName() As String
        Return GetDsnValue("Server")
    End Function

    Public Function GetDatabaseName() As String
        Return GetDsnValue("Database")
    End Function

    ''' <summary>
    ''' Empty when the DSN or the value is not registered.
    ''' </summary>
    Private Function GetDsnValue(Name As String) As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\" & DSN)
                If key IsNot Nothing Then Return CStr(key.GetValue(Name, String.Empty))
            End Using
        Catch
        End Try
        Return String.Empty
    End Function
End Class
