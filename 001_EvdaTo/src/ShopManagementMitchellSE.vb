' Brings a SQL Server database up to the schema this shop-management subclass needs, all inside
' one overridden method. It reads the names of existing tables, triggers and functions once, sets
' feature flags from what it finds, creates each missing table (seeding some with starting rows),
' then runs numbered upgrade steps tracked in SM.BOT_DbVersion. Next it creates two logging
' triggers on SM.RepairOrder and two JSON helper functions if they are absent, and ports older
' BOT_Report_ inspection data into the BOT_MPI_ tables when those were first created in this call.
' It ends by adding two columns that may still be missing. Against a database where every object
' already exists, it issues no CREATE or ALTER statements.
Imports System.IO
Imports System.Security.Permissions
Imports System.Windows.Forms

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "Database"

    ''' <summary>
    ''' Each step checks the names read at the start, so creating a missing object never depends on
    ''' another object being missing. The order of the blocks matters in three places: every BOT_
    ''' table exists before the numbered version steps alter it; the BOT_MPI_ tables and their
    ''' defaults exist before the port at the end inserts into them; and BOT_JsonEscape is created
    ''' before BOT_XmlToJson, which calls it.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()

        'Check to see if there are any tables
        '    if no schema then add them now
        '    if we are missing tables or columns add them now
        Dim boolUAMDelete As Boolean = False
        ' Raised only when BOT_Text_Transaction is created in this call, so the sample inbound
        ' message is written just once, into an empty new table, and never into a table that
        ' already holds data.
        Dim boolAddTextTransactionMsg As Boolean = False

        ' Only bare table names come back, without their schema, so a table of the same name in
        ' any schema counts as present. List.Contains is case-sensitive, so each check below must
        ' match the stored casing exactly unless it passes its own comparer.
        Dim lstTables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        ' Trigger names from sys.triggers, also without schema; used only to decide whether the
        ' two RepairOrder triggers still need creating.
        Dim lstTriggers As List(Of String) = _DatabaseConnection.FillList(" SELECT [name] FROM [sys].[triggers]  ")
        ' Selects every SQL module whose object type description contains "function", which covers
        ' scalar and table-valued functions. Only the names are kept, for the two JSON helper
        ' checks.
        Dim lstFunctions As List(Of String) = _DatabaseConnection.FillList(" SELECT name FROM sys.sql_modules m INNER JOIN sys.objects o ON m.object_id=o.object_id WHERE type_desc like '%function%' ORDER BY Name")

        ' The presence of ScheduleCannedJob turns on the enhanced scheduler flag, and in that case
        ' the schedule status list must hold an active CONFIRMED entry.
        If lstTables.Contains("ScheduleCannedJob") Then
            _IsEnhancedScheduler = True
            ' A CONFIRMED row with IsActive = 0 does not satisfy this query, so in that case a
            ' second, active row is inserted rather than the old one reactivated.
            Dim dtConfirmed As DataTable = _DatabaseConnection.FillDataTable("SELECT StatusID FROM SM.ScheduleStatus WHERE Description = 'CONFIRMED' AND IsActive = 1")
            If dtConfirmed.Rows.Count = 0 Then
                _DatabaseConnection.Execute("INSERT INTO SM.ScheduleStatus (Type, Code, Description, IsActive) VALUES (0, 'CONFIRMED', 'Confirmed', 1) ")
            End If
        End If

        ' The flag is driven by the table's existence alone; no columns of Inspection are checked.
        If lstTables.Contains("Inspection") Then
            _IsNativeInspection = True
        End If

        'Check for the new Signature Capture
        Dim strSigcap As String = String.Empty
        ' Object_ID returns NULL when SM.Payment does not exist, so the EXISTS test is simply
        ' false and the batch returns 0 instead of raising an error.
        strSigcap &= "  IF EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'VerificationData' AND Object_ID = Object_ID(N'SM.Payment'))"
        strSigcap &= " 	BEGIN"
        strSigcap &= " 		SELECT 1"
        strSigcap &= " 	END"
        strSigcap &= " ELSE"
        strSigcap &= " 	BEGIN"
        strSigcap &= " 		SELECT 0"
        strSigcap &= " 	END"
        ' Scalar returns the 1 or 0 selected by the batch, and CBool turns 1 into True and 0 into
        ' False.
        _IsNativeSignatureCapture = CBool(_DatabaseConnection.Scalar(strSigcap))

        'Check for the Phone Number Note
        Dim sqlPhoneNum As String = String.Empty
        ' Same pattern as the payment check: 1 when SM.PhoneNum has a Note column, 0 when the
        ' column or the table is missing.
        sqlPhoneNum &= "  IF EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'Note' AND Object_ID = Object_ID(N'SM.PhoneNum'))"
        sqlPhoneNum &= " 	BEGIN"
        sqlPhoneNum &= " 		SELECT 1"
        sqlPhoneNum &= " 	END"
        sqlPhoneNum &= " ELSE"
        sqlPhoneNum &= " 	BEGIN"
        sqlPhoneNum &= " 		SELECT 0"
        sqlPhoneNum &= " 	END"
        ' A False here only records the absence of the column; nothing in this method adds it.
        _IsPhoneNumberNote = CBool(_DatabaseConnection.Scalar(sqlPhoneNum))

        'Text Transaction
        If Not lstTables.Contains("BOT_Text_Transaction") Then

            ' The fresh table already includes CustName. The version 4 step still tries to add
            ' that column for databases whose table predates it, and MediaUrl is added only by the
            ' version 2 step.
            Dim sqlNewTextTransactionTable As String = String.Empty
            sqlNewTextTransactionTable &= " CREATE TABLE [SM].[BOT_Text_Transaction]("
            sqlNewTextTransactionTable &= " 	[PhoneNum] [nvarchar](255) NULL,"
            sqlNewTextTransactionTable &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sqlNewTextTransactionTable &= " 	[TimeSent] [datetime] NULL,"
            sqlNewTextTransactionTable &= " 	[Direction] [nvarchar](20) NULL,"
            sqlNewTextTransactionTable &= " 	[CustID] [int] NULL,"
            sqlNewTextTransactionTable &= " 	[MsgGuid] [nvarchar](255) NULL,"
            sqlNewTextTransactionTable &= " 	[CustName] [nvarchar](255) NULL"
            sqlNewTextTransactionTable &= " ) "
            ' The new table has no primary key or identity, so rows are told apart only by their
            ' own values, such as MsgGuid.
            _DatabaseConnection.Execute(sqlNewTextTransactionTable)
            ' The sample message is inserted near the end, after the numbered steps, so by then
            ' the new table has already been given MediaUrl by step 2.
            boolAddTextTransactionMsg = True

        End If

        'Team Chat
        If Not lstTables.Contains("BOT_Mobile_TeamChat") Then

            ' No primary key constraint is declared; TeamChatID is an identity column only.
            Dim sqlNewTeamChatTable As String = String.Empty
            sqlNewTeamChatTable &= " CREATE TABLE [SM].[BOT_Mobile_TeamChat]("
            sqlNewTeamChatTable &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            sqlNewTeamChatTable &= " 	[SentFromUserID] [int] NULL,"
            sqlNewTeamChatTable &= " 	[SentToUserID] [int] NULL,"
            sqlNewTeamChatTable &= " 	[MessageText] [nvarchar](2000) NULL,"
            sqlNewTeamChatTable &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            sqlNewTeamChatTable &= " 	[DateTimeStamp] [datetime] NULL,"
            sqlNewTeamChatTable &= " 	[IsDeleted] [bit] NULL"
            sqlNewTeamChatTable &= " )"

            ' The two default constraints are appended to the same batch as CREATE TABLE and go to
            ' the server in one Execute, so a failure partway leaves a table with only some of its
            ' defaults.
            sqlNewTeamChatTable &= " ALTER TABLE [SM].[BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            sqlNewTeamChatTable &= " ALTER TABLE [SM].[BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"

            ' With both defaults in place, an insert that supplies only the sender, recipient and
            ' text gets the current time and IsDeleted = 0.
            _DatabaseConnection.Execute(sqlNewTeamChatTable)

        End If

        'Text Templates
        If Not lstTables.Contains("BOT_Text_Template") Then

            ' TemplateShow is a plain int with no default, so callers decide what values it takes.
            _DatabaseConnection.Execute(" CREATE TABLE SM.BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(1000), TemplateShow int)")
            ' The defaults are seeded only when the table is first created; templates a user
            ' deletes later are not added back on later calls.
            CreateTextMessageTemplateDefaults()

        End If

        'LSP: Black out dates
        If Not lstTables.Contains("BOT_LSP_BlackOut") Then
            ' The table must exist before the holiday batch below, which runs as a separate
            ' Execute.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")

            'Insert the Holiday list
            Dim strHolidaySQL As String = String.Empty
            ' All holiday inserts go in one batch inside a single transaction. Each date is
            ' written as a yyyyMMdd literal with no time part, which SQL Server reads the same
            ' under every language and date format. With an empty holiday list, the
            ' table is created and left empty.
            strHolidaySQL &= "BEGIN TRANSACTION" & System.Environment.NewLine

            For Each boDate As Date In Utilities.HolidayList()
                strHolidaySQL &= String.Format(" INSERT INTO SM.BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", boDate.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))
                strHolidaySQL &= System.Environment.NewLine
            Next

            strHolidaySQL &= "COMMIT TRANSACTION"

            ' The whole list goes to the server as one batch, so N holidays produce one round trip
            ' rather than N.
            _DatabaseConnection.Execute(strHolidaySQL)
        End If


        'LSP: Auto Print Table
        If Not lstTables.Contains("BOT_LSP_AutoPrint") Then

            ' AutoPrintID is an identity without a NOT NULL marker or primary key; identity
            ' columns are non-nullable in SQL Server anyway.
            Dim sqlNewAutoPrint As String = String.Empty
            sqlNewAutoPrint &= " CREATE TABLE [SM].[BOT_LSP_AutoPrint]("
            sqlNewAutoPrint &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            sqlNewAutoPrint &= " 	[PrintType] [int] NOT NULL,"
            sqlNewAutoPrint &= " 	[VehicleID] [int] ,"
            sqlNewAutoPrint &= " 	[CurrentMiles] [int]  ,"
            sqlNewAutoPrint &= " 	[SelectedInterval] [int]  ,"
            sqlNewAutoPrint &= " 	[ComputerName] [nvarchar](50)  ,"
            sqlNewAutoPrint &= " 	[DateTimeStamp] [datetime]  ,"
            ' StickerData is part of the fresh table, and the version 4 step also adds it to older
            ' tables that lack it. On a fresh table that later ALTER fails and its Try block
            ' swallows the error.
            sqlNewAutoPrint &= " 	[StickerData] [nvarchar](2000)  "
            sqlNewAutoPrint &= " )"

            ' The version 4 step tries to add this same named constraint again. When this
            ' statement has already created it, that later attempt fails on the duplicate name and
            ' is caught.
            sqlNewAutoPrint &= " ALTER TABLE [SM].[BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "

            _DatabaseConnection.Execute(sqlNewAutoPrint)

        End If

        'LSP: Auto Schedule Table
        If Not lstTables.Contains("BOT_LSP_AdvSched") Then

            ' Only Rank must be supplied on insert; every other column apart from the identity
            ' accepts NULL.
            Dim sqlCreateAdvSched As String = String.Empty
            sqlCreateAdvSched &= " CREATE TABLE  [SM].[BOT_LSP_AdvSched]("
            sqlCreateAdvSched &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            sqlCreateAdvSched &= " 	[Rank] [int] NOT NULL,"
            sqlCreateAdvSched &= " 	[CannedJobId] [int] NULL,"
            sqlCreateAdvSched &= " 	[AutoAddRec] [bit] NULL,"
            sqlCreateAdvSched &= " 	[RecText] [nvarchar](1000) NULL,"
            sqlCreateAdvSched &= " 	[DeleteOldRec] [bit] NULL,"
            sqlCreateAdvSched &= " 	[AutoAddAppt] [bit] NULL,"
            sqlCreateAdvSched &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            sqlCreateAdvSched &= " 	[OdoInterval] [int] NULL,"
            sqlCreateAdvSched &= " 	[DaysInterval] [int] NULL,"
            ' One character wide, so it can hold just a single-letter unit code for DaysInterval.
            sqlCreateAdvSched &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            sqlCreateAdvSched &= " )  "

            _DatabaseConnection.Execute(sqlCreateAdvSched)
        End If

        'LSP: Selection Table
        If Not lstTables.Contains("BOT_LSP_Selection") Then
            ' OilType and OilViscosity are not part of this CREATE; the version steps and the
            ' column checks at the end of the method add them.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime)")
        End If

        'Report: added Commission table
        If Not lstTables.Contains("BOT_Report_DallalixCommission", StringComparer.CurrentCultureIgnoreCase) Then
            ' This check and the coupons check pass a case-insensitive comparer, so they match the
            ' stored table name whatever its casing.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_Report_DallalixCommission (EmployeeID int, CommissionPercent decimal(5,2))")
        End If

        'Report: BOT_Report_Coupons
        If Not lstTables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            ' The table is created as Bot_Report_Coupons, which differs in case from the name
            ' checked above. Only the case-insensitive comparer lets later calls see it as
            ' present; a plain Contains would attempt this CREATE on every call and fail because
            ' the table exists.
            _DatabaseConnection.Execute("CREATE TABLE SM.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        'Report Workflow
        If Not lstTables.Contains("BOT_Report_Workflow") Then
            ' No key or default constraints; SequenceNumber is a plain nullable int supplied by
            ' whoever writes rows.
            Dim sqlWorkflow As String = String.Empty
            sqlWorkflow &= " CREATE TABLE [SM].[BOT_Report_Workflow]("
            sqlWorkflow &= " 	[WorkflowID] [int] IDENTITY(1,1) NOT NULL,"
            sqlWorkflow &= " 	[RepairOrderID] [int] NULL,"
            sqlWorkflow &= " 	[SequenceNumber] [int] NULL"
            sqlWorkflow &= " ) "
            _DatabaseConnection.Execute(sqlWorkflow)
        End If

        'Report Workflow Status
        If Not lstTables.Contains("BOT_Report_WorkflowStatus") Then
            ' A multi-line string literal; its line breaks and indentation become whitespace in
            ' the SQL, which the server ignores.
            Dim sqlWorkflowStatus As String = "
                CREATE TABLE [SM].[BOT_Report_WorkflowStatus](
	                [StatusDescription] [nvarchar](255) NULL,
	                [SequenceNumber] [int] NULL
                ) ON [PRIMARY]
            "
            _DatabaseConnection.Execute(sqlWorkflowStatus)
        End If

        'Mobile Vehicle Image Table
        If Not lstTables.Contains("BOT_Mobile_VehicleImage") Then

            ' Images are stored as nvarchar(max) text rather than binary. TEXTIMAGE_ON places that
            ' large column in the PRIMARY filegroup alongside the row data.
            Dim sqlVehicleImage As String = String.Empty
            sqlVehicleImage &= " CREATE TABLE [SM].[BOT_Mobile_VehicleImage]("
            sqlVehicleImage &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlVehicleImage &= " 	[VehicleID] [int] NOT NULL,"
            ' NOT NULL with no default, so every insert must provide the image content.
            sqlVehicleImage &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            sqlVehicleImage &= "    ImageUnique uniqueidentifier, "
            sqlVehicleImage &= " 	[DateTimeStamp] [datetime] NULL"
            sqlVehicleImage &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlVehicleImage)

            ' The default is added in a second Execute after the CREATE, so DateTimeStamp fills
            ' with the server time when an insert leaves it out. IsVideo is added to this table
            ' later, by version step 3.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'Mobile Line Item Image Table
        If Not lstTables.Contains("BOT_Mobile_LineItemImage") Then

            ' Same layout as the vehicle image table, keyed to a line item; it also receives
            ' IsVideo at version step 3.
            Dim sqlLineItemImage As String = String.Empty
            sqlLineItemImage &= " CREATE TABLE [SM].[BOT_Mobile_LineItemImage]("
            sqlLineItemImage &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlLineItemImage &= " 	[LineItemID] [int] NOT NULL,"
            sqlLineItemImage &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            sqlLineItemImage &= "    ImageUnique uniqueidentifier, "
            sqlLineItemImage &= " 	[DateTimeStamp] [datetime] NULL"
            sqlLineItemImage &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlLineItemImage)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'Mobile Multi-Point Inspection Image Table
        If Not lstTables.Contains("BOT_Mobile_MPIImage") Then

            ' Same layout again, tied to a detail row through MPIDetailID; it also receives
            ' IsVideo at version step 3.
            Dim sqlMpiImage As String = String.Empty
            sqlMpiImage &= " CREATE TABLE [SM].[BOT_Mobile_MPIImage]("
            sqlMpiImage &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlMpiImage &= " 	[MPIDetailID] [int] NOT NULL,"
            sqlMpiImage &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            sqlMpiImage &= "    ImageUnique uniqueidentifier, "
            sqlMpiImage &= " 	[DateTimeStamp] [datetime] NULL"
            sqlMpiImage &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlMpiImage)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'Mobile Signature Image Table
        If Not lstTables.Contains("BOT_Mobile_SignatureImage") Then

            ' Same layout, tied to a repair order. It is not among the tables that version step 3
            ' gives an IsVideo column.
            Dim sqlSignatureImage As String = String.Empty
            sqlSignatureImage &= " CREATE TABLE [SM].[BOT_Mobile_SignatureImage]("
            sqlSignatureImage &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlSignatureImage &= " 	[RepairOrderID] [int] NOT NULL,"
            sqlSignatureImage &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            sqlSignatureImage &= "    ImageUnique uniqueidentifier, "
            sqlSignatureImage &= " 	[DateTimeStamp] [datetime] NULL"
            sqlSignatureImage &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlSignatureImage)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'Now create the Mobile tech worksheet table
        If Not lstTables.Contains("BOT_Mobile_TechWorksheet") Then

            ' All four columns are NOT NULL and none has a default, so every insert must supply
            ' IsComplete and DateTimeStamp explicitly.
            Dim sqlTechWorksheet As String = String.Empty
            sqlTechWorksheet &= "             CREATE TABLE [SM].[BOT_Mobile_TechWorksheet]("
            sqlTechWorksheet &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTechWorksheet &= "                 [LineItemID] [int] NOT NULL,"
            sqlTechWorksheet &= "                 [IsComplete] [bit] NOT NULL,"
            sqlTechWorksheet &= "                 [DateTimeStamp] [datetime] NOT NULL"
            sqlTechWorksheet &= "             ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlTechWorksheet)

        End If

        'Now create the Mobile MPI Header table
        If Not lstTables.Contains("BOT_Mobile_MPI_Header") Then

            ' The fresh table already has OrderTotalBeforeInspection. The five status and timing
            ' columns (ReportTitle through OrderRevisionID) come only from version step 4.
            Dim sqlMPIHeader As String = String.Empty
            sqlMPIHeader &= " CREATE TABLE [SM].[BOT_Mobile_MPI_Header]("
            sqlMPIHeader &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            sqlMPIHeader &= " 	[MPITypeID] [int] NULL,"
            sqlMPIHeader &= " 	[RepairNumber] [int] NULL,"
            sqlMPIHeader &= " 	[RepairOrderId] [int] NULL,"
            sqlMPIHeader &= " 	[CustID] [int] NULL,"
            sqlMPIHeader &= " 	[VehicleID] [int] NULL,"
            sqlMPIHeader &= " 	[Odometer] [int] NULL,"
            sqlMPIHeader &= " 	[GreenTotal] [int] NULL,"
            sqlMPIHeader &= " 	[YellowTotal] [int] NULL,"
            sqlMPIHeader &= " 	[RedTotal] [int] NULL,"
            sqlMPIHeader &= " 	[NoneTotal] [int] NULL,"
            sqlMPIHeader &= " 	[TechnicianID] [int] NULL,"
            sqlMPIHeader &= " 	[Technician] [nvarchar](200) NULL,"
            sqlMPIHeader &= " 	OrderTotalBeforeInspection money,"
            sqlMPIHeader &= " 	[DateTimeStamp] [datetime] NULL,"
            ' The primary key carries a fixed constraint name, so the table's clustered index is
            ' on MPIID in ascending order.
            sqlMPIHeader &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            sqlMPIHeader &= " ("
            sqlMPIHeader &= " 	[MPIID] ASC"
            sqlMPIHeader &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlMPIHeader &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlMPIHeader)

        End If

        'Now create the Mobile MPI detail table
        If Not lstTables.Contains("BOT_Mobile_MPI_Detail") Then

            ' MPIPointID and SequenceNo are not in this definition; version step 4 adds them.
            Dim sqlMPIDetail As String = String.Empty
            sqlMPIDetail &= " CREATE TABLE [SM].[BOT_Mobile_MPI_Detail]("
            sqlMPIDetail &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sqlMPIDetail &= " 	[MPIID] [int] NULL,"
            sqlMPIDetail &= " 	[Category] [nvarchar](255) NULL,"
            sqlMPIDetail &= " 	[GroupName] [nvarchar](255) NULL,"
            sqlMPIDetail &= " 	[MonthInterval] [int] NULL,"
            sqlMPIDetail &= " 	[MileInterval] [int] NULL,"
            sqlMPIDetail &= " 	[Description] [nvarchar](255) NULL,"
            sqlMPIDetail &= " 	[LastMiles] [int] NULL,"
            sqlMPIDetail &= " 	[LastDate] [datetime] NULL,"
            sqlMPIDetail &= " 	[MilesPercent] [int] NULL,"
            sqlMPIDetail &= " 	[DatePercent] [int] NULL,"
            sqlMPIDetail &= " 	[FinalPercent] [int] NULL,"
            sqlMPIDetail &= " 	[RecommendText] [nvarchar](2000) NULL,"
            sqlMPIDetail &= " 	[Note] [nvarchar](1000) NULL,"
            sqlMPIDetail &= " 	[Decision] [int] NULL,"
            sqlMPIDetail &= " 	[CalculatedDecision] [int] NULL,"
            ' Present from creation, so version step 4's attempt to add RecommendationID fails on
            ' a fresh table and is caught by its Try block.
            sqlMPIDetail &= " 	 RecommendationID int,"
            sqlMPIDetail &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            sqlMPIDetail &= " ("
            sqlMPIDetail &= " 	[MPIDetailID] ASC"
            sqlMPIDetail &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlMPIDetail &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlMPIDetail)

        End If

        'MPI Header Record
        If Not lstTables.Contains("BOT_MPI_Header") Then

            'We need to check if this is a conversion
            ' A conversion happens when the BOT_Report_Category tables exist but
            ' the MPI tables are missing
            If lstTables.Contains("BOT_Report_Category") Then boolUAMDelete = True

            'Now create the MPI Header table
            Dim strSQL As String = String.Empty
            ' Only ReportTitle lacks a default, so the port's INSERT can supply just that column
            ' once the two defaults below exist.
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_Header]("
            strSQL &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

            ' These defaults are what let the port insert a header with only ReportTitle; without
            ' them its NOT NULL IsDeleted and DateTimeStamp would reject the row.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'MPI Group
        If Not lstTables.Contains("BOT_MPI_Group") Then

            ' The port supplies MPIHeaderID, GroupName and SequenceNo; the remaining NOT NULL
            ' columns rely on the two defaults added next.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_Group]("
            strSQL &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIHeaderID] [int] NOT NULL,"
            strSQL &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            strSQL &= " 	[SequenceNo] [int] NOT NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

            ' Must exist before the port runs, which inserts groups without IsDeleted or
            ' DateTimeStamp.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'MPI GroupPoint
        If Not lstTables.Contains("BOT_MPI_GroupPoint") Then

            ' Links groups to points, with SequenceNo giving each point's position inside its
            ' group.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_GroupPoint]("
            strSQL &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIGroupID] [int] NOT NULL,"
            strSQL &= " 	[MPIPointID] [int] NOT NULL,"
            strSQL &= " 	[SequenceNo] [int] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

            ' The port inserts group-point rows without SequenceNo, so each starts at 0 from this
            ' default until its cursor numbers them.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")

        End If

        'MPI Point
        If Not lstTables.Contains("BOT_MPI_Point") Then

            ' The port fills Description, the two intervals and CategoryID; IsDeleted and
            ' DateTimeStamp come from the defaults below.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_Point]("
            strSQL &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[Description] [nvarchar](255) NOT NULL,"
            strSQL &= " 	[MonthInterval] [int] NOT NULL,"
            strSQL &= " 	[MileInterval] [int] NOT NULL,"
            strSQL &= " 	[CategoryID] [int] NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

            ' All four defaults are created before the port, whose point insert leaves IsDeleted
            ' and DateTimeStamp out.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'MPI PointCannedItem
        If Not lstTables.Contains("BOT_MPI_PointCannedItem") Then

            ' The port writes only MPIPointID, Title, Description and CannedItemType, leaving the
            ' other four NOT NULL columns to the defaults that follow.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_PointCannedItem]("
            strSQL &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIPointID] [int] NOT NULL,"
            strSQL &= " 	[CannedItemType] [int] NOT NULL,"
            strSQL &= " 	[Title] [nvarchar](200) NOT NULL,"
            strSQL &= " 	[Description] [nvarchar](2000) NOT NULL,"
            strSQL &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            strSQL &= " 	[IsDefaultRed] [bit] NOT NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

            ' Without these four defaults the port's canned item insert would violate the NOT NULL
            ' columns it leaves out.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'MPI Canned Job
        If Not lstTables.Contains("BOT_MPI_PointCannedJob") Then

            ' A plain link table from point to canned job with no defaults or key constraint.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_MPI_PointCannedJob]("
            strSQL &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIPointID] [int] NOT NULL,"
            strSQL &= " 	[CannedJobId] [int] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(strSQL)

        End If

        'BOT_Kiosk_Joblist Table
        If Not lstTables.Contains("BOT_Kiosk_Joblist") Then

            ' The table is created and then seeded in a separate statement, so the seed runs only
            ' on the call that creates it.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Kiosk_Joblist]("
            strSQL &= " 	[JobId] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[CannedJobId] [int] NULL"
            strSQL &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(strSQL)

            ' Seeds the list with up to 10 canned jobs, ranked by how many line items in matching
            ' repair orders use each job; a job used on 40 line items ranks above one used on 12.
            ' Jobs with a blank description or line items with no category are left out.
            strSQL = String.Empty
            strSQL &= "         INSERT INTO SM.BOT_Kiosk_Joblist (CannedJobId)"
            strSQL &= " 		SELECT TOP 10 LI.CannedJobId"
            strSQL &= " 		FROM SM.RepairOrder RO"
            strSQL &= " 		INNER JOIN SM.RepairOrderLineItemSequence ROLIS ON ROLIS.RepairOrderId = RO.RepairOrderId"
            strSQL &= " 		INNER JOIN SM.LineItem LI ON LI.LineItemId = ROLIS.LineItemId"
            strSQL &= " 		INNER JOIN SM.CannedJob CJ ON CJ.CannedJobId = LI.CannedJobId"
            strSQL &= " 		WHERE LI.CategoryId IS NOT NULL"
            ' Only orders in these two phase ids and posted after the date literal count; the
            ' yyyymmdd literal reads the same under every language setting.
            strSQL &= " 		  AND RO.RepairOrderPhaseId IN (6,7)"
            strSQL &= " 		  AND RO.DatePosted > '20010101'"
            strSQL &= " 		  AND CJ.[Description] !=''"
            strSQL &= " 		GROUP BY LI.CannedJobId, CJ.[Description]"
            ' TOP 10 with no tie-breaker, so when several jobs share the tenth-highest count the
            ' server picks which of them gets in.
            strSQL &= " 		ORDER BY Count(CJ.CannedJobId) DESC"

            _DatabaseConnection.Execute(strSQL)

        End If

        'BOT_Kiosk_Weather_Hist
        If Not lstTables.Contains("BOT_Kiosk_Weather_Hist") Then

            ' Temp is the only required column; the rest accept NULL and DateTimeStamp has no
            ' default.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Kiosk_Weather_Hist]("
            strSQL &= " 	[Entry_ID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[Temp] [float] NOT NULL,"
            strSQL &= " 	[Precipitation] [nvarchar](20) NULL,"
            strSQL &= " 	[Condition] [nvarchar](50) NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

        End If

        'BOT_Kiosk_Upsell_Jobs
        If Not lstTables.Contains("BOT_Kiosk_Upsell_Jobs") Then

            ' Key is a reserved word in T-SQL, hence the brackets around that column name.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Kiosk_Upsell_Jobs]("
            strSQL &= " 	[ID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[Title] [nvarchar](30) NOT NULL,"
            ' Title and Key are limited to 30 characters and must be supplied; Description may be
            ' NULL.
            strSQL &= " 	[Key] [nvarchar](30) NOT NULL,"
            strSQL &= " 	[Description] [nvarchar](4000) NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)

        End If

        'BOT_Text_Queue
        If Not lstTables.Contains("BOT_Text_Queue") Then

            ' CustID is the only required column besides the identity.
            Dim strSQL As String = String.Empty
            strSQL &= "  CREATE TABLE [SM].[BOT_Text_Queue]("
            strSQL &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[QueueTypeID] [int] NULL,"
            strSQL &= " 	[CustID] [int] NOT NULL,"
            strSQL &= " 	[CustName] [nvarchar](255) NULL,"
            strSQL &= " 	[TextMessage] [nvarchar](2000) NULL,"
            strSQL &= " 	[IsSent] [bit] NULL,"
            strSQL &= " 	[IsDeleted] [bit] NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )  "

            _DatabaseConnection.Execute(strSQL)

            ' With these defaults a queued text starts unsent and not deleted, stamped with the
            ' server time.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'BOT_Text_ReviewDetail
        If Not lstTables.Contains("BOT_Text_ReviewDetail") Then

            ' Only the timestamp gets a default; the rest of each review row is supplied by the
            ' writer.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Text_ReviewDetail]("
            strSQL &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[RatingValue] [int] NULL,"
            strSQL &= " 	[Person] [nvarchar](255) NULL,"
            strSQL &= " 	[CustomerID] [int] NULL,"
            strSQL &= " 	[ReviewText] [nvarchar](4000) NULL,"
            strSQL &= " 	[ReviewDate] [datetime] NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " ) "

            _DatabaseConnection.Execute(strSQL)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        'BOT_Text_ReviewSummary 
        If Not lstTables.Contains("BOT_Text_ReviewSummary") Then

            ' TotalRatings is NOT NULL with no default, so each summary insert must give a count;
            ' AverageRating keeps two decimal places.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Text_ReviewSummary]("
            strSQL &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            strSQL &= " 	[TotalRatings] [int] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )"

            _DatabaseConnection.Execute(strSQL)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        'BOT_Text_ReviewSummaryLog 
        If Not lstTables.Contains("BOT_Text_ReviewSummaryLog") Then

            ' Same columns as the summary table, so summary rows can be copied here as a history.
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [SM].[BOT_Text_ReviewSummaryLog]("
            strSQL &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            strSQL &= " 	[TotalRatings] [int] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )"

            _DatabaseConnection.Execute(strSQL)

            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        'BOT_CallerID_Log
        If Not lstTables.Contains("BOT_CallerID_Log") Then

            ' No key or default; CallDate must be supplied by the writer.
            Dim sql As String = String.Empty
            sql &= "  CREATE TABLE SM.BOT_CallerID_Log ("
            sql &= "  LogID [int] IDENTITY(1,1), "
            sql &= "  CallDate datetime, "
            sql &= "  CallName nvarchar(150), "
            sql &= "  PhoneNum nvarchar(50), "
            sql &= "  CustID int, "
            sql &= "  CallType nvarchar(10), "
            sql &= "  CallDuration int, "
            sql &= "  Rings int, "
            sql &= "  LineNumber int"
            sql &= "  )"
            _DatabaseConnection.Execute(sql)
        End If

        'BOT_DbVersion
        If Not lstTables.Contains("BOT_DbVersion") Then
            ' The table starts with a single row holding 1, which the numbered steps below treat
            ' as their starting point.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO SM.BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        'Check if there are any db updates we need to execute
        Dim intBotDbVersion As Integer = GetBotDbVersion()

        ' Each version check tests the value left by the one before, so one call walks a database
        ' forward through every remaining step. A database at 1 runs steps 1 through 5 and ends at
        ' 6; one already at 4 runs only steps 4 and 5.
        If intBotDbVersion = 1 Then
            'Update BOT_LSP_SELECTION with OilType
            _DatabaseConnection.TryExecute("ALTER TABLE SM.BOT_LSP_SELECTION Add OilType nvarchar(255) ")
            intBotDbVersion += 1
            ' The new version is stored after each step rather than once at the end, so if a later
            ' step throws, the next call resumes from the first step not yet recorded.
            UpdateBotDbVersion(intBotDbVersion)
        End If

        ' Adds MediaUrl to the text transaction table, which its CREATE statement does not
        ' include.
        If intBotDbVersion = 2 Then
            'Update BOT_Text_Transaction with MediaUrl
            _DatabaseConnection.TryExecute("ALTER TABLE SM.BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            intBotDbVersion += 1
            UpdateBotDbVersion(intBotDbVersion)
        End If

        ' Gives the vehicle, line item and inspection image tables an IsVideo column; the
        ' signature image table does not get one.
        If intBotDbVersion = 3 Then

            'Insp image 
            _DatabaseConnection.TryExecute("ALTER TABLE SM.BOT_Mobile_MPIImage Add IsVideo bit ")
            'lineitem image
            _DatabaseConnection.TryExecute("ALTER TABLE SM.BOT_Mobile_LineItemImage Add IsVideo bit ")
            'vehicle image
            _DatabaseConnection.TryExecute("ALTER TABLE SM.BOT_Mobile_VehicleImage Add IsVideo bit ")
            intBotDbVersion += 1
            UpdateBotDbVersion(intBotDbVersion)
        End If

        ' Several of these columns are already in the fresh CREATE statements, so on a new
        ' database some of these ALTERs fail on duplicate names. Each sits in its own Try block so
        ' one failure does not stop the rest.
        If intBotDbVersion = 4 Then

            Dim query As String = String.Empty
            ' Each Try catches and discards any exception, so a failed ALTER leaves no trace and
            ' the step still advances the version at the end.
            Try
                'BOT_Mobile_MPI_Header
                query = " ALTER TABLE SM.BOT_Mobile_MPI_Header"
                query &= "         ADD OrderTotalBeforeInspection money"
                _DatabaseConnection.TryExecute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_Mobile_MPI_Header
                query = " ALTER TABLE SM.BOT_Mobile_MPI_Header"
                query &= "     ADD"
                query &= "         ReportTitle nvarchar(200),"
                query &= "         InspectionStatus nvarchar(200),"
                query &= "         StartDateTime datetime,"
                query &= "         EndDateTime datetime,"
                query &= "         OrderRevisionID int"
                _DatabaseConnection.TryExecute(query)
            Catch ex As Exception

            End Try

            ' Adds the two columns together, so if either already exists the whole statement fails
            ' and neither is added.
            Try
                'BOT_Mobile_MPI_Detail
                query = " ALTER TABLE SM.BOT_Mobile_MPI_Detail ADD MPIPointID int, SequenceNo int"
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_Mobile_MPI_Detail
                query = " ALTER TABLE SM.BOT_Mobile_MPI_Detail ADD RecommendationID int"
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_LSP_AutoPrint
                query = " ALTER TABLE SM.BOT_LSP_AutoPrint ADD StickerData nvarchar(2000)"
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_LSP_Selection
                query = " ALTER TABLE SM.BOT_LSP_Selection ADD OilViscosity nvarchar(255)"
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_Text_Transaction
                query = " ALTER TABLE SM.BOT_Text_Transaction ADD CustName nvarchar(255)"
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            Try
                'BOT_LSP_AutoPrint
                query = " ALTER TABLE SM.[BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]   "
                _DatabaseConnection.Execute(query)
            Catch ex As Exception

            End Try

            ' Step 4 always advances to 5, whichever of its ALTERs succeeded.
            intBotDbVersion += 1
            UpdateBotDbVersion(intBotDbVersion)

        End If

        ' Marks as deleted the canned items whose title and description are both empty strings,
        ' touching only rows not already deleted.
        If intBotDbVersion = 5 Then
            Dim query As String = String.Empty
            query &= " UPDATE  SM.BOT_MPI_PointCannedItem "
            query &= " SET IsDeleted = 1"
            ' Only empty strings match; rows where either column is NULL are not changed by this
            ' update.
            query &= " where title = '' AND description = '' and isdeleted = 0"
            _DatabaseConnection.TryExecute(query)

            intBotDbVersion += 1
            UpdateBotDbVersion(intBotDbVersion)
        End If

        'Add the first text message recorded
        If boolAddTextTransactionMsg Then
            ' The sample item is built as inbound, with the current time and empty strings for its
            ' two trailing text arguments.
            Dim SampleInboundItem As TextMessageItem = New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty)
            InsertTextMessageTransaction(SampleInboundItem)
        End If

        'Now create the Repair Order Status table
        If Not lstTables.Contains("BOT_RepairOrderStatus") Then

            ' StatusDescription is 21 characters, matching the variables the status trigger
            ' declares.
            Dim sqlRepairOrderStatus As String = String.Empty
            sqlRepairOrderStatus &= "    CREATE TABLE [SM].[BOT_RepairOrderStatus]("
            sqlRepairOrderStatus &= "	[RepairOrderID] [int] NULL,"
            sqlRepairOrderStatus &= "	[StatusDescription] [nvarchar](21) NULL,"
            sqlRepairOrderStatus &= "	[DateTimeStamp] [datetime] NULL"
            sqlRepairOrderStatus &= ") ON [PRIMARY]"
            ' The default is unnamed, so SQL Server generates its constraint name.
            sqlRepairOrderStatus &= " ALTER TABLE [SM].[BOT_RepairOrderStatus] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sqlRepairOrderStatus)

        End If

        ' CREATE TRIGGER has to be the first statement in its batch, so it is sent on its own. A
        ' failure is swallowed, and because the name is still missing from sys.triggers the
        ' creation is tried again on the next call.
        If Not lstTriggers.Contains("trgInsertRepairOrderStatus") Then
            Dim sqlTrigger As String = String.Empty
            sqlTrigger &= "              CREATE TRIGGER [SM].[trgInsertRepairOrderStatus] ON [SM].[RepairOrder]"
            sqlTrigger &= "              AFTER UPDATE"
            sqlTrigger &= "              AS "
            sqlTrigger &= "              BEGIN"
            sqlTrigger &= " 				 IF UPDATE([StatusDescription]) "
            sqlTrigger &= " 				 DECLARE @RepairOrderID int"
            sqlTrigger &= " 				 DECLARE @StatusDescription nvarchar(21)"
            sqlTrigger &= " 				 DECLARE @PrevStatusDescription nvarchar(21)"
            ' Each updated order is compared on its own row of inserted, so an UPDATE that touches
            ' several orders logs each of them. 'BOT' stands in for "no history yet", so the first
            ' non-empty status of an order is always logged. After that, a row is added only when
            ' the status differs from the latest logged one. Blank or NULL statuses are never logged.
            sqlTrigger &= " 				   INSERT INTO [SM].[BOT_RepairOrderStatus] (RepairOrderID, StatusDescription)"
            sqlTrigger &= " 				   SELECT RO.RepairOrderID, RO.StatusDescription FROM SM.RepairOrder RO"
            sqlTrigger &= "              		INNER JOIN inserted i ON i.RepairOrderID = RO.RepairOrderID"
            sqlTrigger &= "              		WHERE isNull(i.StatusDescription, '') <> ''"
            ' Worked example: order 7 last logged "Waiting" and is updated to "Waiting" again, so
            ' nothing is added; updated to "Ready", a row is added. Order 9 has no rows, the
            ' subquery gives NULL, 'BOT' is compared instead, and its first status is logged.
            sqlTrigger &= "              		AND isNull(i.StatusDescription, '') <> ISNULL((SELECT TOP 1 ISNULL(S.StatusDescription, 'BOT')"
            sqlTrigger &= "              		FROM [SM].[BOT_RepairOrderStatus] S WHERE S.RepairOrderID = i.RepairOrderID"
            sqlTrigger &= "              		ORDER BY S.DateTimeStamp DESC), 'BOT')"
            sqlTrigger &= "              END"
            ' Errors from the server while creating the trigger are discarded, so the method
            ' continues with the remaining steps.
            Try
                _DatabaseConnection.Execute(sqlTrigger)
            Catch ex As Exception
            End Try
        End If

        '  RepairOrderPhase Table
        If Not lstTables.Contains("BOT_RepairOrderPhase") Then
            Dim sqlRepairPhase As String = String.Empty
            sqlRepairPhase &= "                 CREATE TABLE [SM].[BOT_RepairOrderPhase]("
            sqlRepairPhase &= "             	[RepairOrderID] [int] NULL,"
            sqlRepairPhase &= "             	[RepairOrderPhaseID] int NULL,"
            sqlRepairPhase &= "             	[DateTimeStamp] [datetime] NULL"
            sqlRepairPhase &= "             ) ON [PRIMARY]"
            sqlRepairPhase &= "              ALTER TABLE [SM].[BOT_RepairOrderPhase] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sqlRepairPhase)
        End If

        ' Created under the same rule as the status trigger: only when its name is missing, alone
        ' in its batch, with any failure discarded.
        If Not lstTriggers.Contains("trgInsertRepairOrderPhase") Then
            Dim sqlTrigger As String = String.Empty
            sqlTrigger &= " CREATE TRIGGER [SM].[trgInsertRepairOrderPhase] ON [SM].[RepairOrder]"
            sqlTrigger &= " AFTER UPDATE"
            sqlTrigger &= " AS "
            sqlTrigger &= " BEGIN"
            sqlTrigger &= " IF UPDATE([RepairOrderPhaseID]) "
            sqlTrigger &= " 	DECLARE @RepairOrderID int"
            sqlTrigger &= " 	DECLARE @RepairOrderPhaseID int "
            ' The INSERT below does not read these variables; it takes its order ids from inserted
            ' directly.
            sqlTrigger &= " 	SELECT @RepairOrderID = i.RepairOrderID, @RepairOrderPhaseID = i.RepairOrderPhaseID  FROM inserted i"
            sqlTrigger &= " 	INSERT INTO [SM].[BOT_RepairOrderPhase] (RepairOrderID, RepairOrderPhaseID, DateTimeStamp)"
            ' Records the current phase of each updated order with the server time.
            sqlTrigger &= " 	SELECT RepairOrder.RepairOrderID, RepairOrder.RepairOrderPhaseID, getdate()"
            sqlTrigger &= " 	FROM SM.RepairOrder LEFT  JOIN"
            sqlTrigger &= " 			SM.[BOT_RepairOrderPhase] ON RepairOrder.RepairOrderID = [BOT_RepairOrderPhase].RepairOrderID AND "
            sqlTrigger &= " 					RepairOrder.RepairOrderPhaseID = [BOT_RepairOrderPhase].RepairOrderPhaseID"
            ' The LEFT JOIN keeps only orders whose current phase has never been logged for them.
            ' For example, order 5 moving from phase 2 to 3 and back to 2 logs 2 and 3 but not the
            ' return to 2, because the pair 5 and 2 already exists.
            sqlTrigger &= " 	WHERE RepairOrder.RepairOrderID IN (SELECT i.RepairOrderID FROM inserted i)  AND [BOT_RepairOrderPhase].RepairOrderPhaseID IS NULL"
            sqlTrigger &= " 	"
            sqlTrigger &= " END"
            ' Function creation, like trigger creation, must stand alone in its batch and its
            ' errors are discarded.
            Try
                _DatabaseConnection.Execute(sqlTrigger)
            Catch ex As Exception
            End Try
        End If

        'Function BOT_JsonEscape
        If Not lstFunctions.Contains("BOT_JsonEscape") Then
            ' NULL becomes the JSON literal null. Strings written as a plain JSON number that parse
            ' as float go out unquoted, so '12.5' gives 12.5 and 'abc' gives "abc"; control
            ' characters are written as \u00XX escapes. Backslashes are escaped before quotes, so
            ' the backslashes added for quotes are not doubled; a"b gives "a\"b". TRY_PARSE needs
            ' SQL Server 2012 or later.
            Dim sqlFunction As String = "
                    CREATE FUNCTION [SM].[BOT_JsonEscape](@value nvarchar(max) )
	                    returns nvarchar(max)
	                    as begin
 
	                     if (@value is null) return 'null'
	                     if (TRY_PARSE( @value as float) is not null
	                         and @value not like '%[^0-9.eE+-]%'
	                         and @value not like '+%' and @value not like '-[^0-9]%' and @value not like '[.eE]%'
	                         and @value not like '0[0-9]%' and @value not like '-0[0-9]%'
	                         and @value not like '%.' and @value not like '%.[^0-9]%' and @value not like '%[^0-9].%') return @value

	                     set @value=replace(@value,'\','\\')
	                     set @value=replace(@value,'""','\""')

	                     declare @i int
	                     set @i=0
	                     while @i<32 begin
	                       set @value=replace(@value collate Latin1_General_BIN,nchar(@i),'\u00'+substring('0123456789abcdef',@i/16+1,1)+substring('0123456789abcdef',@i%16+1,1))
	                       set @i=@i+1
	                     end

	                     return '""'+@value+'""'
                    end
            "
            Try
                _DatabaseConnection.Execute(sqlFunction)
            Catch ex As Exception
            End Try
        End If

        'Function BOT_XmlToJson
        If Not lstFunctions.Contains("BOT_XmlToJson") Then
            ' Turns each root element into a one-element array holding an object: each child
            ' element becomes a "name": value pair, text-only children are escaped through
            ' BOT_JsonEscape, and children with their own elements recurse. For example,
            ' <r><a>1</a><b>x</b></r> gives [ {"a":1,"b":"x"}], and <r><c><d>2</d></c></r> gives [
            ' {"c":[ {"d":2}]}]. Only elements are read, not attributes, and an empty child gives
            ' null.
            Dim sqlFunction As String = "
                    CREATE FUNCTION [SM].[BOT_XmlToJson](@XmlData xml)
                    RETURNS nvarchar(max)
                    AS
                    BEGIN
                      declare @m nvarchar(max)
                      SELECT @m='['+Stuff
                      (
                         (SELECT theline from
                        (SELECT ','+' {'+Stuff
                           (
                                  (SELECT ','""'+coalesce(b.c.value('local-name(.)', 'NVARCHAR(255)'),'')+'"":'+
                                          case when b.c.value('count(*)','int')=0 
                                          then [SM].[BOT_JsonEscape](b.c.value('text()[1]','NVARCHAR(MAX)'))
                                          else SM.BOT_XmlToJson(b.c.query('.'))
                                          end
                                     from x.a.nodes('*') b(c)                                                                
                                     for xml path(''),TYPE).value('(./text())[1]','NVARCHAR(MAX)')
                                   ,1,1,'')+'}'
                              from @XmlData.nodes('/*') x(a)
                           ) JSON(theLine)
                           for xml path(''),TYPE).value('.','NVARCHAR(MAX)')
                          ,1,1,'')+']'
                       return @m
                    END
            "
            ' Created after BOT_JsonEscape, which this function calls; failures are discarded as
            ' for the other function.
            Try
                _DatabaseConnection.Execute(sqlFunction)
            Catch ex As Exception
            End Try
        End If

        ' Runs only on the call that created BOT_MPI_Header while BOT_Report_Category existed.
        ' Every table it writes to, and every default it relies on, was created above.
        If boolUAMDelete Then
            'Here is where we want to port over the old BOT_Report_ tables to the new BOT_MPI_ tables
            ' Old                   New
            ' BOT_Report_Category   BOT_MPI_Points
            ' BOT_Report_Category   BOT_MPI_Group
            ' BOT_Report_CategoryRec  BOT_MPI_PointCannedItem

            Dim sqlUAM As String = ""
            ' The header and groups go in one batch, so the header id held in this variable is
            ' still in scope when the groups are inserted.
            sqlUAM &= " DECLARE @MPIHeaderID int"

            '---- CREATE HEADER
            sqlUAM &= " INSERT INTO SM.BOT_MPI_Header(ReportTitle)"
            sqlUAM &= " SELECT TOP 1 ReportTitle FROM SM.BOT_Report_CategoryInterval"

            ' SCOPE_IDENTITY returns the MPIHeaderID generated by the insert just above in this
            ' batch.
            sqlUAM &= " SET @MPIHeaderID = (SELECT SCOPE_IDENTITY())"

            '---- CREATE GROUPS
            sqlUAM &= " CREATE TABLE #tmpGroups("
            sqlUAM &= " 	GroupName nvarchar(255)"
            sqlUAM &= " )"

            sqlUAM &= " INSERT INTO #tmpGroups (GroupName)"
            sqlUAM &= " SELECT DISTINCT GroupName"
            sqlUAM &= " FROM SM.BOT_Report_Category"
            sqlUAM &= " ORDER BY GroupName"

            sqlUAM &= " INSERT INTO SM.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
            ' Groups are numbered in alphabetical order starting at 0, so "Brakes" and "Tires" get
            ' 0 and 1.
            sqlUAM &= " SELECT  @MPIHeaderID, GroupName, ROW_NUMBER() OVER(ORDER BY GroupName) - 1"
            sqlUAM &= " FROM #tmpGroups"
            sqlUAM &= " ORDER BY GroupName"

            sqlUAM &= " DROP TABLE #tmpGroups"

            ' The temporary table is dropped at the end of the same batch that created it.
            _DatabaseConnection.Execute(sqlUAM)

            '-- CREATE POINTS (DESCRIPTION, MONTH INTERVAL, MILE INTERVAL)
            sqlUAM = " INSERT INTO SM.BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID)"
            ' Every old category row becomes one point. CategoryID is found by matching the old
            ' Category text to SM.Category.Description and is NULL when no description matches.
            sqlUAM &= " SELECT        SM.BOT_Report_Category.Description, SM.BOT_Report_Category.MonthInterval, SM.BOT_Report_Category.MileInterval, SM.Category.CategoryId"
            sqlUAM &= " FROM            SM.BOT_Report_Category LEFT OUTER JOIN"
            sqlUAM &= "                          SM.Category ON SM.BOT_Report_Category.Category = SM.Category.Description"
            _DatabaseConnection.Execute(sqlUAM)

            ' Links each new point to its group by matching it back to the old row on description
            ' and both intervals, then matching the old GroupName to the new group. SequenceNo is
            ' left to its default of 0.
            sqlUAM = " INSERT INTO SM.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID)"
            sqlUAM &= " SELECT     SM.BOT_MPI_Group.MPIGroupID, SM.BOT_MPI_Point.MPIPointID"
            sqlUAM &= " FROM            SM.BOT_MPI_Point INNER JOIN"
            ' Two old rows with the same description and intervals match each other's points, so
            ' such duplicates produce extra links.
            sqlUAM &= "                          SM.BOT_Report_Category ON SM.BOT_MPI_Point.Description = SM.BOT_Report_Category.Description AND SM.BOT_MPI_Point.MonthInterval = SM.BOT_Report_Category.MonthInterval AND "
            sqlUAM &= "                          SM.BOT_MPI_Point.MileInterval = SM.BOT_Report_Category.MileInterval INNER JOIN"
            sqlUAM &= "                          SM.BOT_MPI_Group ON SM.BOT_Report_Category.GroupName = SM.BOT_MPI_Group.GroupName"
            sqlUAM &= " ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description"

            '-- CREATE GROUP/POINT
            sqlUAM &= " DECLARE @MPIGroupID int"
            sqlUAM &= " DECLARE @MPIPointID int"
            ' The cursor is sent in the same batch as the link insert above, so it numbers the
            ' rows that insert just wrote.
            sqlUAM &= " DECLARE @GroupPointCursor cursor "
            sqlUAM &= " DECLARE @SequenceNo int"
            sqlUAM &= " DECLARE @HoldMPIGroupID int"

            ' Group ids come from an identity that starts at 1, so -1 makes the first fetched row
            ' always count as a new group.
            sqlUAM &= " SET @HoldMPIGroupID = -1"
            sqlUAM &= " SET @GroupPointCursor = CURSOR FOR"
            sqlUAM &= " SELECT        SM.BOT_MPI_GroupPoint.MPIGroupID, SM.BOT_MPI_GroupPoint.MPIPointID"
            sqlUAM &= " FROM            SM.BOT_MPI_GroupPoint INNER JOIN"
            sqlUAM &= "                          SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID"
            sqlUAM &= " ORDER BY SM.BOT_MPI_GroupPoint.MPIGroupID, SM.BOT_MPI_Point.Description"

            sqlUAM &= " OPEN @GroupPointCursor"
            sqlUAM &= " 	WHILE 1 = 1"
            sqlUAM &= " 	BEGIN"
            ' Rows arrive ordered by group and then point description, which is what lets one
            ' running counter number each group in turn.
            sqlUAM &= " 		FETCH NEXT FROM @GroupPointCursor INTO @MPIGroupID, @MPIPointID"
            sqlUAM &= " 		IF @@FETCH_STATUS <> 0"
            sqlUAM &= " 		BEGIN"
            sqlUAM &= " 			BREAK"
            sqlUAM &= " 		END"
            ' A new group resets the counter to 0; otherwise it goes up by one. For group 3 with
            ' points "Belts", "Hoses" and "Wipers", the sequence numbers are 0, 1 and 2, and the
            ' next group starts again at 0.
            sqlUAM &= " 		IF @HoldMPIGroupID <> @MPIGroupID"
            sqlUAM &= " 			BEGIN"
            sqlUAM &= " 				SET @HoldMPIGroupID = @MPIGroupID"
            sqlUAM &= " 				SET @SequenceNo = 0"
            sqlUAM &= " 			END"
            sqlUAM &= " 		ELSE"
            sqlUAM &= " 			BEGIN"
            sqlUAM &= " 				SET @SequenceNo = @SequenceNo + 1"
            sqlUAM &= " 			END"
            ' Updates by group and point id together, so a point linked to two groups gets a
            ' separate number in each.
            sqlUAM &= " 		UPDATE SM.BOT_MPI_GroupPoint"
            sqlUAM &= " 		SET SequenceNo = @SequenceNo"
            sqlUAM &= " 		WHERE MPIGroupID = @MPIGroupID AND @MPIPointID = MPIPointID	  "
            sqlUAM &= " 	END"
            sqlUAM &= " CLOSE @GroupPointCursor"
            sqlUAM &= " DEALLOCATE @GroupPointCursor"
            ' The cursor is closed and deallocated inside the batch, so nothing is left open after
            ' this Execute returns.
            _DatabaseConnection.Execute(sqlUAM)

            '-- CREATE ITEMS
            sqlUAM = " INSERT INTO SM.BOT_MPI_PointCannedItem (MPIPointID, Title, Description, CannedItemType)"
            ' Every old recommendation becomes a canned item of type 0; its flags, deletion mark
            ' and timestamp come from the table defaults.
            sqlUAM &= " SELECT        SM.BOT_MPI_Point.MPIPointID, SM.BOT_Report_CategoryRec.Title, SM.BOT_Report_CategoryRec.Description, 0"
            sqlUAM &= " FROM            SM.BOT_Report_CategoryRec INNER JOIN"
            sqlUAM &= "                          SM.BOT_Report_Category ON SM.BOT_Report_CategoryRec.ItemID = SM.BOT_Report_Category.ItemID INNER JOIN"
            ' Points are matched on description alone, so an old recommendation attaches to every
            ' new point that shares its category's description.
            sqlUAM &= "                          SM.BOT_MPI_Point ON SM.BOT_Report_Category.Description = SM.BOT_MPI_Point.Description"
            ' No flag or marker records that the port ran; it stays one-time only because
            ' BOT_MPI_Header now exists.
            _DatabaseConnection.Execute(sqlUAM)
        End If

        'Now run through patch scripts denoted by date for previous versions without a db version number
        Dim tblColumns As List(Of KeyValuePair(Of String, String)) = _DatabaseConnection.FillKeyValuePairList("SELECT TABLE_NAME, COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME LIKE 'BOT_%'")

        'if the BOT_LSP_Selection table exists with OilType column then skip this
        If Not tblColumns.Exists(Function(f) f.Key = "BOT_LSP_Selection" AndAlso f.Value = "OilType") Then
            ' Read after all the creates and version steps, so the column list reflects the schema
            ' as it now stands. The column is added only when the table lacks it, however the
            ' version counter reads.
            _DatabaseConnection.TryExecute(" ALTER TABLE SM.BOT_LSP_Selection ADD OilType nvarchar(255)")
        End If

        ' Same check for OilViscosity, which the version path adds only in step 4.
        If Not tblColumns.Exists(Function(f) f.Key = "BOT_LSP_Selection" AndAlso f.Value = "OilViscosity") Then
            _DatabaseConnection.TryExecute(" ALTER TABLE SM.BOT_LSP_Selection ADD OilViscosity nvarchar(255)")
        End If

    End Sub

#End Region

End Class
