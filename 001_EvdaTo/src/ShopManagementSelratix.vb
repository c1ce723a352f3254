' Creates the SQL Server tables this shop-management class works with when they are missing, and
' deletes rows from some of them. CheckDatabaseTables reads the names of all base tables once,
' creates each missing table with its column defaults, and seeds the template and kiosk job tables
' only when it has just created them. It then applies numbered schema upgrades tracked in
' BOT_DbVersion. The delete methods run SQL against tables created here, and the advanced-schedule
' and blackout deletes are limited to the location from GetLocationID. All SQL goes through the
' _DatabaseConnection field, so CheckDatabaseTables has to run on a database before the deletes
' can find their tables.
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


    ''' <summary>
    ''' Holds no setup of its own; Visual Basic calls the parameterless ShopManagement constructor
    ''' implicitly before this body runs.
    ''' </summary>
    Public Sub New()


    End Sub




#Region "Database Checks"


    ''' <summary>
    ''' Works in two phases: it creates any missing table, then runs version-numbered ALTER steps. A
    ''' table that already exists is left as it is, and its columns are not compared with the
    ''' definitions below, so a new column for an existing table has to be added as a version step
    ''' at the end rather than by editing a CREATE statement.
    ''' </summary>
    Overrides Sub CheckDatabaseTables()

        ' Takes the snapshot of existing names once, before any CREATE runs, from
        ' information_schema across every schema, and excludes views through TABLE_TYPE. A
        ' same-named table in another schema therefore counts as present. Each name is checked
        ' only once below, so tables created later in this method never need to be added to the
        ' list.
        Dim TableList As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME " & _
                        " FROM information_schema.tables " & _
                        "WHERE TABLE_TYPE='BASE TABLE' ")

        If Not TableList.Contains("SharedSettings") Then
            ' SharedSettings has no key or constraints, so repeated Key and LocationID pairs are
            ' accepted; the bracketed names are read as column identifiers rather than keywords.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), LocationID int, [timestamp] datetime)")
        End If

        If Not TableList.Contains("BOT_Text_Transaction") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE  [BOT_Text_Transaction]("
            SQL &= " 	[LocationID] [int] NULL,"
            SQL &= " 	[PhoneNum] [nvarchar](255) NULL,"
            SQL &= " 	[TextMessage] [nvarchar](2000) NULL,"
            SQL &= " 	[TimeSent] [datetime] NULL,"
            SQL &= " 	[Direction] [nvarchar](20) NULL,"
            SQL &= " 	[CustID] [uniqueidentifier] NULL,"
            SQL &= " 	[MsgGuid] [nvarchar](255) NULL,"
            SQL &= " 	[CustName] [nvarchar](255) NULL"
            SQL &= " ) "
            _DatabaseConnection.Execute(SQL)
        End If

        ' Comparing with True does not change the result; the CREATE and both ALTER statements run
        ' in one Execute call as a single batch, in order, so the defaults are attached only if
        ' the CREATE before them succeeded.
        If Not TableList.Contains("BOT_Mobile_TeamChat") = True Then
            Dim SQL As String = String.Empty
            SQL &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            SQL &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[LocationID] [int] NULL,"
            SQL &= " 	[SentFromUserID] [uniqueidentifier] NULL,"
            SQL &= " 	[SentToUserID] [uniqueidentifier] NULL,"
            SQL &= " 	[MessageText] [nvarchar](2000) NULL,"
            SQL &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL,"
            SQL &= " 	[IsDeleted] [bit] NULL"
            SQL &= " )"
            ' The getdate() default and the 0 default for IsDeleted apply only to inserts that
            ' leave those columns out; an explicit NULL is still stored, because both columns
            ' allow NULL.
            SQL &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            SQL &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(SQL)

        End If

        ' TemplateID is an identity primary key, which DeleteTextMessageTemplate relies on to
        ' remove exactly one row by its number.
        If Not TableList.Contains("BOT_Text_Template") Then
            _DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template " & _
                                          "(TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), " & _
                                            "TemplateMessage nvarchar(255), TemplateShow int)")

            ' Default templates are seeded only on the run that creates the table, so later runs
            ' do not insert them again, even if a user has since deleted or edited them.
            CreateTextMessageTemplateDefaults()
        End If

        If Not TableList.Contains("BOT_LSP_BlackOut") Then
            ' DeleteBlackOutDate removes rows from this table by calendar day and LocationID.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, LocationID int, BlackOutDate datetime)")
        End If

        If Not TableList.Contains("BOT_LSP_AutoPrint") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            SQL &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            SQL &= " 	[LocationID] [int] NOT NULL,"
            SQL &= " 	[PrintType] [int] NOT NULL,"
            SQL &= " 	[VehicleID] [uniqueidentifier] ,"
            SQL &= " 	[CurrentMiles] [int]  ,"
            SQL &= " 	[SelectedInterval] [int]  ,"
            SQL &= " 	[ComputerName] [nvarchar](50)  ,"
            SQL &= " 	[DateTimeStamp] [datetime]  ,"
            SQL &= " 	[StickerData] [nvarchar](2000)  "
            SQL &= " )"
            ' Rows that omit DateTimeStamp get the insert time; LocationID and PrintType are NOT
            ' NULL without defaults, so every insert must supply them.
            SQL &= " ALTER TABLE  [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "

            _DatabaseConnection.Execute(SQL)
        End If


        ' DeleteAdvancedSchedule deletes from this table by LocationID and AdvSchedId; Rank and
        ' LocationID are NOT NULL and have no defaults.
        If Not TableList.Contains("BOT_LSP_AdvSched") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            SQL &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[LocationID] [int] NOT NULL,"
            SQL &= " 	[Rank] [int] NOT NULL,"
            SQL &= " 	[CannedJobId] [int] NULL,"
            SQL &= " 	[AutoAddRec] [bit] NULL,"
            SQL &= " 	[RecText] [nvarchar](1000) NULL,"
            SQL &= " 	[DeleteOldRec] [bit] NULL,"
            SQL &= " 	[AutoAddAppt] [bit] NULL,"
            SQL &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            SQL &= " 	[OdoInterval] [int] NULL,"
            SQL &= " 	[DaysInterval] [int] NULL,"
            SQL &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            SQL &= " )  "
            _DatabaseConnection.Execute(SQL)
        End If

        If Not TableList.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, LocationID int, VehicleID uniqueidentifier, AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50), OilType nvarchar(255))")
        End If

        ' Uses a case-insensitive comparer because the table is created as Bot_Report_Coupons. A
        ' plain case-sensitive Contains of BOT_Report_Coupons would never match that name, and the
        ' CREATE would be attempted on every run.
        If Not TableList.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, LocationID int, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        If Not TableList.Contains("BOT_Mobile_VehicleImage") Then
            Dim SQL As String
            SQL = String.Empty
            ' ON [PRIMARY] TEXTIMAGE_ON [PRIMARY] keeps both the rows and the nvarchar(max) image
            ' text in the PRIMARY filegroup; the same placement is used for each of the image
            ' tables below.
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            SQL &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[VehicleID] [uniqueidentifier] NOT NULL,"
            SQL &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL,"
            SQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            SQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            ' Sent as a separate statement after the CREATE, so the default exists only if the
            ' table was created first.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_Mobile_LineItemImage") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            SQL &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[LineItemID] [uniqueidentifier] NOT NULL,"
            SQL &= " 	[LocationID] [int] NULL,"
            SQL &= " 	[LineItemImage] [nvarchar](max) NULL,"
            ' DateTimeStamp is NOT NULL here, so the getdate() default added below lets inserts
            ' leave it out instead of failing.
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL,"
            SQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            SQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_Mobile_MPIImage") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            SQL &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIDetailID] [int] NOT NULL,"
            SQL &= " 	[LocationID] [int] NULL,"
            SQL &= " 	[MPIImage] [nvarchar](max) NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL,"
            SQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            SQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If


        If Not TableList.Contains("BOT_Mobile_SignatureImage") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            SQL &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[RepairOrderID] [int] NOT NULL,"
            SQL &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL,"
            SQL &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            SQL &= " 	[LocationID] [int] NULL"
            SQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' None of the three data columns has a default, so every insert must give LineItemID,
        ' IsComplete and DateTimeStamp explicitly.
        If Not TableList.Contains("BOT_Mobile_TechWorksheet") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            SQL &= " 	[TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[LineItemID] [uniqueidentifier] NOT NULL,"
            SQL &= " 	[IsComplete] [bit] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)
        End If

        ' MPIID gets a named clustered primary key with FILLFACTOR 80, so index pages are filled
        ' only to 80 percent when the index is built, leaving room for later inserts.
        If Not TableList.Contains("BOT_Mobile_MPI_Header") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            SQL &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPITypeID] [int] NULL,"
            SQL &= " 	[RepairNumber] [int] NULL,"
            SQL &= " 	[RepairOrderId] [int] NULL,"
            SQL &= " 	[LocationId] [int] NOT NULL,"
            SQL &= " 	[CustID] [uniqueidentifier] NULL,"
            SQL &= " 	[VehicleID] [uniqueidentifier] NULL,"
            SQL &= " 	[Odometer] [int] NULL,"
            SQL &= " 	[GreenTotal] [int] NULL,"
            SQL &= " 	[YellowTotal] [int] NULL,"
            SQL &= " 	[RedTotal] [int] NULL,"
            SQL &= " 	[NoneTotal] [int] NULL,"
            SQL &= " 	[TechnicianID] [int] NULL,"
            SQL &= " 	[Technician] [nvarchar](200) NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL,"
            SQL &= " 	[ReportTitle] [nvarchar](200) NULL,"
            SQL &= " 	[InspectionStatus] [nvarchar](200) NULL,"
            SQL &= " 	[StartDateTime] [datetime] NULL,"
            SQL &= " 	[EndDateTime] [datetime] NULL,"
            SQL &= " 	[OrderRevisionID] [int] NULL,"
            SQL &= " 	[OrderTotalBeforeInspection] [money] NULL,"
            SQL &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            SQL &= " ("
            SQL &= " 	[MPIID] ASC"
            SQL &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON, FILLFACTOR = 80) ON [PRIMARY]"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)
        End If

        ' MPIID here holds the BOT_Mobile_MPI_Header key, but no foreign key is declared, so the
        ' database does not check that the header row exists or block its deletion.
        If Not TableList.Contains("BOT_Mobile_MPI_Detail") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            SQL &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIID] [int] NULL,"
            SQL &= " 	[Category] [nvarchar](255) NULL,"
            SQL &= " 	[GroupName] [nvarchar](255) NULL,"
            SQL &= " 	[MonthInterval] [int] NULL,"
            SQL &= " 	[MileInterval] [int] NULL,"
            SQL &= " 	[Description] [nvarchar](255) NULL,"
            SQL &= " 	[LastMiles] [int] NULL,"
            SQL &= " 	[LastDate] [datetime] NULL,"
            SQL &= " 	[MilesPercent] [int] NULL,"
            SQL &= " 	[DatePercent] [int] NULL,"
            SQL &= " 	[FinalPercent] [int] NULL,"
            SQL &= " 	[RecommendText] [nvarchar](2000) NULL,"
            SQL &= " 	[Note] [nvarchar](1000) NULL,"
            SQL &= " 	[Decision] [int] NULL,"
            SQL &= " 	[CalculatedDecision] [int] NULL,"
            SQL &= " 	[RecommendationID] [int] NULL,"
            SQL &= " 	[MPIPointID] [int] NULL,"
            SQL &= " 	[SequenceNo] [int] NULL,"
            SQL &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            SQL &= " ("
            SQL &= " 	[MPIDetailID] ASC"
            SQL &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON, FILLFACTOR = 80) ON [PRIMARY]"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)
        End If

        ' The BOT_MPI_ tables that follow are linked only through ID columns (MPIHeaderID,
        ' MPIGroupID, MPIPointID) without declared foreign keys, so code that deletes or renumbers
        ' rows must keep those links consistent itself.
        If Not TableList.Contains("BOT_MPI_Header") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            SQL &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            SQL &= " 	[IsDeleted] [bit] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            ' The IsDeleted and DateTimeStamp defaults are needed because both columns are NOT
            ' NULL; without them every insert would have to supply both values.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_MPI_Group") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            SQL &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIHeaderID] [int] NOT NULL,"
            SQL &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            SQL &= " 	[SequenceNo] [int] NOT NULL,"
            SQL &= " 	[IsDeleted] [bit] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_MPI_GroupPoint") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            SQL &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIGroupID] [int] NOT NULL,"
            SQL &= " 	[MPIPointID] [int] NOT NULL,"
            SQL &= " 	[SequenceNo] [int] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            ' Defaults SequenceNo to 0, so group points inserted without an order all share
            ' position 0 until a value is set.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If

        If Not TableList.Contains("BOT_MPI_Point") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            SQL &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[Description] [nvarchar](255) NOT NULL,"
            SQL &= " 	[MonthInterval] [int] NOT NULL,"
            SQL &= " 	[MileInterval] [int] NOT NULL,"
            SQL &= " 	[CategoryID] [int] NULL,"
            SQL &= " 	[IsDeleted] [bit] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            ' The four defaults let an insert supply only Description and, optionally, CategoryID:
            ' the intervals become 0, IsDeleted becomes 0 and DateTimeStamp becomes the insert
            ' time.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_MPI_PointCannedItem") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            SQL &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIPointID] [int] NOT NULL,"
            SQL &= " 	[CannedItemType] [int] NOT NULL,"
            SQL &= " 	[Title] [nvarchar](200) NOT NULL,"
            SQL &= " 	[Description] [nvarchar](2000) NOT NULL,"
            SQL &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            SQL &= " 	[IsDefaultRed] [bit] NOT NULL,"
            SQL &= " 	[IsDeleted] [bit] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(SQL)

            ' Both default flags start at 0, so a new canned item is neither the yellow nor the
            ' red default unless the insert sets it.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not TableList.Contains("BOT_MPI_PointCannedJob") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            SQL &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= " 	[MPIPointID] [int] NOT NULL,"
            SQL &= " 	[CannedJobId] [int] NOT NULL"
            SQL &= " ) ON [PRIMARY]"
            ' Title and Description in BOT_MPI_PointCannedItem have no defaults; this table, by
            ' contrast, has only the two link columns, both of which each insert must supply.
            _DatabaseConnection.Execute(SQL)
        End If

        'MAY NO LONGER BE USED SINCE REWRITE OF KIOSK FEATURES. 2.21.24
        If Not TableList.Contains("BOT_Kiosk_Joblist") Then
            ' Creating the table and seeding it happen together, so the seed below runs only once,
            ' on the run that creates the table.
            _DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")

            Dim SQL As String
            SQL = String.Empty
            ' Picks the PackageId values that appear most often in SrPackage, at most ten of them;
            ' with fewer distinct packages it inserts fewer rows, and none if SrPackage is empty.
            ' Ties at tenth place are cut in no fixed order. The statement needs SrPackage to
            ' exist in the same database.
            SQL &= "         INSERT INTO BOT_Kiosk_Joblist (CannedJobId)"
            SQL &= "         SELECT   TOP 10     PackageId"
            SQL &= "         FROM            SrPackage"
            SQL &= "         GROUP BY PackageId"
            SQL &= "         ORDER BY COUNT(PackageId) DESC"
            _DatabaseConnection.Execute(SQL)
        End If

        'NOT IN USE, MAY BE USED IN FUTURE IF WE DEVELOP OUR OWN KIOSK FROM SCRATCH
        If Not TableList.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
            SQL &= "                     [Entry_ID][int] IDENTITY(1,1),"
            SQL &= "                     [LocationID] int,"
            ' Temp is NOT NULL with no default, so every history row must include a temperature.
            SQL &= "                     [Temp][float] NOT NULL,"
            SQL &= "                     [Precipitation][nvarchar](20),"
            SQL &= "                     [Condition][nvarchar](50),"
            SQL &= "                     [DateTimeStamp][datetime]"
            SQL &= "                 )"
            _DatabaseConnection.Execute(SQL)
        End If

        If Not TableList.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
            SQL &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            ' Title and Key are NOT NULL and limited to 30 characters; longer values are rejected
            ' by SQL Server rather than silently cut.
            SQL &= " 		[Title][nvarchar](30) NOT NULL,"
            SQL &= " 	[Key] [nvarchar](30) NOT NULL,"
            SQL &= " 	[Description] [nvarchar](4000) NULL"
            SQL &= " 		)"
            _DatabaseConnection.Execute(SQL)
        End If


        If Not TableList.Contains("BOT_Text_Queue") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            SQL &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= "   	LocationID int ,"
            SQL &= " 	[QueueTypeID] [int] NULL,"
            ' CustID is NOT NULL, so each queued text must name a customer; IsSent, IsDeleted and
            ' DateTimeStamp get their defaults from the ALTER statements below.
            SQL &= " 	[CustID] [uniqueidentifier] NOT NULL,"
            SQL &= " 	[CustName] [nvarchar](255) NULL,"
            SQL &= " 	[TextMessage] [nvarchar](2000) NULL,"
            SQL &= " 	[IsSent] [bit] NULL,"
            SQL &= " 	[IsDeleted] [bit] NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL"
            SQL &= " )  "
            _DatabaseConnection.Execute(SQL)

            ' The three defaults run as separate calls after the CREATE, in any order among
            ' themselves, because each depends only on the table existing.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not TableList.Contains("BOT_Text_ReviewDetail") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            SQL &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= "   	LocationID int ,"
            ' CustomerID here is an int, unlike the uniqueidentifier CustID used by the text and
            ' queue tables, so the two cannot be joined directly.
            SQL &= " 	[SourceID] [int] NULL,"
            SQL &= " 	[RatingValue] [int] NULL,"
            SQL &= " 	[Person] [nvarchar](255) NULL,"
            SQL &= " 	[CustomerID] [int] NULL,"
            SQL &= " 	[ReviewText] [nvarchar](4000) NULL,"
            SQL &= " 	[ReviewDate] [datetime] NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL"
            SQL &= " ) "
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not TableList.Contains("BOT_Text_ReviewSummary") Then
            Dim SQL As String
            SQL = String.Empty
            SQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            SQL &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= "   	LocationID int ,"
            SQL &= " 	[SourceID] [int] NULL,"
            SQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is NOT NULL with no default, so every summary insert must provide a
            ' count, even 0.
            SQL &= " 	[TotalRatings] [int] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL"
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not TableList.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim SQL As String
            SQL = String.Empty
            ' Same layout as BOT_Text_ReviewSummary, so summary rows can be copied here column for
            ' column.
            SQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            SQL &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            SQL &= "   	LocationID int ,"
            SQL &= " 	[SourceID] [int] NULL,"
            SQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            SQL &= " 	[TotalRatings] [int] NOT NULL,"
            SQL &= " 	[DateTimeStamp] [datetime] NULL"
            SQL &= " )"
            _DatabaseConnection.Execute(SQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If


        If Not TableList.Contains("BOT_CallerID_Log") Then
            Dim SQL As String
            SQL = String.Empty
            ' No column has a default or NOT NULL rule, so callers must fill CallDate and the
            ' other fields themselves.
            SQL &= "  CREATE TABLE  BOT_CallerID_Log ("
            SQL &= "  LogID [int] IDENTITY(1,1), "
            SQL &= "  LocationID [int] , "
            SQL &= "  CallDate datetime, "
            SQL &= "  CallName nvarchar(150), "
            SQL &= "  PhoneNum nvarchar(50), "
            SQL &= "  CustID uniqueidentifier, "
            SQL &= "  CallType nvarchar(10), "
            SQL &= "  CallDuration int, "
            SQL &= "  Rings int, "
            SQL &= "  LineNumber int"
            SQL &= "  )"
            _DatabaseConnection.Execute(SQL)
        End If

        'BOT_DbVersion                 use to keep track of current version of the database.
        'VersionNumber           1 = Current version of Database
        If Not TableList.Contains("BOT_DbVersion") Then
            ' A new version table starts at 1, which marks the schema as created above before any
            ' numbered upgrade has been applied.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")

        End If


        'Update Db Version to current version, then on each download check for acceptable database version and if not then update.

        Dim CurrentDbVersion As Integer = GetBotDbVersion()

        ' Upgrades run in version order. A stored 1 adds MediaUrl, then 2 is passed to
        ' UpdateBotDbVersion, so any later read other than 1 skips this ALTER. The ALTER can
        ' assume BOT_Text_Transaction exists because the table checks above run first. A later
        ' step should test the new number and bump it in the same way.
        If CurrentDbVersion = 1 Then
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            CurrentDbVersion += 1
            UpdateBotDbVersion(CurrentDbVersion)
        End If

    End Sub

#End Region

#Region "Low Start Platinum Updates"

    ''' <summary>
    ''' Filters on both the current LocationID and the schedule ID, so a row with the same ID under
    ''' another location is left alone; if nothing matches, no row is deleted.
    ''' </summary>
    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

        Dim SqlString As String = String.Format("DELETE FROM  BOT_LSP_AdvSched WHERE LocationID = {0} AND AdvSchedID = {1}", GetLocationID(), AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(SqlString)

    End Sub


    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        ' Casting both sides to DATE compares only the calendar day, so every blackout row at this
        ' location on that day is deleted, whatever time of day it stores. The yyyy-MM-dd text is
        ' read the same way under any SQL Server language setting.
        _DatabaseConnection.Execute(String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE) AND LocationID = {1}", BlackOutDate.Date.ToString("yyyy-MM-dd"), GetLocationID()))
    End Sub

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
    End Sub

    ''' <summary>
    ''' Deletes a single template by its numeric identity.
    ''' </summary>
    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        Dim SQL As String
        Dim TemplateNumber As Integer
        ' Parsing first means only a whole number reaches the SQL text. An ID such as " 7 "
        ' becomes 7 and deletes template 7, while a value that is not a number, such as "abc",
        ' returns without running any statement.
        If Not Integer.TryParse(TemplateID, TemplateNumber) Then Exit Sub
        SQL = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & TemplateNumber.ToString()
        _DatabaseConnection.Execute(SQL)
    End Sub


#End Region

End Class
