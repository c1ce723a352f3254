' Creates any table of the shop's SQL Server database that is missing, then upgrades existing
' tables to the current schema version and seeds data once. The single overridden method reads the
' list of base tables once and tests each name against it, so each create step runs only for a
' table absent at the start of the call. A numbered version stored in BOT_DbVersion then drives
' the ALTER steps, each moving the stored number up by one. Two flags set during the create phase
' pick the seeding done at the end, so the create steps must run before that seeding.
Imports System.Web.Script.Serialization
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Timers
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Management.Smo
Imports Ionic.Zip
Imports DevComponents.DotNetBar
Imports MessagingToolkit.Barcode

Imports AngleSharp
Imports AngleSharp.Dom
Imports AngleSharp.Dom.Html
Imports AngleSharp.Parser.Html
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Runs top to bottom on each call and can be called again. A table that already exists is left
    ''' alone, and a version step whose number is already passed is skipped. Every statement goes
    ''' through _DatabaseConnection.Execute. Only the version-3 step catches exceptions, so a
    ''' failing CREATE or ALTER elsewhere stops the method and skips all later steps.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' Becomes True only on the run that creates BOT_Text_Transaction. It triggers the single
        ' welcome-message insert near the end, so an existing message history never gets that row
        ' again.
        Dim IsNewMessageHistory As Boolean = False

        ' The snapshot is taken once, so a table created further down is not in this list.
        ' information_schema.tables is not filtered by schema, so a same-named base table in any
        ' schema counts as present. List(Of String).Contains is ordinal and case-sensitive, so
        ' each name tested below must match the stored table name exactly.
        Dim Tables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        If Not Tables.Contains("SharedSettings") Then
            ' Has no key or unique constraint, so the database itself does not stop two rows from
            ' sharing the same [Key].
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
        End If
        If Not Tables.Contains("BOT_Text_Transaction") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE  [BOT_Text_Transaction]("
            bldr &= " 	[PhoneNum] [nvarchar](255) NULL,"
            bldr &= " 	[TextMessage] [nvarchar](2000) NULL,"
            bldr &= " 	[TimeSent] [datetime] NULL,"
            bldr &= " 	[Direction] [nvarchar](20) NULL,"
            bldr &= " 	[CustID] [int] NULL,"
            bldr &= " 	[MsgGuid] [nvarchar](255) NULL,"
            bldr &= " 	[CustName] [nvarchar](255) NULL"
            bldr &= " ) "
            _DatabaseConnection.Execute(bldr)
            ' Set here, after the CREATE succeeds, so the welcome message is never queued when the
            ' table already existed.
            IsNewMessageHistory = True
        End If

        If Not Tables.Contains("BOT_Mobile_TeamChat") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE  [BOT_Mobile_TeamChat]("
            bldr &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[SentFromUserID] [int] NULL,"
            bldr &= " 	[SentToUserID] [int] NULL,"
            bldr &= " 	[MessageText] [nvarchar](2000) NULL,"
            bldr &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL,"
            bldr &= " 	[IsDeleted] [bit] NULL"
            bldr &= " )"
            ' The two ALTERs go in the same batch as the CREATE. Inserts that omit DateTimeStamp
            ' or IsDeleted then get getdate() and 0.
            bldr &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            bldr &= " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(bldr)
        End If

        If Not Tables.Contains("BOT_Text_Template") Then
            _DatabaseConnection.Execute(" CREATE TABLE  BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            ' Runs only right after the table is created. An existing template table, even an
            ' empty one, is never seeded again.
            CreateTextMessageTemplateDefaults()
        End If

        If Not Tables.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")
            ' All holiday inserts go in one batch between BEGIN and COMMIT, sent in a single
            ' call. Only the date part is written, as yyyyMMdd text. An empty holiday list
            ' leaves the table empty.
            Dim dates As String = String.Empty
            dates &= "BEGIN TRANSACTION" & Environment.NewLine
            For Each dt As Date In Utilities.HolidayList()
                ' The invariant culture keeps the digits and the calendar independent of the
                ' machine's regional settings. The unseparated yyyyMMdd form is read by SQL Server
                ' as year, month, day whatever the session's date format or language.
                dates &= String.Format(" INSERT INTO  BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", dt.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
            Next

            dates &= "COMMIT TRANSACTION"
            _DatabaseConnection.Execute(dates)
        End If

        ' Only PrintType is NOT NULL, so a row needs a print type but may leave every other column
        ' null.
        If Not Tables.Contains("BOT_LSP_AutoPrint") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE  [BOT_LSP_AutoPrint]("
            bldr &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            bldr &= " 	[PrintType] [int] NOT NULL,"
            bldr &= " 	[VehicleID] [int] ,"
            bldr &= " 	[CurrentMiles] [int]  ,"
            bldr &= " 	[SelectedInterval] [int]  ,"
            bldr &= " 	[ComputerName] [nvarchar](50)  ,"
            bldr &= " 	[DateTimeStamp] [datetime]  ,"
            bldr &= " 	[StickerData] [nvarchar](2000)  "
            bldr &= " )"
            _DatabaseConnection.Execute(bldr)
        End If

        ' Rank is the only other NOT NULL column besides the identity. DaysIntervalUoM holds a
        ' single character.
        If Not Tables.Contains("BOT_LSP_AdvSched") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE  [BOT_LSP_AdvSched]("
            bldr &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[Rank] [int] NOT NULL,"
            bldr &= " 	[CannedJobId] [int] NULL,"
            bldr &= " 	[AutoAddRec] [bit] NULL,"
            bldr &= " 	[RecText] [nvarchar](1000) NULL,"
            bldr &= " 	[DeleteOldRec] [bit] NULL,"
            bldr &= " 	[AutoAddAppt] [bit] NULL,"
            bldr &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            bldr &= " 	[OdoInterval] [int] NULL,"
            bldr &= " 	[DaysInterval] [int] NULL,"
            bldr &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            bldr &= " )  "
            _DatabaseConnection.Execute(bldr)
        End If


        If Not Tables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50))")
        End If

        ' This test uses the case-insensitive overload because the table is created as
        ' Bot_Report_Coupons. A plain Contains would never match that name, and the CREATE would
        ' run again and fail on every later call.
        If Not Tables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        ' The four image tables share one pattern: an identity key, a NOT NULL owner id and an
        ' nvarchar(max) image column. The getdate() default is added in a second Execute after the
        ' CREATE, so DateTimeStamp fills itself on insert.
        If Not Tables.Contains("BOT_Mobile_VehicleImage") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            bldr &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[VehicleID] [int] NOT NULL,"
            bldr &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            bldr &= "    ImageUnique uniqueidentifier, "
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not Tables.Contains("BOT_Mobile_LineItemImage") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            bldr &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[LineItemID] [int] NOT NULL,"
            bldr &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            bldr &= "    ImageUnique uniqueidentifier, "
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Mobile_MPIImage") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            bldr &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIDetailID] [int] NOT NULL,"
            bldr &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            bldr &= "    ImageUnique uniqueidentifier, "
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Mobile_SignatureImage") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            bldr &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[RepairOrderID] [int] NOT NULL,"
            bldr &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            bldr &= "    ImageUnique uniqueidentifier, "
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Every column is NOT NULL with no default, so each insert must supply LineItemID,
        ' IsComplete and DateTimeStamp.
        If Not Tables.Contains("BOT_Mobile_TechWorksheet") Then
            Dim bldr As String = String.Empty
            bldr &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            bldr &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= "                 [LineItemID] [int] NOT NULL,"
            bldr &= "                 [IsComplete] [bit] NOT NULL,"
            bldr &= "                 [DateTimeStamp] [datetime] NOT NULL"
            bldr &= "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
        End If

        ' OrderTotalBeforeInspection is already part of this definition. On a database created
        ' here, the version-3 ALTER that adds that column fails and is swallowed by its Try.
        If Not Tables.Contains("BOT_Mobile_MPI_Header") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            bldr &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPITypeID] [int] NULL,"
            bldr &= " 	[RepairNumber] [int] NULL,"
            bldr &= " 	[RepairOrderId] [int] NULL,"
            bldr &= " 	[CustID] [int] NULL,"
            bldr &= " 	[VehicleID] [int] NULL,"
            bldr &= " 	[Odometer] [int] NULL,"
            bldr &= " 	[GreenTotal] [int] NULL,"
            bldr &= " 	[YellowTotal] [int] NULL,"
            bldr &= " 	[RedTotal] [int] NULL,"
            bldr &= " 	[NoneTotal] [int] NULL,"
            bldr &= " 	[TechnicianID] [int] NULL,"
            bldr &= " 	[Technician] [nvarchar](200) NULL,"
            bldr &= " 	OrderTotalBeforeInspection money,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL,"
            bldr &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            bldr &= " ("
            bldr &= " 	[MPIID] ASC"
            bldr &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
        End If

        ' RecommendationID is already in this definition, so the version-3 ALTER that adds it
        ' fails on a freshly created table and the failure is ignored.
        If Not Tables.Contains("BOT_Mobile_MPI_Detail") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            bldr &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIID] [int] NULL,"
            bldr &= " 	[Category] [nvarchar](255) NULL,"
            bldr &= " 	[GroupName] [nvarchar](255) NULL,"
            bldr &= " 	[MonthInterval] [int] NULL,"
            bldr &= " 	[MileInterval] [int] NULL,"
            bldr &= " 	[Description] [nvarchar](255) NULL,"
            bldr &= " 	[LastMiles] [int] NULL,"
            bldr &= " 	[LastDate] [datetime] NULL,"
            bldr &= " 	[MilesPercent] [int] NULL,"
            bldr &= " 	[DatePercent] [int] NULL,"
            bldr &= " 	[FinalPercent] [int] NULL,"
            bldr &= " 	[RecommendText] [nvarchar](2000) NULL,"
            bldr &= " 	[Note] [nvarchar](1000) NULL,"
            bldr &= " 	[Decision] [int] NULL,"
            bldr &= " 	[CalculatedDecision] [int] NULL,"
            bldr &= " 	 RecommendationID int,"
            bldr &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            bldr &= " ("
            bldr &= " 	[MPIDetailID] ASC"
            bldr &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
        End If


        ' Read only at the end of the method, after the BOT_MPI tables below exist, to copy the
        ' older report setup into them.
        Dim CreateInitialGroupPoint As Boolean = False
        If Not Tables.Contains("BOT_MPI_Header") Then
            If Tables.Contains("BOT_Report_Category") Then 'Only auto create data if there was a report setup previously
                CreateInitialGroupPoint = True
            End If

            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            bldr &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            bldr &= " 	[IsDeleted] [bit] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            ' With these defaults an insert needs to give only ReportTitle, as the seeding batch
            ' at the end does.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_Group") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            bldr &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIHeaderID] [int] NOT NULL,"
            bldr &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            ' SequenceNo is NOT NULL with no default, so every group insert must supply it. The
            ' seeding batch computes it with ROW_NUMBER.
            bldr &= " 	[SequenceNo] [int] NOT NULL,"
            bldr &= " 	[IsDeleted] [bit] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If
        If Not Tables.Contains("BOT_MPI_GroupPoint") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            bldr &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIGroupID] [int] NOT NULL,"
            bldr &= " 	[MPIPointID] [int] NOT NULL,"
            bldr &= " 	[SequenceNo] [int] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            ' The 0 default lets the seeding insert skip SequenceNo. The cursor at the end then
            ' overwrites it with the real position inside each group.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If
        If Not Tables.Contains("BOT_MPI_Point") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            bldr &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[Description] [nvarchar](255) NOT NULL,"
            bldr &= " 	[MonthInterval] [int] NOT NULL,"
            bldr &= " 	[MileInterval] [int] NOT NULL,"
            bldr &= " 	[CategoryID] [int] NULL,"
            bldr &= " 	[IsDeleted] [bit] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            ' Only Description must be supplied. CategoryID may stay NULL, which the seeding
            ' insert relies on when a category name has no match.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_PointCannedItem") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            bldr &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIPointID] [int] NOT NULL,"
            bldr &= " 	[CannedItemType] [int] NOT NULL,"
            bldr &= " 	[Title] [nvarchar](200) NOT NULL,"
            bldr &= " 	[Description] [nvarchar](2000) NOT NULL,"
            bldr &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            bldr &= " 	[IsDefaultRed] [bit] NOT NULL,"
            bldr &= " 	[IsDeleted] [bit] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_MPI_PointCannedJob") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            bldr &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[MPIPointID] [int] NOT NULL,"
            bldr &= " 	[CannedJobId] [int] NOT NULL"
            bldr &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(bldr)
        End If

        If Not Tables.Contains("BOT_Kiosk_Joblist") Then
            ' The CREATE and the seeding insert are separate calls, so a failing insert leaves the
            ' empty table behind and it is not seeded on later runs.
            _DatabaseConnection.Execute(" CREATE TABLE dbo.BOT_Kiosk_Joblist ([JobId] [int] IDENTITY(1,1) NOT NULL, [CannedJobId] [int])")
            Dim bldr As String = String.Empty
            ' Seeds up to ten shop jobs ranked by how many job-history rows, joined through
            ' ERCHistory, match them by name. An empty history inserts nothing. Several ShopJob
            ' rows with the same name each get counted, and ties in the count come back in no
            ' fixed order.
            bldr &= "         INSERT INTO dbo.BOT_Kiosk_Joblist (CannedJobId)"
            bldr &= " 		SELECT  TOP 10   ShopJob.ShopJobID"
            bldr &= " 		FROM            ERCHistory INNER JOIN"
            bldr &= " 								 JobHistory ON ERCHistory.ERCID = JobHistory.ERCID INNER JOIN"
            bldr &= " 								 ShopJob ON JobHistory.Name = ShopJob.Name"
            bldr &= " 		GROUP BY ShopJob.ShopJobID"
            bldr &= " 		ORDER BY Count(ShopJob.ShopJobID) DESC"
            _DatabaseConnection.Execute(bldr)
        End If

        If Not Tables.Contains("BOT_Kiosk_Weather_Hist") Then

            Dim bldr As String = String.Empty
            bldr &= "                 CREATE TABLE dbo.BOT_Kiosk_Weather_Hist("
            bldr &= "                 [Entry_ID][int] IDENTITY(1,1),"
            ' Temp is the only required value. The other weather columns and the timestamp may be
            ' null.
            bldr &= "                 [Temp][float] NOT NULL,"
            bldr &= "                 [Precipitation][nvarchar](20),"
            bldr &= "                 [Condition][nvarchar](50),"
            bldr &= "                 [DateTimeStamp][datetime]"
            bldr &= "                 )"
            _DatabaseConnection.Execute(bldr)

        End If

        If Not Tables.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim bldr As String = String.Empty
            bldr &= "         CREATE TABLE [dbo].[BOT_Kiosk_Upsell_Jobs]("
            bldr &= " 		[ID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 		[Title][nvarchar](30) NOT NULL,"
            bldr &= " 		[Key] [nvarchar](30) NOT NULL,"
            bldr &= " 		)"
            _DatabaseConnection.Execute(bldr)
        End If

        If Not Tables.Contains("BOT_Text_Queue") Then
            Dim bldr As String = String.Empty
            bldr &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            bldr &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[QueueTypeID] [int] NULL,"
            bldr &= " 	[CustID] [int] NOT NULL,"
            bldr &= " 	[CustName] [nvarchar](255) NULL,"
            bldr &= " 	[TextMessage] [nvarchar](2000) NULL,"
            bldr &= " 	[IsSent] [bit] NULL,"
            bldr &= " 	[IsDeleted] [bit] NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " )  "
            _DatabaseConnection.Execute(bldr)
            ' IsSent and IsDeleted default to 0, so a newly queued row counts as unsent and not
            ' deleted until updated.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Text_ReviewDetail") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            bldr &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[SourceID] [int] NULL,"
            bldr &= " 	[RatingValue] [int] NULL,"
            bldr &= " 	[Person] [nvarchar](255) NULL,"
            bldr &= " 	[CustomerID] [int] NULL,"
            bldr &= " 	[ReviewText] [nvarchar](4000) NULL,"
            bldr &= " 	[ReviewDate] [datetime] NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " ) "
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' The summary and its log share the same columns. TotalRatings is NOT NULL in both, so
        ' every insert must give a count.
        If Not Tables.Contains("BOT_Text_ReviewSummary") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            bldr &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[SourceID] [int] NULL,"
            bldr &= " 	[AverageRating] [decimal](9, 2) NULL,"
            bldr &= " 	[TotalRatings] [int] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " )"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim bldr As String = String.Empty
            bldr &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            bldr &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            bldr &= " 	[SourceID] [int] NULL,"
            bldr &= " 	[AverageRating] [decimal](9, 2) NULL,"
            bldr &= " 	[TotalRatings] [int] NOT NULL,"
            bldr &= " 	[DateTimeStamp] [datetime] NULL"
            bldr &= " )"
            _DatabaseConnection.Execute(bldr)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not Tables.Contains("BOT_CallerID_Log") Then
            Dim bldr As String = String.Empty
            bldr &= "  CREATE TABLE BOT_CallerID_Log ("
            bldr &= "  LogID [int] IDENTITY(1,1), "
            bldr &= "  CallDate datetime, "
            bldr &= "  CallName nvarchar(150), "
            bldr &= "  PhoneNum nvarchar(50), "
            bldr &= "  CustID int, "
            bldr &= "  CallType nvarchar(10), "
            bldr &= "  CallDuration int, "
            bldr &= "  Rings int, "
            bldr &= "  LineNumber int"
            bldr &= "  )"
            _DatabaseConnection.Execute(bldr)
        End If

        If Not Tables.Contains("BOT_DbVersion") Then
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            ' A new version table starts at 1 and not at the latest number. A fresh database
            ' therefore runs every upgrade step below in the same call.
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' The steps are chained If blocks, each checking for one exact number and adding one, so a
        ' database at any older version runs all the remaining steps in order. For example, a
        ' stored 2 skips step 1, adds MediaUrl and becomes 3, then runs the MPI changes and ends
        ' at 4. The number is saved after each step, so a later failure keeps the earlier
        ' progress.
        Dim existingVersion As Integer = GetBotDbVersion()
        If existingVersion = 1 Then
            ' Not wrapped in Try. If the ALTER fails, the exception leaves the method before the
            ' version is raised, so the same step is tried again on the next call.
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add OilType nvarchar(255) ")
            existingVersion += 1
            UpdateBotDbVersion(existingVersion)
        End If

        If existingVersion = 2 Then
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            existingVersion += 1
            UpdateBotDbVersion(existingVersion)
        End If

        'If version strategy then just keep appending else for field changes wrap the change in a if command
        ''Existing version is 3 what is needed to get to 4''
        If existingVersion = 3 Then
            ' Each ALTER has its own Try with an empty Catch, so a column that already exists,
            ' such as OrderTotalBeforeInspection on a newly created header table, does not stop
            ' the remaining ALTERs. bldr is reset with = and not &= at the start of each block, so
            ' no earlier statement is carried over.
            Dim bldr As String = String.Empty
            Try
                bldr = " ALTER TABLE BOT_Mobile_MPI_Header"
                bldr &= "         ADD OrderTotalBeforeInspection money"
                _DatabaseConnection.Execute(bldr)
            Catch ex As Exception

            End Try
            Try
                ' The five columns are added in one statement. If any of them already exists, the
                ' whole statement fails and none of the five is added.
                bldr = " ALTER TABLE BOT_Mobile_MPI_Header"
                bldr &= "     ADD"
                bldr &= "         ReportTitle nvarchar(200),"
                bldr &= "         InspectionStatus nvarchar(200),"
                bldr &= "         StartDateTime datetime,"
                bldr &= "         EndDateTime datetime,"
                bldr &= "         OrderRevisionID int"
                _DatabaseConnection.Execute(bldr)
            Catch ex As Exception

            End Try
            Try
                bldr = " ALTER TABLE BOT_Mobile_MPI_Detail ADD MPIPointID int, SequenceNo int"
                _DatabaseConnection.Execute(bldr)
            Catch ex As Exception

            End Try
            Try
                bldr = " ALTER TABLE BOT_Mobile_MPI_Detail ADD RecommendationID int"
                _DatabaseConnection.Execute(bldr)
            Catch ex As Exception

            End Try
            ' Raised whatever happened in the four Try blocks, so the version-3 changes are
            ' attempted only once.
            existingVersion += 1
            UpdateBotDbVersion(existingVersion)
        End If

        If IsNewMessageHistory Then
            ' Runs after the version steps, so MediaUrl already exists on BOT_Text_Transaction
            ' when this row is written. The message is recorded with the Inbound direction.
            Dim txt As New TextMessageItem("5555550123", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty)
            InsertTextMessageTransaction(txt)
        End If
        If CreateInitialGroupPoint Then
            Dim bldr As String = String.Empty
            ' Sent as one batch so that @MPIHeaderID, taken from SCOPE_IDENTITY() right after the
            ' header insert, is still in scope when the groups are inserted. The header title
            ' comes from the TOP 1 row of BOT_Report_CategoryInterval.
            bldr &= " DECLARE @MPIHeaderID int"
            bldr &= " /* CREATE HEADER */"
            bldr &= " INSERT INTO dbo.BOT_MPI_Header(ReportTitle)"
            bldr &= " SELECT TOP 1 ReportTitle FROM dbo.BOT_Report_CategoryInterval"
            bldr &= " SET @MPIHeaderID = (SELECT SCOPE_IDENTITY())"
            bldr &= " /* CREATE GROUPS */"
            ' The temporary table holds the distinct group names and is dropped at the end of the
            ' same batch.
            bldr &= " CREATE TABLE #tmpGroups("
            bldr &= " 	GroupName nvarchar(255)"
            bldr &= " )"
            bldr &= " INSERT INTO #tmpGroups (GroupName)"
            bldr &= " SELECT DISTINCT GroupName"
            bldr &= " FROM dbo.BOT_Report_Category"
            bldr &= " ORDER BY GroupName"
            bldr &= " INSERT INTO dbo.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
            ' Numbering starts at zero in alphabetical order. For example, the names Brakes,
            ' Engine and Tires get SequenceNo 0, 1 and 2 under the new header.
            bldr &= " SELECT  @MPIHeaderID, GroupName, ROW_NUMBER() OVER(ORDER BY GroupName) - 1"
            bldr &= " FROM #tmpGroups"
            bldr &= " ORDER BY GroupName"
            bldr &= " DROP TABLE #tmpGroups"
            _DatabaseConnection.Execute(bldr)
            '---- CREATE POINTS
            bldr = " INSERT INTO dbo.BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID)"
            ' Inserts one point for each BOT_Report_Category row. The LEFT JOIN keeps rows whose
            ' Category text matches no Category.Description, and those rows get a NULL CategoryID.
            bldr &= " SELECT        dbo.BOT_Report_Category.Description, dbo.BOT_Report_Category.MonthInterval, dbo.BOT_Report_Category.MileInterval, dbo.Category.CategoryId"
            bldr &= " FROM            dbo.BOT_Report_Category LEFT OUTER JOIN"
            bldr &= "                          dbo.Category ON dbo.BOT_Report_Category.Category = dbo.Category.Description"
            _DatabaseConnection.Execute(bldr)
            '-- ASSIGN POINTS TO GROUPS
            bldr = " INSERT INTO dbo.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID)"
            ' A point is tied back to its source row by matching Description, MonthInterval and
            ' MileInterval, and to its group by GroupName. SequenceNo is left to its 0 default
            ' here, and the cursor appended below corrects it in the same batch.
            bldr &= " SELECT     dbo.BOT_MPI_Group.MPIGroupID, dbo.BOT_MPI_Point.MPIPointID"
            bldr &= " FROM            dbo.BOT_MPI_Point INNER JOIN"
            bldr &= "                          dbo.BOT_Report_Category ON dbo.BOT_MPI_Point.Description = dbo.BOT_Report_Category.Description AND dbo.BOT_MPI_Point.MonthInterval = dbo.BOT_Report_Category.MonthInterval AND "
            bldr &= "                          dbo.BOT_MPI_Point.MileInterval = dbo.BOT_Report_Category.MileInterval INNER JOIN"
            bldr &= "                          dbo.BOT_MPI_Group ON dbo.BOT_Report_Category.GroupName = dbo.BOT_MPI_Group.GroupName"
            bldr &= " ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description"
            '--Update Sequence
            bldr &= " DECLARE @MPIGroupID int"
            bldr &= " DECLARE @MPIPointID int"
            bldr &= " DECLARE @GroupPointCursor cursor "
            bldr &= " DECLARE @SequenceNo int"
            bldr &= " DECLARE @HoldMPIGroupID int"
            ' -1 cannot equal a group id drawn from an identity that starts at 1, so the first
            ' fetched row always starts a new group.
            bldr &= " SET @HoldMPIGroupID = -1"
            bldr &= " SET @GroupPointCursor = CURSOR FOR"
            bldr &= " SELECT        dbo.BOT_MPI_GroupPoint.MPIGroupID, dbo.BOT_MPI_GroupPoint.MPIPointID"
            bldr &= " FROM            dbo.BOT_MPI_GroupPoint INNER JOIN"
            bldr &= "                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID"
            ' Rows come grouped by group id and sorted by point description inside each group. The
            ' counter below depends on this order to number each group from 0.
            bldr &= " ORDER BY dbo.BOT_MPI_GroupPoint.MPIGroupID, dbo.BOT_MPI_Point.Description"
            bldr &= " OPEN @GroupPointCursor"
            bldr &= " 	WHILE 1 = 1"
            bldr &= " 	BEGIN"
            bldr &= " 		FETCH NEXT FROM @GroupPointCursor INTO @MPIGroupID, @MPIPointID"
            bldr &= " 		IF @@FETCH_STATUS <> 0"
            bldr &= " 		BEGIN"
            bldr &= " 			BREAK"
            bldr &= " 		END"
            ' The counter resets to 0 when the group id changes and otherwise adds one. For
            ' example, group 5 with points A, B and C gets 0, 1 and 2, and the next group, 6,
            ' starts again at 0.
            bldr &= " 		IF @HoldMPIGroupID <> @MPIGroupID"
            bldr &= " 			BEGIN"
            bldr &= " 				SET @HoldMPIGroupID = @MPIGroupID"
            bldr &= " 				SET @SequenceNo = 0"
            bldr &= " 			END"
            bldr &= " 		ELSE"
            bldr &= " 			BEGIN"
            bldr &= " 				SET @SequenceNo = @SequenceNo + 1"
            bldr &= " 			END"
            bldr &= " 		UPDATE dbo.BOT_MPI_GroupPoint"
            bldr &= " 		SET SequenceNo = @SequenceNo"
            ' Matches on the group and point pair. If the same pair appears twice, both rows end
            ' up with the number from the later fetch.
            bldr &= " 		WHERE MPIGroupID = @MPIGroupID AND @MPIPointID = MPIPointID	  "
            bldr &= " 	END"
            bldr &= " CLOSE @GroupPointCursor"
            bldr &= " DEALLOCATE @GroupPointCursor"
            ' The group-point insert and the cursor loop run in one call, with the insert first,
            ' so the cursor sees the new rows.
            _DatabaseConnection.Execute(bldr)
        End If
    End Sub
End Class
