' Brings a Firebird shop-management database up to the schema the application needs, and reads and
' deletes some of its rows. CheckDatabaseTables reads the list of user tables once and creates
' each missing table, usually with a matching generator, in a fixed order. It then steps a stored
' schema version forward through each upgrade not yet applied. Appointment lookups build a
' Firebird query, pass it to the shared _DatabaseConnection inherited from ShopManagement, and map
' the returned rows into AppointmentItem objects. The other methods read, write or delete single
' rows by id.
Imports System.Text.RegularExpressions
Imports ExtendedTextBox
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    ''' <summary>
    ''' Declares the Win32 ANSI GetWindowTextA entry point. The caller passes a string already sized
    ''' as a buffer, plus cch, the maximum number of characters to copy into it. The function
    ''' returns the number of characters copied.
    ''' </summary>
    Private Declare Ansi Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpWindowText As String, ByVal cch As Integer) As Integer

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every creation step is guarded by a membership test on the table list read at the start.
    ''' Calling this method again on a database that is already complete therefore creates nothing.
    ''' It only re-runs the unguarded ALTER and any version upgrades that are still pending.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        ' Set only when the text transaction table is created during this call, meaning first-time
        ' setup. The welcome message inserted at the very end of the method depends on this flag.
        Dim txtInboundMessageFound As Boolean = False
        'Check for SharedSettings table
        Dim Query As String = String.Empty
        ' Lists real tables only: a null rdb$view_blr excludes views, and a system flag of 0 or
        ' null excludes Firebird's own system tables.
        Query += " select rdb$relation_name "
        Query += " from rdb$relations "
        Query += " where rdb$view_blr is null "
        Query += " and (rdb$system_flag is null or rdb$system_flag = 0); "

        ' All later checks compare against this one snapshot. Firebird stores unquoted identifiers
        ' in uppercase, so every Contains test below uses the uppercase form, even where the
        ' CREATE statement uses mixed case.
        Dim QueryResults As List(Of String) = _DatabaseConnection.FillList(Query)
        ' SharedSettings is created without a generator, unlike most tables here.
        If (Not QueryResults.Contains("SHAREDSETTINGS")) Then _DatabaseConnection.Execute("CREATE TABLE SharedSettings(MyKey varchar(255), MyValue varchar(1000), MyTimeStamp date);")

        'Pro ------------------------------------------------
        '-------------------------------------------------------------------------------------------------------------------
        If (Not QueryResults.Contains("BOT_TEXT_TRANSACTION")) Then
            ' Holds sent and received text messages. MsgGuid and the phone number are plain
            ' varchar columns with no key or constraint.
            Query = String.Empty

            Query += " create table BOT_TEXT_TRANSACTION ( "
            Query += "    PhoneNum varchar(20), "
            Query += "    TextMessage varchar(2000), "
            Query += "    TimeSent date, "
            Query += "    Direction varchar(20), "
            Query += "    CustID int, "
            Query += "    MsgGuid varchar(255), "
            Query += "    CustName varchar(255)  "
            Query += " )"

            _DatabaseConnection.Execute(Query)
            ' Causes one inbound welcome message to be inserted at the end of this method. That
            ' insert is deliberately last, so that every table and upgrade exists before it runs.
            txtInboundMessageFound = True
        End If

        'BOT_MOBILE_TEAMCHAT -------------------------------------
        If Not QueryResults.Contains("BOT_MOBILE_TEAMCHAT") Then
            ' Team chat rows use TEAMCHATID as the primary key. The generator created just after
            ' it is the id source that GEN_ID calls can draw from.
            Query = String.Empty
            Query += " CREATE TABLE BOT_MOBILE_TEAMCHAT  ("
            Query += "    TEAMCHATID Integer NOT NULL, "
            Query += "    SENTFROMUSERID Integer, "
            Query += "    SENTTOUSERID Integer, "
            Query += "    MESSAGETEXT Varchar(2000), "
            Query += "    IMAGEUNIQUE Varchar(50), "
            Query += "    DATETIMESTAMP Timestamp DEFAULT CURRENT_TIMESTAMP, "
            Query += "    ISDELETED Integer DEFAULT 0, "
            Query += "    PRIMARY KEY (TEAMCHATID) "
            Query += " );"
            _DatabaseConnection.Execute(Query)

            Query = String.Empty
            ' Created only in the same branch as the table, so a database that has the table but
            ' lacks the generator is not repaired here.
            Query = "CREATE GENERATOR BOT_MOBILE_TEAMCHAT_GEN; "
            _DatabaseConnection.Execute(Query)
        End If


        If (Not QueryResults.Contains("BOT_TEXT_TEMPLATE")) Then
            ' Creating the template table also seeds it with default templates. The defaults are
            ' inserted only on that first creation, so templates a user has deleted are never
            ' re-added.
            Query = String.Empty
            Query += " CREATE TABLE BOT_TEXT_TEMPLATE("
            Query += "    TemplateID int NOT NULL PRIMARY KEY,  "
            Query += "    TemplateName varchar(255), "
            Query += "    TemplateMessage varchar(255), "
            Query += "    TemplateShow int);"

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_Template_GEN;")

            ' Must run after both the table and its generator exist, because it fills the table
            ' that was just created.
            CreateTextMessageTemplateDefaults()
        End If
        Try
            ' Runs on every call, whether the table is new or old, to widen TextMessage to 2000
            ' characters. Any error is swallowed, so a failed widening never stops the schema
            ' checks that follow.
            _DatabaseConnection.Execute("ALTER TABLE BOT_TEXT_TRANSACTION ALTER TextMessage TYPE varchar(2000);")
        Catch ex As Exception
            'Doesnt need to be successful
        End Try


        If (Not QueryResults.Contains("BOT_LSP_BLACKOUT")) Then
            ' Holiday dates are inserted into the blackout table only when the table is first
            ' created. Later changes to the holiday list do not reach an existing table.
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_BlackOut(BlackOutID int NOT NULL PRIMARY KEY, BlackOutDate date);")
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_BlackOut_GEN;")
            ' Each date is inserted one at a time through InsertBlackOutDate, after the generator
            ' exists.
            For Each BlackOutDate As DateTime In Utilities.HolidayList()
                InsertBlackOutDate(BlackOutDate)
            Next
        End If

        If (Not QueryResults.Contains("BOT_LSP_AUTOPRINT")) Then
            ' AutoPrintID has no primary key or NOT NULL constraint here, unlike most other tables
            ' in this method.
            Query = String.Empty
            Query += " CREATE TABLE BOT_LSP_AutoPrint ("
            Query += "  AutoPrintID int, "
            Query += "  PrintType int, "
            Query += "  VehicleID int, "
            Query += "  CurrentMiles int, "
            Query += "  SelectedInterval int, "
            Query += "  ComputerName varchar(50), "
            Query += "  DateTimeStamp timestamp DEFAULT current_timestamp,"
            Query += "  StickerData varchar (2000)"
            Query += " );  "

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_AutoPrint_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_LSP_ADVSCHED")) Then
            Query = String.Empty
            ' Per-job advanced schedule settings. DaysIntervalUoM holds a single character, and
            ' ApptLaborHrs allows up to 999.99 hours (decimal 5,2).
            Query += "              CREATE TABLE BOT_LSP_AdvSched ("
            Query += "              	AdvSchedId int ,"
            Query += "              	Rank int ,"
            Query += "              	CannedJobId int,"
            Query += "              	AutoAddRec int ,"
            Query += "              	RecText varchar(1000) ,"
            Query += "              	DeleteOldRec int ,"
            Query += "              	AutoAddAppt int ,"
            Query += "              	ApptLaborHrs decimal(5, 2) ,"
            Query += "              	OdoInterval int ,"
            Query += "              	DaysInterval int ,"
            Query += "              	DaysIntervalUoM varchar(1) "
            Query += "              );  "

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_AdvSched_GEN;")
        End If


        If (Not QueryResults.Contains("BOT_LSP_SELECTION")) Then
            ' VehicleID is stored as varchar here, while most other tables use int for vehicle
            ' ids. OilType is added later, by schema version step 1.
            _DatabaseConnection.Execute("CREATE TABLE BOT_LSP_Selection(SelectionID int NOT NULL PRIMARY KEY, VehicleID varchar(50), AddOdom int, AddDays int, DatePerformed date, OilViscosity varchar(50));")
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_LSP_Selection_GEN;")
        End If


        If (Not QueryResults.Contains("BOT_REPORT_COUPONS")) Then
            ' CategoryID is varchar(20), matching the CategoryID column of BOT_MPI_Point created
            ' further down.
            _DatabaseConnection.Execute("CREATE TABLE Bot_Report_Coupons (CouponID  integer NOT NULL PRIMARY KEY, CategoryID varchar(20), CouponTitle varchar(255), CouponDescription varchar(255), CouponDisclaimer varchar(255));")
            _DatabaseConnection.Execute("CREATE GENERATOR Bot_Report_Coupons_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_KIOSK_JOBLIST")) Then
            ' The kiosk job list is created and then seeded right away, so the generator must
            ' exist before the INSERT below runs.
            Query = "                 CREATE TABLE BOT_Kiosk_Joblist ("
            Query &= "                     JobId  int PRIMARY KEY,"
            Query &= "                     CannedJobId int"
            Query &= "                 );"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Joblist_GEN;")
            Query = "                 INSERT INTO BOT_Kiosk_JobList (JobId, CannedJobId)"
            ' Fills the list with up to 10 labor items. Items are ranked by how many repair-order
            ' lines use them, most used first, and items with an empty description are skipped.
            ' GEN_ID gives each inserted row the next generator value, so on a new generator the
            ' ids run 1 through 10.
            Query &= "                 SELECT FIRST 10 GEN_ID(BOT_Kiosk_Joblist_GEN, 1), ITEM.ITEMID"
            Query &= "                 FROM ROITEM INNER JOIN"
            Query &= "                         ITEM ON ROITEM.ITEMID = ITEM.ITEMID"
            Query &= "                 WHERE ITEM.ITEMTYPE = 'Labor' AND ITEM.Description <> ''"
            Query &= "                 GROUP BY ITEM.ITEMID, ITEM.DESCRIPTION"
            Query &= "                 ORDER BY COUNT(ITEM.ITEMID) DESC;"
            _DatabaseConnection.Execute(Query)
        End If

        If (Not QueryResults.Contains("BOT_KIOSK_WEATHER_HIST")) Then
            ' Stores kiosk weather readings; each row is stamped with the current time by default.
            Query = "                 CREATE TABLE BOT_Kiosk_Weather_Hist ("
            Query &= "                     Entry_ID int PRIMARY KEY,"
            Query &= "                     Temp float,"
            Query &= "                     Precipitation varchar(20),"
            Query &= "                     Condition varchar(50),"
            Query &= "                     DateTimeStamp timestamp default CURRENT_TIMESTAMP"
            Query &= "                 )"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Weather_Hist_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_KIOSK_UPSELL_JOBS")) Then
            ' Title and KeyValue are limited to 30 characters, while Description allows 4000.
            Query = "         CREATE TABLE BOT_Kiosk_Upsell_Jobs("
            Query &= "                 ID int PRIMARY KEY,"
            Query &= "                 Title varchar(30),"
            Query &= "                 KeyValue varchar(30),"
            Query &= "                 Description varchar(4000)"
            Query &= "           )"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Kiosk_Upsell_Jobs_GEN;")
        End If

        'BOT_MOBILE_MPI -----------------------------
        If (Not QueryResults.Contains("BOT_MOBILE_MPI_HEADER")) Then
            ' Header row for a mobile multi-point inspection. The green, yellow, red and none
            ' totals count the results of its detail rows, which point back through MPIID.
            Query = " CREATE TABLE BOT_Mobile_MPI_Header("
            Query &= " 	MPIID int PRIMARY KEY,"
            Query &= " 	MPITypeID int ,"
            Query &= " 	RepairNumber int ,"
            Query &= " 	RepairOrderId int ,"
            Query &= " 	CustID int ,"
            Query &= " 	VehicleID int ,"
            Query &= " 	Odometer int ,"
            Query &= " 	GreenTotal int ,"
            Query &= " 	YellowTotal int ,"
            Query &= " 	RedTotal int ,"
            Query &= " 	NoneTotal int ,"
            Query &= " 	TechnicianID varchar(200)  ,"
            Query &= " 	Technician varchar(200) ,"
            Query &= " 	OrderTotalBeforeInspection  DECIMAL(18, 4),"
            Query &= "     ReportTitle varchar(200),"
            Query &= "     InspectionStatus varchar(200),"
            Query &= "     StartDateTime timestamp,"
            Query &= "     EndDateTime timestamp ,"
            Query &= "     OrderRevisionID int,"
            Query &= " 	DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP"
            Query &= " )"
            _DatabaseConnection.Execute(Query)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPI_Header_GEN")
        End If
        If (Not QueryResults.Contains("BOT_MOBILE_MPI_DETAIL")) Then
            ' One row per inspected point, linked to its header by MPIID. Decision and
            ' CalculatedDecision are stored separately, so a manual decision can differ from the
            ' computed one.
            Query = " CREATE TABLE BOT_Mobile_MPI_Detail("
            Query &= " 	MPIDetailID int PRIMARY KEY ,"
            Query &= " 	MPIID int ,"
            Query &= " 	Category varchar(255) ,"
            Query &= " 	GroupName varchar(255) ,"
            Query &= " 	MonthInterval int ,"
            Query &= " 	MileInterval int ,"
            Query &= " 	Description varchar(255) ,"
            Query &= " 	LastMiles int ,"
            Query &= " 	LastDate timestamp ,"
            Query &= " 	MilesPercent int ,"
            Query &= " 	DatePercent int ,"
            Query &= " 	FinalPercent int ,"
            Query &= " 	RecommendText varchar(2000) ,"
            Query &= " 	Note varchar(1000) ,"
            Query &= " 	Decision int ,"
            Query &= " 	CalculatedDecision int ,"
            Query &= " 	RecommendationID int, "
            Query &= " 	MPIPointID int,"
            Query &= " 	SequenceNo int"
            Query &= " )"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPI_Detail_GEN")
        End If

        'BOT_MOBILE_TECHWORKSHEET -----------------------
        If (Not QueryResults.Contains("BOT_MOBILE_TECHWORKSHEET")) Then

            ' Marks whether a repair line item is complete. IsComplete defaults to 0.
            Query = "             CREATE TABLE BOT_Mobile_TechWorksheet("
            Query &= "                 TechWorksheetID int PRIMARY KEY,"
            Query &= "                 LineItemID int,"
            Query &= "                 IsComplete int DEFAULT 0,"
            Query &= "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP"
            Query &= "             )  "
            _DatabaseConnection.Execute(Query)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_TechWorksheet_GEN")
        End If

        'BOT_Mobile_SignatureImage -----------------------
        If (Not QueryResults.Contains("BOT_MOBILE_SIGNATUREIMAGE")) Then

            ' The four image tables created here and below share one layout: an id, an owner id, a
            ' Blob column named SignatureImage, a timestamp and ImageUnique. Only the owner column
            ' changes: repair order, vehicle, line item or MPI detail.
            Query = "             CREATE TABLE BOT_Mobile_SignatureImage("
            Query &= "                 SignatureImageID int PRIMARY KEY,"
            Query &= "                 RepairOrderID int,"
            Query &= "                 SignatureImage Blob,"
            Query &= "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            Query &= "                 ImageUnique varchar(50)"
            Query &= "             )  "
            _DatabaseConnection.Execute(Query)


            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_SignatureImage_GEN")
        End If

        'BOT_Mobile_VehicleImage -------------------------
        If (Not QueryResults.Contains("BOT_MOBILE_VEHICLEIMAGE")) Then
            Query = "             CREATE TABLE BOT_Mobile_VehicleImage("
            Query &= "                 VehicleImageID int PRIMARY KEY,"
            Query &= "                 VehicleID int,"
            Query &= "                 SignatureImage Blob,"
            Query &= "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            Query &= "                 ImageUnique varchar(50)"
            Query &= "             )  "
            _DatabaseConnection.Execute(Query)


            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_VehicleImage_GEN")
        End If

        'BOT_Mobile_LineItemImage -------------------------
        If (Not QueryResults.Contains("BOT_MOBILE_LINEITEMIMAGE")) Then
            Query = "             CREATE TABLE BOT_Mobile_LineItemImage("
            Query &= "                 LineItemImageID int PRIMARY KEY,"
            Query &= "                 LineItemID int,"
            Query &= "                 SignatureImage Blob,"
            Query &= "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            Query &= "                 ImageUnique varchar(50)"
            Query &= "             )  "
            _DatabaseConnection.Execute(Query)


            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_LineItemImage_GEN")
        End If

        'BOT_Mobile_MPIImage -------------------------
        If (Not QueryResults.Contains("BOT_MOBILE_MPIIMAGE")) Then
            Query = "             CREATE TABLE BOT_Mobile_MPIImage("
            Query &= "                 MPIImageID int PRIMARY KEY,"
            Query &= "                 MPIDetailID int,"
            Query &= "                 SignatureImage Blob,"
            Query &= "                 DateTimeStamp timestamp DEFAULT CURRENT_TIMESTAMP,"
            Query &= "                 ImageUnique varchar(50)"
            Query &= "             )  "
            _DatabaseConnection.Execute(Query)


            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Mobile_MPIImage_GEN")
        End If



        ' Set only when the new inspection header table is missing but the legacy
        ' BOT_REPORT_CATEGORY table exists.
        Dim didUpgradeLegacyInspection As Boolean = False
        If Not QueryResults.Contains("BOT_MPI_HEADER") Then

            'we do not have the new mpi tables
            'but we have legacy tables
            'so we want to upgrade
            If QueryResults.Contains("BOT_REPORT_CATEGORY") Then
                ' Only records the decision at this point. The upgrade itself is deferred until
                ' all of the new MPI tables below have been created.
                didUpgradeLegacyInspection = True
            End If

            ' Root of the new inspection template hierarchy. Header, then Group, then GroupPoint,
            ' then Point, then canned items and canned jobs, each linked by the parent's id
            ' column.
            Query = " CREATE TABLE BOT_MPI_Header "
            Query &= "  ( "
            Query &= "      MPIHeaderId int PRIMARY KEY NOT NULL, "
            Query &= "      ReportTitle varchar(200) NOT NULL, "
            Query &= "      IsDeleted int DEFAULT 0 NOT NULL, "
            Query &= "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            Query &= "  ); "
            _DatabaseConnection.Execute(Query)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Header_GEN;")
        End If

        If Not QueryResults.Contains("BOT_MPI_GROUP") Then
            Query = " CREATE TABLE BOT_MPI_Group( "
            Query &= "  	MPIGroupID int PRIMARY KEY NOT NULL, "
            Query &= "  	MPIHeaderID int NOT NULL, "
            Query &= "  	GroupName varchar(255) NOT NULL, "
            Query &= "  	SequenceNo int NOT NULL, "
            Query &= "  	IsDeleted int DEFAULT 0 NOT NULL, "
            Query &= "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            Query &= "  ); "
            _DatabaseConnection.Execute(Query)

            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Group_GEN;")
        End If

        If Not QueryResults.Contains("BOT_MPI_GROUPPOINT") Then
            ' Join table between groups and points. SequenceNo sets the order of points within a
            ' group, and the same point may belong to several groups.
            Query = " CREATE TABLE BOT_MPI_GroupPoint( "
            Query &= "  	MPIGroupPointID int PRIMARY KEY NOT NULL, "
            Query &= "  	MPIGroupID int NOT NULL, "
            Query &= "  	MPIPointID int NOT NULL, "
            Query &= "  	SequenceNo int DEFAULT 0 NOT NULL "
            Query &= "  ); "
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_GroupPoint_GEN;")
        End If

        If Not QueryResults.Contains("BOT_MPI_POINT") Then
            Query = " CREATE TABLE BOT_MPI_Point( "
            Query &= "  	MPIPointID int PRIMARY KEY NOT NULL, "
            Query &= "  	Description varchar(255) NOT NULL, "
            Query &= "  	MonthInterval int DEFAULT 0 NOT NULL, "
            Query &= "  	MileInterval int DEFAULT 0 NOT NULL, "
            Query &= "  	CategoryID varchar(20), "
            Query &= "  	IsDeleted int DEFAULT 0 NOT NULL, "
            Query &= "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            Query &= "  ); "
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_Point_GEN;")
        End If

        If Not QueryResults.Contains("BOT_MPI_POINTCANNEDITEM") Then
            ' IsDefaultYellow and IsDefaultRed are int flags, 0 or 1, that both default to 0.
            Query = " CREATE TABLE BOT_MPI_PointCannedItem( "
            Query &= "  	MPIPointCannedItemID int PRIMARY KEY NOT NULL, "
            Query &= "  	MPIPointID int NOT NULL, "
            Query &= "  	CannedItemType int NOT NULL, "
            Query &= "  	Title varchar(200) NOT NULL, "
            Query &= "  	Description varchar(2000) NOT NULL, "
            Query &= "  	IsDefaultYellow int DEFAULT 0 NOT NULL, "
            Query &= "  	IsDefaultRed int DEFAULT 0 NOT NULL, "
            Query &= "  	IsDeleted int DEFAULT 0 NOT NULL, "
            Query &= "      DateTimeStamp timestamp DEFAULT current_timestamp NOT NULL "
            Query &= "  ); "
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_PointCannedItem_GEN;")
        End If

        If Not QueryResults.Contains("BOT_MPI_POINTCANNEDJOB") Then
            Query = " CREATE TABLE BOT_MPI_PointCannedJob( "
            Query &= "  	MPIPointCannedJobID int PRIMARY KEY NOT NULL, "
            Query &= "  	MPIPointID int NOT NULL, "
            Query &= "  	CannedJobId int NOT NULL "
            Query &= "  );"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_MPI_PointCannedJob_GEN;")

        End If

        ' Runs only after every BOT_MPI table and generator has been created in this call.
        If didUpgradeLegacyInspection Then
            UpgradeLegacyInspection()
        End If

        If (Not QueryResults.Contains("BOT_TEXT_QUEUE")) Then
            Query = String.Empty

            ' Outgoing text queue. CustID is varchar here, while the text transaction table stores
            ' CustID as int.
            Query &= "  CREATE TABLE BOT_Text_Queue("
            Query &= " 	QueueID int PRIMARY KEY NOT NULL ,"
            Query &= " 	QueueTypeID int ,"
            Query &= " 	CustID varchar(255) ,"
            Query &= " 	CustName varchar(255) ,"
            Query &= " 	TextMessage varchar(4000) ,"
            Query &= " 	IsSent int DEFAULT 0 ,"
            Query &= " 	IsDeleted int DEFAULT 0 ,"
            Query &= " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            Query &= " );  "

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_Queue_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_TEXT_REVIEWDETAIL")) Then
            Query = String.Empty

            ' Individual reviews. SourceID identifies the source, and ReviewDate is kept separate
            ' from the row's insert timestamp.
            Query &= " CREATE TABLE BOT_Text_ReviewDetail("
            Query &= " 	ReviewDetailID int PRIMARY KEY NOT NULL ,"
            Query &= " 	SourceID int ,"
            Query &= " 	RatingValue int ,"
            Query &= " 	Person varchar(255) ,"
            Query &= " 	CustomerID int ,"
            Query &= " 	ReviewText varchar(4000) ,"
            Query &= " 	ReviewDate timestamp ,"
            Query &= " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            Query &= " ) "

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewDetail_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_TEXT_REVIEWSUMMARY")) Then
            Query = String.Empty

            ' The summary table and the log table below have the same columns. They differ only in
            ' their key column name and generator.
            Query &= " CREATE TABLE BOT_Text_ReviewSummary("
            Query &= " 	ReviewSummaryID int PRIMARY KEY NOT NULL ,"
            Query &= " 	SourceID int ,"
            Query &= " 	AverageRating decimal(9,2) ,"
            Query &= " 	TotalRatings int ,"
            Query &= " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            Query &= " )"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewSummary_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_TEXT_REVIEWSUMMARYLOG")) Then
            Query = String.Empty

            Query &= " CREATE TABLE BOT_Text_ReviewSummaryLog("
            Query &= " 	ReviewSummaryLogID int PRIMARY KEY NOT NULL ,"
            Query &= " 	SourceID int ,"
            Query &= " 	AverageRating decimal(9,2) ,"
            Query &= " 	TotalRatings int ,"
            Query &= " 	DateTimeStamp timestamp DEFAULT current_timestamp "
            Query &= " )"
            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_Text_ReviewSummaryLog_GEN;")
        End If

        If (Not QueryResults.Contains("BOT_CALLERID_LOG")) Then
            Query = String.Empty
            ' Caller ID history. CallType allows 10 characters, and CallDuration and Rings are
            ' stored as plain ints.
            Query &= "  CREATE TABLE BOT_CallerID_Log ("
            Query &= "  LogID  int PRIMARY KEY NOT NULL, "
            Query &= "  CallDate timestamp, "
            Query &= "  CallName varchar(150), "
            Query &= "  PhoneNum varchar(50), "
            Query &= "  CustID int, "
            Query &= "  CallType varchar(10), "
            Query &= "  CallDuration int, "
            Query &= "  Rings int, "
            Query &= "  LineNumber int"
            Query &= "  )"

            _DatabaseConnection.Execute(Query)
            _DatabaseConnection.Execute("CREATE GENERATOR BOT_CallerID_Log_GEN;")
        End If


        'Pro Upgrades ----------------------------------------------------
        If (Not QueryResults.Contains("BOT_DBVERSION")) Then
            ' A new version table starts at 1, so a fresh database then runs every upgrade step
            ' below in this same call.
            _DatabaseConnection.Execute("CREATE TABLE  BOT_DbVersion (VersionNumber int )")
            _DatabaseConnection.Execute("INSERT INTO  BOT_DbVersion (VersionNumber) VALUES (1)")
        End If
        ' The upgrades are sequential Ifs, not ElseIfs, so one call can apply several steps in
        ' turn. For example, a stored version of 3 runs step 3, becomes 4, runs step 4 and ends at
        ' 5. Each step saves its new number right away, so a failure in a later step does not
        ' repeat earlier steps on the next call.
        Dim DBVersion As Integer = GetBotDbVersion()
        If (DBVersion = 1) Then
            ' Adds OilType to the LSP selection table created earlier in this method.
            _DatabaseConnection.Execute("ALTER TABLE BOT_LSP_SELECTION Add OilType varchar(255) ")
            DBVersion = DBVersion + 1
            UpdateBotDbVersion(DBVersion)
        End If

        If (DBVersion = 2) Then
            ' Adds MediaUrl to text transactions, so media links can be stored beside the message
            ' text.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Transaction Add MediaUrl varchar(500) ")
            DBVersion = DBVersion + 1
            UpdateBotDbVersion(DBVersion)
        End If

        If (DBVersion = 3) Then
            ' Widens template messages from the 255 characters they are created with to 1000.
            _DatabaseConnection.Execute("ALTER TABLE BOT_Text_Template ALTER TemplateMessage TYPE varchar(1000) ")
            DBVersion = DBVersion + 1
            UpdateBotDbVersion(DBVersion)
        End If
        If (DBVersion = 4) Then
            ' Brings an existing SharedSettings table to 1000 characters for MyValue.
            _DatabaseConnection.Execute(" ALTER TABLE SharedSettings ALTER MyValue TYPE varchar(1000) ")
            DBVersion = DBVersion + 1
            UpdateBotDbVersion(DBVersion)
        End If

        'need to do the notification here so that the database operations can complete
        If (txtInboundMessageFound) Then InsertTextMessageTransaction(New TextMessageItem("5555550100", "[RalroVex] Welcome to Message Manage Pro!", DateTime.Now, CType(Nothing, CustomerItem), TextMessageItem.MessageDirection.Inbound, String.Empty, String.Empty))
    End Sub

    ''' <summary>
    ''' Has no WHERE clause, so it overwrites every row. This relies on BOT_DbVersion holding a
    ''' single row, as CheckDatabaseTables creates it.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(ByVal Version As Integer)

        ' Version is an Integer, so its text in the statement can only be a number.
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        ' Reads only the first row; the returned value is converted to Integer on return.
        Return _DatabaseConnection.Scalar("SELECT FIRST 1 VersionNumber FROM BOT_DbVersion")
    End Function

    ''' <summary>
    ''' A TemplateID that is not a whole number is ignored without error. Only the parsed Integer
    ''' reaches the SQL, so the statement contains nothing but digits.
    ''' </summary>
    Public Overrides Sub DeleteTextMessageTemplate(ByVal TemplateID As String)
        Dim TemplateNumber As Integer
        If Not Integer.TryParse(TemplateID, TemplateNumber) Then Return
        Dim Query As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = " & TemplateNumber
        _DatabaseConnection.Execute(Query)
    End Sub

    ''' <summary>
    ''' Maps each row of the appointment query onto an AppointmentItem, in row order. Customer and
    ''' Vehicle stay unset when their id is negative.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(ByVal Results As DataTable) As List(Of AppointmentItem)
        Dim OutputList As New List(Of AppointmentItem)
        For Each ResultItem As DataRow In Results.Rows
            Dim AppointmentItem As New AppointmentItem
            ' Column names must match the aliases in GetAppointments. A renamed alias there causes
            ' an error at this point.
            AppointmentItem.AppointmentID = ResultItem.Item("AppointmentID")
            AppointmentItem.AppointmentDate = ResultItem.Item("AppointmentDate")
            ' DURATION is coalesced to 0 in the query, so it is never DBNull here.
            AppointmentItem.Hours = ResultItem.Item("DURATION")
            AppointmentItem.Note = ResultItem.Item("Note")
            ' A customer object is attached only for a CustomerID of 0 or more. Because the name
            ' columns are coalesced to empty strings, they can be assigned without null checks.
            If (ResultItem.Item("CustomerID") >= 0) Then
                Dim CustomerItem As New CustomerItem
                CustomerItem.CustomerID = ResultItem.Item("CustomerID")
                CustomerItem.Company = ResultItem.Item("Company")
                CustomerItem.FirstName = ResultItem.Item("FirstName")
                CustomerItem.LastName = ResultItem.Item("LastName")
                AppointmentItem.Customer = CustomerItem
            End If

            ' The same rule applies to vehicles. A VehicleID of 0 or more attaches a VehicleItem.
            If (ResultItem.Item("VehicleID") >= 0) Then
                Dim VehicleItem As New VehicleItem
                VehicleItem.VehicleID = ResultItem.Item("VehicleID")
                ' Model year is the only vehicle column the query does not coalesce, so it is the
                ' only one checked for DBNull. When it is null, Year keeps its default value.
                If Not IsDBNull(ResultItem.Item("VehicleYear")) Then VehicleItem.Year = ResultItem.Item("VehicleYear")
                VehicleItem.Make = ResultItem.Item("VehicleMake")
                VehicleItem.Model = ResultItem.Item("VehicleModel")
                AppointmentItem.Vehicle = VehicleItem
            End If

            OutputList.Add(AppointmentItem)
        Next
        Return OutputList
    End Function
    ''' <summary>
    ''' Uses 1970-01-01 as the start date, so every scheduled appointment after that date is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New DateTime(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Returns the customer's open, scheduled repair orders after StartDate, ordered by scheduled
    ''' date. Canceled and invoiced orders are left out.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal Customer As CustomerItem, ByVal StartDate As DateTime) As List(Of AppointmentItem)
        Dim Query As String = String.Empty
        Query += " SELECT distinct "
        Query += "     ROH.ROID AS AppointmentID, ROH.SCHEDDATE AS AppointmentDate, "
        ' The ROH row's ROID serves as the appointment id, and a missing duration becomes 0.
        Query += "     COALESCE(ROH.DURATION, 0) AS DURATION,   ROH.ROSTATUS as OrderType, "
        Query += "     iif(ROH.RONOTE IS NULL, '', ROH.RONOTE) AS Note, '' AS Category, "
        Query += "     ROH.CUSTID as CustomerID, "
        ' Customer id 0 takes the last name from CUSTNAME, and any other id uses LASTNAME. Either
        ' way a null becomes an empty string.
        Query += "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        Query += "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        Query += "     coalesce(c.COMPANY,'') AS Company, "
        Query += "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        ' Applies the same rule to vehicles. Vehicle id 0 takes VEHICLE as the make, and any other
        ' id uses MAKE.
        Query += "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
        Query += "     coalesce(VEH.MODEL,'') AS VehicleModel "
        ' Inner joins drop any repair order whose customer or vehicle row is missing. DISTINCT
        ' removes duplicate rows.
        Query += "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        ' {0} is the parsed customer number and {1} is StartDate formatted as yyyy-MM-dd, followed
        ' by a midnight time. The comparison is strictly greater than, so an appointment set
        ' exactly at midnight on StartDate is excluded.
        Query += "   WHERE ROH.SCHEDDATE > '{1} 0:0:0:0' AND ROH.CUSTID = {0} "
        Query += "     AND ROH.ROSTATUS <> 'Canceled' AND ROH.ROSTATUS <> 'Invoice' "
        Query += "   ORDER BY SCHEDDATE; "

        Dim CustomerNumber As Integer
        ' A non-numeric CustomerID returns an empty list without touching the database. Because
        ' only the parsed Integer is formatted into the query, the customer filter is always
        ' numeric.
        If Not Integer.TryParse(Customer.CustomerID, CustomerNumber) Then Return New List(Of AppointmentItem)
        ' StartDate is formatted with a fixed pattern, so the date text in the query does not
        ' depend on the machine's culture settings.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(Query, CustomerNumber, StartDate.ToString("yyyy-MM-dd"))))
    End Function


End Class
