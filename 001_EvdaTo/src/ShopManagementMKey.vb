' Makes sure every BOT_ support table exists in the SQL Server database behind
' _DatabaseConnection, creating and seeding any that are missing, and then brings that schema up
' to the latest stored version. CheckDatabaseTables reads the list of existing base tables once
' and runs an independent create block for each missing name. Some blocks also fill their new
' table: text templates, holiday blackout dates, a kiosk job list built from past work orders, and
' version rows. After every table exists, the stored number in BOT_DbVersion drives step-by-step
' upgrades, and each step records its progress through UpdateBotDbVersion. A welcome text message
' is written last, and only when the transaction table was created during this same call.
Imports EvdaTo.WebServiceIntegration.ServicesClientWrapper

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    ''' <summary>
    ''' Every block is guarded by the tableNames snapshot taken at the start, so a second run on a
    ''' complete database creates nothing. A table created part way through the run is never added
    ''' back into that list. Blocks that do CREATE and seeding as separate Execute calls can leave a
    ''' table existing but unseeded if a later call fails, and later runs will skip it.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' Set only when BOT_Text_Transaction is created in this run. It is read at the very end,
        ' so the welcome row is inserted after the table exists and after the MediaUrl upgrade has
        ' been applied.
        Dim InsertWelcomeMessage As Boolean = False
        ' Only base tables are listed, so a view with one of these names does not count as
        ' present. Only the bare name is returned, without the schema, so a same-named table in
        ' any schema suppresses creation.
        Dim tableNames = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        If Not tableNames.Contains("SharedSettings") Then
            ' The Key and Value columns are bracketed because Key is a reserved word in T-SQL.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
        End If

        ' Text Tables
        If Not tableNames.Contains("BOT_Text_Transaction") Then
            ' Each fragment starts with a space, so the concatenated words never run together into
            ' a single invalid token.
            Dim query = String.Empty
            query += " CREATE TABLE [BOT_Text_Transaction]("
            query += " 	[PhoneNum] [nvarchar](255) NULL,"
            query += " 	[TextMessage] [nvarchar](2000) NULL,"
            query += " 	[TimeSent] [datetime] NULL,"
            query += " 	[Direction] [nvarchar](20) NULL,"
            query += " 	[CustID] int NULL,"
            query += " 	[MsgGuid] [nvarchar](255) NULL,"
            query += " 	[CustName] [nvarchar](255) NULL"
            query += " ) "

            _DatabaseConnection.Execute(query)
            ' Records that the transaction table is new, so the welcome message is added after the
            ' upgrades below.
            InsertWelcomeMessage = True
        End If

        If Not tableNames.Contains("BOT_Mobile_TeamChat") Then
            Dim query = String.Empty
            query += " CREATE TABLE  [BOT_Mobile_TeamChat]("
            query += " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[SentFromUserID] int NULL,"
            query += " 	[SentToUserID] int NULL,"
            query += " 	[MessageText] [nvarchar](2000) NULL,"
            query += " 	[ImageUnique] [uniqueidentifier] NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL,"
            query += " 	[IsDeleted] [bit] NULL"
            query += " )"
            ' The CREATE and both ALTERs are sent as one batch. Inserts that leave out
            ' DateTimeStamp get the server's current time, and inserts that leave out IsDeleted
            ' get 0.
            query += " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            query += " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"

            _DatabaseConnection.Execute(query)
        End If

        If Not tableNames.Contains("BOT_Text_Template") Then
            ' TemplateID is an identity primary key, so template rows are numbered by insertion
            ' order.
            _DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(1000), TemplateShow int)")
            ' Defaults are seeded only when the table is created here. A table that already exists
            ' but is empty receives no templates on later runs.
            CreateTextMessageTemplateDefaults()
        End If

        If Not tableNames.Contains("BOT_LSP_BlackOut") Then
            ' The table is created in its own call before the holiday inserts. If those inserts
            ' fail, the table still exists and is never reseeded.
            Dim query = "CREATE TABLE BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)"
            _DatabaseConnection.Execute(query)

            ' All holiday inserts are wrapped in one explicit transaction batch, so they commit
            ' together or not at all. An empty holiday list produces only BEGIN and COMMIT and
            ' leaves the table empty.
            Dim blackOuts = String.Empty
            blackOuts += "BEGIN TRANSACTION" + Environment.NewLine
            For Each blackOut In Utilities.HolidayList()
                ' Each date is formatted as eight unseparated digits (year, month, day) using the
                ' invariant culture. SQL Server reads this form the same way regardless of its
                ' language or DATEFORMAT setting, and the client's regional settings do not affect
                ' the digits.
                blackOuts += String.Format(" INSERT INTO  BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", blackOut.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) + Environment.NewLine
            Next
            blackOuts += "COMMIT TRANSACTION"
            _DatabaseConnection.Execute(blackOuts)
        End If
        If Not tableNames.Contains("BOT_LSP_AutoPrint") Then
            Dim query = String.Empty
            query += " CREATE TABLE [BOT_LSP_AutoPrint]("
            query += " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            query += " 	[PrintType] [int] NOT NULL,"
            query += " 	[VehicleID] int ,"
            query += " 	[CurrentMiles] [int]  ,"
            query += " 	[SelectedInterval] [int]  ,"
            query += " 	[ComputerName] [nvarchar](50)  ,"
            query += " 	[DateTimeStamp] [datetime]  ,"
            query += " 	[StickerData] [nvarchar](2000)  "
            query += " )"
            ' Only DateTimeStamp gets a default. PrintType is the only NOT NULL column apart from
            ' the identity, so every insert must supply it.
            query += " ALTER TABLE [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "

            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_LSP_AdvSched") Then
            Dim query = String.Empty
            query += " CREATE TABLE   [BOT_LSP_AdvSched]("
            query += " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[Rank] [int] NOT NULL,"
            query += " 	[CannedJobId] [int] NULL,"
            query += " 	[AutoAddRec] [bit] NULL,"
            query += " 	[RecText] [nvarchar](1000) NULL,"
            query += " 	[DeleteOldRec] [bit] NULL,"
            query += " 	[AutoAddAppt] [bit] NULL,"
            query += " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            query += " 	[OdoInterval] [int] NULL,"
            query += " 	[DaysInterval] [int] NULL,"
            query += " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            ' No defaults are added here, so every bit and interval column stays NULL unless an
            ' insert supplies a value.
            query += " )  "

            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_LSP_Selection") Then
            Dim query = "CREATE TABLE BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))"
            _DatabaseConnection.Execute(query)
        End If

        ' This check, unlike the others, passes a case-insensitive comparer. The table is created
        ' as Bot_Report_Coupons, which differs in case from the name being searched for. With an
        ' exact-case match, the existing table would be missed and the CREATE would be attempted
        ' again.
        If Not tableNames.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            Dim query = "CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))"
            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_Mobile_VehicleImage") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            query += " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[VehicleID] int NOT NULL,"
            query += " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            query += "    ImageUnique uniqueidentifier, "
            query += " 	[DateTimeStamp] [datetime] NULL"
            ' TEXTIMAGE_ON places the nvarchar(max) image column's large-value storage on the
            ' PRIMARY filegroup, the same filegroup as the rows.
            query += " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' The default constraint is added in a second call, after the CREATE call has
            ' returned. The ALTER depends on the table already existing.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not tableNames.Contains("BOT_Mobile_LineItemImage") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            query += " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[LineItemID] [int] NOT NULL,"
            query += " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            query += "    ImageUnique uniqueidentifier, "
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' This follows the same two-step create-then-default pattern as the vehicle image
            ' table above.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not tableNames.Contains("BOT_Mobile_MPIImage") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            query += " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIDetailID] [int] NOT NULL,"
            query += " 	[MPIImage] [nvarchar](max) NOT NULL,"
            query += "    ImageUnique uniqueidentifier, "
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Same two-step pattern, with the image tied to an MPIDetailID column.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not tableNames.Contains("BOT_Mobile_SignatureImage") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            query += " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[RepairOrderID] [int] NOT NULL,"
            query += " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            query += "    ImageUnique uniqueidentifier, "
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Same two-step pattern, with the signature image keyed by RepairOrderID.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' The five BOT_MPI_ tables that follow are related only by shared ID column names: Header,
        ' Group, GroupPoint, Point, and the Point canned item and job tables. No foreign keys are
        ' declared, so deleting a parent row leaves its children in place.
        If Not tableNames.Contains("BOT_MPI_Header") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_Header]("
            query += " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            query += " 	[IsDeleted] [bit] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' IsDeleted and DateTimeStamp are NOT NULL. Inserts that omit them rely on these two
            ' defaults, so dropping a default would make those inserts fail.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        If Not tableNames.Contains("BOT_MPI_Group") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_Group]("
            query += " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIHeaderID] [int] NOT NULL,"
            query += " 	[GroupName] [nvarchar](255) NOT NULL,"
            query += " 	[SequenceNo] [int] NOT NULL,"
            query += " 	[IsDeleted] [bit] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Same defaults as the header table. SequenceNo has no default and must always be
            ' supplied.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        If Not tableNames.Contains("BOT_MPI_GroupPoint") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            query += " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIGroupID] [int] NOT NULL,"
            query += " 	[MPIPointID] [int] NOT NULL,"
            query += " 	[SequenceNo] [int] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Constraint names must be unique within the schema. This fixed name makes the ALTER
            ' fail if another object already uses it.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")

        End If
        If Not tableNames.Contains("BOT_MPI_Point") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_Point]("
            query += " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[Description] [nvarchar](255) NOT NULL,"
            query += " 	[MonthInterval] [int] NOT NULL,"
            query += " 	[MileInterval] [int] NOT NULL,"
            query += " 	[CategoryID] [int] NULL,"
            query += " 	[IsDeleted] [bit] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Each default is a separate call. Inserts may omit the month and mile intervals and
            ' get 0 for both.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        If Not tableNames.Contains("BOT_MPI_PointCannedItem") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            query += " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIPointID] [int] NOT NULL,"
            query += " 	[CannedItemType] [int] NOT NULL,"
            query += " 	[Title] [nvarchar](200) NOT NULL,"
            query += " 	[Description] [nvarchar](2000) NOT NULL,"
            query += " 	[IsDefaultYellow] [bit] NOT NULL,"
            query += " 	[IsDefaultRed] [bit] NOT NULL,"
            query += " 	[IsDeleted] [bit] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
            ' Both color flags default to 0, so a new canned item is neither yellow nor red unless
            ' the insert sets one of them.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        If Not tableNames.Contains("BOT_MPI_PointCannedJob") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            query += " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIPointID] [int] NOT NULL,"
            ' All three columns are NOT NULL, and no defaults are added, so an insert must supply
            ' MPIPointID and CannedJobId.
            query += " 	[CannedJobId] [int] NOT NULL"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_Mobile_MPI_Header") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            query += " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPITypeID] [int] NULL,"
            query += " 	[RepairNumber] [int] NULL,"
            query += " 	[RepairOrderId] [int] NULL,"
            query += " 	[CustID] [int] NULL,"
            query += " 	[VehicleID] [int] NULL,"
            query += " 	[Odometer] [int] NULL,"
            query += " 	[GreenTotal] [int] NULL,"
            query += " 	[YellowTotal] [int] NULL,"
            query += " 	[RedTotal] [int] NULL,"
            query += " 	[NoneTotal] [int] NULL,"
            query += " 	[TechnicianID] [int] NULL,"
            query += " 	[Technician] [nvarchar](200) NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL,"
            query += " 	ReportTitle nvarchar(200),"
            query += " 	InspectionStatus nvarchar(200),"
            query += " 	StartDateTime datetime,"
            query += " 	EndDateTime datetime,"
            query += " 	OrderRevisionID int,"
            query += " 	OrderTotalBeforeInspection money"
            ' The primary key is clustered on MPIID and has a fixed constraint name. A leftover
            ' constraint with the same name in the schema would make this CREATE fail.
            query += "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            query += " ("
            query += " 	[MPIID] ASC"
            query += " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_Mobile_MPI_Detail") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            query += " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[MPIID] [int] NULL,"
            query += " 	[Category] [nvarchar](255) NULL,"
            query += " 	[GroupName] [nvarchar](255) NULL,"
            query += " 	[MonthInterval] [int] NULL,"
            query += " 	[MileInterval] [int] NULL,"
            query += " 	[Description] [nvarchar](255) NULL,"
            query += " 	[LastMiles] [int] NULL,"
            query += " 	[LastDate] [datetime] NULL,"
            query += " 	[MilesPercent] [int] NULL,"
            query += " 	[DatePercent] [int] NULL,"
            query += " 	[FinalPercent] [int] NULL,"
            query += " 	[RecommendText] [nvarchar](2000) NULL,"
            query += " 	[Note] [nvarchar](1000) NULL,"
            query += " 	[Decision] [int] NULL,"
            query += " 	[CalculatedDecision] [int] NULL,"
            query += " MPIPointID int,"
            query += "  SequenceNo int,"
            query += "  RecommendationID int,"
            ' This uses the same pattern as the header table, with a clustered primary key on the
            ' MPIDetailID identity and a fixed constraint name.
            query += "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            query += " ("
            query += " 	[MPIDetailID] ASC"
            query += " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            query += " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
        End If
        If Not tableNames.Contains("BOT_Mobile_TechWorksheet") Then

            Dim query As String = String.Empty
            query += "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            query += "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            query += "                 [LineItemID] [int] NOT NULL,"
            query += "                 [IsComplete] [bit] NOT NULL,"
            query += "                 [DateTimeStamp] [datetime] NOT NULL"
            ' No defaults are added here, so inserts must supply IsComplete and DateTimeStamp
            ' themselves.
            query += "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(query)
        End If

        If Not tableNames.Contains("BOT_Mobile_Version") Then
            Dim query As String = String.Empty
            query += "         CREATE TABLE [dbo].[BOT_Mobile_Version]("
            query += "             [MobileVersionID] [int] IDENTITY(1,1) NOT NULL,"
            query += "             [VersionNumber] [int] NOT NULL,"
            query += "             [DateTimeStamp] [datetime] NOT NULL"
            query += "         ) ON [PRIMARY]"
            query += "         ALTER TABLE [BOT_Mobile_Version] ADD  CONSTRAINT [DF_BOT_Mobile_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' The seed insert omits DateTimeStamp, which is NOT NULL. It only succeeds because the
            ' ALTER before it in the same batch has already added the getdate() default. The first
            ' row therefore stores version 2.
            query += "         INSERT INTO [BOT_Mobile_Version] (VersionNumber) VALUES (2)"
            _DatabaseConnection.Execute(query)
        End If

        If Not tableNames.Contains("BOT_Kiosk_Joblist") Then
            ' The table is created first in its own call, so the seeding query below can insert
            ' into it.
            _DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")
            Dim Query = String.Empty
            Query += " INSERT INTO BOT_Kiosk_Joblist (CannedJobID)"
            ' The seed keeps the ten SalesPackage IDs that occur most often among labor work-order
            ' lines with a positive LineClass. Packages are matched to lines by description text.
            ' Fewer than ten matches give fewer rows, and no matches leave the table empty. TOP
            ' without WITH TIES breaks a tie at tenth place arbitrarily.
            Query += " SELECT TOP 10 SalesPackage.SalesPackageID"
            Query += " FROM wo_item INNER JOIN"
            Query += " 		SalesPackage ON wo_item.SalesPkg = SalesPackage.[Description]"
            Query += " WHERE   LineClass > 0   AND ITEM_TYPE = 'L'"
            Query += " GROUP BY SalesPackage.SalesPackageID"
            Query += " ORDER BY COUNT(SalesPackage.SalesPackageID) DESC"
            _DatabaseConnection.Execute(Query)
        End If

        If Not tableNames.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim Query = String.Empty
            Query += "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
            Query += "                 [Entry_ID][int] IDENTITY(1,1),"
            Query += "                 [Temp][float] NOT NULL,"
            Query += "                 [Precipitation][nvarchar](20),"
            Query += "                 [Condition][nvarchar](50),"
            Query += "                 [DateTimeStamp][datetime]"
            ' Temp is the only NOT NULL column besides the identity. No DateTimeStamp default is
            ' added, so inserts must set the time explicitly.
            Query += "                 )"

            _DatabaseConnection.Execute(Query)
        End If

        If Not tableNames.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim Query = String.Empty
            Query += "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
            Query += " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            Query += " 		[Title][nvarchar](30) NOT NULL,"
            Query += " 		[Key] [nvarchar](30) NOT NULL,"
            Query += " 		[Description] nvarchar(4000)"
            ' Title and Key are limited to 30 characters and are NOT NULL. An insert with a longer
            ' value fails rather than being truncated.
            Query += " 		)"
            _DatabaseConnection.Execute(Query)
        End If

        If Not tableNames.Contains("BOT_Kiosk_Version") Then
            Dim Query = String.Empty
            Query += "                 CREATE TABLE [BOT_Kiosk_Version]("
            Query += "                     [KioskVersionID] [int] IDENTITY(1,1) NOT NULL,"
            Query += "                     [VersionNumber] [int] NOT NULL,"
            Query += "                     [DateTimeStamp] [datetime] NOT NULL"
            Query += "                 ) ON [PRIMARY]"
            Query += "                 ALTER TABLE [BOT_Kiosk_Version] ADD  CONSTRAINT [DF_BOT_Kiosk_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' As with the mobile version table, the default must come before this insert in the
            ' batch. Otherwise the NOT NULL DateTimeStamp would reject the row that stores version
            ' 2.
            Query += "                 INSERT INTO [BOT_Kiosk_Version] (VersionNumber) VALUES (2)"
            _DatabaseConnection.Execute(Query)
        End If

        If Not tableNames.Contains("BOT_Text_Queue") Then
            Dim query = String.Empty
            query += "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            query += " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[QueueTypeID] [int] NULL,"
            query += " 	[CustID] [nvarchar](255) NOT NULL,"
            query += " 	[CustName] [nvarchar](255) NULL,"
            query += " 	[TextMessage] [nvarchar](2000) NULL,"
            query += " 	[IsSent] [bit] NULL,"
            query += " 	[IsDeleted] [bit] NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " )  "
            _DatabaseConnection.Execute(query)
            ' IsSent and IsDeleted default to 0, and DateTimeStamp defaults to the current time. A
            ' row inserted with only CustID and text starts out as unsent and not deleted.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not tableNames.Contains("BOT_Text_ReviewDetail") Then
            Dim query = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            query += " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[SourceID] [int] NULL,"
            query += " 	[RatingValue] [int] NULL,"
            query += " 	[Person] [nvarchar](255) NULL,"
            query += " 	[CustomerID] [int] NULL,"
            query += " 	[ReviewText] [nvarchar](4000) NULL,"
            query += " 	[ReviewDate] [datetime] NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " ) "
            _DatabaseConnection.Execute(query)
            ' Only DateTimeStamp gets a default, so review rows are stamped with the server time
            ' they were inserted.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not tableNames.Contains("BOT_Text_ReviewSummary") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            query += " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[SourceID] [int] NULL,"
            query += " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is NOT NULL with no default, so every insert must supply a count, even
            ' if it is 0.
            query += " 	[TotalRatings] [int] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " )"
            _DatabaseConnection.Execute(query)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not tableNames.Contains("BOT_Text_ReviewSummaryLog") Then

            Dim query As String = String.Empty
            query += " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            query += " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            query += " 	[SourceID] [int] NULL,"
            query += " 	[AverageRating] [decimal](9, 2) NULL,"
            ' This has the same shape as the summary table, so a summary row can be copied into
            ' the log column for column.
            query += " 	[TotalRatings] [int] NOT NULL,"
            query += " 	[DateTimeStamp] [datetime] NULL"
            query += " )"
            _DatabaseConnection.Execute(query)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' A missing version table is created with version 1. A brand-new database then runs
        ' through every upgrade step, just like an old database that predates this table. The
        ' table is created after BOT_Text_Transaction, so the first upgrade always finds its
        ' target.
        If Not tableNames.Contains("BOT_DbVersion") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_DbVersion (VersionNumber int )")
            ' Exactly one row is seeded. UpdateBotDbVersion updates all rows, so this single row
            ' carries the version.
            _DatabaseConnection.Execute("INSERT INTO BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        'Read Db version and call additional upgrade functions
        Dim dbVersion As Integer = GetBotDbVersion()

        ' Each upgrade step runs only when the stored version equals its own number, and then it
        ' raises the number by one, so each step applies once and in order. A further step written
        ' as a check for 2 after this block would run in the same call. For example, a new
        ' database starts at 1, adds MediaUrl, and then stores 2.
        If dbVersion = 1 Then
            Dim Query As String = "ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) "
            _DatabaseConnection.Execute(Query)
            dbVersion += 1
            ' The version is written right after its step runs. If a later step fails, a rerun
            ' resumes from the next step and does not repeat this ALTER, which would fail on a
            ' column that already exists.
            UpdateBotDbVersion(dbVersion)
        End If


        If InsertWelcomeMessage Then
            ' The welcome row is stamped with the client's local time and recorded as inbound. It
            ' is inserted only after the upgrade above, so the transaction table already has its
            ' MediaUrl column.
            InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", DateTime.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
        End If


    End Sub



    ''' <summary>
    ''' The Integer is concatenated directly into the statement. Its string form contains only
    ''' digits and an optional minus sign, so 2 produces "UPDATE BOT_DbVersion SET VersionNumber =
    ''' 2". With no WHERE clause, every row in the table is updated.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        Dim strSQL As String = "UPDATE BOT_DbVersion SET VersionNumber = " & Version
        _DatabaseConnection.Execute(strSQL)
    End Sub

End Class
