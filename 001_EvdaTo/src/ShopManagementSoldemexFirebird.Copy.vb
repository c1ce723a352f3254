' Keeps the add-on database schema current and reads appointments for one customer, using Firebird
' SQL throughout. CheckDatabaseTables reads the list of user tables from the system catalog once.
' It then creates each missing table, usually with a companion generator for its ids, and seeds a
' few of them. After that it applies numbered upgrade steps, which it tracks in BOT_DbVersion
' through GetBotDbVersion and UpdateBotDbVersion. GetAppointments queries repair-order headers
' joined to customers and vehicles, and ParseAppointmentsDataTable turns each row into an
' AppointmentItem. Every statement goes through the _DatabaseConnection field.
Imports System.Data.Odbc
Imports System.Runtime.InteropServices
Imports Ionic
Imports Ionic.Zip

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    ''' <summary>
    ''' Binds the ANSI GetWindowTextA export of user32: the window handle is passed as a 32-bit
    ''' Integer, and cch gives the size of the text buffer in characters.
    ''' </summary>
    Private Declare Ansi Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByRef lpWindowText As String, ByVal cch As Integer) As Integer

    ''' <summary>
    ''' Checks ralrovex db tables
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' Set to True only when BOT_TEXT_TRANSACTION is created during this call, so the sample
        ' message at the end is written into a freshly made table and not added again on later
        ' runs.
        Dim InsertSamples As Boolean = False
        ' Reused as the SQL buffer for every statement below; each block resets it with
        ' String.Empty or a plain assignment before building its own statement.
        Dim testString As String = String.Empty
        'Changes for postgre
        testString += " select rdb$relation_name "
        testString += " from rdb$relations "
        ' Rows with a view BLR are views, and rows whose system flag is set belong to the engine
        ' itself, so only user tables reach the list.
        testString += " where rdb$view_blr is null "
        testString += " and (rdb$system_flag is null or rdb$system_flag = 0); "

        ' Read once and never refreshed, so a table created further down still counts as missing
        ' for later checks in this call. Contains compares case-sensitively, which is why every
        ' name checked below is written in upper case, the form the catalog stores for unquoted
        ' identifiers.
        Dim lTables As List(Of String) = _DatabaseConnection.FillList(testString)

        'SharedSettings
        If Not lTables.Contains("SHAREDSETTINGS") Then
            ' The only table here created without a generator.
            _DatabaseConnection.Execute("CREATE TABLE SharedSettings(MyKey varchar(255), MyValue varchar(255), MyTimeStamp date);")
        End If

        'BOT_TEXT_TRANSACTION
        If Not lTables.Contains("BOT_TEXT_TRANSACTION") Then
            testString = String.Empty
            testString += " create table BOT_TEXT_TRANSACTION ( "
            testString += "    PhoneNum varchar(20), "
            testString += "    TextMessage varchar(2000), "
            testString += "    TimeSent date, "
            testString += "    Direction varchar(20), "
            testString += "    CustID int, "
            testString += "    MsgGuid varchar(255), "
            testString += "    CustName varchar(255)  "
            testString += " )"
            _DatabaseConnection.Execute(testString)

            ' Marks the transaction table as new so the sample insert at the end of the method
            ' runs.
            InsertSamples = True
        End If

        'BOT_TEXT_MOBILE_TEAMCHAT
        If Not lTables.Contains("BOT_MOBILE_TEAMCHAT") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_MOBILE_TEAMCHAT  ("
            testString += "    TEAMCHATID Integer NOT NULL, "
            testString += "    SENTFROMUSERID Integer, "
            testString += "    SENTTOUSERID Integer, "
            testString += "    MESSAGETEXT Varchar(2000), "
            testString += "    IMAGEUNIQUE Varchar(50), "
            testString += "    DATETIMESTAMP Timestamp DEFAULT CURRENT_TIMESTAMP, "
            testString += "    ISDELETED Integer DEFAULT 0, "
            testString += "    PRIMARY KEY (TEAMCHATID) "
            testString += " );"


            ' Table and generator are created by separate Execute calls, one DDL statement each;
            ' the same pairing is repeated for most tables below.
            _DatabaseConnection.Execute(testString)

            testString = String.Empty
            ' A generator yields the next id when read with GEN_ID, as the kiosk job-list seed
            ' further down does.
            testString = "CREATE GENERATOR BOT_MOBILE_TEAMCHAT_GEN; "
            _DatabaseConnection.Execute(testString)

        End If

        'BOT_TEXT_TEMPLATE
        If Not lTables.Contains("BOT_TEXT_TEMPLATE") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_TEXT_TEMPLATE("
            testString += "    TemplateID int NOT NULL PRIMARY KEY,  "
            testString += "    TemplateName varchar(255), "
            testString += "    TemplateMessage varchar(255), "
            testString += "    TemplateShow int);"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_Template_GEN;")

            ' Runs only after both the table and its generator exist, and only when the table was
            ' missing, so the default templates are seeded once.
            CreateTextMessageTemplateDefaults()
        End If

        'Change the Text Message to Varchar(2000) if we already have it.
        Try
            ' Runs on every call, even when the table was just created with this width. Any
            ' exception is swallowed so the remaining checks still run.
            _DatabaseConnection.Execute("ALTER TABLE BOT_TEXT_TRANSACTION ALTER TextMessage TYPE varchar(2000);")
        Catch ex As Exception
        End Try


        'BOT_LSP_BLACKOUT
        If Not lTables.Contains("BOT_LSP_BLACKOUT") Then
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_BlackOut(BlackOutID int NOT NULL PRIMARY KEY, BlackOutDate date);")
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_BlackOut_GEN;")

            ' Blackout dates come from Utilities.HolidayList and are inserted one by one, and only
            ' when the table has just been created.
            For Each xHoliday As Date In Utilities.HolidayList
                InsertBlackOutDate(xHoliday)
            Next
        End If


        'BOT_LSP_AUTOPRINT
        'Changes for postgre
        If Not lTables.Contains("BOT_LSP_AUTOPRINT") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_LSP_AutoPrint ("
            testString += "  AutoPrintID int, "
            testString += "  PrintType int, "
            testString += "  VehicleID int, "
            testString += "  CurrentMiles int, "
            testString += "  SelectedInterval int, "
            testString += "  ComputerName varchar(50), "
            testString += "  DateTimeStamp timestamp DEFAULT current_timestamp,"
            testString += "  StickerData varchar (2000)"
            testString += " );  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_AutoPrint_GEN;")
        End If
        'END BOT_LSP_AUTOPRINT

        'BOT_LSP_ADVSCHED
        'Changes for postgre included
        If Not lTables.Contains("BOT_LSP_ADVSCHED") Then
            testString = String.Empty
            testString += "              CREATE TABLE BOT_LSP_AdvSched ("
            testString += "              	AdvSchedId int ,"
            testString += "              	Rank int ,"
            testString += "              	CannedJobId int,"
            testString += "              	AutoAddRec int ,"
            testString += "              	RecText varchar(1000) ,"
            testString += "              	DeleteOldRec int ,"
            testString += "              	AutoAddAppt int ,"
            testString += "              	ApptLaborHrs decimal(5, 2) ,"
            testString += "              	OdoInterval int ,"
            testString += "              	DaysInterval int ,"
            testString += "              	DaysIntervalUoM varchar(1) "
            testString += "              );  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_AdvSched_GEN;")
        End If
        'END BOT_LSP_ADVSCHED


        'BOT_LSP_SELECTION
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_LSP_SELECTION") Then
            ' Created without OilType; the version 1 upgrade step below adds it, so a new database
            ' ends up with the same columns as an upgraded one.
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID int NOT NULL PRIMARY KEY, VehicleID varchar(50), AddOdom int, AddDays int, DatePerformed date, OilViscosity varchar(50));")
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_Selection_GEN;")
        End If
        'END BOT_LSP_SELECTION

        'BOT_REPORT_COUPONS
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_REPORT_COUPONS") Then
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  integer NOT NULL PRIMARY KEY, CategoryID varchar(20), CouponTitle varchar(255), CouponDescription varchar(255), CouponDisclaimer varchar(255));")
            _DatabaseConnection.Execute("CREATE GENERATOR Bot_Report_Coupons_GEN;")
        End If
        'END BOT_REPORT_COUPONS

        'BOT_KIOSK_JOBLIST
        'Changes for postgre
        If Not lTables.Contains("BOT_KIOSK_JOBLIST") Then
            testString = "                 CREATE TABLE BOT_Kiosk_Joblist ("
            testString += "                     JobId  int PRIMARY KEY,"
            testString += "                     CannedJobId int"
            testString += "                 );"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Joblist_GEN;")

            ' Seeds the kiosk list with up to ten labor items, ranked by how many repair-order
            ' lines use each item. For example, an item used on 30 lines comes before one used on
            ' 12. Items with an empty description are skipped, and GEN_ID advances the generator
            ' once per inserted row, so every row gets its own JobId.
            testString = "                 INSERT INTO BOT_Kiosk_JobList (JobId, CannedJobId)"
            ' FIRST 10 is the Firebird row limit and applies after the grouping and ordering.
            testString += "                 SELECT FIRST 10 GEN_ID(BOT_Kiosk_Joblist_GEN, 1), ITEM.ITEMID"
            testString += "                 FROM ROITEM INNER JOIN"
            testString += "                         ITEM ON ROITEM.ITEMID = ITEM.ITEMID"
            testString += "                 WHERE ITEM.ITEMTYPE = 'Labor' AND ITEM.Description <> ''"
            testString += "                 GROUP BY ITEM.ITEMID, ITEM.DESCRIPTION"
            testString += "                 ORDER BY COUNT(ITEM.ITEMID) DESC;"
            _DatabaseConnection.Execute(testString)
        End If
        'END BOT_KIOSK_JOBLIST


        'BOT_KIOSK_WEATHER_HIST
        'Changes for postgre
        If Not lTables.Contains("BOT_KIOSK_WEATHER_HIST") Then
            testString = "                 CREATE TABLE BOT_Kiosk_Weather_Hist ("
            testString += "                     Entry_ID int PRIMARY KEY,"
            testString += "                     Temp float,"
            testString += "                     Precipitation varchar(20),"
            testString += "                     Condition varchar(50),"
            testString += "                     DateTimeStamp timestamp default CURRENT_TIMESTAMP"
            testString += "                 )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Weather_Hist_GEN;")
        End If
        'END BOT_KIOSK_WEATHER_HIST
        'Begin KIOSK UPSELL JOBS
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_KIOSK_UPSELL_JOBS") Then
            testString = "         CREATE TABLE BOT_Kiosk_Upsell_Jobs("
            testString += "                 ID int PRIMARY KEY,"
            testString += "                 Title varchar(30),"
            testString += "                 KeyValue varchar(30),"
            testString += "                 Description varchar(4000)"
            testString += "           )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Upsell_Jobs_GEN;")
        End If

        'MOBILE MPI HEADER
        'Changes for postgre
        If Not lTables.Contains("BOT_MOBILE_MPI_HEADER") Then
            testString = " CREATE TABLE BOT_Mobile_MPI_Header("
            testString += " 	MPIID int PRIMARY KEY,"
            testString += " 	MPITypeID int ,"
            testString += " 	RepairNumber int ,"
            testString += " 	RepairOrderId int ,"
            testString += " 	CustID int ,"
            testString += " 	VehicleID int ,"
            testString += " 	Odometer int ,"
            testString += " 	GreenTotal int ,"
            testString += " 	YellowTotal int ,"
            testString += " 	RedTotal int ,"
            testString += " 	NoneTotal int ,"
            testString += " 	TechnicianID varchar(200)  ,"
            testString += " 	Technician varchar(200) ,"
            testString += " 	OrderTotalBeforeInspection  DECIMAL(18, 4),"
            testString += "     ReportTitle varchar(200),"
            testString += "     InspectionStatus varchar(200),"
            testString += "     StartDateTime timestamp,"
            testString += "     EndDateTime timestamp ,"
            testString += "     OrderRevisionID int,"
            testString += " 	DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP"
            testString += " )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPI_Header_GEN")
        End If

        'MOBILE MPI DETAIL
        'Changes for postgre
        If Not lTables.Contains("BOT_MOBILE_MPI_DETAIL") Then
            testString = " CREATE TABLE BOT_Mobile_MPI_Detail("
            testString += " 	MPIDetailID int PRIMARY KEY ,"
            testString += " 	MPIID int ,"
            testString += " 	Category varchar(255) ,"
            testString += " 	GroupName varchar(255) ,"
            testString += " 	MonthInterval int ,"
            testString += " 	MileInterval int ,"
            testString += " 	Description varchar(255) ,"
            testString += " 	LastMiles int ,"
            testString += " 	LastDate timestamp ,"
            testString += " 	MilesPercent int ,"
            testString += " 	DatePercent int ,"
            testString += " 	FinalPercent int ,"
            testString += " 	RecommendText varchar(2000) ,"
            testString += " 	Note varchar(1000) ,"
            testString += " 	Decision int ,"
            testString += " 	CalculatedDecision int ,"
            testString += " 	RecommendationID int, "
            testString += " 	MPIPointID int,"
            testString += " 	SequenceNo int"
            testString += " )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPI_Detail_GEN")
        End If

        'BOT_MOBILE_TECHWORKSHEET
        'Changes for postgre
        If Not lTables.Contains("BOT_MOBILE_TECHWORKSHEET") Then
            testString = "             CREATE TABLE BOT_Mobile_TechWorksheet("
            testString += "                 TechWorksheetID int PRIMARY KEY,"
            testString += "                 LineItemID int,"
            testString += "                 IsComplete int DEFAULT 0,"
            testString += "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP"
            testString += "             )  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_TechWorksheet_GEN")
        End If

        'BOT_MOBILE_SIGNATUREIMAGE
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MOBILE_SIGNATUREIMAGE") Then
            testString = "             CREATE TABLE BOT_Mobile_SignatureImage("
            testString += "                 SignatureImageID int PRIMARY KEY,"
            testString += "                 RepairOrderID int,"
            testString += "                 SignatureImage Blob,"
            testString += "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            testString += "                 ImageUnique varchar(50)"
            testString += "             )  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_SignatureImage_GEN")
        End If
        'BOT_MOBILE_VEHICLEIMAGE
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MOBILE_VEHICLEIMAGE") Then
            ' The vehicle, line-item and MPI image tables repeat the signature-image layout,
            ' including the SignatureImage blob column name. They differ only in the id column and
            ' the column linking each image to its owner.
            testString = "             CREATE TABLE BOT_Mobile_VehicleImage("
            testString += "                 VehicleImageID int PRIMARY KEY,"
            testString += "                 VehicleID int,"
            testString += "                 SignatureImage Blob,"
            testString += "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            testString += "                 ImageUnique varchar(50)"
            testString += "             )  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_VehicleImage_GEN")
        End If

        'BOT_MOBILE_LINEITEMIMAGE
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MOBILE_LINEITEMIMAGE") Then
            testString = "             CREATE TABLE BOT_Mobile_LineItemImage("
            testString += "                 LineItemImageID int PRIMARY KEY,"
            testString += "                 LineItemID int,"
            testString += "                 SignatureImage Blob,"
            testString += "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            testString += "                 ImageUnique varchar(50)"
            testString += "             )  "
            _DatabaseConnection.Execute(testString)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_LineItemImage_GEN")
        End If

        'BOT_MOBILE_MPIIMAGE
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MOBILE_MPIIMAGE") Then
            testString = "             CREATE TABLE BOT_Mobile_MPIImage("
            testString += "                 MPIImageID int PRIMARY KEY,"
            testString += "                 MPIDetailID int,"
            testString += "                 SignatureImage Blob,"
            testString += "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            testString += "                 ImageUnique varchar(50)"
            testString += "             )  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPIImage_GEN")
        End If

        'BOT_MPI_HEADER
        'new mpi
        'Changes for postgre
        Dim needToCheckforReportCategory As Boolean = False
        ' The migration flag is raised only when BOT_MPI_HEADER is missing while
        ' BOT_REPORT_CATEGORY already exists. A database that has neither never triggers the
        ' migration.
        If Not lTables.Contains("BOT_MPI_HEADER") Then
            'Table is missing... create it
            If lTables.Contains("BOT_REPORT_CATEGORY") Then
                needToCheckforReportCategory = True
            End If
            testString = " CREATE TABLE BOT_MPI_Header "
            testString += "  ( "
            testString += "      MPIHeaderId int PRIMARY KEY NOT NULL, "
            testString += "      ReportTitle varchar(200) NOT NULL, "
            testString += "      IsDeleted int DEFAULT 0 NOT NULL, "
            testString += "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            testString += "  ); "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Header_GEN;")
        End If

        'BOT_MPI_GROUP
        'Changes for postgre
        If Not lTables.Contains("BOT_MPI_GROUP") Then
            testString = " CREATE TABLE BOT_MPI_Group( "
            testString += "  	MPIGroupID int PRIMARY KEY NOT NULL, "
            testString += "  	MPIHeaderID int NOT NULL, "
            testString += "  	GroupName varchar(255) NOT NULL, "
            testString += "  	SequenceNo int NOT NULL, "
            testString += "  	IsDeleted int DEFAULT 0 NOT NULL, "
            testString += "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            testString += "  ); "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Group_GEN;")
        End If

        'BOT_MPI_GROUPPOINT
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MPI_GROUPPOINT") Then
            testString = " CREATE TABLE BOT_MPI_GroupPoint( "
            testString += "  	MPIGroupPointID int PRIMARY KEY NOT NULL, "
            testString += "  	MPIGroupID int NOT NULL, "
            testString += "  	MPIPointID int NOT NULL, "
            testString += "  	SequenceNo int DEFAULT 0 NOT NULL "
            testString += "  ); "

            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_GroupPoint_GEN;")
        End If

        'BOT_MPI_POINT
        'Changes for postgre
        If Not lTables.Contains("BOT_MPI_POINT") Then
            testString = " CREATE TABLE BOT_MPI_Point( "
            testString += "  	MPIPointID int PRIMARY KEY NOT NULL, "
            testString += "  	Description varchar(255) NOT NULL, "
            testString += "  	MonthInterval int DEFAULT 0 NOT NULL, "
            testString += "  	MileInterval int DEFAULT 0 NOT NULL, "
            testString += "  	CategoryID varchar(20), "
            testString += "  	IsDeleted int DEFAULT 0 NOT NULL, "
            testString += "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            testString += "  ); "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Point_GEN;")
        End If

        'BOT_MPI_POINTCANNEDITEM
        'Changes for postgre
        If Not lTables.Contains("BOT_MPI_POINTCANNEDITEM") Then
            testString = " CREATE TABLE BOT_MPI_PointCannedItem( "
            testString += "  	MPIPointCannedItemID int PRIMARY KEY NOT NULL, "
            testString += "  	MPIPointID int NOT NULL, "
            testString += "  	CannedItemType int NOT NULL, "
            testString += "  	Title varchar(200) NOT NULL, "
            testString += "  	Description varchar(2000) NOT NULL, "
            testString += "  	IsDefaultYellow int DEFAULT 0 NOT NULL, "
            testString += "  	IsDefaultRed int DEFAULT 0 NOT NULL, "
            testString += "  	IsDeleted int DEFAULT 0 NOT NULL, "
            testString += "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            testString += "  ); "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_PointCannedItem_GEN;")
        End If

        'BOT_MPI_POINTCANNEDJOB
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_MPI_POINTCANNEDJOB") Then
            testString = " CREATE TABLE BOT_MPI_PointCannedJob( "
            testString += "  	MPIPointCannedJobID int PRIMARY KEY NOT NULL, "
            testString += "  	MPIPointID int NOT NULL, "
            testString += "  	CannedJobId int NOT NULL "
            testString += "  );"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_PointCannedJob_GEN;")
        End If

        'After we make the new tables, build the migration
        If needToCheckforReportCategory Then
            ' Runs only after all six BOT_MPI tables in the blocks above have been checked and
            ' created.
            Call UpgradeLegacyInspection()
        End If

        'END BOT_MPI_HEADER

        'BOT_TEXT_QUEUE
        'Changes for postgre
        If Not lTables.Contains("BOT_TEXT_QUEUE") Then
            testString = String.Empty
            testString += "  CREATE TABLE BOT_Text_Queue("
            testString += " 	QueueID int PRIMARY KEY NOT NULL ,"
            testString += " 	QueueTypeID int ,"
            testString += " 	CustID varchar(255) ,"
            testString += " 	CustName varchar(255) ,"
            testString += " 	TextMessage varchar(4000) ,"
            testString += " 	IsSent int DEFAULT 0 ,"
            testString += " 	IsDeleted int DEFAULT 0 ,"
            testString += " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            testString += " );  "
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_Queue_GEN;")
        End If

        'BOT_TEXT_REVIEWDETAIL
        'Changes for postgre
        If Not lTables.Contains("BOT_TEXT_REVIEWDETAIL") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_Text_ReviewDetail("
            testString += " 	ReviewDetailID int PRIMARY KEY NOT NULL ,"
            testString += " 	SourceID int ,"
            testString += " 	RatingValue int ,"
            testString += " 	Person varchar(255) ,"
            testString += " 	CustomerID int ,"
            testString += " 	ReviewText varchar(4000) ,"
            testString += " 	ReviewDate timestamp ,"
            testString += " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            testString += " ) "

            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewDetail_GEN;")
        End If

        'BOT_TEXT_REVIEWSUMMARY
        'Changes for postgre
        If Not lTables.Contains("BOT_TEXT_REVIEWSUMMARY") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_Text_ReviewSummary("
            testString += " 	ReviewSummaryID int PRIMARY KEY NOT NULL ,"
            testString += " 	SourceID int ,"
            testString += " 	AverageRating decimal(9,2) ,"
            testString += " 	TotalRatings int ,"
            testString += " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            testString += " )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewSummary_GEN;")
        End If

        'BOT_TEXT_REVIEWSUMMARYLOG
        'Changes for postgre
        If Not lTables.Contains("BOT_TEXT_REVIEWSUMMARYLOG") Then
            testString = String.Empty
            testString += " CREATE TABLE BOT_Text_ReviewSummaryLog("
            testString += " 	ReviewSummaryLogID int PRIMARY KEY NOT NULL ,"
            testString += " 	SourceID int ,"
            testString += " 	AverageRating decimal(9,2) ,"
            testString += " 	TotalRatings int ,"
            testString += " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            testString += " )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewSummaryLog_GEN;")
        End If

        'BOT_CALLERID_LOG
        'Changes for postgre
        If Not lTables.Contains("BOT_CALLERID_LOG") Then
            testString = String.Empty
            testString += "  CREATE TABLE BOT_CallerID_Log ("
            testString += "  LogID  int PRIMARY KEY NOT NULL, "
            testString += "  CallDate timestamp, "
            testString += "  CallName varchar(150), "
            testString += "  PhoneNum varchar(50), "
            testString += "  CustID int, "
            testString += "  CallType varchar(10), "
            testString += "  CallDuration int, "
            testString += "  Rings int, "
            testString += "  LineNumber int"
            testString += "  )"
            _DatabaseConnection.Execute(testString)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_CallerID_Log_GEN;")
        End If

        'END TABLE CHECK

        'NEW VERSIONING
        'DO NOT CHANGE FOR POSTGRE
        If Not lTables.Contains("BOT_DBVERSION") Then
            ' A new version table starts with a single row holding 1, so a fresh database passes
            ' through every upgrade step below.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If

        ' Read once; each step is a separate If rather than an ElseIf, so one call can climb
        ' several steps. For example, a database at 2 adds MediaUrl and writes 3, then widens
        ' TemplateMessage and writes 4.
        Dim Version As Integer = GetBotDbVersion()

        'CHECK VERSION 1
        If Version = 1 Then
            'Add LSP Field
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add OilType varchar(255) ")

            ' The new number is written right after each step succeeds. If a later ALTER throws,
            ' the stored version stays at the last finished step, and the next call resumes from
            ' there.
            Version += 1
            UpdateBotDbVersion(Version)
        End If

        'CHECK VERSION 2
        If Version = 2 Then
            'Add Text Message Image Save
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl varchar(500) ")

            Version += 1
            UpdateBotDbVersion(Version)
        End If

        'CHECK VERSION 3
        If Version = 3 Then
            'Correct Template Message Length
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Template ALTER TemplateMessage TYPE varchar(1000) ")

            Version += 1
            UpdateBotDbVersion(Version)
        End If

        ' Depends only on the flag set when the transaction table was created, not on the version
        ' reached above.
        If InsertSamples Then
            'Samples
            InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", Date.Now, Nothing, TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
        End If

    End Sub

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so it rewrites every row. CheckDatabaseTables inserts
    ''' exactly one row, and because Version is an Integer, only a number is concatenated into the
    ''' statement.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    ''' <summary>
    ''' Reads the first row only and converts it to Integer. CheckDatabaseTables creates and fills
    ''' BOT_DbVersion before its first call here.
    ''' </summary>
    Public Overrides Function GetBotDbVersion() As Integer
        Return CType(_DatabaseConnection.Scalar("SELECT FIRST 1 VersionNumber FROM BOT_DbVersion"), Integer)
    End Function

    'NOTE: Firebird: This action does not intuitively change any current or canned Text Message Templates
    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        ' The id arrives as text; parsing it first means only a number is placed in the DELETE.
        ' For example, "12" deletes template 12, while "12a" leaves the method without running any
        ' SQL.
        Dim templateIdValue As Integer
        If Not Integer.TryParse(TemplateID, templateIdValue) Then
            Exit Sub
        End If
        ' An id that matches no row deletes nothing and raises no error.
        Dim strDelete As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & templateIdValue
        _DatabaseConnection.Execute(strDelete)
    End Sub

    ''' <summary>
    ''' Expects the column aliases produced by the GetAppointments query, and uses the function name
    ''' itself as the list being returned. Note, names, make and model need no DBNull checks because
    ''' the query turns NULLs into empty strings; VehicleYear is not coalesced, hence its explicit
    ''' check.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        ParseAppointmentsDataTable = New List(Of AppointmentItem)
        For Each xRow As DataRow In Results.Rows
            Dim xUserItem As New AppointmentItem
            xUserItem.AppointmentID = xRow("AppointmentID")
            xUserItem.AppointmentDate = xRow("AppointmentDate")
            ' DURATION is coalesced to 0 in the query, so appointments without a duration get zero
            ' hours.
            xUserItem.Hours = xRow("DURATION")
            xUserItem.Note = xRow("Note")

            'This code is for Customers requiring update
            If xRow("CustomerID") >= 0 Then
                Dim xCustItem As New CustomerItem
                xCustItem.CustomerID = xRow("CustomerID")
                xCustItem.Company = xRow("Company")
                xCustItem.FirstName = xRow("FirstName")
                xCustItem.LastName = xRow("LastName")

                xUserItem.Customer = xCustItem
            End If

            'This code is for Vehicles requiring update
            If xRow("VehicleID") >= 0 Then
                Dim xVehicleItem As New VehicleItem
                xVehicleItem.VehicleID = xRow("VehicleID")
                If Not IsDBNull(xRow("VehicleYear")) Then
                    xVehicleItem.Year = xRow("VehicleYear")
                End If
                xVehicleItem.Make = xRow("VehicleMake")
                xVehicleItem.Model = xRow("VehicleModel")


                xUserItem.Vehicle = xVehicleItem
            End If

            Call ParseAppointmentsDataTable.Add(xUserItem)
        Next
    End Function

    ''' <summary>
    ''' Uses a start date early enough that the date filter keeps nearly every scheduled order.
    ''' Orders with a NULL schedule date still drop out, because the comparison is never true for
    ''' NULL.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        'returns future and backlog
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function



    ''' <summary>
    ''' A customer id that is not numeric returns an empty list without querying, and the parsed
    ''' number is what gets formatted into the SQL.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim customerIdValue As Integer
        If Not Integer.TryParse(Customer.CustomerID, customerIdValue) Then
            Return New List(Of AppointmentItem)
        End If

        'FB Appointments are stored in RO Header
        'changes for postgre is not required
        Dim testString As String = String.Empty
        testString += " SELECT distinct "
        testString += "     ROH.ROID AS AppointmentID, ROH.SCHEDDATE AS AppointmentDate, "
        testString += "     COALESCE(ROH.DURATION, 0) AS DURATION,   ROH.ROSTATUS as OrderType, "
        testString += "     iif(ROH.RONOTE IS NULL, '', ROH.RONOTE) AS Note, '' AS Category, "
        testString += "     ROH.CUSTID as CustomerID, "
        ' Customer id 0 takes its display name from CUSTNAME instead of LASTNAME. Likewise vehicle
        ' id 0 takes its make from the free-text VEHICLE column.
        testString += "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        testString += "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        testString += "     coalesce(c.COMPANY,'') AS Company, "
        testString += "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        testString += "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
        testString += "     coalesce(VEH.MODEL,'') AS VehicleModel "
        ' Inner joins drop any repair-order header whose customer or vehicle row cannot be found.
        testString += "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        ' {0} becomes the parsed customer id and {1} the start date. With 1970-01-01 the literal
        ' reads '1970-01-01 0:0:0:0', and the strict greater-than excludes an order scheduled
        ' exactly at that midnight.
        testString += "   WHERE ROH.SCHEDDATE > '{1} 0:0:0:0' AND ROH.CUSTID = {0} "
        ' Canceled and invoiced orders are left out; DISTINCT merges rows that would otherwise
        ' repeat.
        testString += "     AND ROH.ROSTATUS <> 'Canceled' AND ROH.ROSTATUS <> 'Invoice' "
        testString += "   ORDER BY SCHEDDATE; "

        ' The hyphens in the date format are literal, so the date keeps the year-month-day shape
        ' the SQL literal needs whatever the culture's date separator.
        Dim xResults As DataTable = _DatabaseConnection.FillDataTable(String.Format(testString, customerIdValue, StartDate.ToString("yyyy-MM-dd")))
        ' The DataTable is turned into appointment items by ParseAppointmentsDataTable, which
        ' reads the same aliases.
        Return ParseAppointmentsDataTable(xResults)
    End Function


#Region "Import Utilities"


#End Region
   
    
#Region "Mobile Combined Template"
  
#End Region

End Class
