' Brings a shop-management SQL Server database up to the schema this class works with, and records
' which optional features the database already supports. CheckDatabaseTables overrides the
' ShopManagement base. It reads the table, trigger and function names once, at the start, and
' every later existence test uses these snapshots, so a table created during the call still looks
' missing to checks later in the same call. It creates missing tables, default constraints,
' triggers and SQL functions, then runs numbered upgrade steps from the version stored in
' SM.BOT_DbVersion. When the new MPI tables were just created beside the older report tables, it
' copies the old rows into them at the end.
Imports System.Dynamic
Imports System.Web.Script.Serialization
Imports System.Xml
Imports EvdaTo.Shared
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.DotNetBar.Charts
Imports DevComponents.UI.Schedule
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports System.IO

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement


    ''' <summary>
    ''' Steps run in a fixed order: feature probes, table creation, version upgrades, the sample
    ''' message, triggers, JSON functions, then the report conversion. Each creation is guarded by a
    ''' name test, each upgrade by the stored version, and the sample message and the conversion by
    ''' flags set in this call. A later call therefore retries only what is still missing.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        'This should alter the database adding in tables and procedures for scheduling
        Dim boolUAMDelete As Boolean
        ' Raised only when the text transaction table is created in this call, so the sample
        ' inbound message further down goes only into a brand-new table.
        Dim bNewTextMessageDb As Boolean

        ' Names come back without their schema and cover every schema, so a same-named table
        ' outside SM also counts as present. List(Of String).Contains uses the default ordinal
        ' comparer, so these tests are case-sensitive except where a case-insensitive comparer is
        ' passed explicitly.
        Dim colTableNames As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME  FROM information_schema.tables WHERE TABLE_TYPE='BASE TABLE' ")
        ' Read once here. A trigger whose creation failed and was swallowed on an earlier call is
        ' absent from this list and is therefore tried again on the next call.
        Dim colTriggerNames As List(Of String) = _DatabaseConnection.FillList(" SELECT [name] FROM [sys].[triggers]  ")
        ' Matches every module-backed object whose type description contains "function", whether
        ' scalar or table-valued. The two JSON helpers below are created only when their names are
        ' absent from this list.
        Dim colFunctionNames As List(Of String) = _DatabaseConnection.FillList(" SELECT name FROM sys.sql_modules m INNER JOIN sys.objects o ON m.object_id=o.object_id WHERE type_desc like '%function%' ORDER BY Name")

        ' The scheduler table's presence sets the enhanced-scheduler flag. The flag is only ever
        ' set to True here and never cleared, so it keeps its prior value when the table is
        ' absent.
        If colTableNames.Contains("ScheduleCannedJob") Then
            _IsEnhancedScheduler = True
            ' The CONFIRMED status is inserted only when no active row with that description
            ' exists, so repeated calls add no duplicates. An inactive CONFIRMED row does not
            ' count, and a new active row is added beside it.
            Dim dtConfirmed As DataTable = _DatabaseConnection.FillDataTable("SELECT StatusID FROM SM.ScheduleStatus WHERE Description = 'CONFIRMED' AND IsActive = 1")
            If dtConfirmed.Rows.Count = 0 Then
                _DatabaseConnection.Execute("INSERT INTO SM.ScheduleStatus (Type, Code, Description, IsActive) VALUES (0, 'CONFIRMED', 'Confirmed', 1) ")
            End If
        End If

        ' Like the scheduler flag, the inspection flag is only raised here and never lowered.
        If colTableNames.Contains("Inspection") Then
            _IsNativeInspection = True
        End If


        'check for signature capture columns 
        Dim sqlSignature As String = String.Empty
        ' The batch returns a single 1 or 0 instead of a row set, so Scalar gets exactly one
        ' value. Object_ID yields NULL when SM.Payment itself is absent, which makes EXISTS false
        ' and the result 0.
        sqlSignature &= "  IF EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'VerificationData' AND Object_ID = Object_ID(N'SM.Payment'))"
        sqlSignature &= " 	BEGIN"
        sqlSignature &= " 		SELECT 1"
        sqlSignature &= " 	END"
        sqlSignature &= " ELSE"
        sqlSignature &= " 	BEGIN"
        sqlSignature &= " 		SELECT 0"
        sqlSignature &= " 	END"
        ' CBool turns the scalar 1 or 0 into True or False. Unlike the two flags above, this one
        ' is assigned on every call, so it drops back to False when the column is missing.
        _IsNativeSignatureCapture = CBool(_DatabaseConnection.Scalar(sqlSignature))

        Dim sqlPhoneNumberNote As String = String.Empty
        ' Same 1-or-0 probe, here for a Note column on SM.PhoneNum. The result is assigned
        ' outright, so the phone-number-note flag always mirrors the column's current presence.
        sqlPhoneNumberNote &= "  IF EXISTS(SELECT 1 FROM sys.columns WHERE Name = N'Note' AND Object_ID = Object_ID(N'SM.PhoneNum'))"
        sqlPhoneNumberNote &= " 	BEGIN"
        sqlPhoneNumberNote &= " 		SELECT 1"
        sqlPhoneNumberNote &= " 	END"
        sqlPhoneNumberNote &= " ELSE"
        sqlPhoneNumberNote &= " 	BEGIN"
        sqlPhoneNumberNote &= " 		SELECT 0"
        sqlPhoneNumberNote &= " 	END"
        _IsPhoneNumberNote = CBool(_DatabaseConnection.Scalar(sqlPhoneNumberNote))
        'Find new tables added after the schedule method was developed 

        If Not colTableNames.Contains("BOT_Text_Transaction") Then
            ' Base layout of the message log. MediaUrl arrives later through the step run at
            ' stored version 2. CustName is already listed here, so the step at stored version 4
            ' that adds it again fails on new databases and its Catch absorbs the error.
            Dim sqlText As String = String.Empty
            sqlText &= " CREATE TABLE [SM].[BOT_Text_Transaction]("
            sqlText &= " 	[PhoneNum] [nvarchar](255) NULL,"
            sqlText &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sqlText &= " 	[TimeSent] [datetime] NULL,"
            sqlText &= " 	[Direction] [nvarchar](20) NULL,"
            sqlText &= " 	[CustID] [int] NULL,"
            sqlText &= " 	[MsgGuid] [nvarchar](255) NULL,"
            sqlText &= " 	[CustName] [nvarchar](255) NULL"
            sqlText &= " ) "
            _DatabaseConnection.Execute(sqlText)
            ' Only records that the table is new. The sample row itself is written after the
            ' version steps, once the table has every column those steps add.
            bNewTextMessageDb = True
        End If

        If Not colTableNames.Contains("BOT_Mobile_TeamChat") Then
            Dim sqlTeamChat As String = String.Empty
            sqlTeamChat &= " CREATE TABLE [SM].[BOT_Mobile_TeamChat]("
            sqlTeamChat &= " 	[TeamChatID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTeamChat &= " 	[SentFromUserID] [int] NULL,"
            sqlTeamChat &= " 	[SentToUserID] [int] NULL,"
            sqlTeamChat &= " 	[MessageText] [nvarchar](2000) NULL,"
            sqlTeamChat &= " 	[ImageUnique] [uniqueidentifier] NULL,"
            sqlTeamChat &= " 	[DateTimeStamp] [datetime] NULL,"
            sqlTeamChat &= " 	[IsDeleted] [bit] NULL"
            sqlTeamChat &= " )"
            ' Both ALTER statements travel in the same batch as the CREATE TABLE. Their defaults
            ' fill DateTimeStamp with server time and IsDeleted with 0 whenever an insert omits
            ' them.
            sqlTeamChat &= " ALTER TABLE [SM].[BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]"
            sqlTeamChat &= " ALTER TABLE [SM].[BOT_Mobile_TeamChat] ADD  CONSTRAINT [DF_BOT_Mobile_TeamChat_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]"
            _DatabaseConnection.Execute(sqlTeamChat)
        End If

        If Not colTableNames.Contains("BOT_Text_Template") Then
            ' Default templates are seeded only immediately after the table is created. Templates
            ' a user deletes later are therefore not restored on the next call.
            _DatabaseConnection.Execute(" CREATE TABLE SM.BOT_Text_Template (TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(1000), TemplateShow int)")
            CreateTextMessageTemplateDefaults()
        End If

        If Not colTableNames.Contains("BOT_LSP_BlackOut") Then
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_LSP_BlackOut(BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime)")
            'Put all of the National holiday days in 
            Dim sqlHoliday As String = String.Empty
            ' The whole holiday list goes in one batch, one INSERT line per date between BEGIN
            ' TRANSACTION and COMMIT TRANSACTION, so it takes a single round trip. An empty list
            ' sends just the two transaction statements.
            sqlHoliday &= "BEGIN TRANSACTION" & Environment.NewLine
            For Each holidayItem As Date In Utilities.HolidayList()
                ' Each date is written as eight-digit yyyyMMdd under the invariant culture, a form
                ' SQL Server reads the same under every language and date-format setting. Month 3,
                ' day 9 becomes the four-digit year followed by 0309.
                sqlHoliday &= String.Format(" INSERT INTO SM.BOT_LSP_BlackOut (BlackOutDate) VALUES ('{0}')", holidayItem.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)) & Environment.NewLine
            Next
            sqlHoliday &= "COMMIT TRANSACTION"
            _DatabaseConnection.Execute(sqlHoliday)
        End If

        If Not colTableNames.Contains("BOT_LSP_AutoPrint") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_LSP_AutoPrint]("
            sqlTable &= " 	[AutoPrintID] [int] IDENTITY(1,1) ,"
            sqlTable &= " 	[PrintType] [int] NOT NULL,"
            sqlTable &= " 	[VehicleID] [int] ,"
            sqlTable &= " 	[CurrentMiles] [int]  ,"
            sqlTable &= " 	[SelectedInterval] [int]  ,"
            sqlTable &= " 	[ComputerName] [nvarchar](50)  ,"
            sqlTable &= " 	[DateTimeStamp] [datetime]  ,"
            ' StickerData is in the fresh layout, so the ALTER that adds it in the stored version
            ' 4 step fails on new databases and is caught.
            sqlTable &= " 	[StickerData] [nvarchar](2000)  "
            sqlTable &= " )"
            ' This default is created together with the table. The stored version 4 step tries to
            ' add a constraint of the same name again, and its Try block absorbs the error raised
            ' when the constraint already exists.
            sqlTable &= " ALTER TABLE [SM].[BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp] "
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_LSP_AdvSched") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE  [SM].[BOT_LSP_AdvSched]("
            sqlTable &= " 	[AdvSchedId] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[Rank] [int] NOT NULL,"
            sqlTable &= " 	[CannedJobId] [int] NULL,"
            sqlTable &= " 	[AutoAddRec] [bit] NULL,"
            sqlTable &= " 	[RecText] [nvarchar](1000) NULL,"
            sqlTable &= " 	[DeleteOldRec] [bit] NULL,"
            sqlTable &= " 	[AutoAddAppt] [bit] NULL,"
            sqlTable &= " 	[ApptLaborHrs] [decimal](5, 2) NULL,"
            sqlTable &= " 	[OdoInterval] [int] NULL,"
            sqlTable &= " 	[DaysInterval] [int] NULL,"
            sqlTable &= " 	[DaysIntervalUoM] [nvarchar](1) NULL"
            sqlTable &= " )  "

            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_LSP_Selection") Then
            ' OilType is added by the stored version 1 step and OilViscosity by the stored version
            ' 4 step. Both columns therefore reach new and older databases through the same path.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_LSP_Selection(SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime)")
        End If

        'Create for Dallalix Bonus 
        If Not colTableNames.Contains("BOT_Report_DallalixCommission", StringComparer.CurrentCultureIgnoreCase) Then
            ' This test and the coupons test below pass a case-insensitive comparer, which selects
            ' the LINQ Contains overload. The coupons table is created as Bot_Report_Coupons, and
            ' only a case-insensitive test recognises that spelling on later calls.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_Report_DallalixCommission (EmployeeID int, CommissionPercent decimal(5,2))")
        End If
        If Not colTableNames.Contains("BOT_Report_Coupons", StringComparer.CurrentCultureIgnoreCase) Then
            _DatabaseConnection.Execute("CREATE TABLE SM.Bot_Report_Coupons (CouponID  int PRIMARY KEY IDENTITY, CategoryID int, CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255))")
        End If

        If Not colTableNames.Contains("BOT_Report_Workflow") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Report_Workflow]("
            sqlTable &= " 	[WorkflowID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[RepairOrderID] [int] NULL,"
            sqlTable &= " 	[SequenceNumber] [int] NULL"
            sqlTable &= " ) "
            _DatabaseConnection.Execute(sqlTable)
        End If

        ' The four image tables (vehicle, line item, MPI detail, signature) share one shape: an
        ' identity key, an owning id, the image as nvarchar(max), an ImageUnique GUID and a
        ' server-time default on DateTimeStamp. TEXTIMAGE_ON puts the large-value storage on the
        ' PRIMARY filegroup. The first three gain IsVideo in the stored version 3 step.
        If Not colTableNames.Contains("BOT_Mobile_VehicleImage") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_VehicleImage]("
            sqlTable &= " 	[VehicleImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[VehicleID] [int] NOT NULL,"
            sqlTable &= " 	[VehicleImage] [nvarchar](max) NOT NULL,"
            sqlTable &= "    ImageUnique uniqueidentifier, "
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_VehicleImage] ADD  CONSTRAINT [DF_BOT_Mobile_VehicleImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Mobile_LineItemImage") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_LineItemImage]("
            sqlTable &= " 	[LineItemImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[LineItemID] [int] NOT NULL,"
            sqlTable &= " 	[LineItemImage] [nvarchar](max) NOT NULL,"
            sqlTable &= "    ImageUnique uniqueidentifier, "
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_LineItemImage] ADD  CONSTRAINT [DF_BOT_Mobile_LineItemImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Mobile_MPIImage") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_MPIImage]("
            sqlTable &= " 	[MPIImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIDetailID] [int] NOT NULL,"
            sqlTable &= " 	[MPIImage] [nvarchar](max) NOT NULL,"
            sqlTable &= "    ImageUnique uniqueidentifier, "
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_MPIImage] ADD  CONSTRAINT [DF_BOT_Mobile_MPIImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Mobile_SignatureImage") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_SignatureImage]("
            sqlTable &= " 	[SignatureImageID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[RepairOrderID] [int] NOT NULL,"
            sqlTable &= " 	[SignatureImage] [nvarchar](max) NOT NULL,"
            sqlTable &= "    ImageUnique uniqueidentifier, "
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Mobile_SignatureImage] ADD  CONSTRAINT [DF_BOT_Mobile_SignatureImage_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Mobile_TechWorksheet") Then
            Dim sql As String = String.Empty
            ' All four columns are NOT NULL with no defaults, so every insert must supply
            ' LineItemID, IsComplete and DateTimeStamp explicitly.
            sql &= "             CREATE TABLE [SM].[BOT_Mobile_TechWorksheet]("
            sql &= "                 [TechWorksheetID] [int] IDENTITY(1,1) NOT NULL,"
            sql &= "                 [LineItemID] [int] NOT NULL,"
            sql &= "                 [IsComplete] [bit] NOT NULL,"
            sql &= "                 [DateTimeStamp] [datetime] NOT NULL"
            sql &= "             ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sql)
        End If

        If Not colTableNames.Contains("BOT_Mobile_MPI_Header") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_MPI_Header]("
            sqlTable &= " 	[MPIID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPITypeID] [int] NULL,"
            sqlTable &= " 	[RepairNumber] [int] NULL,"
            sqlTable &= " 	[RepairOrderId] [int] NULL,"
            sqlTable &= " 	[CustID] [int] NULL,"
            sqlTable &= " 	[VehicleID] [int] NULL,"
            sqlTable &= " 	[Odometer] [int] NULL,"
            sqlTable &= " 	[GreenTotal] [int] NULL,"
            sqlTable &= " 	[YellowTotal] [int] NULL,"
            sqlTable &= " 	[RedTotal] [int] NULL,"
            sqlTable &= " 	[NoneTotal] [int] NULL,"
            sqlTable &= " 	[TechnicianID] [int] NULL,"
            sqlTable &= " 	[Technician] [nvarchar](200) NULL,"
            ' OrderTotalBeforeInspection is already in this layout, so on new databases the first
            ' ALTER of the stored version 4 step fails and is swallowed. ReportTitle,
            ' InspectionStatus, the start and end times and OrderRevisionID still arrive through
            ' that step's second ALTER.
            sqlTable &= " 	OrderTotalBeforeInspection money,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL,"
            sqlTable &= "  CONSTRAINT [PK__BOT_Mobile_MPI_H__0F0FA742] PRIMARY KEY CLUSTERED "
            sqlTable &= " ("
            sqlTable &= " 	[MPIID] ASC"
            sqlTable &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_Mobile_MPI_Detail") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Mobile_MPI_Detail]("
            sqlTable &= " 	[MPIDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIID] [int] NULL,"
            sqlTable &= " 	[Category] [nvarchar](255) NULL,"
            sqlTable &= " 	[GroupName] [nvarchar](255) NULL,"
            sqlTable &= " 	[MonthInterval] [int] NULL,"
            sqlTable &= " 	[MileInterval] [int] NULL,"
            sqlTable &= " 	[Description] [nvarchar](255) NULL,"
            sqlTable &= " 	[LastMiles] [int] NULL,"
            sqlTable &= " 	[LastDate] [datetime] NULL,"
            sqlTable &= " 	[MilesPercent] [int] NULL,"
            sqlTable &= " 	[DatePercent] [int] NULL,"
            sqlTable &= " 	[FinalPercent] [int] NULL,"
            sqlTable &= " 	[RecommendText] [nvarchar](2000) NULL,"
            sqlTable &= " 	[Note] [nvarchar](1000) NULL,"
            sqlTable &= " 	[Decision] [int] NULL,"
            sqlTable &= " 	[CalculatedDecision] [int] NULL,"
            ' RecommendationID is in the fresh layout, so the later ALTER that adds it is caught
            ' on new databases. MPIPointID and SequenceNo come only from the stored version 4
            ' step.
            sqlTable &= " 	 RecommendationID int,"
            sqlTable &= "  CONSTRAINT [PK__BOT_Mobile_MPI_D__10F7EFB4] PRIMARY KEY CLUSTERED "
            sqlTable &= " ("
            sqlTable &= " 	[MPIDetailID] ASC"
            sqlTable &= " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_MPI_Header") Then
            ' Checked before the new header table exists. Because the flag also needs
            ' BOT_MPI_Header to be missing, the old-report conversion can run only on the call
            ' that creates that table.
            If colTableNames.Contains("BOT_Report_Category") Then
                boolUAMDelete = True
            End If
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_Header]("
            sqlTable &= " 	[MPIHeaderID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[ReportTitle] [nvarchar](200) NOT NULL,"
            sqlTable &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            ' The conversion below inserts a header with only a title, and these two defaults fill
            ' the NOT NULL IsDeleted and DateTimeStamp columns.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Header] ADD  CONSTRAINT [DF_BOT_MPI_Header_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_MPI_Group") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_Group]("
            sqlTable &= " 	[MPIGroupID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIHeaderID] [int] NOT NULL,"
            sqlTable &= " 	[GroupName] [nvarchar](255) NOT NULL,"
            sqlTable &= " 	[SequenceNo] [int] NOT NULL,"
            sqlTable &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            ' The conversion inserts MPIHeaderID, GroupName and SequenceNo. IsDeleted and
            ' DateTimeStamp come from these two defaults.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Group] ADD  CONSTRAINT [DF_BOT_MPI_Group_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_MPI_GroupPoint") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_GroupPoint]("
            sqlTable &= " 	[MPIGroupPointID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIGroupID] [int] NOT NULL,"
            sqlTable &= " 	[MPIPointID] [int] NOT NULL,"
            sqlTable &= " 	[SequenceNo] [int] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            ' SequenceNo is NOT NULL. This default lets the conversion insert group-point links
            ' without a sequence; its cursor numbers them afterwards.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_GroupPoint] ADD  CONSTRAINT [DF_Table_5_SequenceNo]  DEFAULT ((0)) FOR [SequenceNo]")
        End If

        If Not colTableNames.Contains("BOT_MPI_Point") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_Point]("
            sqlTable &= " 	[MPIPointID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[Description] [nvarchar](255) NOT NULL,"
            sqlTable &= " 	[MonthInterval] [int] NOT NULL,"
            sqlTable &= " 	[MileInterval] [int] NOT NULL,"
            sqlTable &= " 	[CategoryID] [int] NULL,"
            sqlTable &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            ' The conversion supplies both intervals from the old rows. Only IsDeleted and
            ' DateTimeStamp take their defaults there.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MonthInterval]  DEFAULT ((0)) FOR [MonthInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_MileInterval]  DEFAULT ((0)) FOR [MileInterval]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_Point] ADD  CONSTRAINT [DF_BOT_MPI_Point_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_MPI_PointCannedItem") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_PointCannedItem]("
            sqlTable &= " 	[MPIPointCannedItemID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIPointID] [int] NOT NULL,"
            sqlTable &= " 	[CannedItemType] [int] NOT NULL,"
            sqlTable &= " 	[Title] [nvarchar](200) NOT NULL,"
            sqlTable &= " 	[Description] [nvarchar](2000) NOT NULL,"
            sqlTable &= " 	[IsDefaultYellow] [bit] NOT NULL,"
            sqlTable &= " 	[IsDefaultRed] [bit] NOT NULL,"
            sqlTable &= " 	[IsDeleted] [bit] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            ' The conversion inserts only MPIPointID, Title, Description and CannedItemType. These
            ' four defaults fill the two default-colour flags, IsDeleted and DateTimeStamp.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultYellow]  DEFAULT ((0)) FOR [IsDefaultYellow]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDefaultRed]  DEFAULT ((0)) FOR [IsDefaultRed]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_MPI_PointCannedItem] ADD  CONSTRAINT [DF_BOT_MPI_PointCannedItem_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_MPI_PointCannedJob") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_MPI_PointCannedJob]("
            sqlTable &= " 	[MPIPointCannedJobID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[MPIPointID] [int] NOT NULL,"
            sqlTable &= " 	[CannedJobId] [int] NOT NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_Kiosk_Joblist") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Kiosk_Joblist]("
            sqlTable &= " 	[JobId] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[CannedJobId] [int] NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
            sqlTable = String.Empty
            ' Seeds the kiosk list with up to ten canned jobs, ranked by how many line items
            ' reference them on repair orders in phases 6 or 7 posted after the fixed cutoff. Jobs
            ' with an empty description and line items without a category are skipped. This runs
            ' only when the table is created, so later activity does not change the list, and
            ' fewer than ten rows result when fewer jobs qualify.
            sqlTable &= "         INSERT INTO SM.BOT_Kiosk_Joblist (CannedJobId)"
            sqlTable &= " 		SELECT TOP 10 LI.CannedJobId"
            sqlTable &= " 		FROM SM.RepairOrder RO"
            sqlTable &= " 		INNER JOIN SM.RepairOrderLineItemSequence ROLIS ON ROLIS.RepairOrderId = RO.RepairOrderId"
            sqlTable &= " 		INNER JOIN SM.LineItem LI ON LI.LineItemId = ROLIS.LineItemId"
            sqlTable &= " 		INNER JOIN SM.CannedJob CJ ON CJ.CannedJobId = LI.CannedJobId"
            sqlTable &= " 		WHERE LI.CategoryId IS NOT NULL"
            sqlTable &= " 		  AND RO.RepairOrderPhaseId IN (6,7)"
            sqlTable &= " 		  AND RO.DatePosted > '20010101'"
            sqlTable &= " 		  AND CJ.[Description] !=''"
            sqlTable &= " 		GROUP BY LI.CannedJobId, CJ.[Description]"
            sqlTable &= " 		ORDER BY Count(CJ.CannedJobId) DESC"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_Kiosk_Weather_Hist") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Kiosk_Weather_Hist]("
            sqlTable &= " 	[Entry_ID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[Temp] [float] NOT NULL,"
            sqlTable &= " 	[Precipitation] [nvarchar](20) NULL,"
            sqlTable &= " 	[Condition] [nvarchar](50) NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_Kiosk_Upsell_Jobs") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Kiosk_Upsell_Jobs]("
            sqlTable &= " 	[ID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[Title] [nvarchar](30) NOT NULL,"
            ' KEY is a reserved word in T-SQL, so statements touching this column have to bracket
            ' it as [Key].
            sqlTable &= " 	[Key] [nvarchar](30) NOT NULL,"
            sqlTable &= " 	[Description] [nvarchar](4000) NULL"
            sqlTable &= " ) ON [PRIMARY]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_Text_Queue") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= "  CREATE TABLE [SM].[BOT_Text_Queue]("
            sqlTable &= " 	[QueueID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[QueueTypeID] [int] NULL,"
            sqlTable &= " 	[CustID] [int] NOT NULL,"
            sqlTable &= " 	[CustName] [nvarchar](255) NULL,"
            sqlTable &= " 	[TextMessage] [nvarchar](2000) NULL,"
            sqlTable &= " 	[IsSent] [bit] NULL,"
            sqlTable &= " 	[IsDeleted] [bit] NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " )  "
            _DatabaseConnection.Execute(sqlTable)
            ' With these defaults a freshly queued row is unsent, not deleted and stamped with
            ' server time. An insert need only give CustID and the message fields.
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_Table_1_IsSent]  DEFAULT ((0)) FOR [IsSent]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_IsDeleted]  DEFAULT ((0)) FOR [IsDeleted]")
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_Queue] ADD  CONSTRAINT [DF_BOT_Text_Queue_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Text_ReviewDetail") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Text_ReviewDetail]("
            sqlTable &= " 	[ReviewDetailID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[SourceID] [int] NULL,"
            sqlTable &= " 	[RatingValue] [int] NULL,"
            sqlTable &= " 	[Person] [nvarchar](255) NULL,"
            sqlTable &= " 	[CustomerID] [int] NULL,"
            sqlTable &= " 	[ReviewText] [nvarchar](4000) NULL,"
            sqlTable &= " 	[ReviewDate] [datetime] NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " ) "
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewDetail] ADD  CONSTRAINT [DF_BOT_Text_ReviewDetail_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Text_ReviewSummary") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Text_ReviewSummary]("
            sqlTable &= " 	[ReviewSummaryID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[SourceID] [int] NULL,"
            sqlTable &= " 	[AverageRating] [decimal](9, 2) NULL,"
            ' TotalRatings is NOT NULL with no default, so every summary insert must supply it.
            ' The log table below repeats this same layout.
            sqlTable &= " 	[TotalRatings] [int] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " )"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewSummary] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummary_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_Text_ReviewSummaryLog") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= " CREATE TABLE [SM].[BOT_Text_ReviewSummaryLog]("
            sqlTable &= " 	[ReviewSummaryLogID] [int] IDENTITY(1,1) NOT NULL,"
            sqlTable &= " 	[SourceID] [int] NULL,"
            sqlTable &= " 	[AverageRating] [decimal](9, 2) NULL,"
            sqlTable &= " 	[TotalRatings] [int] NOT NULL,"
            sqlTable &= " 	[DateTimeStamp] [datetime] NULL"
            sqlTable &= " )"
            _DatabaseConnection.Execute(sqlTable)
            _DatabaseConnection.Execute("ALTER TABLE [SM].[BOT_Text_ReviewSummaryLog] ADD  CONSTRAINT [DF_BOT_Text_ReviewSummaryLog_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]")
        End If

        If Not colTableNames.Contains("BOT_CallerID_Log") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= "  CREATE TABLE SM.BOT_CallerID_Log ("
            sqlTable &= "  LogID [int] IDENTITY(1,1), "
            sqlTable &= "  CallDate datetime, "
            sqlTable &= "  CallName nvarchar(150), "
            sqlTable &= "  PhoneNum nvarchar(50), "
            sqlTable &= "  CustID int, "
            sqlTable &= "  CallType nvarchar(10), "
            sqlTable &= "  CallDuration int, "
            sqlTable &= "  Rings int, "
            sqlTable &= "  LineNumber int"
            sqlTable &= "  )"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTableNames.Contains("BOT_DbVersion") Then
            ' The table starts at version 1, so the chain below runs every step on a new database.
            ' A database built before this table existed also starts at 1 and is taken through the
            ' same steps.
            _DatabaseConnection.Execute("CREATE TABLE SM.BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO SM.BOT_DbVersion (VersionNumber) VALUES (1)")
        End If
        ' Each block tests the variable already raised by the block before it, so several steps
        ' can run in one call. A stored version of 3 skips the first two blocks, runs the IsVideo
        ' step (3 to 4), the column step (4 to 5) and the soft-delete step (5 to 6). A stored
        ' version of 6 or more runs none of them.
        Dim botVersion As Integer = GetBotDbVersion()
        If botVersion = 1 Then
            'updates for db version 2
            _DatabaseConnection.Execute("ALTER TABLE SM.BOT_LSP_SELECTION Add OilType nvarchar(255) ")
            botVersion += 1
            ' The stored number is updated after each step rather than once at the end. A failure
            ' partway keeps the progress already made, and the next call resumes at the failed
            ' step.
            UpdateBotDbVersion(botVersion)
        End If

        If botVersion = 2 Then
            'updates for db version 3
            _DatabaseConnection.Execute("ALTER TABLE SM.BOT_Text_Transaction Add MediaUrl nvarchar(500) ")
            botVersion += 1
            UpdateBotDbVersion(botVersion)
        End If
        If botVersion = 3 Then
            ' These three statements run without Try, so any failure among them leaves the stored
            ' version at 3.
            _DatabaseConnection.Execute("ALTER TABLE SM.BOT_Mobile_MPIImage Add IsVideo bit ")
            _DatabaseConnection.Execute("ALTER TABLE SM.BOT_Mobile_LineItemImage Add IsVideo bit ")
            _DatabaseConnection.Execute("ALTER TABLE SM.BOT_Mobile_VehicleImage Add IsVideo bit ")
            botVersion += 1
            UpdateBotDbVersion(botVersion)
        End If
        If botVersion = 4 Then
            Dim sql As String = String.Empty
            ' Each ALTER in this step has its own Try with an empty Catch. One failing statement,
            ' typically because the fresh layout already has that column or constraint, does not
            ' stop the rest, and the version is raised to 5 whatever the outcomes.
            Try
                'updates for db version 5 11/06/2020
                sql = " ALTER TABLE SM.BOT_Mobile_MPI_Header"
                sql &= "         ADD OrderTotalBeforeInspection money"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try

            Try
                ' All five columns are added in one statement. If any one of them already exists,
                ' the whole statement fails and none are added.
                sql = " ALTER TABLE SM.BOT_Mobile_MPI_Header"
                sql &= "     ADD"
                sql &= "         ReportTitle nvarchar(200),"
                sql &= "         InspectionStatus nvarchar(200),"
                sql &= "         StartDateTime datetime,"
                sql &= "         EndDateTime datetime,"
                sql &= "         OrderRevisionID int"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try
            Try
                ' MPIPointID and SequenceNo are likewise added together or not at all.
                sql = " ALTER TABLE SM.BOT_Mobile_MPI_Detail ADD MPIPointID int, SequenceNo int"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try
            Try
                sql = " ALTER TABLE SM.BOT_Mobile_MPI_Detail ADD RecommendationID int"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try
            Try
                sql = " ALTER TABLE SM.BOT_LSP_AutoPrint ADD StickerData nvarchar(2000)"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try
            Try
                ' OilViscosity is absent from the fresh selection layout, so this ALTER succeeds
                ' on new databases as well.
                sql = " ALTER TABLE SM.BOT_LSP_Selection ADD OilViscosity nvarchar(255)"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try

            Try
                ' CustName is in the fresh transaction layout, so on new databases this fails and
                ' is caught.
                sql = " ALTER TABLE SM.BOT_Text_Transaction ADD CustName nvarchar(255)"
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try
            Try
                ' Where the AutoPrint table got this default when it was created, the ALTER fails
                ' on the existing constraint and is caught.
                sql = " ALTER TABLE SM.[BOT_LSP_AutoPrint] ADD  CONSTRAINT [DF_BOT_LSP_AutoPrint_DateTimeStamp]  DEFAULT (getdate()) FOR [DateTimeStamp]   "
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception

            End Try


            botVersion += 1
            UpdateBotDbVersion(botVersion)
        End If

        If botVersion = 5 Then
            'updates for db version 6  7/12/2022
            Dim sqlTable As String = String.Empty
            ' Soft-deletes canned items whose title and description are both empty strings by
            ' setting IsDeleted rather than removing the rows. Rows already marked deleted are
            ' left untouched.
            sqlTable &= " UPDATE  SM.BOT_MPI_PointCannedItem "
            sqlTable &= " SET IsDeleted = 1"
            sqlTable &= " where title = '' AND description = '' and isdeleted = 0"
            _DatabaseConnection.Execute(sqlTable)

            botVersion += 1
            UpdateBotDbVersion(botVersion)
        End If

        If bNewTextMessageDb = True Then
            ' Written only into a transaction table created in this call, after the version steps
            ' have added their columns to it.
            Dim SampleInboundItem As New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now(), Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty)
            InsertTextMessageTransaction(SampleInboundItem)
        End If

        If Not colTableNames.Contains("BOT_RepairOrderStatus") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= "    CREATE TABLE [SM].[BOT_RepairOrderStatus]("
            ' nvarchar(21) matches the length of the status variables declared in the trigger
            ' below.
            sqlTable &= "	[RepairOrderID] [int] NULL,"
            sqlTable &= "	[StatusDescription] [nvarchar](21) NULL,"
            sqlTable &= "	[DateTimeStamp] [datetime] NULL"
            sqlTable &= ") ON [PRIMARY]"
            sqlTable &= " ALTER TABLE [SM].[BOT_RepairOrderStatus] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTriggerNames.Contains("trgInsertRepairOrderStatus") Then
            Dim sql As String = String.Empty
            ' CREATE TRIGGER must be the first statement in its batch, so it is sent on its own,
            ' and any error is swallowed. The trigger logs one row per updated order whose new
            ' status is non-blank and differs from the most recently logged status for that order.
            sql &= "              CREATE TRIGGER [SM].[trgInsertRepairOrderStatus] ON [SM].[RepairOrder]"
            sql &= "              AFTER UPDATE"
            sql &= "              AS "
            sql &= "              BEGIN"
            sql &= " 				 IF UPDATE([StatusDescription]) "
            sql &= " 				 DECLARE @RepairOrderID int"
            sql &= " 				 DECLARE @StatusDescription nvarchar(21)"
            sql &= " 				 DECLARE @PrevStatusDescription nvarchar(21)"
            sql &= " 				   INSERT INTO [SM].[BOT_RepairOrderStatus] (RepairOrderID, StatusDescription)"
            sql &= " 				   SELECT RO.RepairOrderID, RO.StatusDescription FROM SM.RepairOrder RO"
            sql &= "              		INNER JOIN inserted i ON i.RepairOrderID = RO.RepairOrderID"
            sql &= "              		WHERE isNull(i.StatusDescription, '') <> ''"
            ' Example: an order last logged as WAITING and updated to WAITING adds nothing, while
            ' an update to READY adds one row. With no history the comparison is against the text
            ' BOT, so any non-blank status other than BOT is logged.
            sql &= "              		AND isNull(i.StatusDescription, '') <> ISNULL((SELECT TOP 1 ISNULL(S.StatusDescription, 'BOT')"
            sql &= "              		FROM [SM].[BOT_RepairOrderStatus] S WHERE S.RepairOrderID = i.RepairOrderID"
            sql &= "              		ORDER BY S.DateTimeStamp DESC), 'BOT')"
            sql &= "              END"
            Try
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception
            End Try
        End If

        If Not colTableNames.Contains("BOT_RepairOrderPhase") Then
            Dim sqlTable As String = String.Empty
            sqlTable &= "                 CREATE TABLE [SM].[BOT_RepairOrderPhase]("
            sqlTable &= "             	[RepairOrderID] [int] NULL,"
            sqlTable &= "             	[RepairOrderPhaseID] int NULL,"
            sqlTable &= "             	[DateTimeStamp] [datetime] NULL"
            sqlTable &= "             ) ON [PRIMARY]"
            sqlTable &= "              ALTER TABLE [SM].[BOT_RepairOrderPhase] ADD  DEFAULT (getdate()) FOR [DateTimeStamp]"
            _DatabaseConnection.Execute(sqlTable)
        End If

        If Not colTriggerNames.Contains("trgInsertRepairOrderPhase") Then
            Dim sql As String = String.Empty
            ' Sent alone for the same batch rule. The LEFT JOIN keeps only orders whose current
            ' phase has no row yet for that order, so each phase is recorded once per order. An
            ' order moving from phase 1 to 2 and back to 1 ends with rows for 1 and 2 only,
            ' provided phase 1 was logged earlier.
            sql &= " CREATE TRIGGER [SM].[trgInsertRepairOrderPhase] ON [SM].[RepairOrder]"
            sql &= " AFTER UPDATE"
            sql &= " AS "
            sql &= " BEGIN"
            sql &= " IF UPDATE([RepairOrderPhaseID]) "
            sql &= " 	DECLARE @RepairOrderID int"
            sql &= " 	DECLARE @RepairOrderPhaseID int "
            sql &= " 	SELECT @RepairOrderID = i.RepairOrderID, @RepairOrderPhaseID = i.RepairOrderPhaseID  FROM inserted i"
            sql &= " 	INSERT INTO [SM].[BOT_RepairOrderPhase] (RepairOrderID, RepairOrderPhaseID, DateTimeStamp)"
            sql &= " 	SELECT RepairOrder.RepairOrderID, RepairOrder.RepairOrderPhaseID, getdate()"
            sql &= " 	FROM SM.RepairOrder LEFT  JOIN"
            sql &= " 			SM.[BOT_RepairOrderPhase] ON RepairOrder.RepairOrderID = [BOT_RepairOrderPhase].RepairOrderID AND "
            sql &= " 					RepairOrder.RepairOrderPhaseID = [BOT_RepairOrderPhase].RepairOrderPhaseID"
            ' The filter reads every row of inserted, so a multi-row UPDATE logs each affected
            ' order whose current phase has not yet been recorded.
            sql &= " 	WHERE RepairOrder.RepairOrderID IN (SELECT i.RepairOrderID FROM inserted i)  AND [BOT_RepairOrderPhase].RepairOrderPhaseID IS NULL"
            sql &= " 	"
            sql &= " END"
            Try
                _DatabaseConnection.Execute(sql)
            Catch ex As Exception
            End Try
        End If

        ' Returns one value as a JSON token. NULL becomes the bare word null, text written as a
        ' plain JSON number that parses as a float goes out unquoted, and anything else is quoted,
        ' with control characters written as \u00XX escapes. Backslashes are doubled before
        ' quotes are escaped, so the backslash added before each quote is not doubled again; a"b\c
        ' becomes "a\"b\\c". Inside the VB literal, "" stands for one double quote in the SQL.
        If Not colFunctionNames.Contains("BOT_JsonEscape") Then
            Dim sqlFunction As String = "
                    CREATE FUNCTION [SM].[BOT_JsonEscape](@value nvarchar(max) )
	                    returns nvarchar(max)
	                    as begin
 
	                     if (@value is null) return 'null'
	                     if (TRY_PARSE( @value as float) is not null
	                         and @value not like '%[^0-9.eE+-]%'
	                         and @value not like '+%' and @value not like '-[^0-9]%' and @value not like '[.eE]%'
	                         and @value not like '0[0-9]%' and @value not like '-0[0-9]%'
	                         and @value not like '%.' and @value not like '%.[^0-9]%' and @value not like '%[^0-9].%') return @value

	                     set @value=replace(@value,'\','\\')
	                     set @value=replace(@value,'""','\""')

	                     declare @i int
	                     set @i=0
	                     while @i<32 begin
	                       set @value=replace(@value collate Latin1_General_BIN,nchar(@i),'\u00'+substring('0123456789abcdef',@i/16+1,1)+substring('0123456789abcdef',@i%16+1,1))
	                       set @i=@i+1
	                     end

	                     return '""'+@value+'""'
                    end
            "
            Try
                _DatabaseConnection.Execute(sqlFunction)

            Catch ex As Exception

            End Try
        End If


        If Not colFunctionNames.Contains("BOT_XmlToJson") Then
            ' Builds a JSON array with one object per top-level element of @XmlData. Each child
            ' element becomes a property: leaf text goes through BOT_JsonEscape, and a child with
            ' elements of its own is passed back into this function. Attributes are ignored.
            ' Example: <r><a>1</a><b>x</b></r> gives [ {"a":1,"b":"x"}], with a space before the
            ' brace, and <r><c><d>2</d></c></r> gives [ {"c":[ {"d":2}]}].
            Dim sqlFunction As String = "
                    CREATE FUNCTION [SM].[BOT_XmlToJson](@XmlData xml)
                    RETURNS nvarchar(max)
                    AS
                    BEGIN
                      declare @m nvarchar(max)
                      SELECT @m='['+Stuff
                      (
                         (SELECT theline from
                        (SELECT ','+' {'+Stuff
                           (
                                  (SELECT ',""'+coalesce(b.c.value('local-name(.)', 'NVARCHAR(255)'),'')+'"":'+
                                          case when b.c.value('count(*)','int')=0 
                                          then [SM].[BOT_JsonEscape](b.c.value('text()[1]','NVARCHAR(MAX)'))
                                          else SM.BOT_XmlToJson(b.c.query('.'))
                                          end
                                     from x.a.nodes('*') b(c)                                                                
                                     for xml path(''),TYPE).value('(./text())[1]','NVARCHAR(MAX)')
                                   ,1,1,'')+'}'
                              from @XmlData.nodes('/*') x(a)
                           ) JSON(theLine)
                           for xml path(''),TYPE).value('.','NVARCHAR(MAX)')
                          ,1,1,'')+']'
                       return @m
                    END
            "
            ' Created after BOT_JsonEscape, which it calls for every leaf value. FOR XML PATH('')
            ' with TYPE and .value joins the per-row strings into one, and STUFF(...,1,1,'')
            ' strips the leading comma each row carries.
            Try
                _DatabaseConnection.Execute(sqlFunction)

            Catch ex As Exception

            End Try
        End If


        'Convert old BOT_Report* to BOT_MPI* tables 
        If boolUAMDelete Then
            ' Conversion, first batch. One header is titled from the row that TOP 1 picks in
            ' BOT_Report_CategoryInterval, and SCOPE_IDENTITY captures its id within the same
            ' batch so the groups can reference it. If that table is empty, no header is inserted,
            ' the id is NULL, and the group insert fails on its NOT NULL MPIHeaderID.
            Dim sql As String = String.Empty
            sql &= " DECLARE @MPIHeaderID int"
            ' CREATE HEADER
            sql &= " ---- CREATE HEADER"
            sql &= " INSERT INTO SM.BOT_MPI_Header(ReportTitle)"
            sql &= " SELECT TOP 1 ReportTitle FROM SM.BOT_Report_CategoryInterval"
            sql &= " SET @MPIHeaderID = (SELECT SCOPE_IDENTITY())"
            ' CREATE GROUPS
            sql &= " ---- CREATE GROUPS"
            sql &= " CREATE TABLE #tmpGroups("
            sql &= " 	GroupName nvarchar(255)"
            sql &= " )"

            sql &= " INSERT INTO #tmpGroups (GroupName)"
            sql &= " SELECT DISTINCT GroupName"
            sql &= " FROM SM.BOT_Report_Category"
            sql &= " ORDER BY GroupName"

            sql &= " INSERT INTO SM.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
            ' The temp table holds each distinct group name once, so ROW_NUMBER gives zero-based
            ' positions in alphabetical order: groups Brakes, Engine and Tires get 0, 1 and 2.
            sql &= " SELECT  @MPIHeaderID, GroupName, ROW_NUMBER() OVER(ORDER BY GroupName) - 1"
            sql &= " FROM #tmpGroups"
            sql &= " ORDER BY GroupName"

            sql &= " DROP TABLE #tmpGroups"
            _DatabaseConnection.Execute(sql)

            ' CREATE POINTS
            sql = " INSERT INTO SM.BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID)"
            ' Each old category row becomes a point. The LEFT JOIN maps the old category text to
            ' SM.Category by description, leaving CategoryID NULL when nothing matches and
            ' producing one point per match when several categories share that description.
            sql &= " SELECT        SM.BOT_Report_Category.Description, SM.BOT_Report_Category.MonthInterval, SM.BOT_Report_Category.MileInterval, SM.Category.CategoryId"
            sql &= " FROM            SM.BOT_Report_Category LEFT OUTER JOIN"
            sql &= "                          SM.Category ON SM.BOT_Report_Category.Category = SM.Category.Description"
            _DatabaseConnection.Execute(sql)

            ' CREATE POINT GROUPS
            sql = " INSERT INTO SM.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID)"
            ' Links each point to its group by matching the old row on description plus both
            ' intervals, then the group by name. SequenceNo takes its default of 0 here and is
            ' renumbered by the cursor in the same batch.
            sql &= " SELECT     SM.BOT_MPI_Group.MPIGroupID, SM.BOT_MPI_Point.MPIPointID"
            sql &= " FROM            SM.BOT_MPI_Point INNER JOIN"
            sql &= "                          SM.BOT_Report_Category ON SM.BOT_MPI_Point.Description = SM.BOT_Report_Category.Description AND SM.BOT_MPI_Point.MonthInterval = SM.BOT_Report_Category.MonthInterval AND "
            sql &= "                          SM.BOT_MPI_Point.MileInterval = SM.BOT_Report_Category.MileInterval INNER JOIN"
            sql &= "                          SM.BOT_MPI_Group ON SM.BOT_Report_Category.GroupName = SM.BOT_MPI_Group.GroupName"
            sql &= " ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description"


            sql &= " DECLARE @MPIGroupID int"
            sql &= " DECLARE @MPIPointID int"
            sql &= " DECLARE @GroupPointCursor cursor "
            sql &= " DECLARE @SequenceNo int"
            sql &= " DECLARE @HoldMPIGroupID int"
            sql &= " SET @HoldMPIGroupID = -1"
            ' The cursor walks the links per group in point-description order and restarts at 0
            ' whenever the group id changes. @HoldMPIGroupID starts at -1, which no identity value
            ' takes, so the first row always opens a group. Points Air filter, Belts and Coolant
            ' in one group get 0, 1 and 2, and the next group starts again at 0.
            sql &= " SET @GroupPointCursor = CURSOR FOR"
            sql &= " SELECT        SM.BOT_MPI_GroupPoint.MPIGroupID, SM.BOT_MPI_GroupPoint.MPIPointID"
            sql &= " FROM            SM.BOT_MPI_GroupPoint INNER JOIN"
            sql &= "                          SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID"
            sql &= " ORDER BY SM.BOT_MPI_GroupPoint.MPIGroupID, SM.BOT_MPI_Point.Description"

            sql &= " OPEN @GroupPointCursor"
            sql &= " 	WHILE 1 = 1"
            sql &= " 	BEGIN"
            sql &= " 		FETCH NEXT FROM @GroupPointCursor INTO @MPIGroupID, @MPIPointID"
            sql &= " 		IF @@FETCH_STATUS <> 0"
            sql &= " 		BEGIN"
            sql &= " 			BREAK"
            sql &= " 		END"
            sql &= " 		IF @HoldMPIGroupID <> @MPIGroupID"
            sql &= " 			BEGIN"
            sql &= " 				SET @HoldMPIGroupID = @MPIGroupID"
            sql &= " 				SET @SequenceNo = 0"
            sql &= " 			END"
            sql &= " 		ELSE"
            sql &= " 			BEGIN"
            sql &= " 				SET @SequenceNo = @SequenceNo + 1"
            sql &= " 			END"
            sql &= " 		UPDATE SM.BOT_MPI_GroupPoint"
            sql &= " 		SET SequenceNo = @SequenceNo"
            sql &= " 		WHERE MPIGroupID = @MPIGroupID AND @MPIPointID = MPIPointID	  "
            sql &= " 	END"
            sql &= " CLOSE @GroupPointCursor"
            sql &= " DEALLOCATE @GroupPointCursor"
            _DatabaseConnection.Execute(sql)

            ' CREATE CANNED ITEMS
            sql = " INSERT INTO SM.BOT_MPI_PointCannedItem (MPIPointID, Title, Description, CannedItemType)"
            ' Copies old recommendation texts as canned items of type 0, attached to points by
            ' description alone. A description shared by several points attaches the text to each
            ' of them, and the column defaults fill the remaining flags and the timestamp.
            sql &= " SELECT        SM.BOT_MPI_Point.MPIPointID, SM.BOT_Report_CategoryRec.Title, SM.BOT_Report_CategoryRec.Description, 0"
            sql &= " FROM            SM.BOT_Report_CategoryRec INNER JOIN"
            sql &= "                          SM.BOT_Report_Category ON SM.BOT_Report_CategoryRec.ItemID = SM.BOT_Report_Category.ItemID INNER JOIN"
            sql &= "                          SM.BOT_MPI_Point ON SM.BOT_Report_Category.Description = SM.BOT_MPI_Point.Description"
            _DatabaseConnection.Execute(sql)

        End If

    End Sub

End Class
