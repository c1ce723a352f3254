' Keeps the SQL Server schema used by ShopManagementVast up to date and removes advanced-schedule
' rows. CheckDatabaseTables reads the list of base tables once and creates each missing table with
' its default constraints and any seed rows. It then applies numbered column changes whose
' progress is stored in BOT_DbVersion, read through GetBotDbVersion and written through
' UpdateBotDbVersion. DeleteAdvancedSchedule removes a single BOT_LSP_AdvSched row scoped to the
' current location. The SQL written here runs through the inherited _DatabaseConnection.
Imports EvdaTo.PresetsManagement
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports System.Net.WebRequestMethods
Imports Newtonsoft.Json.Linq

Partial Public Class ShopManagementVast
    Inherits ShopManagement
    ''' <summary>
    ''' Each block runs only when its table name is missing, so calling this again on an up-to-date
    ''' database creates nothing and only the version check at the end has work to do. An existing
    ''' table is changed only through the numbered migrations at the bottom. A column added to one
    ''' of the CREATE statements below therefore never reaches databases that already have that
    ''' table; it needs a migration block as well.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' The name list is read once and not refreshed, which is enough because each table name is
        ' tested only once below. The query does not filter by schema, so a table with the same
        ' name in any schema counts as present and stops the creation here.
        Dim existingTables = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")

        ' SharedSettings has no identity column and no key, so rows are told apart only by their
        ' Key and LocationID values.
        If Not existingTables.Contains("SharedSettings") Then
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), LocationID varchar(4), [timestamp] datetime)")
        End If

        ' This table is created without MediaUrl. That column comes from the version-1 migration
        ' at the end, so a fresh database gets both steps in the same call.
        If Not existingTables.Contains("BOT_Text_Transaction") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE  [BOT_Text_Transaction]("
            cmd &= " 	[LocationID] [varchar](4) NULL,"
            cmd &= " 	[PhoneNum] [nvarchar](255) NULL,"
            cmd &= " 	[TextMessage] [nvarchar](2000) NULL,"
            cmd &= " 	[TimeSent] [datetime] NULL,"
            cmd &= " 	[Direction] [nvarchar](20) NULL,"
            cmd &= " 	[CustID] [varchar](10) NULL,"
            cmd &= " 	[MsgGuid] [nvarchar](255) NULL,"
            cmd &= " 	[CustName] [nvarchar](255) NULL"
            cmd &= " ) "

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Mobile_TeamChat") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            cmd &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[LocationID] [varchar](4) NULL,"
            cmd &= " 	[SentFromUserID] [varchar](6) NULL,"
            cmd &= " 	[SentToUserID] [varchar](6) NULL,"
            cmd &= " 	[MessageText] [nvarchar](2000) NULL,"
            cmd &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL,"
            cmd &= " 	[IsDeleted] [bit] NULL"
            cmd &= " )"

            ' The default constraints are appended to the same batch as the CREATE, so one Execute
            ' call sends all three statements. Inserts that omit DateTimeStamp get the server
            ' time, and inserts that omit IsDeleted get 0.
            cmd &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            cmd &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Text_Template") Then
            _DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            ' Defaults are seeded only in the branch that creates the table, so an existing
            ' template table, even an empty one, is never refilled. The call comes after the
            ' CREATE so that the table already exists when it runs.
            CreateTextMessageTemplateDefaults()
        End If

        If Not existingTables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, LocationID varchar(4), BlackOutDate datetime)")
        End If

        If Not existingTables.Contains("BOT_LSP_AutoPrint") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            cmd &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            cmd &= " 	[LocationID] [nvarchar](4) NOT NULL,"
            cmd &= " 	[PrintType] [int] NOT NULL,"
            ' VehicleID is nvarchar here but float in BOT_LSP_Selection, BOT_Mobile_VehicleImage
            ' and BOT_Mobile_MPI_Header, so comparing vehicles across these tables needs a
            ' conversion.
            cmd &= " 	[VehicleID] [nvarchar](255) ,"
            cmd &= " 	[CurrentMiles] [int]  ,"
            cmd &= " 	[SelectedInterval] [int]  ,"
            cmd &= " 	[ComputerName] [nvarchar](50)  ,"
            cmd &= " 	[DateTimeStamp] [datetime]  ,"
            cmd &= " 	[StickerData] [nvarchar](2000)  "
            cmd &= " )"
            cmd &= " ALTER TABLE  [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "

            _DatabaseConnection.Execute(cmd)
        End If

        ' Rank and LocationID are NOT NULL with no default, so every insert must supply them.
        ' DeleteAdvancedSchedule below removes rows from this table by AdvSchedID and LocationID.
        If Not existingTables.Contains("BOT_LSP_AdvSched") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            cmd &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[LocationID] [nvarchar](4) NOT NULL,"
            cmd &= " 	[Rank] [int] NOT NULL,"
            cmd &= " 	[CannedJobId] [varchar](26) NULL,"
            cmd &= " 	[AutoAddRec] [bit] NULL,"
            cmd &= " 	[RecText] [nvarchar](1000) NULL,"
            cmd &= " 	[DeleteOldRec] [bit] NULL,"
            cmd &= " 	[AutoAddAppt] [bit] NULL,"
            cmd &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            cmd &= " 	[OdoInterval] [int] NULL,"
            cmd &= " 	[DaysInterval] [int] NULL,"
            cmd &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            cmd &= " )  "
            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, LocationID nvarchar(4), VehicleID float, AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))")
        End If

        ' This check alone ignores case because the CREATE uses the name Bot_Report_Coupons.
        ' information_schema reports that spelling, which would not match "BOT_Report_Coupons"
        ' under the default case-sensitive Contains. Without the comparer, the CREATE would be
        ' tried again against an existing table on every call.
        If Not existingTables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, LocationID [varchar](4), CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        ' The four image tables below share one shape. Each has an identity key, the image held as
        ' nvarchar(max) text, an ImageUnique GUID and a defaulted timestamp. They differ only in
        ' the owner column: VehicleID (float), LineItemID (nvarchar(100)), MPIDetailID (int) or
        ' RepairOrderID (int).
        If Not existingTables.Contains("BOT_Mobile_VehicleImage") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            cmd &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[VehicleID] float NOT NULL,"
            cmd &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            cmd &= "    ImageUnique uniqueidentifier, "
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            ' TEXTIMAGE_ON puts the nvarchar(max) image data on the PRIMARY filegroup, the same
            ' one that holds the rows.
            cmd &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            ' The default is added in a separate Execute after the CREATE, because the ALTER needs
            ' the table to exist. Inserts that omit DateTimeStamp get the server time.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Mobile_LineItemImage") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            cmd &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[LineItemID] nvarchar(100) NOT NULL,"
            cmd &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            cmd &= "    ImageUnique uniqueidentifier, "
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Mobile_MPIImage") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            cmd &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIDetailID] [int] NOT NULL,"
            cmd &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            cmd &= "    ImageUnique uniqueidentifier, "
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Mobile_SignatureImage") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            cmd &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[RepairOrderID] [int] NOT NULL,"
            cmd &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            cmd &= "    ImageUnique uniqueidentifier, "
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Together these BOT_MPI_ tables form one hierarchy. BOT_MPI_Group points to MPIHeaderID.
        ' BOT_MPI_GroupPoint links groups to points and orders them with SequenceNo.
        ' BOT_MPI_PointCannedItem and BOT_MPI_PointCannedJob hang off MPIPointID. No foreign keys
        ' are declared, so these links hold only as far as the code writing the rows keeps them.
        If Not existingTables.Contains("BOT_MPI_Header") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            cmd &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            cmd &= " 	[IsDeleted] [bit] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            ' IsDeleted and DateTimeStamp are NOT NULL, and these defaults let inserts omit them,
            ' giving 0 and the current server time.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_MPI_Group") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            cmd &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIHeaderID] [int] NOT NULL,"
            cmd &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            cmd &= " 	[SequenceNo] [int] NOT NULL,"
            cmd &= " 	[IsDeleted] [bit] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_MPI_GroupPoint") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            cmd &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIGroupID] [int] NOT NULL,"
            cmd &= " 	[MPIPointID] [int] NOT NULL,"
            cmd &= " 	[SequenceNo] [int] NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            ' The constraint name DF_Table_5_SequenceNo stands as is. Group-point rows inserted
            ' without a sequence get 0.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If

        If Not existingTables.Contains("BOT_MPI_Point") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            cmd &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[Description] [nvarchar](255) NOT NULL,"
            cmd &= " 	[MonthInterval] [int] NOT NULL,"
            cmd &= " 	[MileInterval] [int] NOT NULL,"
            cmd &= " 	[CategoryID] [int] NULL,"
            cmd &= " 	[IsDeleted] [bit] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            ' MonthInterval and MileInterval are NOT NULL, and these defaults give 0 to inserts
            ' that omit them. Description still has to be supplied, because it has no default.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_MPI_PointCannedItem") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            cmd &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIPointID] [int] NOT NULL,"
            cmd &= " 	[CannedItemType] [int] NOT NULL,"
            cmd &= " 	[Title] [nvarchar](200) NOT NULL,"
            cmd &= " 	[Description] [nvarchar](2000) NOT NULL,"
            cmd &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            cmd &= " 	[IsDefaultRed] [bit] NOT NULL,"
            cmd &= " 	[IsDeleted] [bit] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)

            ' Both colour flags default to 0, so a canned item inserted without them is neither
            ' default yellow nor default red. Title, Description, MPIPointID and CannedItemType
            ' have no default and must be given.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_MPI_PointCannedJob") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            cmd &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIPointID] [int] NOT NULL,"
            ' CannedJobId uses varchar(26), the same width as in BOT_LSP_AdvSched and
            ' BOT_Kiosk_Joblist, so values move between these tables without truncation.
            cmd &= " 	[CannedJobId] [varchar](26) NOT NULL"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)
        End If

        ' Unlike the BOT_MPI_ tables, this table and BOT_Mobile_MPI_Detail declare a clustered
        ' primary key on their identity column under a fixed constraint name. MPIID here is the
        ' value that BOT_Mobile_MPI_Detail.MPIID refers to.
        If Not existingTables.Contains("BOT_Mobile_MPI_Header") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            cmd &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[LocationID] [varchar](4),"
            cmd &= " 	[MPITypeID] [int] NULL,"
            cmd &= " 	[RepairNumber] [nvarchar](100) NULL,"
            cmd &= " 	[RepairOrderId] [int] NULL,"
            cmd &= " 	[CustID] varchar(10) NULL,"
            cmd &= " 	[VehicleID] float NULL,"
            cmd &= " 	[Odometer] [int] NULL,"
            cmd &= " 	[GreenTotal] [int] NULL,"
            cmd &= " 	[YellowTotal] [int] NULL,"
            cmd &= " 	[RedTotal] [int] NULL,"
            cmd &= " 	[NoneTotal] [int] NULL,"
            cmd &= " 	[TechnicianID] varchar(6) NULL,"
            cmd &= " 	[Technician] [nvarchar](200) NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL,"
            cmd &= " 	ReportTitle nvarchar(200),"
            cmd &= " 	InspectionStatus nvarchar(200),"
            cmd &= " 	StartDateTime datetime,"
            cmd &= " 	EndDateTime datetime,"
            cmd &= " 	OrderRevisionID int,"
            cmd &= " 	OrderTotalBeforeInspection money"
            cmd &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            cmd &= " ("
            cmd &= " 	[MPIID] ASC"
            cmd &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)
        End If

        ' A detail row carries its own GroupName, Description and interval columns next to
        ' MPIPointID and SequenceNo. It can therefore be read without joining back to
        ' BOT_MPI_Point or BOT_MPI_Group.
        If Not existingTables.Contains("BOT_Mobile_MPI_Detail") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            cmd &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= " 	[MPIID] [int] NULL,"
            cmd &= " 	[Category] [nvarchar](255) NULL,"
            cmd &= " 	[GroupName] [nvarchar](255) NULL,"
            cmd &= " 	[MonthInterval] [int] NULL,"
            cmd &= " 	[MileInterval] [int] NULL,"
            cmd &= " 	[Description] [nvarchar](255) NULL,"
            cmd &= " 	[LastMiles] [int] NULL,"
            cmd &= " 	[LastDate] [datetime] NULL,"
            cmd &= " 	[MilesPercent] [int] NULL,"
            cmd &= " 	[DatePercent] [int] NULL,"
            cmd &= " 	[FinalPercent] [int] NULL,"
            cmd &= " 	[RecommendText] [nvarchar](2000) NULL,"
            cmd &= " 	[Note] [nvarchar](1000) NULL,"
            cmd &= " 	[Decision] [int] NULL,"
            cmd &= " 	[CalculatedDecision] [int] NULL,"
            cmd &= " MPIPointID int,"
            cmd &= "  SequenceNo int,"
            cmd &= "  RecommendationID int,"
            cmd &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            cmd &= " ("
            cmd &= " 	[MPIDetailID] ASC"
            cmd &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            cmd &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(cmd)
        End If

        ' IsComplete and DateTimeStamp are NOT NULL and, unlike most tables here, have no default,
        ' so every insert into this table must supply both.
        If Not existingTables.Contains("BOT_Mobile_TechWorksheet") Then
            Dim cmd As String = String.Empty
            cmd &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            cmd &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "                 [LineItemID] nvarchar(100) NOT NULL,"
            cmd &= "                 [IsComplete] [bit] NOT NULL,"
            cmd &= "                 [DateTimeStamp] [datetime] NOT NULL"
            cmd &= "             ) ON [PRIMARY]"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Mobile_Version") Then
            Dim cmd As String = String.Empty
            cmd &= "         CREATE TABLE [dbo].[BOT_Mobile_Version]("
            cmd &= "             [MobileVersionID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "             [VersionNumber] [int] NOT NULL,"
            cmd &= "             [DateTimeStamp] [datetime] NOT NULL"
            cmd &= "         ) ON [PRIMARY]"
            cmd &= "         ALTER TABLE [BOT_Mobile_Version] ADD  CONSTRAINT [DF_BOT_Mobile_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' The version row with value 2 is inserted in the same batch as the CREATE and the
            ' ALTER. It is written only when the table is new, never when the table already
            ' exists.
            cmd &= "         INSERT INTO [BOT_Mobile_Version] (VersionNumber) VALUES (2)"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Kiosk_Joblist") Then
            ' The job list is created and then seeded in two Execute calls. The seed runs only on
            ' the call that creates the table, so later changes to HISTLINE never refill it.
            _DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [varchar](26))")

            ' The seed ranks catalogue packages by the number of distinct estimates that used
            ' them. For example, package A on estimates 1, 1 and 2 gives the distinct pairs (1,A)
            ' and (2,A), so it counts 2. The join keeps only names also found in
            ' CATPACKHD.PACK_NAME. TOP 10 then takes the highest counts. If HISTLINE has no
            ' package lines, nothing is inserted and the table stays empty.
            Dim cmd As String = String.Empty
            cmd &= " INSERT INTO  BOT_Kiosk_Joblist (CannedJobID)"
            cmd &= " SELECT TOP 10 CATPACKHD.PACK_NAME "
            cmd &= " FROM ("
            cmd &= " 	SELECT DISTINCT ESTIMATE_NUMBER, PACKAGE_PART_NUMBER"
            cmd &= " 	FROM HISTLINE"
            cmd &= " 	WHERE ISNULL(PACKAGE_PART_NUMBER, '') <> ''"
            cmd &= " ) t1 INNER JOIN"
            cmd &= " 	CATPACKHD ON t1.PACKAGE_PART_NUMBER = CATPACKHD.PACK_NAME"
            cmd &= " GROUP BY CATPACKHD.PACK_NAME"
            ' There is no secondary sort key, so SQL Server may pick any of the packages tied at
            ' the tenth place.
            cmd &= " ORDER BY COUNT(CATPACKHD.PACK_NAME) DESC"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim cmd As String = String.Empty
            cmd &= "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
            cmd &= "                 [Entry_ID][int] IDENTITY(1,1),"
            ' Only Temp is required. DateTimeStamp has no default, so it stays NULL unless the
            ' insert gives a value.
            cmd &= "                 [Temp][float] NOT NULL,"
            cmd &= "                 [Precipitation][nvarchar](20),"
            cmd &= "                 [Condition][nvarchar](50),"
            cmd &= "                 [DateTimeStamp][datetime]"
            cmd &= "                 )"
            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim cmd As String = String.Empty
            cmd &= "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
            cmd &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            ' Title and Key are limited to 30 characters and are NOT NULL. SQL Server rejects
            ' inserts with longer values instead of storing part of them.
            cmd &= " 		[Title][nvarchar](30) NOT NULL,"
            cmd &= " 		[Key] [nvarchar](30) NOT NULL,"
            cmd &= " 		[Description] nvarchar(4000)"
            cmd &= " 		)"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Kiosk_Version") Then
            Dim cmd As String = String.Empty
            cmd &= "                 CREATE TABLE [BOT_Kiosk_Version]("
            cmd &= "                     [KioskVersionID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "                     [VersionNumber] [int] NOT NULL,"
            cmd &= "                     [DateTimeStamp] [datetime] NOT NULL"
            cmd &= "                 ) ON [PRIMARY]"
            cmd &= "                 ALTER TABLE [BOT_Kiosk_Version] ADD  CONSTRAINT [DF_BOT_Kiosk_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' As with BOT_Mobile_Version, the seed row with value 2 is written only in the batch
            ' that creates the table.
            cmd &= "                 INSERT INTO [BOT_Kiosk_Version] (VersionNumber) VALUES (2)"

            _DatabaseConnection.Execute(cmd)
        End If

        If Not existingTables.Contains("BOT_Text_Queue") Then
            Dim cmd As String = String.Empty
            cmd &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            cmd &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "   	LocationID [nvarchar](4) ,"
            cmd &= " 	[QueueTypeID] [int] NULL,"
            ' CustID is the only required column here. It is varchar(10), matching CustID in
            ' BOT_Text_Transaction and BOT_Mobile_MPI_Header.
            cmd &= " 	[CustID] varchar(10) NOT NULL,"
            cmd &= " 	[CustName] [nvarchar](255) NULL,"
            cmd &= " 	[TextMessage] [nvarchar](2000) NULL,"
            cmd &= " 	[IsSent] [bit] NULL,"
            cmd &= " 	[IsDeleted] [bit] NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " )  "

            _DatabaseConnection.Execute(cmd)

            ' With these three defaults, a queued message inserted with only CustID and text
            ' starts with IsSent 0, IsDeleted 0 and the current server time.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Text_ReviewDetail") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            cmd &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "   	LocationID [nvarchar](4) ,"
            cmd &= " 	[SourceID] [int] NULL,"
            cmd &= " 	[RatingValue] [int] NULL,"
            cmd &= " 	[Person] [nvarchar](255) NULL,"
            ' CustomerID is an int here, while the other tables hold customer ids as varchar(10)
            ' CustID, so joins between them need a conversion.
            cmd &= " 	[CustomerID] [int] NULL,"
            cmd &= " 	[ReviewText] [nvarchar](4000) NULL,"
            cmd &= " 	[ReviewDate] [datetime] NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " ) "

            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Text_ReviewSummary") Then
            Dim cmd As String = String.Empty
            cmd &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            cmd &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "   	LocationID [nvarchar](4) ,"
            cmd &= " 	[SourceID] [int] NULL,"
            cmd &= " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is NOT NULL with no default, so each summary insert must give a count,
            ' even 0.
            cmd &= " 	[TotalRatings] [int] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " )"

            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim cmd As String = String.Empty
            ' The log table has the same columns as BOT_Text_ReviewSummary but its own identity
            ' key, so summary rows can be copied into it column for column.
            cmd &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            cmd &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            cmd &= "   	LocationID [nvarchar](4) ,"
            cmd &= " 	[SourceID] [int] NULL,"
            cmd &= " 	[AverageRating] [decimal](9, 2) NULL,"
            cmd &= " 	[TotalRatings] [int] NOT NULL,"
            cmd &= " 	[DateTimeStamp] [datetime] NULL"
            cmd &= " )"

            _DatabaseConnection.Execute(cmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not existingTables.Contains("BOT_DbVersion") Then
            ' The version table must be created and seeded with 1 before the version is read
            ' below. A new database therefore starts at 1 and is migrated in this same call. The
            ' insert runs only when the table is created, so the table keeps a single row.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        'BEGIN ADDING COLUMNS TO TABLE LOGIC
        Dim CurrentDbVersion As Integer = GetBotDbVersion()

        'VERSION 1
        If CurrentDbVersion = 1 Then
            ' Migrations are keyed on the stored version. Version 1 adds MediaUrl and moves to 2,
            ' so a later call reads 2 and skips this block. A new migration goes in a further
            ' block testing the incremented local variable, so a database at 1 runs every step in
            ' order in one call. The new version is stored only after this ALTER returns.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            'UPDATE THE VERSION #
            CurrentDbVersion = CurrentDbVersion + 1 : UpdateBotDbVersion(CurrentDbVersion)
        End If


    End Sub

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        ' The WHERE clause also matches the current location from GetLocationID, so an id
        ' belonging to another location's row deletes nothing. When no row matches, the statement
        ' removes nothing. Both values are placed into the SQL text by String.Format, so the id
        ' appears as its ToString form. A Nothing argument throws a NullReferenceException before
        ' any SQL is sent.
        _DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_AdvSched WHERE LocationID = '{0}' AND AdvSchedID = {1}", GetLocationID, AdvancedSchedule.AdvancedScheduleID))
    End Sub

End Class
