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

    ''' <summary>
    ''' ROWriterSQL on its DSN through the shared connection that ShopManagement.Instance sets.
    ''' </summary>
    Private Class ROWriterSQLOnDsn
        Inherits ShopManagementROWriterSQL
        Public Sub New(DSN As String)
            Dim Settings As DatabaseConnectionSettings = GetDatabaseConnectionSettings()
            Settings.DSN = DSN
            _DatabaseConnection = New DatabaseConnectionManager(Settings)
        End Sub
    End Class

    <Fact>
    Public Sub ROWriterSqlAppointmentWithoutTimeKeepsItsDate()
        INIHelper.WriteConfig("ShopManagementROWriterSQL", "BOT_ROWSQL")
        Dim Backend As New ROWriterSQLOnDsn("BOT_ROWSQL")
        Dim Database As DatabaseConnectionManager = Backend.DatabaseConnection
        Database.Execute("CREATE TABLE Appoints (ROWID int IDENTITY(1,1) NOT NULL, CUST_NO nvarchar(20), VEH_NO nvarchar(20), [Date] datetime, [Time] nvarchar(10), HOURS float, DESC_LINES nvarchar(100))")
        Database.Execute("CREATE TABLE Customer (CUST_NO nvarchar(20), BNAME nvarchar(50), FNAME nvarchar(50), LNAME nvarchar(50))")
        Database.Execute("CREATE TABLE Vehicle (VEH_NO nvarchar(20), [Year] nvarchar(4), Make nvarchar(20), Model nvarchar(20))")
        Database.Execute("DELETE FROM Appoints")
        Database.Execute("INSERT INTO Appoints (CUST_NO, [Date], [Time], HOURS, DESC_LINES) VALUES ('', '2024-03-05', 'P9:30', 1, 'Oil')")
        Database.Execute("INSERT INTO Appoints (CUST_NO, [Date], [Time], HOURS, DESC_LINES) VALUES ('', '2024-03-05', NULL, 2, 'Brakes')")

        Dim Appointments As List(Of AppointmentItem) = Backend.GetAppointments(New Date(2024, 3, 5), New Date(2024, 3, 5))
        Assert.Equal({New Date(2024, 3, 5), New Date(2024, 3, 5, 21, 30, 0)}, Appointments.Select(Function(a) a.AppointmentDate).OrderBy(Function(d) d))
    End Sub

    <Fact>
    Public Sub ROWriterSqlWelcomeStationListsOnlyThePopularJobs()
        INIHelper.WriteConfig("ShopManagementROWriterSQL", "BOT_ROWSQL")
        Dim Backend As New ROWriterSQLOnDsn("BOT_ROWSQL")
        Dim Database As DatabaseConnectionManager = Backend.DatabaseConnection
        Database.Execute("CREATE TABLE Catagory (CATAGORY nvarchar(10), DESCRIPT nvarchar(50))")
        Database.Execute("CREATE TABLE Labor_Op (row_GUID uniqueidentifier, LABOR_OP nvarchar(20), DESC_LINES nvarchar(100), CATAGORY nvarchar(10))")
        Database.Execute("CREATE TABLE BOT_Kiosk_Joblist (JobId int IDENTITY(1,1) NOT NULL, CannedJobId uniqueidentifier)")
        Database.Execute("DELETE FROM Labor_Op")
        Database.Execute("DELETE FROM BOT_Kiosk_Joblist")
        Dim Popular As String = Guid.NewGuid().ToString()
        Database.Execute("INSERT INTO Labor_Op (row_GUID, LABOR_OP, DESC_LINES) VALUES ('" & Popular & "', 'OIL', 'Oil change')")
        Database.Execute("INSERT INTO Labor_Op (row_GUID, LABOR_OP, DESC_LINES) VALUES ('" & Guid.NewGuid().ToString() & "', 'ALIGN', 'Alignment')")

        Backend.InsertWelcomeStationPopularJob(New CannedJobItem With {.CannedJobID = Popular})
        Assert.Equal({"OIL"}, Backend.GetWelcomeStationPopularJobs().Select(Function(j) j.Name))
    End Sub

End Class
