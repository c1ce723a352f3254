' Brings a SQL Server database up to the schema the shop code relies on, and deletes schedule,
' blackout and template rows. CheckDatabaseTables reads the list of base tables once, creates each
' missing table with its default constraints, and seeds two of them when they are first created.
' It then reads a stored version number and applies numbered column changes in order. The delete
' methods build SQL text, run it through _DatabaseConnection, and mostly limit it to the current
' location from GetLocationID(). They need CheckDatabaseTables to have run first, since their
' tables exist only after it has.
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

    ''' <summary>
    ''' Forwards to the ShopManagement constructor and adds no setup of its own.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Can be called again and again, because every CREATE is guarded by a check against the table
    ''' list taken at the start. A second run against a complete database creates nothing and only
    ''' reaches the version step. The list is not refreshed after a table is created; that is
    ''' harmless because each name is checked only once.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' information_schema.tables filtered to BASE TABLE returns real tables only, not views,
        ' for the connection's current database. List.Contains compares exactly, including case,
        ' so a name here must match the stored table name character for character.
        Dim Tables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME " & _
        " FROM information_schema.tables" & _
        " WHERE TABLE_TYPE='BASE TABLE' ")

        ' Key/value store kept per location; [Key], [Value] and [timestamp] are bracketed so they
        ' are read as column names rather than keywords.
        If Not Tables.Contains("SharedSettings") Then
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), LocationID int, [timestamp] datetime)")
        End If
        ' This keeps the version-1 shape of the table: MediaUrl is added later by the version 1 →
        ' 2 step. On a new database BOT_DbVersion starts at 1, so that ALTER runs right after this
        ' CREATE. Adding MediaUrl here would make the ALTER fail on a duplicate column.
        If Not Tables.Contains("BOT_Text_Transaction") Then
            Dim strSQL As String = String.Empty
            ' Every fragment starts with a space so the concatenated pieces never run two tokens
            ' together.
            strSQL &= " CREATE TABLE  [BOT_Text_Transaction]("
            strSQL &= " 	[LocationID] [int] NULL,"
            strSQL &= " 	[PhoneNum] [nvarchar](255) NULL,"
            strSQL &= " 	[TextMessage] [nvarchar](2000) NULL,"
            strSQL &= " 	[TimeSent] [datetime] NULL,"
            strSQL &= " 	[Direction] [nvarchar](20) NULL,"
            strSQL &= " 	[CustID] [uniqueidentifier] NULL,"
            strSQL &= " 	[MsgGuid] [nvarchar](255) NULL,"
            strSQL &= " 	[CustName] [nvarchar](255) NULL"
            strSQL &= " ) "
            _DatabaseConnection.Execute(strSQL)
        End If
        ' The CREATE and both ALTERs are sent as one batch in a single Execute call. The ALTERs
        ' come after the CREATE in the text, so the table exists when they run.
        If Not Tables.Contains("BOT_Mobile_TeamChat") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            strSQL &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[LocationID] [int] NULL,"
            strSQL &= " 	[SentFromUserID] [uniqueidentifier] NULL,"
            strSQL &= " 	[SentToUserID] [uniqueidentifier] NULL,"
            strSQL &= " 	[MessageText] [nvarchar](2000) NULL,"
            strSQL &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL,"
            strSQL &= " 	[IsDeleted] [bit] NULL"
            strSQL &= " )"
            ' With these defaults an INSERT that leaves out DateTimeStamp gets the server time,
            ' and one that leaves out IsDeleted is stored as not deleted (0).
            strSQL &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            strSQL &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' TemplateID is an identity primary key; DeleteTextMessageTemplate below deletes by it.
        If Not Tables.Contains("BOT_Text_Template") Then
            _DatabaseConnection.Execute(" CREATE TABLE BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            ' Defaults are seeded only in the same run that creates the table. If the table
            ' already exists, even empty, nothing is re-seeded.
            CreateTextMessageTemplateDefaults()
        End If
        ' DeleteBlackOutDate matches rows here by the date part of BlackOutDate plus LocationID.
        If Not Tables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, LocationID int, BlackOutDate datetime)")
        End If
        ' LocationID and PrintType are NOT NULL, so every insert must supply them; DateTimeStamp
        ' falls back to the server time through the constraint added in the same batch.
        If Not Tables.Contains("BOT_LSP_AutoPrint") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            strSQL &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            strSQL &= " 	[LocationID] [int] NOT NULL,"
            strSQL &= " 	[PrintType] [int] NOT NULL,"
            strSQL &= " 	[VehicleID] [uniqueidentifier] ,"
            strSQL &= " 	[CurrentMiles] [int]  ,"
            strSQL &= " 	[SelectedInterval] [int]  ,"
            strSQL &= " 	[ComputerName] [nvarchar](50)  ,"
            strSQL &= " 	[DateTimeStamp] [datetime]  ,"
            strSQL &= " 	[StickerData] [nvarchar](2000)  "
            strSQL &= " )"
            strSQL &= " ALTER TABLE  [BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "
            _DatabaseConnection.Execute(strSQL)
        End If
        ' Rows are addressed by AdvSchedId together with LocationID, which is how
        ' DeleteAdvancedSchedule finds them. Rank is NOT NULL and has no default, so inserts must
        ' supply it.
        If Not Tables.Contains("BOT_LSP_AdvSched") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            strSQL &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[LocationID] [int] NOT NULL,"
            strSQL &= " 	[Rank] [int] NOT NULL,"
            strSQL &= " 	[CannedJobId] [int] NULL,"
            strSQL &= " 	[AutoAddRec] [bit] NULL,"
            strSQL &= " 	[RecText] [nvarchar](1000) NULL,"
            strSQL &= " 	[DeleteOldRec] [bit] NULL,"
            strSQL &= " 	[AutoAddAppt] [bit] NULL,"
            ' decimal(5, 2) holds values up to 999.99.
            strSQL &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            strSQL &= " 	[OdoInterval] [int] NULL,"
            strSQL &= " 	[DaysInterval] [int] NULL,"
            strSQL &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            strSQL &= " )  "
            _DatabaseConnection.Execute(strSQL)
        End If
        If Not Tables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, LocationID int, VehicleID uniqueidentifier, AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50), OilType nvarchar(255))")
        End If
        ' The CREATE below spells the name Bot_Report_Coupons, not BOT_Report_Coupons. The plain
        ' Contains would miss it, so this check uses a case-insensitive comparer. Without it,
        ' every run would try to create the table again.
        If Not Tables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, LocationID int, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If
        ' Images are stored as nvarchar(max) text. TEXTIMAGE_ON [PRIMARY] puts that large-value
        ' storage on the PRIMARY filegroup.
        If Not Tables.Contains("BOT_Mobile_VehicleImage") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            strSQL &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[VehicleID] [uniqueidentifier] NOT NULL,"
            strSQL &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL,"
            strSQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            strSQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            ' The default is added in a separate Execute after the CREATE, so it depends on that
            ' call having created the table.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' DateTimeStamp is NOT NULL, but the default added just after this CREATE lets inserts
        ' leave it out.
        If Not Tables.Contains("BOT_Mobile_LineItemImage") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            strSQL &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[LineItemID] [uniqueidentifier] NOT NULL,"
            strSQL &= " 	[LocationID] [int] NULL,"
            strSQL &= " 	[LineItemImage] [nvarchar](max) NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL,"
            strSQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            strSQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' MPIDetailID refers to BOT_Mobile_MPI_Detail.MPIDetailID. No foreign key is declared, so
        ' the database does not enforce the link.
        If Not Tables.Contains("BOT_Mobile_MPIImage") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            strSQL &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIDetailID] [int] NOT NULL,"
            strSQL &= " 	[LocationID] [int] NULL,"
            strSQL &= " 	[MPIImage] [nvarchar](max) NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL,"
            strSQL &= " 	[ImageUnique] [uniqueidentifier] NULL"
            strSQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' SignatureImage is NOT NULL, so every insert must carry image text.
        If Not Tables.Contains("BOT_Mobile_SignatureImage") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            strSQL &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[RepairOrderID] [int] NOT NULL,"
            strSQL &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL,"
            strSQL &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            strSQL &= " 	[LocationID] [int] NULL"
            strSQL &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' All columns are NOT NULL and no defaults are added, so inserts must supply LineItemID,
        ' IsComplete and DateTimeStamp.
        If Not Tables.Contains("BOT_Mobile_TechWorksheet") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            strSQL &= " 	[TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[LineItemID] [uniqueidentifier] NOT NULL,"
            strSQL &= " 	[IsComplete] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' This table and the detail table below declare named clustered primary keys. SQL Server
        ' requires constraint names to be unique within a schema, so any new constraint needs a
        ' different name. FILLFACTOR = 80 leaves about a fifth of each index leaf page free when
        ' the index is built.
        If Not Tables.Contains("BOT_Mobile_MPI_Header") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            strSQL &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPITypeID] [int] NULL,"
            strSQL &= " 	[RepairNumber] [int] NULL,"
            strSQL &= " 	[RepairOrderId] [int] NULL,"
            strSQL &= " 	[LocationId] [int] NOT NULL,"
            strSQL &= " 	[CustID] [uniqueidentifier] NULL,"
            strSQL &= " 	[VehicleID] [uniqueidentifier] NULL,"
            strSQL &= " 	[Odometer] [int] NULL,"
            strSQL &= " 	[GreenTotal] [int] NULL,"
            strSQL &= " 	[YellowTotal] [int] NULL,"
            strSQL &= " 	[RedTotal] [int] NULL,"
            strSQL &= " 	[NoneTotal] [int] NULL,"
            strSQL &= " 	[TechnicianID] [int] NULL,"
            strSQL &= " 	[Technician] [nvarchar](200) NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL,"
            strSQL &= " 	[ReportTitle] [nvarchar](200) NULL,"
            strSQL &= " 	[InspectionStatus] [nvarchar](200) NULL,"
            strSQL &= " 	[StartDateTime] [datetime] NULL,"
            strSQL &= " 	[EndDateTime] [datetime] NULL,"
            strSQL &= " 	[OrderRevisionID] [int] NULL,"
            strSQL &= " 	[OrderTotalBeforeInspection] [money] NULL,"
            strSQL &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            strSQL &= " ("
            strSQL &= " 	[MPIID] ASC"
            strSQL &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON, FILLFACTOR = 80) ON [PRIMARY]"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' MPIID refers to BOT_Mobile_MPI_Header.MPIID without a foreign key. SequenceNo is
        ' nullable here, unlike the NOT NULL SequenceNo columns in the BOT_MPI_ tables below.
        If Not Tables.Contains("BOT_Mobile_MPI_Detail") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            strSQL &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIID] [int] NULL,"
            strSQL &= " 	[Category] [nvarchar](255) NULL,"
            strSQL &= " 	[GroupName] [nvarchar](255) NULL,"
            strSQL &= " 	[MonthInterval] [int] NULL,"
            strSQL &= " 	[MileInterval] [int] NULL,"
            strSQL &= " 	[Description] [nvarchar](255) NULL,"
            strSQL &= " 	[LastMiles] [int] NULL,"
            strSQL &= " 	[LastDate] [datetime] NULL,"
            strSQL &= " 	[MilesPercent] [int] NULL,"
            strSQL &= " 	[DatePercent] [int] NULL,"
            strSQL &= " 	[FinalPercent] [int] NULL,"
            strSQL &= " 	[RecommendText] [nvarchar](2000) NULL,"
            strSQL &= " 	[Note] [nvarchar](1000) NULL,"
            strSQL &= " 	[Decision] [int] NULL,"
            strSQL &= " 	[CalculatedDecision] [int] NULL,"
            strSQL &= " 	[RecommendationID] [int] NULL,"
            strSQL &= " 	[MPIPointID] [int] NULL,"
            strSQL &= " 	[SequenceNo] [int] NULL,"
            strSQL &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            strSQL &= " ("
            strSQL &= " 	[MPIDetailID] ASC"
            strSQL &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON, FILLFACTOR = 80) ON [PRIMARY]"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' The BOT_MPI_ tables below form one hierarchy linked by ID columns: header → group →
        ' group point → point, with canned items and canned jobs hung off the point. No foreign
        ' keys are declared between them.
        If Not Tables.Contains("BOT_MPI_Header") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            strSQL &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            ' Each default is added by its own Execute call, in order, after the CREATE call.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not Tables.Contains("BOT_MPI_Group") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            strSQL &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIHeaderID] [int] NOT NULL,"
            strSQL &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            strSQL &= " 	[SequenceNo] [int] NOT NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' SequenceNo is NOT NULL but gets a default of 0 right after creation, so inserts may
        ' leave it out.
        If Not Tables.Contains("BOT_MPI_GroupPoint") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            strSQL &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIGroupID] [int] NOT NULL,"
            strSQL &= " 	[MPIPointID] [int] NOT NULL,"
            strSQL &= " 	[SequenceNo] [int] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If
        ' MonthInterval and MileInterval default to 0. That lets an insert give only Description
        ' and CategoryID, along with any other columns, while the NOT NULL columns still get
        ' values.
        If Not Tables.Contains("BOT_MPI_Point") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            strSQL &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[Description] [nvarchar](255) NOT NULL,"
            strSQL &= " 	[MonthInterval] [int] NOT NULL,"
            strSQL &= " 	[MileInterval] [int] NOT NULL,"
            strSQL &= " 	[CategoryID] [int] NULL,"
            strSQL &= " 	[IsDeleted] [bit] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' IsDefaultYellow and IsDefaultRed both default to 0 (off). Title and Description have no
        ' default and must always be supplied.
        If Not Tables.Contains("BOT_MPI_PointCannedItem") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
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
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not Tables.Contains("BOT_MPI_PointCannedJob") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            strSQL &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 	[MPIPointID] [int] NOT NULL,"
            strSQL &= " 	[CannedJobId] [int] NOT NULL"
            strSQL &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' The seed INSERT reads SrPackage, a table this method does not create. That table must
        ' already exist when BOT_Kiosk_Joblist is first created here.
        If Not Tables.Contains("BOT_Kiosk_Joblist") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")

            Dim strSQL As String = String.Empty
            ' Groups SrPackage rows by PackageId, ranks the groups by how many rows each has, and
            ' inserts up to ten of the most frequent PackageId values as CannedJobId. For example,
            ' if SrPackage holds only 4 distinct packages, 4 rows are inserted. Ties at the tenth
            ' place are cut in no defined order. An empty SrPackage leaves the table empty, and it
            ' is not seeded again later.
            strSQL &= "         INSERT INTO BOT_Kiosk_Joblist (CannedJobId)"
            strSQL &= "         SELECT   TOP 10     PackageId"
            strSQL &= "         FROM            SrPackage"
            strSQL &= "         GROUP BY PackageId"
            strSQL &= "         ORDER BY COUNT(PackageId) DESC"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' Temp is the only NOT NULL column besides the identity, so an insert without a
        ' temperature fails.
        If Not Tables.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim strSQL As String = String.Empty
            strSQL &= "                 CREATE TABLE BOT_Kiosk_Weather_Hist("
            strSQL &= "                     [Entry_ID][int] IDENTITY(1,1),"
            strSQL &= "                     [LocationID] int,"
            strSQL &= "                     [Temp][float] NOT NULL,"
            strSQL &= "                     [Precipitation][nvarchar](20),"
            strSQL &= "                     [Condition][nvarchar](50),"
            strSQL &= "                     [DateTimeStamp][datetime]"
            strSQL &= "                 )"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' Title and Key are limited to 30 characters and must be present; only Description may be
        ' null.
        If Not Tables.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim strSQL As String = String.Empty
            strSQL &= "         CREATE TABLE [BOT_Kiosk_Upsell_Jobs]("
            strSQL &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= " 		[Title][nvarchar](30) NOT NULL,"
            strSQL &= " 	[Key] [nvarchar](30) NOT NULL,"
            strSQL &= " 	[Description] [nvarchar](4000) NULL"
            strSQL &= " 		)"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' CustID is NOT NULL. With the three defaults below, an insert that gives only CustID and
        ' the message is queued as not sent (0), not deleted (0), and stamped with the server
        ' time.
        If Not Tables.Contains("BOT_Text_Queue") Then
            Dim strSQL As String = String.Empty
            strSQL &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            strSQL &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= "   	LocationID int ,"
            strSQL &= " 	[QueueTypeID] [int] NULL,"
            strSQL &= " 	[CustID] [uniqueidentifier] NOT NULL,"
            strSQL &= " 	[CustName] [nvarchar](255) NULL,"
            strSQL &= " 	[TextMessage] [nvarchar](2000) NULL,"
            strSQL &= " 	[IsSent] [bit] NULL,"
            strSQL &= " 	[IsDeleted] [bit] NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )  "
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' CustomerID here is an int, unlike the uniqueidentifier CustID used by the text and
        ' caller ID tables.
        If Not Tables.Contains("BOT_Text_ReviewDetail") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            strSQL &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= "   	LocationID int ,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[RatingValue] [int] NULL,"
            strSQL &= " 	[Person] [nvarchar](255) NULL,"
            strSQL &= " 	[CustomerID] [int] NULL,"
            strSQL &= " 	[ReviewText] [nvarchar](4000) NULL,"
            strSQL &= " 	[ReviewDate] [datetime] NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " ) "
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' The summary table and the log table below have the same columns; only the table and
        ' identity names differ. TotalRatings is NOT NULL with no default.
        If Not Tables.Contains("BOT_Text_ReviewSummary") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            strSQL &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= "   	LocationID int ,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            strSQL &= " 	[TotalRatings] [int] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not Tables.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim strSQL As String = String.Empty
            strSQL &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            strSQL &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            strSQL &= "   	LocationID int ,"
            strSQL &= " 	[SourceID] [int] NULL,"
            strSQL &= " 	[AverageRating] [decimal](9, 2) NULL,"
            strSQL &= " 	[TotalRatings] [int] NOT NULL,"
            strSQL &= " 	[DateTimeStamp] [datetime] NULL"
            strSQL &= " )"
            _DatabaseConnection.Execute(strSQL)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        ' No primary key and no defaults, so every column apart from LogID is taken as supplied by
        ' the insert.
        If Not Tables.Contains("BOT_CallerID_Log") Then
            Dim strSQL As String = String.Empty
            strSQL &= "  CREATE TABLE  BOT_CallerID_Log ("
            strSQL &= "  LogID [int] IDENTITY(1,1), "
            strSQL &= "  LocationID [int] , "
            strSQL &= "  CallDate datetime, "
            strSQL &= "  CallName nvarchar(150), "
            strSQL &= "  PhoneNum nvarchar(50), "
            strSQL &= "  CustID uniqueidentifier, "
            strSQL &= "  CallType nvarchar(10), "
            strSQL &= "  CallDuration int, "
            strSQL &= "  Rings int, "
            strSQL &= "  LineNumber int"
            strSQL &= "  )"
            _DatabaseConnection.Execute(strSQL)
        End If
        ' The version table is created with a single row set to 1, only on its first creation.
        ' Every later schema change is applied by the numbered steps that follow, not by editing
        ' the CREATE statements above.
        If Not Tables.Contains("BOT_DbVersion") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If
        ' Read after BOT_DbVersion is known to exist. Each step checks for one version, applies
        ' its change, adds one and stores the new number. A database at 1 ends at 2; one already
        ' at 2 skips the step. A further step written the same way below this one would run in the
        ' same call for a database that has just been raised to its version.
        Dim CurrentBOTDbVersion As Integer = GetBotDbVersion()
        If CurrentBOTDbVersion = 1 Then
            ' The column change runs before the version is stored, so the stored number is only
            ' raised after the ALTER call has returned.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            CurrentBOTDbVersion += 1
            UpdateBotDbVersion(CurrentBOTDbVersion)
        End If

    End Sub

    ''' <summary>
    ''' Both values are formatted straight into the SQL text. The LocationID condition means a row
    ''' with the same AdvSchedID but a different location is left alone.
    ''' </summary>
    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_AdvSched WHERE LocationID = {0} AND AdvSchedID = {1}", GetLocationID(), AdvancedSchedule.AdvancedScheduleID))
    End Sub

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        ' Both sides are cast to DATE, so the time of day is ignored: a stored value with any time
        ' on that calendar day matches. Every such row for the location is removed, including
        ' duplicates. The yyyy-MM-dd text is built with ToString and then cast back to DATE by the
        ' server.
        _DatabaseConnection.Execute(String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE) AND LocationID = {1}", BlackOutDate.Date.ToString("yyyy-MM-dd"), GetLocationID()))
    End Sub

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)

    End Sub

    ''' <summary>
    ''' Takes the ID as text and deletes only if it parses as an Integer. Null, empty, non-numeric
    ''' or out-of-range text such as "99999999999" returns without running any SQL. Integer.TryParse
    ''' accepts surrounding spaces, so " 12 " deletes template 12. BOT_Text_Template has no
    ''' LocationID column, so the delete is by TemplateID alone.
    ''' </summary>
    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        Dim TemplateNumber As Integer
        If Not Integer.TryParse(TemplateID, TemplateNumber) Then Exit Sub
        ' Only the parsed integer is put into the SQL, never the caller's original text.
        Dim strSQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & TemplateNumber.ToString()
        _DatabaseConnection.Execute(strSQL)
    End Sub

End Class
