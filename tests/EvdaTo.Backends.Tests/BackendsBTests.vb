Imports System.Windows.Forms
Imports EvdaTo

''' <summary>
''' The backends ROWriter, ROWriterSQL, Selratix, SoldemexFirebird and TireMaster as the factory
''' creates them. Needs stubs/ShopDatabase/setup.sh: one PostgreSQL database and ODBC DSN per
''' backend, with the logins its GetDatabaseConnectionSettings gives (or the DSN's own, where the
''' backend gives none).
''' </summary>
Public Class BackendsBTests

    Private Shared Function Create(Type As ShopManagement.ManagementType, ClassName As String) As ShopManagement
        Dim Backend As ShopManagement = ShopManagement.ManagementTypeToShopManagement(Type)
        Assert.Equal(ClassName, Backend.GetType().Name)
        Return Backend
    End Function

    ''' <summary>
    ''' Connects with the backend's own settings to the DSN, as GetShopManagement does.
    ''' </summary>
    Private Shared Function Connects(Backend As ShopManagement, DSN As String) As Boolean
        Dim Settings As DatabaseConnectionSettings = Backend.GetDatabaseConnectionSettings()
        Settings.DSN = DSN
        Return New DatabaseConnectionManager(Settings).IsValidConnection()
    End Function

    <Theory>
    <InlineData(ShopManagement.ManagementType.ROWriterSQL, "ShopManagementROWriterSQL", "BOT_ROWSQL", "ROWriter")>
    <InlineData(ShopManagement.ManagementType.Selratix, "ShopManagementSelratix", "BOT_SELRATIX", "TWret")>
    Public Sub SqlServerBackendConnectsAndCancelledSetupMakesNoDsn(Type As ShopManagement.ManagementType, ClassName As String, DSN As String, Database As String)
        INIHelper.WriteConfig(ClassName, DSN)
        Dim Backend = Create(Type, ClassName)
        Assert.True(Connects(Backend, DSN))

        Dim Proposed As String = Nothing
        AnswerNext(Of SQLServerConnectionDialog)(Sub(Dialog)
                                                     Proposed = Dialog.Database
                                                     Click(Dialog, "CancelDialogButton")
                                                 End Sub)
        Assert.Equal(String.Empty, Backend.CreateDatabaseConnection())
        Assert.Equal(Database, Proposed)
    End Sub

    ''' <summary>
    ''' Access and Firebird backends ask for the database file; cancelling makes no DSN.
    ''' </summary>
    <Theory>
    <InlineData(ShopManagement.ManagementType.ROWriter, "ShopManagementROWriter", "BOT_ROW")>
    <InlineData(ShopManagement.ManagementType.Soldemex, "ShopManagementSoldemexFirebird", "BOT_SOLDEMEX")>
    Public Sub FileBackendConnectsAndCancelledFileChoiceMakesNoDsn(Type As ShopManagement.ManagementType, ClassName As String, DSN As String)
        Dim Backend = Create(Type, ClassName)
        Assert.True(Connects(Backend, DSN))

        AnswerNext(Of Form)(Sub(FileDialog)
                                ' Mono's file dialog lists its folder on a worker thread that calls back into the
                                ' dialog; closing it before that call ends the process, so the folder is listed first.
                                Dim Listed As Date = Date.Now.AddSeconds(1.5)
                                Do While Date.Now < Listed
                                    Application.DoEvents()
                                    Threading.Thread.Sleep(20)
                                Loop
                                FileDialog.DialogResult = DialogResult.Cancel
                            End Sub)
        Assert.Equal(String.Empty, Backend.CreateDatabaseConnection())
    End Sub

    ''' <summary>
    ''' TireMaster tries its logins on the configured DSN and keeps the first that connects; with
    ''' none connecting it gives blank settings. Its DSN is made by the TireMaster install itself.
    ''' </summary>
    <Fact>
    Public Sub TireMasterKeepsTheFirstLoginThatConnects()
        INIHelper.WriteConfig("TireMaster", "tiremaster")
        Dim Backend = Create(ShopManagement.ManagementType.TireMaster, "ShopManagementTireMaster")
        Assert.True(Connects(Backend, "tiremaster"))
        Assert.Equal("company", Backend.GetDatabaseConnectionSettings().UserName)
        Assert.Equal("tiremaster", Backend.CreateDatabaseConnection())

        INIHelper.WriteConfig("TireMaster", "NO_SUCH_DSN")
        Dim Unconnected = ShopManagement.ManagementTypeToShopManagement(ShopManagement.ManagementType.TireMaster)
        Assert.Equal(String.Empty, Unconnected.GetDatabaseConnectionSettings().UserName)
    End Sub

End Class
