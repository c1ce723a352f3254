Imports System.Data.SqlClient

''' <summary>
''' Asks for the SQL Server and database of a shop-management system. OK first tests a connection
''' with the user name and password of the given settings and stays open when it fails.
''' </summary>
Public Class SQLServerConnectionDialog
    Private _Settings As DatabaseConnectionSettings
    Public Property IsCancelled As Boolean = True

    Public ReadOnly Property ServerName As String
        Get
            Return ServerTextBox.Text.Trim
        End Get
    End Property

    Public ReadOnly Property Database As String
        Get
            Return DatabaseTextBox.Text.Trim
        End Get
    End Property

    Public Sub New(Settings As DatabaseConnectionSettings, ServerName As String, Database As String)
        InitializeComponent()
        _Settings = Settings
        ServerTextBox.Text = ServerName
        DatabaseTextBox.Text = Database
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        Dim Builder As New SqlConnectionStringBuilder With {.DataSource = ServerName, .InitialCatalog = Database,
            .UserID = _Settings.UserName, .Password = _Settings.Password, .ConnectTimeout = 10}
        Try
            Using Connection As New SqlConnection(Builder.ConnectionString)
                Connection.Open()
            End Using
        Catch ex As Exception
            Dialogs.ShowMessageBox("Cannot connect to database " & Database & " on " & ServerName & ":" & vbCrLf & ex.Message, Text)
            Return
        End Try
        IsCancelled = False
        Close()
    End Sub
End Class
