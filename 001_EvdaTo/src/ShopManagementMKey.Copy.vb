' Brings a SQL Server database up to the schema the add-on features rely on: it creates each
' missing table, then applies numbered column changes. CheckDatabaseTables reads the base table
' names once and tests each expected table against that snapshot. It issues CREATE TABLE, default
' constraints and seed rows only for tables that are absent, so running it again on a complete
' database creates nothing. After the tables exist, it reads the stored schema version through
' GetBotDbVersion, runs the step whose number matches, and records the new number with
' UpdateBotDbVersion. A flag set when the text transaction table is first created triggers one
' seed message at the very end, after those steps have run.
Partial Public Class ShopManagementMKey
	Inherits ShopManagement

	Public Overrides Sub CheckDatabaseTables()
		' True only when BOT_Text_Transaction was absent at the start of this call; it decides
		' whether the welcome message is inserted at the end.
		Dim FirstCreateTable As Boolean = False
		' The list is read once and never refreshed, so tables created below are not added to it;
		' each check depends only on what existed before the call. The query keeps base tables
		' only, so a view with one of these names does not count as present.
		Dim sTableList As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")

		' A key/value store with a timestamp; no key or uniqueness constraint is declared, so the
		' database itself does not reject repeated keys.
		If Not sTableList.Contains("SharedSettings") Then
			_DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
		End If

		' Created here without a MediaUrl column. A new install still gets that column, because
		' BOT_DbVersion is also created below at version 1, which sends it through the version 1
		' step.
		If Not sTableList.Contains("BOT_Text_Transaction") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [BOT_Text_Transaction]("
			sCreate &= " 	[PhoneNum] [nvarchar](255) NULL,"
			sCreate &= " 	[TextMessage] [nvarchar](2000) NULL,"
			sCreate &= " 	[TimeSent] [datetime] NULL,"
			sCreate &= " 	[Direction] [nvarchar](20) NULL,"
			sCreate &= " 	[CustID] int NULL,"
			sCreate &= " 	[MsgGuid] [nvarchar](255) NULL,"
			sCreate &= " 	[CustName] [nvarchar](255) NULL"
			sCreate &= " ) "
			_DatabaseConnection.Execute(sCreate)
			' Set only after the CREATE call returns, so the welcome row is queued only for a
			' table this call made.
			FirstCreateTable = True
		End If

		If Not sTableList.Contains("BOT_Mobile_TeamChat") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
			sCreate &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[SentFromUserID] int NULL,"
			sCreate &= " 	[SentToUserID] int NULL,"
			sCreate &= " 	[MessageText] [nvarchar](2000) NULL,"
			sCreate &= " 	[ImageUnique] [uniqueidentifier] NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL,"
			sCreate &= " 	[IsDeleted] [bit] NULL"
			sCreate &= " )"
			' The CREATE and both ALTER statements go to the server as one batch in a single
			' Execute, separated only by spaces. The defaults fill DateTimeStamp with the server
			' time and IsDeleted with 0 when an insert leaves them out.
			sCreate &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
			sCreate &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
			_DatabaseConnection.Execute(sCreate)
		End If

		If Not sTableList.Contains("BOT_Text_Template") Then
			_DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(1000), TemplateShow int)")
			' Default templates are seeded only on the run that creates the table, so templates
			' later edited or removed are not restored on later runs.
			CreateTextMessageTemplateDefaults()
		End If

		If Not sTableList.Contains("BOT_LSP_BlackOut") Then
			' The blackout dates come from Utilities.HolidayList once, at creation; later changes
			' to that list never reach a table that already exists.
			_DatabaseConnection.Execute("CREATE TABLE BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")
			Dim sSql As String = String.Empty

			' All inserts are wrapped in one explicit transaction inside one batch, so the seed
			' goes to the server in a single Execute. With an empty holiday list the batch is only
			' BEGIN and COMMIT and inserts nothing.
			sSql &= "BEGIN TRANSACTION" & Environment.NewLine
			For Each BlackOutDate As DateTime In Utilities.HolidayList()
				' Each date is written as eight digits, year then month then day, using the
				' invariant culture. SQL Server reads that unseparated form the same way under any
				' language or date-format setting, so the stored day does not depend on regional
				' settings. Only the date part is written, so every row's time is midnight.
				sSql &= String.Format(" INSERT INTO  BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", BlackOutDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
			Next
			sSql &= "COMMIT TRANSACTION"
			_DatabaseConnection.Execute(sSql)
		End If

		' DateTimeStamp defaults to the server time. Apart from the identity, PrintType is the
		' only column declared NOT NULL, so a row needs only a print type.
		If Not sTableList.Contains("BOT_LSP_AutoPrint") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [BOT_LSP_AutoPrint]("
			sCreate &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
			sCreate &= " 	[PrintType] [int] NOT NULL,"
			sCreate &= " 	[VehicleID] int ,"
			sCreate &= " 	[CurrentMiles] [int]  ,"
			sCreate &= " 	[SelectedInterval] [int]  ,"
			sCreate &= " 	[ComputerName] [nvarchar](50)  ,"
			sCreate &= " 	[DateTimeStamp] [datetime]  ,"
			sCreate &= " 	[StickerData] [nvarchar](2000)  "
			sCreate &= " )"
			sCreate &= " ALTER TABLE [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "
			_DatabaseConnection.Execute(sCreate)
		End If

		' Rank is the only required column besides the identity, and DaysIntervalUoM holds a
		' single character.
		If Not sTableList.Contains("BOT_LSP_AdvSched") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE   [BOT_LSP_AdvSched]("
			sCreate &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[Rank] [int] NOT NULL,"
			sCreate &= " 	[CannedJobId] [int] NULL,"
			sCreate &= " 	[AutoAddRec] [bit] NULL,"
			sCreate &= " 	[RecText] [nvarchar](1000) NULL,"
			sCreate &= " 	[DeleteOldRec] [bit] NULL,"
			sCreate &= " 	[AutoAddAppt] [bit] NULL,"
			sCreate &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
			sCreate &= " 	[OdoInterval] [int] NULL,"
			sCreate &= " 	[DaysInterval] [int] NULL,"
			sCreate &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
			sCreate &= " )  "
			_DatabaseConnection.Execute(sCreate)
		End If

		If Not sTableList.Contains("BOT_LSP_Selection") Then
			' VehicleID is nvarchar(50) in this table, while the other tables created here store
			' their vehicle ids as int.
			_DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))")
		End If

		' This check passes a case-insensitive comparer because the table is created with the
		' casing Bot_Report_Coupons. The plain Contains used by the other checks compares exactly,
		' so it would never match that name and would attempt the CREATE on every run.
		If Not sTableList.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
			_DatabaseConnection.Execute("CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
		End If

		' The image itself is kept as text in an nvarchar(max) column, and TEXTIMAGE_ON [PRIMARY]
		' puts that large-value data in the same filegroup as the rows. ImageUnique has no
		' default, so it stays NULL unless an insert supplies one.
		If Not sTableList.Contains("BOT_Mobile_VehicleImage") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
			sCreate &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[VehicleID] int NOT NULL,"
			sCreate &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
			sCreate &= "    ImageUnique uniqueidentifier, "
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			' The default is added in a second Execute, after the table exists; the line item,
			' inspection and signature image tables below follow the same pattern.
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Same layout as the vehicle image table, but each row is tied to a line item through
		' LineItemID.
		If Not sTableList.Contains("BOT_Mobile_LineItemImage") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
			sCreate &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[LineItemID] [int] NOT NULL,"
			sCreate &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
			sCreate &= "    ImageUnique uniqueidentifier, "
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Tied to BOT_Mobile_MPI_Detail through MPIDetailID by value only. No foreign key is
		' declared, so creating this table before that one causes no error.
		If Not sTableList.Contains("BOT_Mobile_MPIImage") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
			sCreate &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIDetailID] [int] NOT NULL,"
			sCreate &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
			sCreate &= "    ImageUnique uniqueidentifier, "
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Same layout again, with each signature tied to a repair order through RepairOrderID.
		If Not sTableList.Contains("BOT_Mobile_SignatureImage") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
			sCreate &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[RepairOrderID] [int] NOT NULL,"
			sCreate &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
			sCreate &= "    ImageUnique uniqueidentifier, "
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' The MPI setup tables declare IsDeleted and DateTimeStamp NOT NULL; the defaults added
		' right after the CREATE let inserts leave both columns out.
		If Not sTableList.Contains("BOT_MPI_Header") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
			sCreate &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
			sCreate &= " 	[IsDeleted] [bit] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Groups point to a header through MPIHeaderID and are ordered within it by SequenceNo;
		' the link is by value, with no foreign key.
		If Not sTableList.Contains("BOT_MPI_Group") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
			sCreate &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIHeaderID] [int] NOT NULL,"
			sCreate &= " 	[GroupName] [nvarchar](255) NOT NULL,"
			sCreate &= " 	[SequenceNo] [int] NOT NULL,"
			sCreate &= " 	[IsDeleted] [bit] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' A link table between groups and points, so one point can appear in several groups, each
		' with its own SequenceNo, which defaults to 0.
		If Not sTableList.Contains("BOT_MPI_GroupPoint") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
			sCreate &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIGroupID] [int] NOT NULL,"
			sCreate &= " 	[MPIPointID] [int] NOT NULL,"
			sCreate &= " 	[SequenceNo] [int] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
		End If

		' MonthInterval and MileInterval default to 0 when an insert omits them, as do the
		' deletion flag and timestamp.
		If Not sTableList.Contains("BOT_MPI_Point") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
			sCreate &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[Description] [nvarchar](255) NOT NULL,"
			sCreate &= " 	[MonthInterval] [int] NOT NULL,"
			sCreate &= " 	[MileInterval] [int] NOT NULL,"
			sCreate &= " 	[CategoryID] [int] NULL,"
			sCreate &= " 	[IsDeleted] [bit] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Canned items hang off a point through MPIPointID; both default colour flags and
		' IsDeleted start at 0 unless an insert sets them.
		If Not sTableList.Contains("BOT_MPI_PointCannedItem") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
			sCreate &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIPointID] [int] NOT NULL,"
			sCreate &= " 	[CannedItemType] [int] NOT NULL,"
			sCreate &= " 	[Title] [nvarchar](200) NOT NULL,"
			sCreate &= " 	[Description] [nvarchar](2000) NOT NULL,"
			sCreate &= " 	[IsDefaultYellow] [bit] NOT NULL,"
			sCreate &= " 	[IsDefaultRed] [bit] NOT NULL,"
			sCreate &= " 	[IsDeleted] [bit] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' One row per point and canned job pairing, with no defaults or extra columns.
		If Not sTableList.Contains("BOT_MPI_PointCannedJob") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
			sCreate &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIPointID] [int] NOT NULL,"
			sCreate &= " 	[CannedJobId] [int] NOT NULL"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
		End If

		' Unlike most tables here, this one declares a named clustered primary key on MPIID inside
		' the CREATE, so MPIID values are unique and rows are stored in MPIID order.
		If Not sTableList.Contains("BOT_Mobile_MPI_Header") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
			sCreate &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPITypeID] [int] NULL,"
			sCreate &= " 	[RepairNumber] [int] NULL,"
			sCreate &= " 	[RepairOrderId] [int] NULL,"
			sCreate &= " 	[CustID] [int] NULL,"
			sCreate &= " 	[VehicleID] [int] NULL,"
			sCreate &= " 	[Odometer] [int] NULL,"
			sCreate &= " 	[GreenTotal] [int] NULL,"
			sCreate &= " 	[YellowTotal] [int] NULL,"
			sCreate &= " 	[RedTotal] [int] NULL,"
			sCreate &= " 	[NoneTotal] [int] NULL,"
			sCreate &= " 	[TechnicianID] [int] NULL,"
			sCreate &= " 	[Technician] [nvarchar](200) NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL,"
			sCreate &= " 	ReportTitle nvarchar(200),"
			sCreate &= " 	InspectionStatus nvarchar(200),"
			sCreate &= " 	StartDateTime datetime,"
			sCreate &= " 	EndDateTime datetime,"
			sCreate &= " 	OrderRevisionID int,"
			sCreate &= " 	OrderTotalBeforeInspection money"
			sCreate &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
			sCreate &= " ("
			sCreate &= " 	[MPIID] ASC"
			sCreate &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
		End If

		' Detail rows belong to a header through MPIID. They keep the category, group name,
		' description and intervals in their own columns next to MPIPointID rather than only
		' referencing the point, and carry their own named clustered primary key on MPIDetailID.
		If Not sTableList.Contains("BOT_Mobile_MPI_Detail") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
			sCreate &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[MPIID] [int] NULL,"
			sCreate &= " 	[Category] [nvarchar](255) NULL,"
			sCreate &= " 	[GroupName] [nvarchar](255) NULL,"
			sCreate &= " 	[MonthInterval] [int] NULL,"
			sCreate &= " 	[MileInterval] [int] NULL,"
			sCreate &= " 	[Description] [nvarchar](255) NULL,"
			sCreate &= " 	[LastMiles] [int] NULL,"
			sCreate &= " 	[LastDate] [datetime] NULL,"
			sCreate &= " 	[MilesPercent] [int] NULL,"
			sCreate &= " 	[DatePercent] [int] NULL,"
			sCreate &= " 	[FinalPercent] [int] NULL,"
			sCreate &= " 	[RecommendText] [nvarchar](2000) NULL,"
			sCreate &= " 	[Note] [nvarchar](1000) NULL,"
			sCreate &= " 	[Decision] [int] NULL,"
			sCreate &= " 	[CalculatedDecision] [int] NULL,"
			sCreate &= " MPIPointID int,"
			sCreate &= "  SequenceNo int,"
			sCreate &= "  RecommendationID int,"
			sCreate &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
			sCreate &= " ("
			sCreate &= " 	[MPIDetailID] ASC"
			sCreate &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
			sCreate &= " ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
		End If

		' One completion flag per line item. All columns are required and no defaults are added,
		' so every insert must give IsComplete and DateTimeStamp.
		If Not sTableList.Contains("BOT_Mobile_TechWorksheet") Then
			Dim sCreate As String = String.Empty
			sCreate &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
			sCreate &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= "                 [LineItemID] [int] NOT NULL,"
			sCreate &= "                 [IsComplete] [bit] NOT NULL,"
			sCreate &= "                 [DateTimeStamp] [datetime] NOT NULL"
			sCreate &= "             ) ON [PRIMARY]"
			_DatabaseConnection.Execute(sCreate)
		End If

		' The table, its default and the first row go in one batch, so a new table starts holding
		' VersionNumber 2 rather than empty.
		If Not sTableList.Contains("BOT_Mobile_Version") Then
			Dim sCreate As String = String.Empty
			sCreate &= "         CREATE TABLE [dbo].[BOT_Mobile_Version]("
			sCreate &= "             [MobileVersionID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= "             [VersionNumber] [int] NOT NULL,"
			sCreate &= "             [DateTimeStamp] [datetime] NOT NULL"
			sCreate &= "         ) ON [PRIMARY]"
			sCreate &= "         ALTER TABLE [BOT_Mobile_Version] ADD  CONSTRAINT [DF_BOT_Mobile_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
			' The inserted row omits DateTimeStamp, which works only because the ALTER earlier in
			' the same batch has already added its default.
			sCreate &= "         INSERT INTO [BOT_Mobile_Version] (VersionNumber) VALUES (2)"
			_DatabaseConnection.Execute(sCreate)
		End If

		' The kiosk job list is seeded once, at creation, from existing work order history.
		If Not sTableList.Contains("BOT_Kiosk_Joblist") Then
			_DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")

			' Lines are matched to packages by text, requiring wo_item.SalesPkg to equal
			' SalesPackage.Description, and only lines with ITEM_TYPE 'L' and LineClass above 0
			' count. Packages are grouped and ranked by how many lines matched: a package on 40
			' lines ranks above one on 12. Fewer than ten packages yields fewer rows, none yields
			' an empty table, and the server settles ties at the tenth place.
			Dim sInsert As String = String.Empty
			sInsert &= " INSERT INTO BOT_Kiosk_Joblist (CannedJobID)"
			sInsert &= " SELECT TOP 10 SalesPackage.SalesPackageID"
			sInsert &= " FROM wo_item INNER JOIN"
			sInsert &= " 		SalesPackage ON wo_item.SalesPkg = SalesPackage.[Description]"
			sInsert &= " WHERE   LineClass > 0   AND ITEM_TYPE = 'L'"
			sInsert &= " GROUP BY SalesPackage.SalesPackageID"
			sInsert &= " ORDER BY COUNT(SalesPackage.SalesPackageID) DESC"
			_DatabaseConnection.Execute(sInsert)
		End If

		' Only Temp is required; the other weather columns accept NULL and DateTimeStamp has no
		' default.
		If Not sTableList.Contains("BOT_Kiosk_Weather_Hist") Then
			Dim sCreate As String = String.Empty
			sCreate &= "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
			sCreate &= "                 [Entry_ID][int] IDENTITY(1,1),"
			sCreate &= "                 [Temp][float] NOT NULL,"
			sCreate &= "                 [Precipitation][nvarchar](20),"
			sCreate &= "                 [Condition][nvarchar](50),"
			sCreate &= "                 [DateTimeStamp][datetime]"
			sCreate &= "                 )"
			_DatabaseConnection.Execute(sCreate)
		End If

		' Title and Key are required and limited to 30 characters each.
		If Not sTableList.Contains("BOT_Kiosk_Upsell_Jobs") Then
			Dim sCreate As String = String.Empty
			sCreate &= "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
			sCreate &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 		[Title][nvarchar](30) NOT NULL,"
			sCreate &= " 		[Key] [nvarchar](30) NOT NULL,"
			sCreate &= " 		[Description] nvarchar(4000)"
			sCreate &= " 		)"
			_DatabaseConnection.Execute(sCreate)
		End If

		' Seeded with VersionNumber 2 in the same batch as its creation, in the same way as
		' BOT_Mobile_Version.
		If Not sTableList.Contains("BOT_Kiosk_Version") Then
			Dim sCreate As String = String.Empty
			sCreate &= "                 CREATE TABLE [BOT_Kiosk_Version]("
			sCreate &= "                     [KioskVersionID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= "                     [VersionNumber] [int] NOT NULL,"
			sCreate &= "                     [DateTimeStamp] [datetime] NOT NULL"
			sCreate &= "                 ) ON [PRIMARY]"
			sCreate &= "                 ALTER TABLE [BOT_Kiosk_Version] ADD  CONSTRAINT [DF_BOT_Kiosk_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
			sCreate &= "                 INSERT INTO [BOT_Kiosk_Version] (VersionNumber) VALUES (2)"
			_DatabaseConnection.Execute(sCreate)
		End If

		' CustID is nvarchar and required here, while BOT_Text_Transaction stores CustID as int.
		' With the defaults added below, a queued row needs only CustID; IsSent and IsDeleted
		' start at 0.
		If Not sTableList.Contains("BOT_Text_Queue") Then
			Dim sCreate As String = String.Empty
			sCreate &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
			sCreate &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[QueueTypeID] [int] NULL,"
			sCreate &= " 	[CustID] [nvarchar](255) NOT NULL,"
			sCreate &= " 	[CustName] [nvarchar](255) NULL,"
			sCreate &= " 	[TextMessage] [nvarchar](2000) NULL,"
			sCreate &= " 	[IsSent] [bit] NULL,"
			sCreate &= " 	[IsDeleted] [bit] NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " )  "
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' Each review row records a source, rating and text; only DateTimeStamp gets a default.
		If Not sTableList.Contains("BOT_Text_ReviewDetail") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
			sCreate &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[SourceID] [int] NULL,"
			sCreate &= " 	[RatingValue] [int] NULL,"
			sCreate &= " 	[Person] [nvarchar](255) NULL,"
			sCreate &= " 	[CustomerID] [int] NULL,"
			sCreate &= " 	[ReviewText] [nvarchar](4000) NULL,"
			sCreate &= " 	[ReviewDate] [datetime] NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " ) "
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' The summary and its log share identical columns, with TotalRatings required in both and
		' AverageRating kept to two decimal places.
		If Not sTableList.Contains("BOT_Text_ReviewSummary") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
			sCreate &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[SourceID] [int] NULL,"
			sCreate &= " 	[AverageRating] [decimal](9, 2) NULL,"
			sCreate &= " 	[TotalRatings] [int] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " )"
			_DatabaseConnection.Execute(sCreate)

			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		If Not sTableList.Contains("BOT_Text_ReviewSummaryLog") Then
			Dim sCreate As String = String.Empty
			sCreate &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
			sCreate &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
			sCreate &= " 	[SourceID] [int] NULL,"
			sCreate &= " 	[AverageRating] [decimal](9, 2) NULL,"
			sCreate &= " 	[TotalRatings] [int] NOT NULL,"
			sCreate &= " 	[DateTimeStamp] [datetime] NULL"
			sCreate &= " )"
			_DatabaseConnection.Execute(sCreate)
			_DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
		End If

		' A new version table starts with one row at 1, the baseline that sends a fresh database
		' through every step below. UpdateBotDbVersion rewrites every row, so this single row is
		' the one that tracks progress.
		If Not sTableList.Contains("BOT_DbVersion") Then
			_DatabaseConnection.Execute("CREATE TABLE BOT_DbVersion (VersionNumber int )")
			_DatabaseConnection.Execute("INSERT INTO BOT_DbVersion (VersionNumber) VALUES (1)")
		End If

		' A step runs only when the stored number equals its own number and then raises it by one,
		' so steps apply in order and at most once each. A later step testing the raised
		' iDbVersion would let one call climb several versions. For example, a stored 1 adds
		' MediaUrl and stores 2; the next run reads 2 and skips the step.
		Dim iDbVersion As Integer = GetBotDbVersion()
		If iDbVersion = 1 Then
			_DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
			iDbVersion += 1
			' The new number is written only after the ALTER call returns.
			UpdateBotDbVersion(iDbVersion)
		End If

		' Runs last, after the version steps, so the seed message goes into a table that already
		' has MediaUrl. The row is recorded as inbound and stamped with local time.
		If FirstCreateTable Then
			InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", DateTime.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
		End If
	End Sub

	''' <summary>
	''' Writes the schema version that GetBotDbVersion reads back. The UPDATE has no WHERE clause,
	''' so every row in BOT_DbVersion receives the value; because Version is an Integer, the
	''' concatenated text is always a plain number.
	''' </summary>
	Public Overrides Sub UpdateBotDbVersion(Version As Integer)
		_DatabaseConnection.Execute("UPDATE BOT_DbVersion SET VersionNumber = " & Version)
	End Sub
End Class
