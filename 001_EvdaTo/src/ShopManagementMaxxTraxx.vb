' Brings a shop-management SQL Server database up to the schema the rest of the program expects,
' through the single CheckDatabaseTables override. It first reads which tables, triggers and
' functions already exist, then creates each missing one, so repeated runs leave an up-to-date
' database unchanged. After that it applies numbered upgrade steps tracked in BOT_DbVersion. Last,
' it seeds a welcome text message if the text-transaction table was created during this call.
' Order matters: the date function is created before the status insert that calls it, each log
' table before the trigger that writes to it, and BOT_DbVersion before its number is read.
Imports EvdaTo.Constants.Enums
Imports System.Drawing.Printing
Imports EvdaTo.My.Resources
Imports EvdaTo.Constants
Imports EvdaTo.WinAmp
Imports Ionic.Zip
Imports System.Windows.Automation
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Management
Imports Newtonsoft.Json
Imports AngleSharp.Extensions
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Windows.Forms
Imports EvdaTo.TextMessageItems
Imports System.Net.Mail


Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement
    ''' <summary>
    ''' Every object is guarded by an existence check, so the method can run on each start. Only the
    ''' schema change and the two trigger creations are wrapped in Try blocks that discard errors,
    ''' as is the second upgrade step. If any other Execute call throws, the exception leaves this
    ''' method and none of the later steps run in that call.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()

        ' Set only when BOT_Text_Transaction is created in this call. The last step reads it to
        ' decide whether to insert the welcome message.
        Dim IsAnyTextMessageTableNew As Boolean = False

        ' If SCHEMA_NAME() is null or is anything but dbo, the user named in the ALTER statement
        ' gets dbo as its default schema. Any exception here is discarded, so a failure does not
        ' stop the table checks that follow.
        Try
            Dim sql As String = String.Empty
            sql &= " DECLARE @Schema nvarchar(255) = (SELECT SCHEMA_NAME())"
            sql &= " IF (@Schema is null OR @Schema <> 'dbo')"
            sql &= " 	BEGIN"
            sql &= " 		ALTER USER [MaxxTraxx] WITH DEFAULT_SCHEMA = dbo"
            sql &= " 	END"

            _DatabaseConnection.Execute(sql)
        Catch ex As Exception

        End Try

        ' The three lists are read once, before anything is created. List.Contains on strings uses
        ' ordinal comparison, so each name check below is case-sensitive unless it passes its own
        ' comparer. Only base tables are listed, so a view with one of these names does not count
        ' as existing.
        Dim Tables As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        ' Trigger names come from sys.triggers without any schema or parent-table filter, so a
        ' trigger of the same name anywhere in the database skips the creation below.
        Dim Triggers As List(Of String) = _DatabaseConnection.FillList(" SELECT [name] FROM [sys].[triggers]  ")
        ' The LIKE '%function%' filter matches every module type whose description contains
        ' "function", both scalar and table-valued.
        Dim fns As List(Of String) = _DatabaseConnection.FillList(" SELECT name FROM sys.sql_modules m  INNER JOIN sys.objects o  ON m.object_id=o.object_id WHERE type_desc like '%function%' ")

        ' The function returns the number of day boundaries between @SQLDateTime and the date four
        ' days before 1801-01-01, which is 1800-12-28. For example, 1801-01-01 gives 4 and
        ' 1800-12-28 gives 0. DateDiff with day ignores the time of day. It must exist before the
        ' Confirmed status insert below, which calls it.
        If Not (fns.Contains("BOT_SQLToMaxxTraxxDate")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE FUNCTION [dbo].[BOT_SQLToMaxxTraxxDate] (@SQLDateTime datetime)"
            sql &= " 	Returns integer"
            sql &= " AS"
            sql &= " BEGIN"
            sql &= " 	return DateDiff(day, DateAdd(day, -4, '1801-01-01'), @SQLDateTime)"
            sql &= " END"

            _DatabaseConnection.Execute(sql)
        End If

        ' The lookup matches only active rows, so an inactive 'Confirmed' status does not stop a
        ' new active one from being inserted. The inserted row stamps its create date through
        ' BOT_SQLToMaxxTraxxDate, which is why this step comes after the function check.
        Dim ConfirmedApptStatus As DataTable = _DatabaseConnection.FillDataTable("SELECT ID FROM [Status] WHERE ShortDesc = 'Confirmed' AND IsActive = 1")
        If ConfirmedApptStatus.Rows.Count = 0 Then
            Dim sql As String = String.Empty
            sql &= " INSERT INTO dbo.[Status] (ShortDesc, [Description], IsDefault, IsActive, IsService, IsParts, CreateDate, CreateTime, CreateUser, DeleteDate, DeleteTime, DeleteUser, FGColor, BGColor)"
            sql &= " SELECT 'Confirmed', 'Appointment Confirmed', 0, 1, 1, 0, dbo.BOT_SQLToMaxxTraxxDate(getdate()), dbo.SQLToMaxxTraxxTime(getdate()), -99, 0, 0, 0, 65280, 16777088"
            _DatabaseConnection.Execute(sql)
        End If

        ' This table has no key or unique constraint, so nothing in the schema stops duplicate
        ' [Key] rows.
        If Not (Tables.Contains("SharedSettings")) Then
            ' CREATE TABLE
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings([Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime)")
        End If

        ' Creating this table is the only step that sets IsAnyTextMessageTableNew. The version 1
        ' upgrade later adds a MediaUrl column to it, so a new table also ends up with that column
        ' in the same call.
        If Not (Tables.Contains("BOT_Text_Transaction")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE  dbo.[BOT_Text_Transaction]("
            sql &= " 	[PhoneNum] [nvarchar](255) NULL,"
            sql &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sql &= " 	[TimeSent] [datetime] NULL,"
            sql &= " 	[Direction] [nvarchar](20) NULL,"
            sql &= " 	[CustID] [int] NULL,"
            sql &= " 	[MsgGuid] [nvarchar](255) NULL,"
            sql &= " 	[CustName] [nvarchar](255) NULL"
            sql &= " ) "
            _DatabaseConnection.Execute(sql)

            IsAnyTextMessageTableNew = True
        End If

        ' The CREATE TABLE and both ALTER TABLE statements go to the server in one string. The
        ' defaults fill DateTimeStamp with getdate() and IsDeleted with 0 when an insert omits
        ' them.
        If Not (Tables.Contains("BOT_Mobile_TeamChat")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE  dbo.[BOT_Mobile_TeamChat]("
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

        ' The default templates are seeded only when the table is first created. Templates deleted
        ' later are not restored on future runs, because the table then already exists.
        If Not (Tables.Contains("BOT_Text_Template")) Then
            _DatabaseConnection.Execute(" CREATE TABLE  dbo.BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int)")
            CreateTextMessageTemplateDefaults()
        End If

        ' Every holiday from Utilities.HolidayList becomes one INSERT inside a single BEGIN and
        ' COMMIT TRANSACTION batch, with statements separated by newlines, and the batch is sent
        ' in one Execute call. With an empty holiday list the batch holds only the begin and
        ' commit.
        If Not (Tables.Contains("BOT_LSP_BlackOut")) Then
            _DatabaseConnection.Execute("CREATE TABLE  dbo.BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")

            Dim sql As String = String.Empty
            sql &= "BEGIN TRANSACTION" & Environment.NewLine
            For Each HolidayDate As Date In Utilities.HolidayList()
                ' The date is written as yyyyMMdd, so the literal does not follow the client's
                ' culture settings or the server login's date order.
                sql &= String.Format(" INSERT INTO  dbo.BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", HolidayDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
            Next
            sql &= "COMMIT TRANSACTION"

            _DatabaseConnection.Execute(sql)
        End If

        ' This table declares no primary key, so duplicate rows are not prevented by the schema.
        ' Only PrintType is required.
        If Not (Tables.Contains("BOT_LSP_AutoPrint")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE  dbo.[BOT_LSP_AutoPrint]("
            sql &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            sql &= " 	[PrintType] [int] NOT NULL,"
            sql &= " 	[VehicleID] [int] ,"
            sql &= " 	[CurrentMiles] [int]  ,"
            sql &= " 	[SelectedInterval] [int]  ,"
            sql &= " 	[ComputerName] [nvarchar](50)  ,"
            sql &= " 	[DateTimeStamp] [datetime]  ,"
            sql &= " 	[StickerData] [nvarchar](2000)  "
            sql &= " )"
            _DatabaseConnection.Execute(sql)

        End If

        ' Rank is the only required column besides the identity. DaysIntervalUoM holds a single
        ' character.
        If Not (Tables.Contains("BOT_LSP_AdvSched")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE  dbo.[BOT_LSP_AdvSched]("
            sql &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[Rank] [int] NOT NULL,"
            sql &= " 	[CannedJobId] [int] NULL,"
            sql &= " 	[AutoAddRec] [bit] NULL,"
            sql &= " 	[RecText] [nvarchar](1000) NULL,"
            sql &= " 	[DeleteOldRec] [bit] NULL,"
            sql &= " 	[AutoAddAppt] [bit] NULL,"
            sql &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            sql &= " 	[OdoInterval] [int] NULL,"
            sql &= " 	[DaysInterval] [int] NULL,"
            sql &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            sql &= " )  "

            _DatabaseConnection.Execute(sql)

        End If

        ' VehicleID is stored here as nvarchar(50), while the other tables in this method that
        ' have a VehicleID column store it as int.
        If Not (Tables.Contains("BOT_LSP_Selection")) Then
            _DatabaseConnection.Execute("CREATE TABLE dbo.BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(255), OilType nvarchar(255))")
        End If

        ' The table is created as Bot_Report_Coupons but checked as BOT_Report_Coupons. The
        ' case-insensitive comparer lets the check find it on later runs; an ordinal Contains
        ' would miss it and try to create it again.
        If Not (Tables.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase)) Then
            _DatabaseConnection.Execute("CREATE TABLE dbo.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        ' CustID is the only required column besides the identity. The three defaults below are
        ' added in separate Execute calls once the table exists. Inserts that omit them get IsSent
        ' = 0, IsDeleted = 0 and the current time.
        If Not (Tables.Contains("BOT_Text_Queue")) Then
            Dim sql As String = String.Empty
            sql &= "  CREATE TABLE [dbo].[BOT_Text_Queue]("
            sql &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[QueueTypeID] [int] NULL,"
            sql &= " 	[CustID] [int] NOT NULL,"
            sql &= " 	[CustName] [nvarchar](255) NULL,"
            sql &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sql &= " 	[IsSent] [bit] NULL,"
            sql &= " 	[IsDeleted] [bit] NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " )  "

            _DatabaseConnection.Execute(sql)

            ' The constraint name refers to Table_1 rather than to this table. It is still a
            ' database-wide object name, so another constraint with this name elsewhere would make
            ' this statement fail.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Stores individual reviews with a rating and text. Only DateTimeStamp gets a default,
        ' added right after creation.
        If Not (Tables.Contains("BOT_Text_ReviewDetail")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewDetail]("
            sql &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[SourceID] [int] NULL,"
            sql &= " 	[RatingValue] [int] NULL,"
            sql &= " 	[Person] [nvarchar](255) NULL,"
            sql &= " 	[CustomerID] [int] NULL,"
            sql &= " 	[ReviewText] [nvarchar](4000) NULL,"
            sql &= " 	[ReviewDate] [datetime] NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " ) "

            _DatabaseConnection.Execute(sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' TotalRatings is required here, while AverageRating may be null.
        If Not (Tables.Contains("BOT_Text_ReviewSummary")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummary]("
            sql &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[SourceID] [int] NULL,"
            sql &= " 	[AverageRating] [decimal](9, 2) NULL,"
            sql &= " 	[TotalRatings] [int] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " )"

            _DatabaseConnection.Execute(sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' Has the same columns as BOT_Text_ReviewSummary under its own identity name, so rows can
        ' be copied between the two column for column.
        If Not (Tables.Contains("BOT_Text_ReviewSummaryLog")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Text_ReviewSummaryLog]("
            sql &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[SourceID] [int] NULL,"
            sql &= " 	[AverageRating] [decimal](9, 2) NULL,"
            sql &= " 	[TotalRatings] [int] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " )"

            _DatabaseConnection.Execute(sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If


        ' None of these columns is declared NOT NULL, and there is no key or default, so every
        ' value must come from the insert itself.
        If Not (Tables.Contains("BOT_CallerID_Log")) Then
            Dim sql As String = String.Empty
            sql &= "  CREATE TABLE BOT_CallerID_Log ("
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

        ' This table must exist before trgInsertRepairOrderStatus, created next, because that
        ' trigger reads and inserts into it.
        If Not (Tables.Contains("BOT_RepairOrderStatus")) Then

            Dim sql As String = String.Empty
            sql &= "    CREATE TABLE [dbo].[BOT_RepairOrderStatus]("
            sql &= "	[RepairOrderID] [int] NULL,"
            sql &= "	[StatusID] int NULL,"
            sql &= "	[DateTimeStamp] [datetime] NULL"
            sql &= ") ON [PRIMARY]"
            ' The DateTimeStamp default is added without a constraint name, so SQL Server gives it
            ' a generated name. Any later change to it has to look that name up first.
            sql &= " ALTER TABLE [dbo].[BOT_RepairOrderStatus] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sql)

        End If

        ' The trigger inserts one row for each updated InvoiceHeader row whose StaID is not null
        ' and differs from that order's latest status by DateTimeStamp, or that has no status
        ' logged yet. For example, if order 7 last logged status 3, setting StaID to 3 adds
        ' nothing, and setting it to 5 adds (7, 5) with the current time from the column default.
        If Not (Triggers.Contains("trgInsertRepairOrderStatus")) Then

            Dim sql As String = String.Empty
            sql &= "             CREATE TRIGGER [dbo].[trgInsertRepairOrderStatus] ON [dbo].InvoiceHeader"
            sql &= "             AFTER UPDATE"
            sql &= "             AS "
            sql &= "             BEGIN"
            sql &= "              	IF UPDATE([StaID]) "
            sql &= "              	DECLARE @RepairOrderID int"
            sql &= "              	DECLARE @StatusID int"
            sql &= "              	DECLARE @PrevStatusID int"
            sql &= "              	SELECT @RepairOrderID = i.ID FROM inserted i"
            sql &= "              	SELECT @StatusID = i.StaID FROM inserted i"
            sql &= "              	SELECT TOP 1 @PrevStatusID = StatusID"
            sql &= "                 FROM dbo.[BOT_RepairOrderStatus] "
            sql &= " 				WHERE dbo.[BOT_RepairOrderStatus].[RepairOrderID] = @RepairOrderID"
            sql &= "                 ORDER BY DateTimeStamp DESC"
            sql &= "              	INSERT INTO dbo.[BOT_RepairOrderStatus] (RepairOrderID, StatusID)"
            sql &= "              	SELECT h.ID, h.StaID "
            sql &= " 				FROM dbo.InvoiceHeader h INNER JOIN inserted i ON h.ID = i.ID"
            ' OUTER APPLY gets the latest logged status for each row separately, so a multi-row
            ' update is handled row by row. An order with no history gets a null p.StatusID, which
            ' the WHERE clause treats as changed.
            sql &= " 				OUTER APPLY (SELECT TOP 1 r.StatusID FROM dbo.[BOT_RepairOrderStatus] r"
            sql &= " 					WHERE r.[RepairOrderID] = h.ID ORDER BY r.DateTimeStamp DESC) p"
            sql &= "                 WHERE h.StaID IS NOT NULL"
            sql &= " 					AND (h.StaID <> p.StatusID OR p.StatusID IS NULL) "
            sql &= "             END"
            ' Any exception from creating the trigger is discarded. A failed creation leaves the
            ' trigger absent, so it is tried again on the next call.
            Try
                _DatabaseConnection.Execute(sql)

            Catch ex As Exception

            End Try

        End If

        ' This table must exist before trgInsertRepairOrderPhase, created next, which inserts into
        ' it.
        If Not (Tables.Contains("BOT_RepairOrderPhase")) Then

            Dim sql As String = String.Empty

            sql &= "                 CREATE TABLE [dbo].[BOT_RepairOrderPhase]("
            sql &= "             	[RepairOrderID] [int] NULL,"
            sql &= "             	[InvType] varchar(1) NULL,"
            sql &= "             	[DateTimeStamp] [datetime] NULL"
            sql &= "             ) ON [PRIMARY]"
            sql &= "              ALTER TABLE [dbo].[BOT_RepairOrderPhase] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sql)
        End If

        If Not (Triggers.Contains("trgInsertRepairOrderPhase")) Then

            Dim sql As String = String.Empty
            sql &= " CREATE TRIGGER [dbo].[trgInsertRepairOrderPhase] ON [dbo].[InvoiceHeader]"
            sql &= " AFTER UPDATE"
            sql &= " AS "
            sql &= " BEGIN"
            sql &= " IF UPDATE([InvType]) "
            sql &= " 	DECLARE @RepairOrderID int"
            sql &= " 	DECLARE @InvType varchar(1) "
            sql &= " 	SELECT @RepairOrderID = i.ID, @InvType = i.InvType  FROM inserted i"
            sql &= " 	INSERT INTO [dbo].[BOT_RepairOrderPhase] (RepairOrderID, InvType, DateTimeStamp)"
            sql &= " 	SELECT InvoiceHeader.ID, InvoiceHeader.InvType, getdate()"
            sql &= " 	FROM dbo.InvoiceHeader INNER JOIN inserted i ON InvoiceHeader.ID = i.ID LEFT  JOIN"
            sql &= " 			dbo.[BOT_RepairOrderPhase] ON InvoiceHeader.ID = [BOT_RepairOrderPhase].RepairOrderID AND "
            sql &= " 					InvoiceHeader.InvType = [BOT_RepairOrderPhase].InvType"
            sql &= " 	WHERE [BOT_RepairOrderPhase].InvType IS NULL"
            sql &= " 	"
            sql &= " END"
            ' Like the status trigger, any exception here is discarded. Because the trigger is
            ' then still absent, the next call tries again.
            Try
                _DatabaseConnection.Execute(sql)

            Catch ex As Exception

            End Try
        End If

        ' Images are stored as text in an nvarchar(max) column. TEXTIMAGE_ON puts that large
        ' column on the PRIMARY filegroup. The three image tables that follow have the same layout
        ' and differ only in the ID they link to.
        If Not (Tables.Contains("BOT_Mobile_VehicleImage")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_VehicleImage]("
            sql &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[VehicleID] [int] NOT NULL,"
            sql &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            sql &= "    ImageUnique uniqueidentifier, "
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)

            ' The default fills DateTimeStamp with getdate() when an insert leaves it out.
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' Has the same shape as BOT_Mobile_VehicleImage, but rows link through LineItemID.
        If Not (Tables.Contains("BOT_Mobile_LineItemImage")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_LineItemImage]("
            sql &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[LineItemID] [int] NOT NULL,"
            sql &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            sql &= "    ImageUnique uniqueidentifier, "
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Has the same shape as the other image tables, but rows link through MPIDetailID, the
        ' identity column of BOT_Mobile_MPI_Detail.
        If Not (Tables.Contains("BOT_Mobile_MPIImage")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPIImage]("
            sql &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIDetailID] [int] NOT NULL,"
            sql &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            sql &= "    ImageUnique uniqueidentifier, "
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Has the same shape as the other image tables, but rows link through RepairOrderID.
        If Not (Tables.Contains("BOT_Mobile_SignatureImage")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_SignatureImage]("
            sql &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[RepairOrderID] [int] NOT NULL,"
            sql &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            sql &= "    ImageUnique uniqueidentifier, "
            sql &= " 	[DateTimeStamp] [datetime] NULL"
            sql &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' All columns are NOT NULL and no default is added for DateTimeStamp or IsComplete, so
        ' every insert must supply both.
        If Not (Tables.Contains("BOT_Mobile_TechWorksheet")) Then
            Dim sql As String = String.Empty

            sql &= "             CREATE TABLE [dbo].[BOT_Mobile_TechWorksheet]("
            sql &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= "                 [LineItemID] [int] NOT NULL,"
            sql &= "                 [IsComplete] [bit] NOT NULL,"
            sql &= "                 [DateTimeStamp] [datetime] NOT NULL"
            sql &= "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)
        End If

        ' Unlike most tables here, it declares an explicit clustered primary key on MPIID under a
        ' fixed constraint name. RepairNumber is nvarchar(20), the same width the version 2
        ' upgrade sets.
        If Not (Tables.Contains("BOT_Mobile_MPI_Header")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Header]("
            sql &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPITypeID] [int] NULL,"
            sql &= " 	[RepairNumber] [nvarchar](20) NULL,"
            sql &= " 	[RepairOrderId] [int] NULL,"
            sql &= " 	[CustID] [int] NULL,"
            sql &= " 	[VehicleID] [int] NULL,"
            sql &= " 	[Odometer] [int] NULL,"
            sql &= " 	[GreenTotal] [int] NULL,"
            sql &= " 	[YellowTotal] [int] NULL,"
            sql &= " 	[RedTotal] [int] NULL,"
            sql &= " 	[NoneTotal] [int] NULL,"
            sql &= " 	[TechnicianID] [int] NULL,"
            sql &= " 	[Technician] [nvarchar](200) NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NULL,"
            sql &= " 	ReportTitle nvarchar(200),"
            sql &= " 	InspectionStatus nvarchar(200),"
            sql &= " 	StartDateTime datetime,"
            sql &= " 	EndDateTime datetime,"
            sql &= " 	OrderRevisionID int,"
            sql &= " 	OrderTotalBeforeInspection money,"
            sql &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            sql &= " ("
            sql &= " 	[MPIID] ASC"
            sql &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)
        End If

        ' Rows carry an MPIID value matching BOT_Mobile_MPI_Header. No foreign key is declared, so
        ' the schema does not enforce that a matching header exists.
        If Not (Tables.Contains("BOT_Mobile_MPI_Detail")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_Mobile_MPI_Detail]("
            sql &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIID] [int] NULL,"
            sql &= " 	[Category] [nvarchar](255) NULL,"
            sql &= " 	[GroupName] [nvarchar](255) NULL,"
            sql &= " 	[MonthInterval] [int] NULL,"
            sql &= " 	[MileInterval] [int] NULL,"
            sql &= " 	[Description] [nvarchar](255) NULL,"
            sql &= " 	[LastMiles] [int] NULL,"
            sql &= " 	[LastDate] [datetime] NULL,"
            sql &= " 	[MilesPercent] [int] NULL,"
            sql &= " 	[DatePercent] [int] NULL,"
            sql &= " 	[FinalPercent] [int] NULL,"
            sql &= " 	[RecommendText] [nvarchar](2000) NULL,"
            sql &= " 	[Note] [nvarchar](1000) NULL,"
            sql &= " 	[Decision] [int] NULL,"
            sql &= " 	[CalculatedDecision] [int] NULL,"
            sql &= " 	 RecommendationID int,"
            sql &= " 	[MPIPointID] [int] NULL,"
            sql &= " 	[SequenceNo] [int] NULL,"
            sql &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            sql &= " ("
            sql &= " 	[MPIDetailID] ASC"
            sql &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)
        End If

        ' This table and the MPI tables after it declare no foreign keys. The links between them
        ' rest only on matching ID columns such as MPIHeaderID, MPIGroupID and MPIPointID.
        If Not (Tables.Contains("BOT_MPI_Header")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_Header]("
            sql &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            sql &= " 	[IsDeleted] [bit] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        ' SequenceNo is required and has no default, so inserts must give each group its position.
        If Not (Tables.Contains("BOT_MPI_Group")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_Group]("
            sql &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIHeaderID] [int] NOT NULL,"
            sql &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            sql &= " 	[SequenceNo] [int] NOT NULL,"
            sql &= " 	[IsDeleted] [bit] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If
        ' Here SequenceNo defaults to 0, unlike in BOT_MPI_Group. Rows inserted without it all
        ' share position 0.
        If Not (Tables.Contains("BOT_MPI_GroupPoint")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_GroupPoint]("
            sql &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIGroupID] [int] NOT NULL,"
            sql &= " 	[MPIPointID] [int] NOT NULL,"
            sql &= " 	[SequenceNo] [int] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")

        End If
        ' The two interval columns default to 0 and IsDeleted to 0, so a point inserted with only
        ' its description and timestamp gets zero intervals and is not deleted. DateTimeStamp also
        ' gets a getdate() default below.
        If Not (Tables.Contains("BOT_MPI_Point")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_Point]("
            sql &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[Description] [nvarchar](255) NOT NULL,"
            sql &= " 	[MonthInterval] [int] NOT NULL,"
            sql &= " 	[MileInterval] [int] NOT NULL,"
            sql &= " 	[CategoryID] [int] NULL,"
            sql &= " 	[IsDeleted] [bit] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        ' Both default flags start at 0, so a canned item is neither a yellow nor a red default
        ' unless the insert says so.
        If Not (Tables.Contains("BOT_MPI_PointCannedItem")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedItem]("
            sql &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIPointID] [int] NOT NULL,"
            sql &= " 	[CannedItemType] [int] NOT NULL,"
            sql &= " 	[Title] [nvarchar](200) NOT NULL,"
            sql &= " 	[Description] [nvarchar](2000) NOT NULL,"
            sql &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            sql &= " 	[IsDefaultRed] [bit] NOT NULL,"
            sql &= " 	[IsDeleted] [bit] NOT NULL,"
            sql &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)

            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [dbo].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")

        End If

        ' This table only pairs a point with a canned job. No uniqueness is declared, so the same
        ' pair can be stored more than once.
        If Not (Tables.Contains("BOT_MPI_PointCannedJob")) Then
            Dim sql As String = String.Empty
            sql &= " CREATE TABLE [dbo].[BOT_MPI_PointCannedJob]("
            sql &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= " 	[MPIPointID] [int] NOT NULL,"
            sql &= " 	[CannedJobId] [int] NOT NULL"
            sql &= " ) ON [PRIMARY]"

            _DatabaseConnection.Execute(sql)

        End If

        ' A new version table is seeded with 1, so a new database and one that had no version
        ' table both start the upgrade chain at its first step.
        If Not Tables.Contains("BOT_DbVersion") Then
            _DatabaseConnection.Execute("CREATE TABLE  dbo.BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  dbo.BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' The blocks below run in ascending order, each one checking the number left by the
        ' previous block. A database at 1 therefore goes through both steps in one call and ends
        ' at 3, while one already at 3 skips them. Each step saves its new number right away
        ' through UpdateBotDbVersion.
        Dim VersionNumber As Integer = GetBotDbVersion()
        If VersionNumber = 1 Then
            ' Updates executed when VersionNumber = 1 should be executed here
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl nvarchar(500) ")

            VersionNumber += 1
            UpdateBotDbVersion(VersionNumber)
        End If

        If VersionNumber = 2 Then
            ' Any error from the column change is discarded, and the version advances to 3 either
            ' way, so this step is never tried again.
            Try
                _DatabaseConnection.Execute("ALTER TABLE BOT_Mobile_MPI_Header ALTER COLUMN RepairNumber nvarchar(20); ")
            Catch ex As Exception

            End Try

            VersionNumber += 1
            UpdateBotDbVersion(VersionNumber)
        End If

        ' The welcome message is inserted only in the call that created BOT_Text_Transaction, so
        ' each database gets it once. A later run, with the table already present, does not add it
        ' again.
        If IsAnyTextMessageTableNew Then
            InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
        End If
    End Sub



End Class
