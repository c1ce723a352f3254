Imports System.Windows.Forms
Imports EvdaTo

''' <summary>
''' The backends CymeRio, MKey, MaxxTraxx, Mitchell59, MitchellSE and Vast as the factory creates
''' them. Needs stubs/ShopDatabase/setup.sh: one PostgreSQL database and ODBC DSN per backend, with
''' the logins its GetDatabaseConnectionSettings gives.
''' </summary>
Public Class BackendsATests

    ''' <summary>
    ''' Creates the backend through the factory and connects with its own settings to the DSN, as
    ''' GetShopManagement does.
    ''' </summary>
    Private Shared Function Connect(Type As ShopManagement.ManagementType, ClassName As String, DSN As String) As ShopManagement
        Dim Backend As ShopManagement = ShopManagement.ManagementTypeToShopManagement(Type)
        Assert.Equal(ClassName, Backend.GetType().Name)
        Dim Settings As DatabaseConnectionSettings = Backend.GetDatabaseConnectionSettings()
        Settings.DSN = DSN
        Assert.True(New DatabaseConnectionManager(Settings).IsValidConnection())
        Return Backend
    End Function

    ''' <summary>
    ''' Cancels the SQL Server dialog of CreateDatabaseConnection: no DSN is made and the name is
    ''' empty. Returns the database the dialog proposed.
    ''' </summary>
    Private Shared Function CancelSqlServerSetup(Backend As ShopManagement) As String
        Dim Proposed As String = Nothing
        AnswerNext(Of SQLServerConnectionDialog)(Sub(Dialog)
                                                     Proposed = Dialog.Database
                                                     Click(Dialog, "CancelDialogButton")
                                                 End Sub)
        Assert.Equal(String.Empty, Backend.CreateDatabaseConnection())
        Return Proposed
    End Function

    <Theory>
    <InlineData(ShopManagement.ManagementType.CymeRio, "ShopManagementCymeRio", "BOT_CYMERIO", "ServiceCenter")>
    <InlineData(ShopManagement.ManagementType.MKey, "ShopManagementMKey", "BOT_MKEY", "MPACT")>
    <InlineData(ShopManagement.ManagementType.MitchellSE, "ShopManagementMitchellSE", "BOT_M1SK", "ShopMgt")>
    <InlineData(ShopManagement.ManagementType.Vast, "ShopManagementVast", "BOT_VAST", "VastOffice")>
    Public Sub SqlServerBackendConnectsAndCancelledSetupMakesNoDsn(Type As ShopManagement.ManagementType, ClassName As String, DSN As String, Database As String)
        Dim Backend = Connect(Type, ClassName, DSN)
        Assert.Equal(Database, CancelSqlServerSetup(Backend))
    End Sub

    <Fact>
    Public Sub Mitchell59ConnectsAndSetupPicksAnExistingDsn()
        Dim Backend = Connect(ShopManagement.ManagementType.Mitchell59, "ShopManagementMitchell59", "MITCHELL59")
        AnswerNext(Of ListSelectionDialog)(Sub(Dialog)
                                               Find(Of ListBox)(Dialog, "SelectionListBox").SelectedItem = "MITCHELL59"
                                               Click(Dialog, "OkButton")
                                           End Sub)
        Assert.Equal("MITCHELL59", Backend.CreateDatabaseConnection())
    End Sub

    ''' <summary>
    ''' MaxxTraxx tries its logins on the configured DSN and keeps the first that connects; with
    ''' none connecting it gives empty settings.
    ''' </summary>
    <Fact>
    Public Sub MaxxTraxxKeepsTheFirstLoginThatConnects()
        INIHelper.WriteConfig("MaxxTraxx", "BOT_MAXXTRAXX")
        Dim Backend = Connect(ShopManagement.ManagementType.MaxxTraxx, "ShopManagementMaxxTraxx", "BOT_MAXXTRAXX")
        Assert.Equal("sa", Backend.GetDatabaseConnectionSettings().UserName)

        INIHelper.WriteConfig("MaxxTraxx", "NO_SUCH_DSN")
        Dim Unconnected = ShopManagement.ManagementTypeToShopManagement(ShopManagement.ManagementType.MaxxTraxx)
        Assert.Equal(String.Empty, Unconnected.GetDatabaseConnectionSettings().UserName)
    End Sub

    <Fact>
    Public Sub TryExecuteTellsWhetherTheStatementRan()
        Dim Settings = ShopManagement.ManagementTypeToShopManagement(ShopManagement.ManagementType.MitchellSE).GetDatabaseConnectionSettings()
        Settings.DSN = "BOT_M1SK"
        Dim Connection As New DatabaseConnectionManager(Settings)
        Assert.True(Connection.TryExecute("SELECT 1"))
        Assert.False(Connection.TryExecute("ALTER TABLE SM.BOT_No_Such_Table ADD IsVideo bit"))
    End Sub

End Class
