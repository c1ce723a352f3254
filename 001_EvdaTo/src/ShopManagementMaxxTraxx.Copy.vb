' Brings a SQL Server database up to the schema that the rest of the class expects, by adding
' whatever is missing and leaving existing objects alone. CheckDatabaseTables first tries to set
' the login's default schema to dbo. It then reads the names of the tables, triggers and functions
' that already exist, once, and creates each missing one from an inline script. It seeds a few
' rows the first time their tables appear. Finally it applies numbered upgrades recorded in
' BOT_DbVersion, so later column changes run once per database.
Imports DevComponents.DotNetBar
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Resources

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement


    ''' <summary>
    ''' The method can be run on every start: each create is guarded by a name check, and each
    ''' upgrade by the stored version number. Most create steps are not wrapped, so a failed
    ''' statement raises out of the method and stops the steps after it. Only the schema change, the
    ''' two trigger creations and the second upgrade swallow their errors.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()

        ' Set only when the text transaction table is created on this call, so the sample message
        ' at the end goes into a new, empty table and is not added again on later runs.
        Dim InsertTestMessage As Boolean = False

        ' Errors are swallowed here, for example when the login may not alter users, so the table
        ' checks below still run under whatever schema is already in effect.
        Try

            Dim sSQLCmd As String = String.Empty

            ' SCHEMA_NAME() with no argument gives the caller's default schema; the ALTER runs
            ' only when that is missing or not dbo, so a correctly set user is left untouched.
            sSQLCmd = sSQLCmd & " DECLARE @Schema nvarchar(255) = (SELECT SCHEMA_NAME())"
            sSQLCmd = sSQLCmd & " IF (@Schema is null OR @Schema <> 'dbo')"
            sSQLCmd = sSQLCmd & " 	BEGIN"
            ' The user name is fixed in the statement, so this only has an effect when the
            ' connection's login maps to that database user.
            sSQLCmd = sSQLCmd & " 		ALTER USER [MaxxTraxx] WITH DEFAULT_SCHEMA = dbo"
            sSQLCmd = sSQLCmd & " 	END"

            _DatabaseConnection.Execute(sSQLCmd)

        Catch ex As Exception

        End Try


        ' Snapshot taken once before anything is created; the checks below compare against it.
        ' Only base tables are listed, without schema, so a view or a table in another schema with
        ' the same name counts as present. List.Contains is case-sensitive here except where a
        ' comparer is passed.
        Dim DBTables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        ' Trigger names from sys.triggers, used later to decide whether the two InvoiceHeader
        ' triggers must be created.
        Dim DBTriggers As List(Of String) = _DatabaseConnection.FillList(" SELECT [name] FROM [sys].[triggers]  ")
        ' Joining sys.sql_modules to sys.objects and filtering type_desc on "function" lists
        ' scalar and table-valued functions together.
        Dim DBFunctions As List(Of String) = _DatabaseConnection.FillList(" SELECT name FROM sys.sql_modules m  INNER JOIN sys.objects o  ON m.object_id=o.object_id WHERE type_desc like '%function%' ")

        ' The function must exist before the Status seed below, because that insert calls it for
        ' CreateDate.
        If Not DBFunctions.Contains("BOT_SQLToMaxxTraxxDate") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE FUNCTION [dbo].[BOT_SQLToMaxxTraxxDate] (@SQLDateTime datetime)"
            sCmd = sCmd & " 	Returns integer"
            sCmd = sCmd & " AS"
            sCmd = sCmd & " BEGIN"
            ' Counts days from four days before the literal base date up to the argument, so the
            ' base date itself gives 4 and each later day adds one. The time part of the argument
            ' is ignored, because DateDiff by day counts only calendar-day boundaries crossed.
            sCmd = sCmd & " 	return DateDiff(day, DateAdd(day, -4, '1801-01-01'), @SQLDateTime)"
            sCmd = sCmd & " END"

            _DatabaseConnection.Execute(sCmd)

        End If

        ' Only an active row counts. If a 'Confirmed' status exists but is inactive, a second,
        ' active one is inserted.
        Dim dtStatus As DataTable = _DatabaseConnection.FillDataTable("SELECT ID FROM [Status] WHERE ShortDesc = 'Confirmed' AND IsActive = 1")

        If dtStatus.Rows.Count = 0 Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " INSERT INTO dbo.[Status] (ShortDesc, [Description], IsDefault, IsActive, IsService, IsParts, CreateDate, CreateTime, CreateUser, DeleteDate, DeleteTime, DeleteUser, FGColor, BGColor)"
            ' INSERT ... SELECT with constants adds exactly one row. CreateDate and CreateTime are
            ' computed on the server from getdate(), CreateUser is -99, and the three delete
            ' fields are zero.
            sCmd = sCmd & " SELECT 'Confirmed', 'Appointment Confirmed', 0, 1, 1, 0, dbo.BOT_SQLToMaxxTraxxDate(getdate()), dbo.SQLToMaxxTraxxTime(getdate()), -99, 0, 0, 0, 65280, 16777088"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("SharedSettings") Then
            ' No key or unique constraint is declared, so the table itself does not stop two rows
            ' from having the same Key.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
        End If

        If Not DBTables.Contains("BOT_Text_Transaction") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE TABLE  dbo.[BOT_Text_Transaction]("
            sCmd = sCmd & " 	[PhoneNum] [nvarchar](255) NULL,"
            sCmd = sCmd & " 	[TextMessage] [nvarchar](2000) NULL,"
            sCmd = sCmd & " 	[TimeSent] [datetime] NULL,"
            sCmd = sCmd & " 	[Direction] [nvarchar](20) NULL,"
            sCmd = sCmd & " 	[CustID] [int] NULL,"
            sCmd = sCmd & " 	[MsgGuid] [nvarchar](255) NULL,"
            sCmd = sCmd & " 	[CustName] [nvarchar](255) NULL"
            sCmd = sCmd & " ) "

            _DatabaseConnection.Execute(sCmd)
            ' Records that this is a fresh text table; the sample inbound message is written at
            ' the end of the method, after the version upgrades have run.
            InsertTestMessage = True

        End If

        If Not DBTables.Contains("BOT_Mobile_TeamChat") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE TABLE  dbo.[BOT_Mobile_TeamChat]("
            sCmd = sCmd & " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[SentFromUserID] [int] NULL,"
            sCmd = sCmd & " 	[SentToUserID] [int] NULL,"
            sCmd = sCmd & " 	[MessageText] [nvarchar](2000) NULL,"
            sCmd = sCmd & " 	[ImageUnique] [uniqueidentifier] NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NULL"
            sCmd = sCmd & " )"

            ' These ALTERs go in the same batch as the CREATE and run after it in order. They give
            ' new rows a default time of insertion and IsDeleted 0 when those columns are left
            ' out.
            sCmd = sCmd & " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            sCmd = sCmd & " ALTER TABLE  [BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_Text_Template") Then

            _DatabaseConnection.Execute(" CREATE TABLE  dbo.BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")

            ' Default templates are seeded only when the table was just created, so an existing
            ' table with user-edited templates is never reseeded.
            CreateTextMessageTemplateDefaults()

        End If

        If Not DBTables.Contains("BOT_LSP_BlackOut") Then

            _DatabaseConnection.Execute("CREATE TABLE  dbo.BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")


            Dim sCmd As String = String.Empty
            ' All holiday inserts are sent as one batch between BEGIN and COMMIT, so a failing
            ' insert does not leave only part of the list committed. If HolidayList returns
            ' nothing, the batch is just the empty transaction.
            sCmd = sCmd & "BEGIN TRANSACTION" & Environment.NewLine

            For Each dt As Date In Utilities.HolidayList()
                ' Dates are written as eight digits, year then month then day, with invariant
                ' culture. SQL Server reads that form the same way whatever the language or
                ' DATEFORMAT setting, and the client's regional settings cannot change it either.
                sCmd = sCmd & String.Format(" INSERT INTO  dbo.BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", dt.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
            Next

            sCmd = sCmd & "COMMIT TRANSACTION"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_LSP_AutoPrint") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE TABLE  dbo.[BOT_LSP_AutoPrint]("
            sCmd = sCmd & " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            sCmd = sCmd & " 	[PrintType] [int] NOT NULL,"
            sCmd = sCmd & " 	[VehicleID] [int] ,"
            sCmd = sCmd & " 	[CurrentMiles] [int]  ,"
            sCmd = sCmd & " 	[SelectedInterval] [int]  ,"
            sCmd = sCmd & " 	[ComputerName] [nvarchar](50)  ,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime]  ,"
            sCmd = sCmd & " 	[StickerData] [nvarchar](2000)  "
            sCmd = sCmd & " )"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_LSP_AdvSched") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE TABLE  dbo.[BOT_LSP_AdvSched]("
            sCmd = sCmd & " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[Rank] [int] NOT NULL,"
            sCmd = sCmd & " 	[CannedJobId] [int] NULL,"
            sCmd = sCmd & " 	[AutoAddRec] [bit] NULL,"
            sCmd = sCmd & " 	[RecText] [nvarchar](1000) NULL,"
            sCmd = sCmd & " 	[DeleteOldRec] [bit] NULL,"
            sCmd = sCmd & " 	[AutoAddAppt] [bit] NULL,"
            sCmd = sCmd & " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            sCmd = sCmd & " 	[OdoInterval] [int] NULL,"
            sCmd = sCmd & " 	[DaysInterval] [int] NULL,"
            sCmd = sCmd & " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            sCmd = sCmd & " )  "

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_LSP_Selection") Then
            _DatabaseConnection.Execute("CREATE TABLE dbo.BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))")
        End If


        ' This check alone is case-insensitive, so it matches the table as created just below,
        ' whose name starts with "Bot_" rather than "BOT_"; the default ordinal Contains would not
        ' match it and would try to create the table again.
        If Not DBTables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then

            _DatabaseConnection.Execute("CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")

        End If

        If Not DBTables.Contains("BOT_Text_Queue") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            sCmd = sCmd & " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[QueueTypeID] [int] NULL,"
            sCmd = sCmd & " 	[CustID] [int] NOT NULL,"
            sCmd = sCmd & " 	[CustName] [nvarchar](255) NULL,"
            sCmd = sCmd & " 	[TextMessage] [nvarchar](2000) NULL,"
            sCmd = sCmd & " 	[IsSent] [bit] NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & " )  "

            _DatabaseConnection.Execute(sCmd)

            ' Defaults are added in separate calls after the table exists, so IsSent and IsDeleted
            ' start at 0 and DateTimeStamp at the insert time when a queue row leaves them out.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If


        If Not DBTables.Contains("BOT_Text_ReviewDetail") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            sCmd = sCmd & " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[SourceID] [int] NULL,"
            sCmd = sCmd & " 	[RatingValue] [int] NULL,"
            sCmd = sCmd & " 	[Person] [nvarchar](255) NULL,"
            sCmd = sCmd & " 	[CustomerID] [int] NULL,"
            sCmd = sCmd & " 	[ReviewText] [nvarchar](4000) NULL,"
            sCmd = sCmd & " 	[ReviewDate] [datetime] NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & " ) "

            _DatabaseConnection.Execute(sCmd)

            ' Gives each review detail row the server time of insertion when DateTimeStamp is not
            ' supplied.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If


        If Not DBTables.Contains("BOT_Text_ReviewSummary") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            sCmd = sCmd & " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[SourceID] [int] NULL,"
            sCmd = sCmd & " 	[AverageRating] [decimal](9, 2) NULL,"
            sCmd = sCmd & " 	[TotalRatings] [int] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & " )"

            _DatabaseConnection.Execute(sCmd)

            ' Same default as the detail table; the summary and the log table below have identical
            ' columns, so rows can be copied between them column for column.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If


        If Not DBTables.Contains("BOT_Text_ReviewSummaryLog") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            sCmd = sCmd & " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[SourceID] [int] NULL,"
            sCmd = sCmd & " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is the one NOT NULL column without a default here, so every insert into
            ' the log must supply it.
            sCmd = sCmd & " 	[TotalRatings] [int] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & " )"

            _DatabaseConnection.Execute(sCmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not DBTables.Contains("BOT_CallerID_Log") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & "  CREATE TABLE BOT_CallerID_Log ("
            sCmd = sCmd & "  LogID [int] IDENTITY(1,1), "
            sCmd = sCmd & "  CallDate datetime, "
            sCmd = sCmd & "  CallName nvarchar(150), "
            sCmd = sCmd & "  PhoneNum nvarchar(50), "
            sCmd = sCmd & "  CustID int, "
            sCmd = sCmd & "  CallType nvarchar(10), "
            sCmd = sCmd & "  CallDuration int, "
            sCmd = sCmd & "  Rings int, "
            sCmd = sCmd & "  LineNumber int"
            sCmd = sCmd & "  )"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_RepairOrderStatus") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & "    CREATE TABLE [dbo].[BOT_RepairOrderStatus]("
            sCmd = sCmd & "	[RepairOrderID] [int] NULL,"
            sCmd = sCmd & "	[StatusID] int NULL,"
            sCmd = sCmd & "	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & ") ON [PRIMARY]"
            ' The default is created without a name, so SQL Server generates one; DateTimeStamp is
            ' filled with the insert time when the trigger below leaves it out.
            sCmd = sCmd & " ALTER TABLE [dbo].[BOT_RepairOrderStatus] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"

            _DatabaseConnection.Execute(sCmd)

        End If

        ' Only the trigger name is checked. An existing trigger with this name is kept as is, even
        ' if its body differs from this script.
        If Not DBTriggers.Contains("trgInsertRepairOrderStatus") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & "             CREATE TRIGGER [dbo].[trgInsertRepairOrderStatus] ON [dbo].InvoiceHeader"
            sCmd = sCmd & "             AFTER UPDATE"
            sCmd = sCmd & "             AS "
            sCmd = sCmd & "             BEGIN"

            ' The final INSERT does the real work. It is set-based over every updated row, so a
            ' multi-row UPDATE on InvoiceHeader logs each affected order.
            sCmd = sCmd & "              	IF UPDATE([StaID]) "
            sCmd = sCmd & "              	DECLARE @RepairOrderID int"
            sCmd = sCmd & "              	DECLARE @StatusID int"
            sCmd = sCmd & "              	DECLARE @PrevStatusID int"
            sCmd = sCmd & "              	SELECT @RepairOrderID = i.ID FROM inserted i"
            sCmd = sCmd & "              	SELECT @StatusID = i.StaID FROM inserted i"

            sCmd = sCmd & "              	SELECT TOP 1 @PrevStatusID = StatusID"
            sCmd = sCmd & "                 FROM dbo.[BOT_RepairOrderStatus] "
            sCmd = sCmd & " 				WHERE dbo.[BOT_RepairOrderStatus].[RepairOrderID] = @RepairOrderID"
            sCmd = sCmd & "                 ORDER BY DateTimeStamp DESC"

            sCmd = sCmd & "              	INSERT INTO dbo.[BOT_RepairOrderStatus] (RepairOrderID, StatusID)"
            sCmd = sCmd & "              	SELECT ID, StaID "
            sCmd = sCmd & " 				FROM dbo.InvoiceHeader"
            ' OUTER APPLY fetches the most recently stamped status for each order and yields NULL
            ' when the order has no history yet. If the latest logged status is 3, an update
            ' leaving StaID at 3 adds nothing, while a change to 5 adds a row with status 5.
            sCmd = sCmd & " 				OUTER APPLY (SELECT TOP 1 s.StatusID AS PrevStatusID FROM dbo.[BOT_RepairOrderStatus] s WHERE s.RepairOrderID = InvoiceHeader.ID ORDER BY s.DateTimeStamp DESC) p"
            sCmd = sCmd & "                 WHERE ID IN (SELECT i.ID FROM inserted i)"
            sCmd = sCmd & " 					AND StaID IS NOT NULL"
            sCmd = sCmd & " 					AND (StaID <> p.PrevStatusID OR p.PrevStatusID IS NULL) "
            sCmd = sCmd & "             END"

            ' Creation errors are ignored, for example when InvoiceHeader is missing. The method
            ' then continues without the trigger and tries again on the next run, because the name
            ' is still absent.
            Try
                _DatabaseConnection.Execute(sCmd)
            Catch ex As Exception

            End Try

        End If

        If Not DBTables.Contains("BOT_RepairOrderPhase") Then

            Dim sCmd As String = String.Empty

            ' Holds the order phase history written by the trigger below. DateTimeStamp gets an
            ' unnamed default just as in the status table.
            sCmd = sCmd & "                 CREATE TABLE [dbo].[BOT_RepairOrderPhase]("
            sCmd = sCmd & "             	[RepairOrderID] [int] NULL,"
            sCmd = sCmd & "             	[InvType] varchar(1) NULL,"
            sCmd = sCmd & "             	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & "             ) ON [PRIMARY]"
            sCmd = sCmd & "              ALTER TABLE [dbo].[BOT_RepairOrderPhase] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTriggers.Contains("trgInsertRepairOrderPhase") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TRIGGER [dbo].[trgInsertRepairOrderPhase] ON [dbo].[InvoiceHeader]"
            sCmd = sCmd & " AFTER UPDATE"
            sCmd = sCmd & " AS "
            sCmd = sCmd & " BEGIN"

            sCmd = sCmd & " IF UPDATE([InvType]) "
            sCmd = sCmd & " 	DECLARE @RepairOrderID int"
            sCmd = sCmd & " 	DECLARE @InvType varchar(1) "
            sCmd = sCmd & " 	SELECT @RepairOrderID = i.ID, @InvType = i.InvType  FROM inserted i"
            ' The LEFT JOIN with IS NULL keeps only pairs of order ID and InvType not yet logged,
            ' so each phase is recorded once per order. For changes A to B, then B to A, then A to
            ' B, rows are added for B and for A and the final change to B adds nothing. The
            ' starting phase is logged only when an update sets it.
            sCmd = sCmd & " 	INSERT INTO [dbo].[BOT_RepairOrderPhase] (RepairOrderID, InvType, DateTimeStamp)"
            sCmd = sCmd & " 	SELECT InvoiceHeader.ID, InvoiceHeader.InvType, getdate()"
            sCmd = sCmd & " 	FROM dbo.InvoiceHeader LEFT  JOIN"
            sCmd = sCmd & " 			dbo.[BOT_RepairOrderPhase] ON InvoiceHeader.ID = [BOT_RepairOrderPhase].RepairOrderID AND "
            sCmd = sCmd & " 					InvoiceHeader.InvType = [BOT_RepairOrderPhase].InvType"
            sCmd = sCmd & " 	WHERE InvoiceHeader.ID IN (SELECT i.ID FROM inserted i)  AND [BOT_RepairOrderPhase].InvType IS NULL"
            sCmd = sCmd & " 	"
            sCmd = sCmd & " END"

            ' As with the status trigger, a failed creation is swallowed and retried on the next
            ' run.
            Try
                _DatabaseConnection.Execute(sCmd)
            Catch ex As Exception

            End Try

        End If

        '--------------------------------------
        ' MOBILE TABLES

        If Not DBTables.Contains("BOT_Mobile_VehicleImage") Then

            ' Image data is held as text in an nvarchar(max) column that may not be NULL.
            ' TEXTIMAGE_ON places the large-value storage on the PRIMARY filegroup.
            Dim sSQLCmd As String = String.Empty

            sSQLCmd = sSQLCmd & " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            sSQLCmd = sSQLCmd & " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[VehicleID] [int] NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            sSQLCmd = sSQLCmd & "    ImageUnique uniqueidentifier, "
            sSQLCmd = sSQLCmd & " 	[DateTimeStamp] [datetime] NULL"
            sSQLCmd = sSQLCmd & " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sSQLCmd)

            sSQLCmd = "ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sSQLCmd)

        End If

        ' Same layout as the vehicle image table, keyed instead to a line item; the timestamp
        ' default is added in a second call after the create.
        If Not DBTables.Contains("BOT_Mobile_LineItemImage") Then

            Dim sSQLCmd As String = String.Empty

            sSQLCmd = sSQLCmd & " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            sSQLCmd = sSQLCmd & " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[LineItemID] [int] NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            sSQLCmd = sSQLCmd & "    ImageUnique uniqueidentifier, "
            sSQLCmd = sSQLCmd & " 	[DateTimeStamp] [datetime] NULL"
            sSQLCmd = sSQLCmd & " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sSQLCmd)

            sSQLCmd = "ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sSQLCmd)

        End If

        ' Same layout again, keyed to an inspection detail row through MPIDetailID.
        If Not DBTables.Contains("BOT_Mobile_MPIImage") Then

            Dim sSQLCmd As String = String.Empty

            sSQLCmd = sSQLCmd & " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            sSQLCmd = sSQLCmd & " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[MPIDetailID] [int] NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[MPIImage] [nvarchar](max) NOT NULL,"
            sSQLCmd = sSQLCmd & "    ImageUnique uniqueidentifier, "
            sSQLCmd = sSQLCmd & " 	[DateTimeStamp] [datetime] NULL"
            sSQLCmd = sSQLCmd & " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sSQLCmd)

            sSQLCmd = "ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sSQLCmd)

        End If

        ' Same layout, keyed to a repair order; every image table carries a uniqueidentifier for
        ' matching a stored image apart from its identity ID.
        If Not DBTables.Contains("BOT_Mobile_SignatureImage") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            sCmd = sCmd & " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[RepairOrderID] [int] NOT NULL,"
            sCmd = sCmd & " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            sCmd = sCmd & "    ImageUnique uniqueidentifier, "
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NULL"
            sCmd = sCmd & " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

            sCmd = "ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sCmd)

        End If

        ' All four columns are NOT NULL and no defaults are added, so every insert must supply
        ' IsComplete and DateTimeStamp explicitly.
        If Not DBTables.Contains("BOT_Mobile_TechWorksheet") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            sCmd = sCmd & "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & "                 [LineItemID] [int] NOT NULL,"
            sCmd = sCmd & "                 [IsComplete] [bit] NOT NULL,"
            sCmd = sCmd & "                 [DateTimeStamp] [datetime] NOT NULL"
            sCmd = sCmd & "             ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

        End If

        ' On a new database RepairNumber is already nvarchar(20) here, so the version 2 upgrade
        ' below changes nothing for tables created by this script.
        If Not DBTables.Contains("BOT_Mobile_MPI_Header") Then

            Dim sSQLCmd As String = String.Empty
            sSQLCmd = sSQLCmd & " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            sSQLCmd = sSQLCmd & " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[MPITypeID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[RepairNumber] [nvarchar](20) NULL,"
            sSQLCmd = sSQLCmd & " 	[RepairOrderId] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[CustID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[VehicleID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[Odometer] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[GreenTotal] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[YellowTotal] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[RedTotal] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[NoneTotal] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[TechnicianID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[Technician] [nvarchar](200) NULL,"
            sSQLCmd = sSQLCmd & " 	[DateTimeStamp] [datetime] NULL,"

            sSQLCmd = sSQLCmd & " 	ReportTitle nvarchar(200),"
            sSQLCmd = sSQLCmd & " 	InspectionStatus nvarchar(200),"
            sSQLCmd = sSQLCmd & " 	StartDateTime datetime,"
            sSQLCmd = sSQLCmd & " 	EndDateTime datetime,"
            sSQLCmd = sSQLCmd & " 	OrderRevisionID int,"
            sSQLCmd = sSQLCmd & " 	OrderTotalBeforeInspection money,"

            ' The primary key constraint has a fixed name, and constraint names must be unique
            ' within a schema, so another object with this name in dbo would make the create fail.
            sSQLCmd = sSQLCmd & "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            sSQLCmd = sSQLCmd & " ("
            sSQLCmd = sSQLCmd & " 	[MPIID] ASC"
            sSQLCmd = sSQLCmd & " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sSQLCmd = sSQLCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sSQLCmd)

        End If

        ' Detail rows point back to their header through MPIID, but no foreign key is declared, so
        ' the database does not enforce that link.
        If Not DBTables.Contains("BOT_Mobile_MPI_Detail") Then

            Dim sSQLCmd As String = String.Empty
            sSQLCmd = sSQLCmd & " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            sSQLCmd = sSQLCmd & " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sSQLCmd = sSQLCmd & " 	[MPIID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[Category] [nvarchar](255) NULL,"
            sSQLCmd = sSQLCmd & " 	[GroupName] [nvarchar](255) NULL,"
            sSQLCmd = sSQLCmd & " 	[MonthInterval] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[MileInterval] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[Description] [nvarchar](255) NULL,"
            sSQLCmd = sSQLCmd & " 	[LastMiles] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[LastDate] [datetime] NULL,"
            sSQLCmd = sSQLCmd & " 	[MilesPercent] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[DatePercent] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[FinalPercent] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[RecommendText] [nvarchar](2000) NULL,"
            sSQLCmd = sSQLCmd & " 	[Note] [nvarchar](1000) NULL,"
            sSQLCmd = sSQLCmd & " 	[Decision] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[CalculatedDecision] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	 RecommendationID int,"
            sSQLCmd = sSQLCmd & " 	[MPIPointID] [int] NULL,"
            sSQLCmd = sSQLCmd & " 	[SequenceNo] [int] NULL,"
            sSQLCmd = sSQLCmd & "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            sSQLCmd = sSQLCmd & " ("
            sSQLCmd = sSQLCmd & " 	[MPIDetailID] ASC"
            sSQLCmd = sSQLCmd & " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sSQLCmd = sSQLCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sSQLCmd)

        End If

        ' IsDeleted and DateTimeStamp are NOT NULL but receive defaults just after, so inserts may
        ' leave them out. The ALTERs must follow the CREATE because they refer to the table.
        If Not DBTables.Contains("BOT_MPI_Header") Then

            Dim sCmd As String = String.Empty
            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_Header]("
            sCmd = sCmd & " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sCmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not DBTables.Contains("BOT_MPI_Group") Then

            Dim sCmd As String = String.Empty

            ' Groups belong to a header through MPIHeaderID and are ordered by SequenceNo, which
            ' has no default and so must be given on insert.
            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_Group]("
            sCmd = sCmd & " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[MPIHeaderID] [int] NOT NULL,"
            sCmd = sCmd & " 	[GroupName] [nvarchar](255) NOT NULL,"
            sCmd = sCmd & " 	[SequenceNo] [int] NOT NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not DBTables.Contains("BOT_MPI_GroupPoint") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            sCmd = sCmd & " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[MPIGroupID] [int] NOT NULL,"
            sCmd = sCmd & " 	[MPIPointID] [int] NOT NULL,"
            sCmd = sCmd & " 	[SequenceNo] [int] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

            ' Only SequenceNo gets a default (0), so a group-to-point link added without an order
            ' sorts alongside the others given 0.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")

        End If

        If Not DBTables.Contains("BOT_MPI_Point") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_Point]("
            sCmd = sCmd & " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[Description] [nvarchar](255) NOT NULL,"
            sCmd = sCmd & " 	[MonthInterval] [int] NOT NULL,"
            sCmd = sCmd & " 	[MileInterval] [int] NOT NULL,"
            sCmd = sCmd & " 	[CategoryID] [int] NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

            ' Intervals default to 0 along with the deleted flag and timestamp, so a point can be
            ' inserted with only its Description.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        If Not DBTables.Contains("BOT_MPI_PointCannedItem") Then

            Dim sCmd As String = String.Empty

            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            sCmd = sCmd & " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[MPIPointID] [int] NOT NULL,"
            sCmd = sCmd & " 	[CannedItemType] [int] NOT NULL,"
            sCmd = sCmd & " 	[Title] [nvarchar](200) NOT NULL,"
            sCmd = sCmd & " 	[Description] [nvarchar](2000) NOT NULL,"
            sCmd = sCmd & " 	[IsDefaultYellow] [bit] NOT NULL,"
            sCmd = sCmd & " 	[IsDefaultRed] [bit] NOT NULL,"
            sCmd = sCmd & " 	[IsDeleted] [bit] NOT NULL,"
            sCmd = sCmd & " 	[DateTimeStamp] [datetime] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

            ' Both default colour flags start at 0, so a canned item is attached to neither colour
            ' unless the insert says so.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If


        If Not DBTables.Contains("BOT_MPI_PointCannedJob") Then

            Dim sCmd As String = String.Empty

            ' Plain link table between inspection points and canned jobs, with no defaults or
            ' constraints beyond its identity.
            sCmd = sCmd & " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            sCmd = sCmd & " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            sCmd = sCmd & " 	[MPIPointID] [int] NOT NULL,"
            sCmd = sCmd & " 	[CannedJobId] [int] NOT NULL"
            sCmd = sCmd & " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sCmd)

        End If

        If Not DBTables.Contains("BOT_DbVersion") Then
            ' A new version table starts with one row at 1, so a database seen for the first time
            ' still runs every numbered upgrade below.
            _DatabaseConnection.Execute("CREATE TABLE  dbo.BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  dbo.BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' Read after all creates, so the version table is certain to exist by this point.
        Dim dbVer As Integer = GetBotDbVersion()

        ' The steps are consecutive Ifs, not ElseIf, so a database at version 1 passes through
        ' every step in one call. Each step saves the new number at once, so a later failure does
        ' not repeat the earlier steps.
        If dbVer = 1 Then
            ' Adds MediaUrl to the text transaction table. This ALTER is not wrapped, so if the
            ' column already exists the exception leaves the version at 1.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            dbVer += 1
            UpdateBotDbVersion(dbVer)
        End If

        If dbVer = 2 Then
            ' An error here is swallowed and the version still moves to 3, so this step is never
            ' retried on a later run.
            Try
                _DatabaseConnection.Execute("ALTER TABLE BOT_Mobile_MPI_Header ALTER COLUMN RepairNumber nvarchar(20); ")
            Catch ex As Exception

            End Try
            ' Following the pattern here, a new upgrade would go in another If block that tests
            ' for the next number, then increments and saves it.
            dbVer += 1
            UpdateBotDbVersion(dbVer)
        End If

        ' Runs last, after the upgrades, so the row is written into a table that already has all
        ' of its columns.
        If InsertTestMessage = True Then
            ' One inbound message with a fixed phone string and the current local time is added,
            ' as the first row of the new table.
            InsertTextMessageTransaction(New TextMessageItem("5555550123", "[RalroVex] Welcome to Message Manage Pro!", DateTime.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
        End If

    End Sub


End Class
