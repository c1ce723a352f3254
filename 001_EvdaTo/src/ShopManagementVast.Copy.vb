' Brings a SQL Server database up to the schema this shop-management variant uses, and deletes
' advanced-schedule rows on request. CheckDatabaseTables reads the names of the existing base
' tables once. It then walks a fixed sequence of blocks, each creating one missing table through
' _DatabaseConnection, and for several tables also adding column defaults or seed rows. Tables
' that already exist are left as they are. Changes to existing tables go through a numbered step
' at the end, which reads the stored version, applies the change for version 1 and passes on the
' next number. DeleteAdvancedSchedule removes one BOT_LSP_AdvSched row limited to the current
' location.
Partial Public Class ShopManagementVast
    Inherits ShopManagement

    ''' <summary>
    ''' Each block is guarded by a name check, so the method can run on every call. On a fresh
    ''' database it creates every table, and on an existing one only the absent tables. No block
    ''' compares columns, so editing a CREATE statement here does not change a table that already
    ''' exists; such changes need a step in the version section at the end.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()

        ' The list is read once and never refreshed, so tables created below are not added to it,
        ' and no block relies on another block's table appearing in Tables. Contains on a List(Of
        ' String) with no comparer uses exact, case-sensitive equality, so each name checked must
        ' match the stored casing.
        Dim Tables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        If Not Tables.Contains("SharedSettings") Then
            ' Key, Value and timestamp are bracketed so SQL Server reads them as column names
            ' rather than as keywords.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), LocationID varchar(4), [timestamp] datetime)")
        End If

        If Not Tables.Contains("BOT_Text_Transaction") Then
            Dim Sql As String = String.Empty
            ' Every fragment starts with a space, so the concatenated tokens never run together;
            ' the tabs inside are only layout. All columns are nullable and no key is declared.
            Sql &= " CREATE TABLE  [BOT_Text_Transaction]("
            Sql &= " 	[LocationID] [varchar](4) NULL,"
            Sql &= " 	[PhoneNum] [nvarchar](255) NULL,"
            Sql &= " 	[TextMessage] [nvarchar](2000) NULL,"
            Sql &= " 	[TimeSent] [datetime] NULL,"
            Sql &= " 	[Direction] [nvarchar](20) NULL,"
            Sql &= " 	[CustID] [varchar](10) NULL,"
            Sql &= " 	[MsgGuid] [nvarchar](255) NULL,"
            Sql &= " 	[CustName] [nvarchar](255) NULL"
            Sql &= " ) "
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Mobile_TeamChat") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            Sql &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[LocationID] [varchar](4) NULL,"
            Sql &= " 	[SentFromUserID] [varchar](6) NULL,"
            Sql &= " 	[SentToUserID] [varchar](6) NULL,"
            Sql &= " 	[MessageText] [nvarchar](2000) NULL,"
            Sql &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL,"
            Sql &= " 	[IsDeleted] [bit] NULL"
            Sql &= " )"
            ' Both ALTER statements go in the same batch as the CREATE and come after it, so the
            ' table exists when the defaults are attached. Inserts that omit DateTimeStamp get the
            ' server's current time, and those that omit IsDeleted get 0.
            Sql &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            Sql &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(Sql)
        End If


        If Not Tables.Contains("BOT_Text_Template") Then
            ' TemplateID is an identity primary key, so the default templates inserted next get
            ' their ids from the server.
            _DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            ' Defaults are seeded only in the run that creates the table, so an existing table,
            ' even an empty one, is never seeded again.
            CreateTextMessageTemplateDefaults()
        End If

        If Not Tables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, LocationID varchar(4), BlackOutDate datetime)")
        End If

        If Not Tables.Contains("BOT_LSP_AutoPrint") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            Sql &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            Sql &= " 	[LocationID] [nvarchar](4) NOT NULL,"
            Sql &= " 	[PrintType] [int] NOT NULL,"
            Sql &= " 	[VehicleID] [nvarchar](255) ,"
            Sql &= " 	[CurrentMiles] [int]  ,"
            Sql &= " 	[SelectedInterval] [int]  ,"
            Sql &= " 	[ComputerName] [nvarchar](50)  ,"
            Sql &= " 	[DateTimeStamp] [datetime]  ,"
            Sql &= " 	[StickerData] [nvarchar](2000)  "
            Sql &= " )"
            ' With this default, rows inserted without DateTimeStamp are stamped with the server
            ' clock at insert time.
            Sql &= " ALTER TABLE  [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "
            _DatabaseConnection.Execute(Sql)
        End If


        If Not Tables.Contains("BOT_LSP_AdvSched") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            Sql &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[LocationID] [nvarchar](4) NOT NULL,"
            Sql &= " 	[Rank] [int] NOT NULL,"
            Sql &= " 	[CannedJobId] [varchar](26) NULL,"
            Sql &= " 	[AutoAddRec] [bit] NULL,"
            Sql &= " 	[RecText] [nvarchar](1000) NULL,"
            Sql &= " 	[DeleteOldRec] [bit] NULL,"
            Sql &= " 	[AutoAddAppt] [bit] NULL,"
            ' decimal(5, 2) keeps two places after the point and three before, so the largest
            ' value it holds is 999.99 labor hours.
            Sql &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            Sql &= " 	[OdoInterval] [int] NULL,"
            Sql &= " 	[DaysInterval] [int] NULL,"
            ' nvarchar(1) holds a single character for the unit of DaysInterval.
            Sql &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            Sql &= " )  "
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, LocationID nvarchar(4), VehicleID float, AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))")
        End If

        ' This is the only check that passes a comparer. CurrentCultureIgnoreCase lets
        ' "BOT_Report_Coupons" match the table, which the next line creates as Bot_Report_Coupons.
        ' Without the comparer, the check would never match that name and the CREATE would be
        ' attempted again on every call.
        If Not Tables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, LocationID [varchar](4), CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        If Not Tables.Contains("BOT_Mobile_VehicleImage") Then
            Dim Sql As String = String.Empty
            ' The image itself is kept in an nvarchar(max) column, and TEXTIMAGE_ON [PRIMARY] puts
            ' that large-value data on the PRIMARY filegroup with the rows. ImageUnique has no
            ' default, so it stays NULL unless an insert supplies it.
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            Sql &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[VehicleID] float NOT NULL,"
            Sql &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            Sql &= "    ImageUnique uniqueidentifier, "
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
            ' The default is added in a second Execute after the CREATE has run. Reversing the two
            ' calls would fail, because the ALTER names a table that does not exist yet; the three
            ' image tables below follow the same order.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Mobile_LineItemImage") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            Sql &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[LineItemID] nvarchar(100) NOT NULL,"
            Sql &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            Sql &= "    ImageUnique uniqueidentifier, "
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Mobile_MPIImage") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            Sql &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[MPIDetailID] [int] NOT NULL,"
            Sql &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            Sql &= "    ImageUnique uniqueidentifier, "
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Mobile_SignatureImage") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            Sql &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[RepairOrderID] [int] NOT NULL,"
            Sql &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            Sql &= "    ImageUnique uniqueidentifier, "
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_Header") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            Sql &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            Sql &= " 	[IsDeleted] [bit] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)

            ' IsDeleted and DateTimeStamp are NOT NULL with no default in the CREATE. These two
            ' ALTERs give them 0 and getdate(), and inserts that omit the columns depend on these
            ' defaults.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_Group") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            Sql &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            ' MPIHeaderID and the other id columns across the MPI tables are plain int columns
            ' with no foreign keys. The database therefore does not enforce the links between
            ' header, group, group point and point.
            Sql &= " 	[MPIHeaderID] [int] NOT NULL,"
            Sql &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            Sql &= " 	[SequenceNo] [int] NOT NULL,"
            Sql &= " 	[IsDeleted] [bit] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_GroupPoint") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            Sql &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[MPIGroupID] [int] NOT NULL,"
            Sql &= " 	[MPIPointID] [int] NOT NULL,"
            Sql &= " 	[SequenceNo] [int] NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)

            ' SequenceNo defaults to 0, so group points inserted without an order all share
            ' position 0.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If


        If Not Tables.Contains("BOT_MPI_Point") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            Sql &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[Description] [nvarchar](255) NOT NULL,"
            Sql &= " 	[MonthInterval] [int] NOT NULL,"
            Sql &= " 	[MileInterval] [int] NOT NULL,"
            Sql &= " 	[CategoryID] [int] NULL,"
            Sql &= " 	[IsDeleted] [bit] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)

            ' Month and mile intervals default to 0 when an insert omits them.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_PointCannedItem") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            Sql &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[MPIPointID] [int] NOT NULL,"
            Sql &= " 	[CannedItemType] [int] NOT NULL,"
            Sql &= " 	[Title] [nvarchar](200) NOT NULL,"
            Sql &= " 	[Description] [nvarchar](2000) NOT NULL,"
            Sql &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            Sql &= " 	[IsDefaultRed] [bit] NOT NULL,"
            Sql &= " 	[IsDeleted] [bit] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)

            ' Both default-colour flags start at 0, so a canned item inserted without them is
            ' default for neither yellow nor red.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_PointCannedJob") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            Sql &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[MPIPointID] [int] NOT NULL,"
            ' CannedJobId is varchar(26), the same width used in BOT_LSP_AdvSched and
            ' BOT_Kiosk_Joblist, so ids fit in any of these tables.
            Sql &= " 	[CannedJobId] [varchar](26) NOT NULL"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Mobile_MPI_Header") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            Sql &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[LocationID] [varchar](4),"
            Sql &= " 	[MPITypeID] [int] NULL,"
            Sql &= " 	[RepairNumber] [nvarchar](100) NULL,"
            Sql &= " 	[RepairOrderId] [int] NULL,"
            Sql &= " 	[CustID] varchar(10) NULL,"
            Sql &= " 	[VehicleID] float NULL,"
            Sql &= " 	[Odometer] [int] NULL,"
            Sql &= " 	[GreenTotal] [int] NULL,"
            Sql &= " 	[YellowTotal] [int] NULL,"
            Sql &= " 	[RedTotal] [int] NULL,"
            Sql &= " 	[NoneTotal] [int] NULL,"
            Sql &= " 	[TechnicianID] varchar(6) NULL,"
            Sql &= " 	[Technician] [nvarchar](200) NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL,"
            Sql &= " 	ReportTitle nvarchar(200),"
            Sql &= " 	InspectionStatus nvarchar(200),"
            Sql &= " 	StartDateTime datetime,"
            Sql &= " 	EndDateTime datetime,"
            Sql &= " 	OrderRevisionID int,"
            Sql &= " 	OrderTotalBeforeInspection money"
            ' The clustered primary key on MPIID is declared inside the CREATE. The WITH options
            ' spell out SQL Server's own index defaults.
            Sql &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            Sql &= " ("
            Sql &= " 	[MPIID] ASC"
            Sql &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Mobile_MPI_Detail") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            Sql &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= " 	[MPIID] [int] NULL,"
            Sql &= " 	[Category] [nvarchar](255) NULL,"
            Sql &= " 	[GroupName] [nvarchar](255) NULL,"
            Sql &= " 	[MonthInterval] [int] NULL,"
            Sql &= " 	[MileInterval] [int] NULL,"
            Sql &= " 	[Description] [nvarchar](255) NULL,"
            Sql &= " 	[LastMiles] [int] NULL,"
            Sql &= " 	[LastDate] [datetime] NULL,"
            Sql &= " 	[MilesPercent] [int] NULL,"
            Sql &= " 	[DatePercent] [int] NULL,"
            Sql &= " 	[FinalPercent] [int] NULL,"
            Sql &= " 	[RecommendText] [nvarchar](2000) NULL,"
            Sql &= " 	[Note] [nvarchar](1000) NULL,"
            Sql &= " 	[Decision] [int] NULL,"
            Sql &= " 	[CalculatedDecision] [int] NULL,"
            Sql &= " MPIPointID int,"
            Sql &= "  SequenceNo int,"
            Sql &= "  RecommendationID int,"
            Sql &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            Sql &= " ("
            Sql &= " 	[MPIDetailID] ASC"
            Sql &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            Sql &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Mobile_TechWorksheet") Then
            Dim Sql As String = String.Empty
            Sql &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            Sql &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "                 [LineItemID] nvarchar(100) NOT NULL,"
            ' IsComplete and DateTimeStamp are NOT NULL with no default, so every insert must
            ' supply both.
            Sql &= "                 [IsComplete] [bit] NOT NULL,"
            Sql &= "                 [DateTimeStamp] [datetime] NOT NULL"
            Sql &= "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Mobile_Version") Then
            Dim Sql As String = String.Empty
            Sql &= "         CREATE TABLE [dbo].[BOT_Mobile_Version]("
            Sql &= "             [MobileVersionID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "             [VersionNumber] [int] NOT NULL,"
            Sql &= "             [DateTimeStamp] [datetime] NOT NULL"
            Sql &= "         ) ON [PRIMARY]"
            Sql &= "         ALTER TABLE [BOT_Mobile_Version] ADD  CONSTRAINT [DF_BOT_Mobile_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' The INSERT omits DateTimeStamp, which is NOT NULL. It succeeds only because the
            ' ALTER just before it in the batch supplies getdate(). A newly created table
            ' therefore starts with one row whose VersionNumber is 2.
            Sql &= "         INSERT INTO [BOT_Mobile_Version] (VersionNumber) VALUES (2)"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Kiosk_Joblist") Then
            ' The table is created in its own Execute and filled in a second one, so the INSERT
            ' below runs against a table that already exists.
            _DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [varchar](26))")
            Dim Sql As String = String.Empty
            Sql &= " INSERT INTO  BOT_Kiosk_Joblist (CannedJobID)"
            ' Seeds the list with the ten catalog packages that appear on the most estimates. The
            ' inner DISTINCT counts a package once per estimate: the rows (E1,A), (E1,A), (E2,A),
            ' (E2,B) give A a count of 2 and B a count of 1, so A ranks above B. Blank or NULL
            ' package numbers are removed by the ISNULL filter. Numbers with no matching
            ' CATPACKHD.PACK_NAME are dropped by the inner join. If HISTLINE has no usable rows,
            ' the table stays empty.
            Sql &= " SELECT TOP 10 CATPACKHD.PACK_NAME "
            Sql &= " FROM ("
            Sql &= " 	SELECT DISTINCT ESTIMATE_NUMBER, PACKAGE_PART_NUMBER"
            Sql &= " 	FROM HISTLINE"
            Sql &= " 	WHERE ISNULL(PACKAGE_PART_NUMBER, '') <> ''"
            Sql &= " ) t1 INNER JOIN"
            Sql &= " 	CATPACKHD ON t1.PACKAGE_PART_NUMBER = CATPACKHD.PACK_NAME"
            Sql &= " GROUP BY CATPACKHD.PACK_NAME"
            Sql &= " ORDER BY COUNT(CATPACKHD.PACK_NAME) DESC"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim Sql As String = String.Empty
            Sql &= "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
            Sql &= "                 [Entry_ID][int] IDENTITY(1,1),"
            ' Temp is the only required column besides the identity, so a weather entry may have
            ' no precipitation, condition or timestamp.
            Sql &= "                 [Temp][float] NOT NULL,"
            Sql &= "                 [Precipitation][nvarchar](20),"
            Sql &= "                 [Condition][nvarchar](50),"
            Sql &= "                 [DateTimeStamp][datetime]"
            Sql &= "                 )"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim Sql As String = String.Empty
            Sql &= "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
            Sql &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            ' Title and Key are required and limited to 30 characters each; Description may hold
            ' up to 4000.
            Sql &= " 		[Title][nvarchar](30) NOT NULL,"
            Sql &= " 		[Key] [nvarchar](30) NOT NULL,"
            Sql &= " 		[Description] nvarchar(4000)"
            Sql &= " 		)"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Kiosk_Version") Then
            Dim Sql As String = String.Empty
            Sql &= "                 CREATE TABLE [BOT_Kiosk_Version]("
            Sql &= "                     [KioskVersionID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "                     [VersionNumber] [int] NOT NULL,"
            Sql &= "                     [DateTimeStamp] [datetime] NOT NULL"
            Sql &= "                 ) ON [PRIMARY]"
            Sql &= "                 ALTER TABLE [BOT_Kiosk_Version] ADD  CONSTRAINT [DF_BOT_Kiosk_Version_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            ' Same order as the mobile version table: the default is attached first, then a seed
            ' row of 2 relies on it for DateTimeStamp.
            Sql &= "                 INSERT INTO [BOT_Kiosk_Version] (VersionNumber) VALUES (2)"
            _DatabaseConnection.Execute(Sql)
        End If

        If Not Tables.Contains("BOT_Text_Queue") Then
            Dim Sql As String = String.Empty
            Sql &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            Sql &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "   	LocationID [nvarchar](4) ,"
            Sql &= " 	[QueueTypeID] [int] NULL,"
            ' CustID is NOT NULL, so every queued message must name a customer, while its name and
            ' text may be left empty.
            Sql &= " 	[CustID] varchar(10) NOT NULL,"
            Sql &= " 	[CustName] [nvarchar](255) NULL,"
            Sql &= " 	[TextMessage] [nvarchar](2000) NULL,"
            Sql &= " 	[IsSent] [bit] NULL,"
            Sql &= " 	[IsDeleted] [bit] NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " )  "
            _DatabaseConnection.Execute(Sql)

            ' IsSent and IsDeleted default to 0, so a message queued without them counts as unsent
            ' and not deleted.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Text_ReviewDetail") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            Sql &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "   	LocationID [nvarchar](4) ,"
            Sql &= " 	[SourceID] [int] NULL,"
            Sql &= " 	[RatingValue] [int] NULL,"
            Sql &= " 	[Person] [nvarchar](255) NULL,"
            Sql &= " 	[CustomerID] [int] NULL,"
            Sql &= " 	[ReviewText] [nvarchar](4000) NULL,"
            Sql &= " 	[ReviewDate] [datetime] NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " ) "
            _DatabaseConnection.Execute(Sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Text_ReviewSummary") Then
            Dim Sql As String = String.Empty
            Sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            Sql &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "   	LocationID [nvarchar](4) ,"
            Sql &= " 	[SourceID] [int] NULL,"
            Sql &= " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is NOT NULL with no default, in this table and in the log below, so
            ' each insert must supply it; AverageRating may be NULL.
            Sql &= " 	[TotalRatings] [int] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " )"
            _DatabaseConnection.Execute(Sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim Sql As String = String.Empty
            ' The log repeats the summary table's columns under its own identity, with the same
            ' getdate() default on DateTimeStamp.
            Sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            Sql &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            Sql &= "   	LocationID [nvarchar](4) ,"
            Sql &= " 	[SourceID] [int] NULL,"
            Sql &= " 	[AverageRating] [decimal](9, 2) NULL,"
            Sql &= " 	[TotalRatings] [int] NOT NULL,"
            Sql &= " 	[DateTimeStamp] [datetime] NULL"
            Sql &= " )"
            _DatabaseConnection.Execute(Sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        'BOT Db Version
        If Not Tables.Contains("BOT_DbVersion") Then
            ' A new version table starts at 1. That matches the tables the CREATE blocks above
            ' have just built, so the step below applies to fresh and older databases alike.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If
        ' The version steps run after every CREATE block, so BOT_Text_Transaction exists when the
        ' ALTER runs. On a fresh database, the table is created without MediaUrl, the version row
        ' is 1 and is read back as 1, the column is added, and 2 is passed to UpdateBotDbVersion.
        ' When the version read is anything other than 1, this section does nothing.
        Dim Ver As Integer = GetBotDbVersion()
        ' This is a single If rather than a loop, so one call applies at most this one step.
        If Ver = 1 Then
            ' The ALTER runs before the version is written. If Execute throws here,
            ' UpdateBotDbVersion is not reached and the stored number stays 1.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            Ver += 1
            UpdateBotDbVersion(Ver)
        End If

    End Sub

    Public Overrides Sub DeleteAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)
        ' The location and the id are both in the WHERE clause, so an id that belongs to another
        ' location deletes nothing. The values are formatted straight into the SQL text, and the
        ' method does not check how many rows were removed.
        _DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_AdvSched WHERE LocationID = '{0}' AND AdvSchedID = {1}", GetLocationID(), AdvancedSchedule.AdvancedScheduleID))
    End Sub
End Class
