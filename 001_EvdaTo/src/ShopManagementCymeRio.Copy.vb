' Creates any missing SQL Server tables this class relies on, seeds some of them, and then steps a
' stored schema version through a chain of ALTER TABLE upgrades. The list of base tables is read
' once at the start, and every block is checked against that list, so running the method again
' skips tables that already exist. Two flags carry decisions from the creation phase to the end of
' the method: whether the text history table is new, and whether old report category data must be
' copied into the new MPI tables. The upgrades and the data copy run last, after every table they
' touch has been created.
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement
#Region "Check Database Tables"
    ''' <summary>
    ''' Each table gets its own guarded block, so the order of the blocks matters only where a later
    ''' step reads or alters an earlier table. The version upgrades alter BOT_LSP_Selection,
    ''' BOT_Text_Transaction and the two BOT_Mobile_MPI tables. The final copy fills BOT_MPI_Header,
    ''' BOT_MPI_Group, BOT_MPI_Point and BOT_MPI_GroupPoint. All of those are created above the code
    ''' that uses them.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' Set only when BOT_Text_Transaction is created during this call. It makes the method
        ' insert one welcome message after the upgrades have run.
        Dim isNewMessageHistory As Boolean = False
        ' Set when BOT_MPI_Header is missing but BOT_Report_Category exists. That means an older
        ' report layout is present and its rows must be copied into the new MPI tables at the end.
        Dim isUpgrade As Boolean = False
        ' Read from BOT_DbVersion only after that table is known to exist, then raised one step at
        ' a time by the upgrade blocks.
        Dim currentDbVersion As Integer


        ' This snapshot is not refreshed as tables are created. Each name is looked up only once,
        ' so that causes no repeat creation. List(Of String).Contains compares exactly, including
        ' case, except where a comparer is passed as at the coupons check. Views are excluded by
        ' the TABLE_TYPE filter.
        Dim tables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        ' A key/value store with a timestamp per row. No key or uniqueness is declared on [Key],
        ' so the schema alone does not limit one row per key.
        If tables.Contains("SharedSettings") = False Then
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
        End If

        ' Shared by several blocks, and each one resets it to empty before building its statement.
        ' The pieces start with a space so the concatenated SQL keeps separate tokens.
        Dim sql As String
        ' Holds the text message history. The MediaUrl column is not part of this CREATE; the
        ' version 2 upgrade adds it.
        If tables.Contains("BOT_Text_Transaction") = False Then
            sql = String.Empty
            sql &= " CREATE TABLE  [BOT_Text_Transaction]("
            sql &= " 	[PhoneNum] [nvarchar](255) NULL,"
            sql &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sql &= " 	[TimeSent] [datetime] NULL,"
            sql &= " 	[Direction] [nvarchar](20) NULL,"
            sql &= " 	[CustID] [int] NULL,"
            sql &= " 	[MsgGuid] [nvarchar](255) NULL,"
            sql &= " 	[CustName] [nvarchar](255) NULL"
            sql &= " ) "
            _DatabaseConnection.Execute(sql)
            ' Recorded here because the snapshot cannot tell later code whether the table was just
            ' made.
            isNewMessageHistory = True
        End If

        ' The CREATE and both ALTERs go to the server as one batch, with the ALTERs after the
        ' CREATE so the table exists when the defaults attach. Inserts that omit DateTimeStamp get
        ' getdate(), and inserts that omit IsDeleted get 0.
        If tables.Contains("BOT_Mobile_TeamChat") = False Then
            sql = String.Empty
            sql &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            sql &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[SentFromUserID] [int] NULL,"
            sql &= " 	[SentToUserID] [int] NULL,"
            sql &= " 	[MessageText] [nvarchar](2000) NULL,"
            sql &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL,"
            sql &= " 	[IsDeleted] [bit] NULL"
            sql &= " )"
            sql &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            sql &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(sql)
        End If

        ' CreateTextMessageTemplateDefaults runs only on the call that creates the table. The
        ' defaults are seeded once and are not restored if rows are later removed. TemplateMessage
        ' holds at most 255 characters.
        If tables.Contains("BOT_Text_Template") = False Then
            _DatabaseConnection.Execute(" CREATE TABLE  BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            CreateTextMessageTemplateDefaults()
        End If

        If tables.Contains("BOT_LSP_BlackOut") = False Then
            ' The holiday rows are written only when the table is created. Dates that
            ' Utilities.HolidayList returns on later runs are not added by this method.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")
            ' All holiday rows are sent in one batch wrapped in one transaction, after the table
            ' exists. Dates use a fixed yyyyMMdd pattern rather than the current culture. Two
            ' holidays give BEGIN TRANSACTION, two INSERT lines and COMMIT TRANSACTION; an empty
            ' list gives only BEGIN and COMMIT.
            Dim sqlTran As String = String.Empty
            sqlTran &= "BEGIN TRANSACTION" & Environment.NewLine
            For Each iDate As Date In Utilities.HolidayList()
                ' With the invariant yyyyMMdd format, a date of the 4th of July in any year
                ' becomes an eight-digit literal such as 20XX0704. SQL Server reads this form the
                ' same way under any language or DATEFORMAT setting.
                sqlTran &= String.Format(" INSERT INTO  BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", iDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
            Next
            sqlTran &= "COMMIT TRANSACTION"
            _DatabaseConnection.Execute(sqlTran)
        End If

        ' Only PrintType is required. Every other column, including the identity-numbered
        ' AutoPrintID, has no NOT NULL rule or default here, and no primary key is declared.
        If tables.Contains("BOT_LSP_AutoPrint") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            sqlStr &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            sqlStr &= " 	[PrintType] [int] NOT NULL,"
            sqlStr &= " 	[VehicleID] [int] ,"
            sqlStr &= " 	[CurrentMiles] [int]  ,"
            sqlStr &= " 	[SelectedInterval] [int]  ,"
            sqlStr &= " 	[ComputerName] [nvarchar](50)  ,"
            sqlStr &= " 	[DateTimeStamp] [datetime]  ,"
            sqlStr &= " 	[StickerData] [nvarchar](2000)  "
            sqlStr &= " )"

            _DatabaseConnection.Execute(sqlStr)
        End If

        ' Rank must be supplied on every insert. DaysIntervalUoM holds a single character, and
        ' ApptLaborHrs allows five digits with two after the point, so the largest value is
        ' 999.99.
        If tables.Contains("BOT_LSP_AdvSched") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            sqlStr &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[Rank] [int] NOT NULL,"
            sqlStr &= " 	[CannedJobId] [int] NULL,"
            sqlStr &= " 	[AutoAddRec] [bit] NULL,"
            sqlStr &= " 	[RecText] [nvarchar](1000) NULL,"
            sqlStr &= " 	[DeleteOldRec] [bit] NULL,"
            sqlStr &= " 	[AutoAddAppt] [bit] NULL,"
            sqlStr &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            sqlStr &= " 	[OdoInterval] [int] NULL,"
            sqlStr &= " 	[DaysInterval] [int] NULL,"
            sqlStr &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            sqlStr &= " )  "
            _DatabaseConnection.Execute(sqlStr)
        End If

        ' The version 1 upgrade below adds an OilType column to this table. A database created
        ' here always starts at version 1, so it gets that column as well.
        If tables.Contains("BOT_LSP_Selection") = False Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50))")
        End If

        ' This check passes a case-insensitive comparer through the LINQ Contains overload. The
        ' table is created as Bot_Report_Coupons, and the server reports that name, which differs
        ' in case from BOT_Report_Coupons. With an exact comparison the lookup would never match
        ' and the CREATE would run again on the next call.
        If tables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) = False Then
            _DatabaseConnection.Execute("CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        ' This is the first of four image tables built the same way: an identity key, a required
        ' parent id, the image text in nvarchar(max), an optional ImageUnique GUID and a
        ' timestamp. TEXTIMAGE_ON places the large column on the PRIMARY filegroup. The
        ' DateTimeStamp default is added by a second Execute after the table exists.
        If tables.Contains("BOT_Mobile_VehicleImage") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            sqlStr &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[VehicleID] [int] NOT NULL,"
            sqlStr &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            sqlStr &= "    ImageUnique uniqueidentifier, "
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' Same layout as the vehicle image table, keyed by LineItemID instead of VehicleID.
        If tables.Contains("BOT_Mobile_LineItemImage") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            sqlStr &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[LineItemID] [int] NOT NULL,"
            sqlStr &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            sqlStr &= "    ImageUnique uniqueidentifier, "
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Images here hang off MPIDetailID, the identity key of BOT_Mobile_MPI_Detail created
        ' below, but no foreign key ties the two tables together.
        If tables.Contains("BOT_Mobile_MPIImage") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            sqlStr &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIDetailID] [int] NOT NULL,"
            sqlStr &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            sqlStr &= "    ImageUnique uniqueidentifier, "
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Signature images are stored per RepairOrderID, with the same text column, GUID and
        ' default timestamp as the other image tables.
        If tables.Contains("BOT_Mobile_SignatureImage") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            sqlStr &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[RepairOrderID] [int] NOT NULL,"
            sqlStr &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            sqlStr &= "    ImageUnique uniqueidentifier, "
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Every column is NOT NULL and no default is declared. Any insert must therefore supply
        ' LineItemID, IsComplete and DateTimeStamp itself.
        If tables.Contains("BOT_Mobile_TechWorksheet") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            sqlStr &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= "                 [LineItemID] [int] NOT NULL,"
            sqlStr &= "                 [IsComplete] [bit] NOT NULL,"
            sqlStr &= "                 [DateTimeStamp] [datetime] NOT NULL"
            sqlStr &= "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlStr)
        End If

        ' OrderTotalBeforeInspection is already part of this CREATE. On a new database the version
        ' 3 step that adds the same column fails, and its empty Catch absorbs that failure. The
        ' primary key constraint has a fixed name, so this CREATE cannot succeed if a constraint
        ' with that name already exists in the schema.
        If tables.Contains("BOT_Mobile_MPI_Header") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            sqlStr &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPITypeID] [int] NULL,"
            sqlStr &= " 	[RepairNumber] [int] NULL,"
            sqlStr &= " 	[RepairOrderId] [int] NULL,"
            sqlStr &= " 	[CustID] [int] NULL,"
            sqlStr &= " 	[VehicleID] [int] NULL,"
            sqlStr &= " 	[Odometer] [int] NULL,"
            sqlStr &= " 	[GreenTotal] [int] NULL,"
            sqlStr &= " 	[YellowTotal] [int] NULL,"
            sqlStr &= " 	[RedTotal] [int] NULL,"
            sqlStr &= " 	[NoneTotal] [int] NULL,"
            sqlStr &= " 	[TechnicianID] [int] NULL,"
            sqlStr &= " 	[Technician] [nvarchar](200) NULL,"
            sqlStr &= " 	OrderTotalBeforeInspection money,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL,"
            sqlStr &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            sqlStr &= " ("
            sqlStr &= " 	[MPIID] ASC"
            sqlStr &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
        End If

        ' Detail rows point to their header through MPIID, with no foreign key declared.
        ' RecommendationID is created here and is also added again at version 3 for older
        ' databases, where the ALTER is wrapped in Try for this reason.
        If tables.Contains("BOT_Mobile_MPI_Detail") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            sqlStr &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIID] [int] NULL,"
            sqlStr &= " 	[Category] [nvarchar](255) NULL,"
            sqlStr &= " 	[GroupName] [nvarchar](255) NULL,"
            sqlStr &= " 	[MonthInterval] [int] NULL,"
            sqlStr &= " 	[MileInterval] [int] NULL,"
            sqlStr &= " 	[Description] [nvarchar](255) NULL,"
            sqlStr &= " 	[LastMiles] [int] NULL,"
            sqlStr &= " 	[LastDate] [datetime] NULL,"
            sqlStr &= " 	[MilesPercent] [int] NULL,"
            sqlStr &= " 	[DatePercent] [int] NULL,"
            sqlStr &= " 	[FinalPercent] [int] NULL,"
            sqlStr &= " 	[RecommendText] [nvarchar](2000) NULL,"
            sqlStr &= " 	[Note] [nvarchar](1000) NULL,"
            sqlStr &= " 	[Decision] [int] NULL,"
            sqlStr &= " 	[CalculatedDecision] [int] NULL,"
            sqlStr &= " 	 RecommendationID int,"
            sqlStr &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            sqlStr &= " ("
            sqlStr &= " 	[MPIDetailID] ASC"
            sqlStr &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
        End If

        ' This decides whether the old report data gets copied. It only happens on the call that
        ' creates BOT_MPI_Header, so the copy runs at most once for a database, unless the table
        ' is later dropped.
        If tables.Contains("BOT_MPI_Header") = False Then
            If tables.Contains("BOT_Report_Category") Then
                isUpgrade = True
            End If

            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            sqlStr &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            sqlStr &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlStr)
            ' These defaults let the copy step insert a header with only ReportTitle, since
            ' IsDeleted and DateTimeStamp are NOT NULL. Without them that insert would fail.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Groups belong to a header through MPIHeaderID, and SequenceNo orders them. The copy step
        ' supplies MPIHeaderID, GroupName and SequenceNo, and relies on the defaults below for
        ' IsDeleted and DateTimeStamp.
        If tables.Contains("BOT_MPI_Group") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            sqlStr &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIHeaderID] [int] NOT NULL,"
            sqlStr &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            sqlStr &= " 	[SequenceNo] [int] NOT NULL,"
            sqlStr &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' A link table that places points into groups. A point can appear in several groups, each
        ' with its own position.
        If tables.Contains("BOT_MPI_GroupPoint") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            sqlStr &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIGroupID] [int] NOT NULL,"
            sqlStr &= " 	[MPIPointID] [int] NOT NULL,"
            sqlStr &= " 	[SequenceNo] [int] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            ' The default of 0 lets the copy step insert links without a SequenceNo. The cursor at
            ' the end then overwrites it with the real position.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If

        ' The copy step supplies Description, the two intervals and CategoryID. The defaults cover
        ' IsDeleted and DateTimeStamp, and the interval defaults of 0 apply when an insert omits
        ' them.
        If tables.Contains("BOT_MPI_Point") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            sqlStr &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[Description] [nvarchar](255) NOT NULL,"
            sqlStr &= " 	[MonthInterval] [int] NOT NULL,"
            sqlStr &= " 	[MileInterval] [int] NOT NULL,"
            sqlStr &= " 	[CategoryID] [int] NULL,"
            sqlStr &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Canned text items per point. Both color flags default to 0, so an item is neither a
        ' yellow nor a red default unless an insert says so.
        If tables.Contains("BOT_MPI_PointCannedItem") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            sqlStr &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIPointID] [int] NOT NULL,"
            sqlStr &= " 	[CannedItemType] [int] NOT NULL,"
            sqlStr &= " 	[Title] [nvarchar](200) NOT NULL,"
            sqlStr &= " 	[Description] [nvarchar](2000) NOT NULL,"
            sqlStr &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            sqlStr &= " 	[IsDefaultRed] [bit] NOT NULL,"
            sqlStr &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Links a point to a canned job id, with no defaults and no key beyond the identity
        ' column.
        If tables.Contains("BOT_MPI_PointCannedJob") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            sqlStr &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[MPIPointID] [int] NOT NULL,"
            sqlStr &= " 	[CannedJobId] [int] NOT NULL"
            sqlStr &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sqlStr)
        End If

        ' The table is created and seeded in two separate Execute calls. The seed only runs on
        ' creation, so edits made to the list later are kept.
        If tables.Contains("BOT_Kiosk_Joblist") = False Then
            _DatabaseConnection.Execute(" CREATE TABLE dbo.BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")

            Dim sqlStr As String = String.Empty
            ' This picks the ten shop jobs that appear most often in job history, matching history
            ' rows to ShopJob by Name. A job named in 30 history lines ranks above one named in
            ' 12. Only history rows with a matching ERCHistory record count. With fewer than ten
            ' matching jobs fewer rows go in, and with no history none do.
            sqlStr &= "         INSERT INTO dbo.BOT_Kiosk_Joblist (CannedJobId)"
            sqlStr &= " 		SELECT  TOP 10   ShopJob.ShopJobID"
            sqlStr &= " 		FROM            ERCHistory INNER JOIN"
            sqlStr &= " 								 JobHistory ON ERCHistory.ERCID = JobHistory.ERCID INNER JOIN"
            sqlStr &= " 								 ShopJob ON JobHistory.Name = ShopJob.Name"
            sqlStr &= " 		GROUP BY ShopJob.ShopJobID"
            sqlStr &= " 		ORDER BY Count(ShopJob.ShopJobID) DESC"
            _DatabaseConnection.Execute(sqlStr)
        End If

        ' Temp is the only required column. The other fields, including DateTimeStamp, are
        ' nullable with no default.
        If tables.Contains("BOT_Kiosk_Weather_Hist") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= "                 CREATE TABLE dbo.BOT_Kiosk_Weather_Hist("
            sqlStr &= "                 [Entry_ID][int] IDENTITY(1,1),"
            sqlStr &= "                 [Temp][float] NOT NULL,"
            sqlStr &= "                 [Precipitation][nvarchar](20),"
            sqlStr &= "                 [Condition][nvarchar](50),"
            sqlStr &= "                 [DateTimeStamp][datetime]"
            sqlStr &= "                 )"
            _DatabaseConnection.Execute(sqlStr)
        End If

        ' Both Title and Key are required and limited to 30 characters. The table declares no
        ' primary key beyond the identity column.
        If tables.Contains("BOT_Kiosk_Upsell_Jobs") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= "         CREATE TABLE [dbo].[BOT_Kiosk_Upsell_Jobs]("
            sqlStr &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 		[Title][nvarchar](30) NOT NULL,"
            sqlStr &= " 		[Key] [nvarchar](30) NOT NULL,"
            sqlStr &= " 		)"
            _DatabaseConnection.Execute(sqlStr)
        End If

        ' Only CustID is required. The three defaults added after the CREATE mean a new queue row
        ' starts unsent, not deleted and stamped with the current time when an insert leaves those
        ' columns out.
        If tables.Contains("BOT_Text_Queue") = False Then
            Dim sqlStr As String = String.Empty

            sqlStr &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            sqlStr &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[QueueTypeID] [int] NULL,"
            sqlStr &= " 	[CustID] [int] NOT NULL,"
            sqlStr &= " 	[CustName] [nvarchar](255) NULL,"
            sqlStr &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sqlStr &= " 	[IsSent] [bit] NULL,"
            sqlStr &= " 	[IsDeleted] [bit] NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " )  "

            _DatabaseConnection.Execute(sqlStr)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' One row per individual review, tied to a source and optionally to a customer. ReviewText
        ' holds up to 4000 characters.
        If tables.Contains("BOT_Text_ReviewDetail") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            sqlStr &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[SourceID] [int] NULL,"
            sqlStr &= " 	[RatingValue] [int] NULL,"
            sqlStr &= " 	[Person] [nvarchar](255) NULL,"
            sqlStr &= " 	[CustomerID] [int] NULL,"
            sqlStr &= " 	[ReviewText] [nvarchar](4000) NULL,"
            sqlStr &= " 	[ReviewDate] [datetime] NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " ) "

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Same shape as the log table below. TotalRatings is NOT NULL with no default, so every
        ' insert must supply it, while DateTimeStamp falls back to getdate().
        If tables.Contains("BOT_Text_ReviewSummary") = False Then

            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            sqlStr &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[SourceID] [int] NULL,"
            sqlStr &= " 	[AverageRating] [decimal](9, 2) NULL,"
            sqlStr &= " 	[TotalRatings] [int] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " )"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Identical columns to the summary table, each with its own identity key and timestamp
        ' default.
        If tables.Contains("BOT_Text_ReviewSummaryLog") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            sqlStr &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            sqlStr &= " 	[SourceID] [int] NULL,"
            sqlStr &= " 	[AverageRating] [decimal](9, 2) NULL,"
            sqlStr &= " 	[TotalRatings] [int] NOT NULL,"
            sqlStr &= " 	[DateTimeStamp] [datetime] NULL"
            sqlStr &= " )"

            _DatabaseConnection.Execute(sqlStr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' One row per call. No column is required and no default is declared, so every field that
        ' is wanted must be written by the insert.
        If tables.Contains("BOT_CallerID_Log") = False Then
            Dim sqlStr As String = String.Empty
            sqlStr &= "  CREATE TABLE BOT_CallerID_Log ("
            sqlStr &= "  LogID [int] IDENTITY(1,1), "
            sqlStr &= "  CallDate datetime, "
            sqlStr &= "  CallName nvarchar(150), "
            sqlStr &= "  PhoneNum nvarchar(50), "
            sqlStr &= "  CustID int, "
            sqlStr &= "  CallType nvarchar(10), "
            sqlStr &= "  CallDuration int, "
            sqlStr &= "  Rings int, "
            sqlStr &= "  LineNumber int"
            sqlStr &= "  )"
            _DatabaseConnection.Execute(sqlStr)
        End If


        'Add to DB Upgrades
        If tables.Contains("BOT_DbVersion") = False Then
            ' A newly created version table starts at 1. A fresh database therefore walks through
            ' every upgrade step below in this same call.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If
        ' The steps are separate If blocks rather than ElseIf, so one call can climb several
        ' steps. A database at 1 runs step 1, becomes 2, runs step 2, becomes 3, runs step 3 and
        ' ends at 4. Each step calls UpdateBotDbVersion before the next one starts.
        currentDbVersion = GetBotDbVersion()
        If currentDbVersion = 1 Then
            ' This ALTER has no Try. If it raises, the exception leaves the method before the
            ' version is raised, so the stored number stays at 1.
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add OilType nvarchar(255) ")
            currentDbVersion += 1
            UpdateBotDbVersion(currentDbVersion)
        End If

        If currentDbVersion = 2 Then
            'ADD MEDIAURL TO INBOUND MESSSAgES
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")

            ' The welcome insert further down runs after this step, so a table created during this
            ' call already has MediaUrl when that message is written.
            currentDbVersion += 1
            UpdateBotDbVersion(currentDbVersion)
        End If
        If currentDbVersion = 3 Then
            ' Each ALTER in this step sits in its own Try with an empty Catch. A column that
            ' already exists does not stop the others, and the version is raised whether or not
            ' any of them succeeded.
            Dim sqlUpgradeMpi As String = String.Empty
            Try
                ' New databases already get this column from the CREATE above, so on them this
                ' statement fails and is absorbed.
                sqlUpgradeMpi = " ALTER TABLE BOT_Mobile_MPI_Header"
                sqlUpgradeMpi &= "         ADD OrderTotalBeforeInspection money"
                _DatabaseConnection.Execute(sqlUpgradeMpi)
            Catch ex As Exception
            End Try


            Try
                ' The five columns are added in one statement. If any one of them already exists,
                ' SQL Server rejects the whole ALTER and none of the five are added.
                sqlUpgradeMpi = " ALTER TABLE BOT_Mobile_MPI_Header"
                sqlUpgradeMpi &= "     ADD"
                sqlUpgradeMpi &= "         ReportTitle nvarchar(200),"
                sqlUpgradeMpi &= "         InspectionStatus nvarchar(200),"
                sqlUpgradeMpi &= "         StartDateTime datetime,"
                sqlUpgradeMpi &= "         EndDateTime datetime,"
                sqlUpgradeMpi &= "         OrderRevisionID int"
                _DatabaseConnection.Execute(sqlUpgradeMpi)
            Catch ex As Exception
            End Try

            Try
                ' Adds MPIPointID and SequenceNo together, so they are added or skipped as a pair.
                sqlUpgradeMpi = " ALTER TABLE BOT_Mobile_MPI_Detail ADD MPIPointID int, SequenceNo int"
                _DatabaseConnection.Execute(sqlUpgradeMpi)
            Catch ex As Exception
            End Try
            Try
                ' Already present on databases whose detail table was created by this method, so
                ' there the failure is absorbed.
                sqlUpgradeMpi = " ALTER TABLE BOT_Mobile_MPI_Detail ADD RecommendationID int"
                _DatabaseConnection.Execute(sqlUpgradeMpi)
            Catch ex As Exception
            End Try
            currentDbVersion += 1
            UpdateBotDbVersion(currentDbVersion)
        End If

        'Add initial TextMessage Insert
        If isNewMessageHistory Then
            ' Written only when the history table was created during this call, so the message
            ' appears once per database. It is stored as inbound with the current time and empty
            ' text for the last two fields.
            InsertTextMessageTransaction(New TextMessageItem("5550100123", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
        End If

        ' This runs once, after all four MPI tables exist. The copy is split into three batches,
        ' and each batch reads rows that the previous one wrote.
        If isUpgrade Then
            Dim sqlUpgrade As String = String.Empty
            sqlUpgrade &= " DECLARE @MPIHeaderID int"
            ' The line comment ends in a line break. Without it, the two dashes would turn the
            ' rest of the concatenated batch into a comment and the following statements would
            ' never run.
            sqlUpgrade &= " ---- CREATE HEADER" & Environment.NewLine
            sqlUpgrade &= " INSERT INTO dbo.BOT_MPI_Header(ReportTitle)"
            ' Takes the ReportTitle of one row from BOT_Report_CategoryInterval. If that table is
            ' empty, no header is inserted, SCOPE_IDENTITY() yields NULL, and the group insert
            ' fails on the NOT NULL MPIHeaderID.
            sqlUpgrade &= " SELECT TOP 1 ReportTitle FROM dbo.BOT_Report_CategoryInterval"
            sqlUpgrade &= " SET @MPIHeaderID = (SELECT SCOPE_IDENTITY())"
            sqlUpgrade &= " ---- CREATE GROUPS" & Environment.NewLine
            sqlUpgrade &= " CREATE TABLE #tmpGroups("
            sqlUpgrade &= " 	GroupName nvarchar(255)"
            sqlUpgrade &= " )"
            sqlUpgrade &= " INSERT INTO #tmpGroups (GroupName)"
            sqlUpgrade &= " SELECT DISTINCT GroupName"
            sqlUpgrade &= " FROM dbo.BOT_Report_Category"
            sqlUpgrade &= " ORDER BY GroupName"
            sqlUpgrade &= " INSERT INTO dbo.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
            ' ROW_NUMBER() starts at 1, so subtracting 1 gives zero-based positions in name order.
            ' Groups named Brakes, Engine and Tires get SequenceNo 0, 1 and 2 under the new
            ' header.
            sqlUpgrade &= " SELECT  @MPIHeaderID, GroupName, ROW_NUMBER() OVER(ORDER BY GroupName) - 1"
            sqlUpgrade &= " FROM #tmpGroups"
            sqlUpgrade &= " ORDER BY GroupName"
            ' The temporary table exists only for this batch's session and is dropped before the
            ' batch ends.
            sqlUpgrade &= " DROP TABLE #tmpGroups"
            _DatabaseConnection.Execute(sqlUpgrade)

            ' Each old category row becomes one point. The LEFT JOIN keeps rows whose Category
            ' text matches no Category.Description, storing a NULL CategoryID. A description
            ' shared by two Category rows produces two points.
            sqlUpgrade = " INSERT INTO dbo.BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID)"
            sqlUpgrade &= " SELECT        dbo.BOT_Report_Category.Description, dbo.BOT_Report_Category.MonthInterval, dbo.BOT_Report_Category.MileInterval, dbo.Category.CategoryId"
            sqlUpgrade &= " FROM            dbo.BOT_Report_Category LEFT OUTER JOIN"
            sqlUpgrade &= "                          dbo.Category ON dbo.BOT_Report_Category.Category = dbo.Category.Description"
            _DatabaseConnection.Execute(sqlUpgrade)

            ' Points are tied back to their old rows by description and both intervals, and to
            ' groups by group name. Two old rows with the same description and intervals would
            ' each match both points and create extra links. SequenceNo is left to its default of
            ' 0 here.
            sqlUpgrade = " INSERT INTO dbo.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID)"
            sqlUpgrade &= " SELECT     dbo.BOT_MPI_Group.MPIGroupID, dbo.BOT_MPI_Point.MPIPointID"
            sqlUpgrade &= " FROM            dbo.BOT_MPI_Point INNER JOIN"
            sqlUpgrade &= "                          dbo.BOT_Report_Category ON dbo.BOT_MPI_Point.Description = dbo.BOT_Report_Category.Description AND dbo.BOT_MPI_Point.MonthInterval = dbo.BOT_Report_Category.MonthInterval AND "
            sqlUpgrade &= "                          dbo.BOT_MPI_Point.MileInterval = dbo.BOT_Report_Category.MileInterval INNER JOIN"
            sqlUpgrade &= "                          dbo.BOT_MPI_Group ON dbo.BOT_Report_Category.GroupName = dbo.BOT_MPI_Group.GroupName"
            sqlUpgrade &= " ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description"
            sqlUpgrade &= " DECLARE @MPIGroupID int"
            sqlUpgrade &= " DECLARE @MPIPointID int"
            sqlUpgrade &= " DECLARE @GroupPointCursor cursor "
            sqlUpgrade &= " DECLARE @SequenceNo int"
            sqlUpgrade &= " DECLARE @HoldMPIGroupID int"
            ' Starting the held id at -1 makes the first fetched row always count as a new group,
            ' because identity ids in BOT_MPI_Group start at 1.
            sqlUpgrade &= " SET @HoldMPIGroupID = -1"
            sqlUpgrade &= " SET @GroupPointCursor = CURSOR FOR"
            sqlUpgrade &= " SELECT        dbo.BOT_MPI_GroupPoint.MPIGroupID, dbo.BOT_MPI_GroupPoint.MPIPointID"
            sqlUpgrade &= " FROM            dbo.BOT_MPI_GroupPoint INNER JOIN"
            sqlUpgrade &= "                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID"
            ' Rows arrive grouped by MPIGroupID and sorted by point description within each group.
            ' That ordering is what the renumbering below depends on.
            sqlUpgrade &= " ORDER BY dbo.BOT_MPI_GroupPoint.MPIGroupID, dbo.BOT_MPI_Point.Description"
            sqlUpgrade &= " OPEN @GroupPointCursor"
            ' The loop ends only through the BREAK when FETCH reports no further row, so an empty
            ' link table exits on the first pass.
            sqlUpgrade &= " 	WHILE 1 = 1"
            sqlUpgrade &= " 	BEGIN"
            sqlUpgrade &= " 		FETCH NEXT FROM @GroupPointCursor INTO @MPIGroupID, @MPIPointID"
            sqlUpgrade &= " 		IF @@FETCH_STATUS <> 0"
            sqlUpgrade &= " 		BEGIN"
            sqlUpgrade &= " 			BREAK"
            sqlUpgrade &= " 		END"
            ' When the group id changes the counter resets to 0; otherwise it increases by one.
            ' Group 5 with points Air filter, Belts and Coolant gets 0, 1 and 2, and group 6
            ' starts again at 0.
            sqlUpgrade &= " 		IF @HoldMPIGroupID <> @MPIGroupID"
            sqlUpgrade &= " 			BEGIN"
            sqlUpgrade &= " 				SET @HoldMPIGroupID = @MPIGroupID"
            sqlUpgrade &= " 				SET @SequenceNo = 0"
            sqlUpgrade &= " 			END"
            sqlUpgrade &= " 		ELSE"
            sqlUpgrade &= " 			BEGIN"
            sqlUpgrade &= " 				SET @SequenceNo = @SequenceNo + 1"
            sqlUpgrade &= " 			END"
            ' The update targets the row by its group and point pair. If the same pair appears
            ' twice, both rows receive each number in turn and end with the last one.
            sqlUpgrade &= " 		UPDATE dbo.BOT_MPI_GroupPoint"
            sqlUpgrade &= " 		SET SequenceNo = @SequenceNo"
            sqlUpgrade &= " 		WHERE MPIGroupID = @MPIGroupID AND @MPIPointID = MPIPointID	  "
            sqlUpgrade &= " 	END"
            ' Closing and deallocating the cursor variable releases it before the batch returns.
            sqlUpgrade &= " CLOSE @GroupPointCursor"
            sqlUpgrade &= " DEALLOCATE @GroupPointCursor"
            _DatabaseConnection.Execute(sqlUpgrade)

        End If

    End Sub
#End Region


End Class
