' Defines the abstract data-access layer for shop management back ends. Each supported back end is
' a subclass that fills in the MustOverride queries and updates, and one shared instance is chosen
' from the connection configuration. Instance builds that object lazily through GetShopManagement,
' which alternates between testing the database connection and showing the connection dialog, then
' asks for a location when the back end is multi-location. After that, the shared SettingsManager
' loads defaults overlaid with stored values, and PerformPhoneHome runs the daily and weekly
' hooks. The concrete helper methods combine the abstract calls into narrower lookups, in-place
' filters and default-data seeding.
Imports System.Windows.Forms

''' <summary>
''' MustInherit base reached through Instance or ManagementTypeToShopManagement. The Shared fields
''' below are common to every subclass, so one process holds one connection, one config and one
''' settings manager at a time.
''' </summary>
Public MustInherit Class ShopManagement
    ' Class which accesses the database
    Public Enum ManagementType
        ''' <summary>
        ''' None is -1 and the following members count up from 0 in declared order, so the last
        ''' member is 14. Inserting a member in the middle shifts the integer of every later one.
        ''' None is also what the name conversion returns for unmatched text and what
        ''' GetManagementType returns when there is no config.
        ''' </summary>
        None = -1
        Mitchell59
        MitchellSE
        ROWriter
        Soldemex
        ShopController
        CymeRio
        Yes
        Selratix
        Vast
        TCS
        ROWriterSQL
        ScottSystems
        TireMaster
        MaxxTraxx
        MKey
    End Enum
    ''' <summary>
    ''' Protected Shared, so there is one connection manager for the whole process and subclasses
    ''' can see it. GetShopManagement replaces it on every connection attempt, including attempts
    ''' that then fail validation.
    ''' </summary>
    Protected Shared _DatabaseConnection As DatabaseConnectionManager
    ''' <summary>
    ''' Cached singleton behind Instance. DisposeInstance clears it, and a Nothing value makes the
    ''' next Instance access rebuild everything.
    ''' </summary>
    Private Shared _ShopManagementInstance As ShopManagement
    ''' <summary>
    ''' Created by Instance only after the singleton passes its table check. It is read through the
    ''' instance-level Settings property, so every subclass object sees the same manager.
    ''' </summary>
    Private Shared _Settings As SettingsManager
    ''' <summary>
    ''' Rebuilt on every pass of GetShopManagement. It then holds the chosen type, DSN and location
    ''' read by GetManagementType, GetLocationID and GetManagementName.
    ''' </summary>
    Private Shared _Config As ConnectionConfig
    Private Shared _Features As IFeatureSet

    ''' <summary>
    ''' While this is False, the connection-settings substitution in GetShopManagement never
    ''' happens.
    ''' </summary>
    Private Shared _IsDebugMode As Boolean = False
    ''' <summary>
    ''' Connection settings that replace the subclass's own settings only under the debug condition
    ''' checked in GetShopManagement.
    ''' </summary>
    Private Shared _DebugConnectionSettings As DatabaseConnectionSettings = New DatabaseConnectionSettings("SMUser", "YOUR_DEBUG_DB_PASSWORD")


#Region "Abstract Methods"
    Public MustOverride Function GetDatabaseHostComputer() As String
    ''' <summary>
    ''' Core work-order query. Every GetWorkOrders overload, GetWorkInProgress,
    ''' GetWorkOrdersPostedToday, GetStatusTrackerWorkOrders and GetWorkOrder build a parameter
    ''' object and call this. GetWorkOrder reads Count on the result, so a Nothing result would make
    ''' it throw.
    ''' </summary>
    Public MustOverride Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
    ''' <summary>
    ''' Vehicle query behind GetVehicle and GetVehicles(Customer). GetVehicle also reads Count on
    ''' the result directly.
    ''' </summary>
    Public MustOverride Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
    Public MustOverride Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
    ''' <summary>
    ''' Target of the public GetLineItemEmployees(LineItem) overload, which sets only LineItem on
    ''' the parameters.
    ''' </summary>
    Public MustOverride Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
    Public MustOverride Function CreateDatabaseConnection() As String
    Public MustOverride Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
    ''' <summary>
    ''' SettingsManager.Save calls this on every save to choose between threaded and synchronous
    ''' saving, so it should be cheap to call repeatedly.
    ''' </summary>
    Public MustOverride Function IsFeatureAvailable() As IFeatureSet
    ''' <summary>
    ''' Called once by Instance, right after the connection is validated and before any settings are
    ''' loaded through the new instance.
    ''' </summary>
    Public MustOverride Sub CheckDatabaseTables()
    ''' <summary>
    ''' GetShopManagement uses this to decide whether a location must be chosen before the instance
    ''' is returned.
    ''' </summary>
    Public MustOverride Function IsMultiLocation() As Boolean
    Public MustOverride Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
    Public MustOverride Function GetCustomers(SearchText As String) As List(Of CustomerItem)
    Public MustOverride Function GetCustomer(Customer As CustomerItem) As CustomerItem
    ''' <summary>
    ''' GetCustomerFromPhone passes True here and keeps only the first element of the result.
    ''' </summary>
    Public MustOverride Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
    ''' <summary>
    ''' Used by GetAppointments(Vehicle, IncludeCustomerOnlyAppointments) to find the vehicle's
    ''' owner. A Nothing result yields an empty appointment list.
    ''' </summary>
    Public MustOverride Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
    Public MustOverride Function GetCannedJobs() As List(Of CannedJobItem)
    Public MustOverride Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
    Public MustOverride Function GetWorkOrderFromScreen() As WorkOrderItem
    Public MustOverride Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
    Public MustOverride Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As List(Of TextMessageItem)
    Public MustOverride Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
    Public MustOverride Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
    ''' <summary>
    ''' Feeds UpdateAppointmentToConfirmed(Customer) and GetAppointmentNext, both with StartDate set
    ''' to now. Both take element 0 and read Count directly, so the order returned here decides
    ''' which appointment counts as next.
    ''' </summary>
    Public MustOverride Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
    Public MustOverride Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
    Public MustOverride Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
    Public MustOverride Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
    Public MustOverride Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
    ''' <summary>
    ''' GetCategoryItems wraps each pair into a CategoryItem and keeps the order returned here.
    ''' </summary>
    Public MustOverride Function GetCategories() As List(Of KeyValuePair(Of String, String))
    Public MustOverride Function GetCalendars() As List(Of KeyValuePair(Of String, String))
    Public MustOverride Function GetShop() As ShopItem
    Public MustOverride Function GetShops() As List(Of ShopItem)
    Public MustOverride Function GetPhoneDescriptions() As List(Of String)
    Public MustOverride Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
    Public MustOverride Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
    Public MustOverride Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
    Public MustOverride Function InsertTextMessageTemplate(Template As TitleDescriptionItem) As Integer
    Public MustOverride Sub UpdateTextMessageTemplate(Template As TitleDescriptionItem)
    Public MustOverride Sub DeleteTextMessageTemplate(TemplateID As String)
    Public MustOverride Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
    Public MustOverride Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
    Public MustOverride Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
    Public MustOverride Function GetTeamChatMostRecent() As TeamChatItem
    Public MustOverride Sub InsertTeamChat(TeamChat As TeamChatItem)
    ''' <summary>
    ''' GetEmployee fetches and scans this full list on every lookup.
    ''' </summary>
    Public MustOverride Function GetEmployees() As List(Of EmployeeItem)
    Public MustOverride Function GetBlackOutDates() As List(Of Date)
    Public MustOverride Sub InsertBlackOutDate(BlackOutDate As Date)
    Public MustOverride Sub DeleteBlackOutDate(BlackOutDate As Date)
    Public MustOverride Sub DeleteRecommendation(Recommendation As RecommendationItem)
    Public MustOverride Function GetVehicleOdometerFromScreen() As Integer
    Public MustOverride Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
    Public MustOverride Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
    Public MustOverride Sub UpdateAppointment(Appointment As AppointmentItem)
    ''' <summary>
    ''' Called by UpdateAppointmentToConfirmed(Customer) after any note change has already been
    ''' saved with UpdateAppointment.
    ''' </summary>
    Public MustOverride Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
    Public MustOverride Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
    Public MustOverride Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
    Public MustOverride Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
    Public MustOverride Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
    Public MustOverride Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
    Public MustOverride Sub UpdateBotDbVersion(Version As Integer)
    Public MustOverride Sub UpdateCustomer(Customer As CustomerItem)
    Public MustOverride Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
    Public MustOverride Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
    Public MustOverride Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
    Public MustOverride Function GetCoupons() As List(Of CouponItem)
    Public MustOverride Sub DeleteCoupon(Coupon As CouponItem)
    Public MustOverride Sub InsertCoupon(Coupon As CouponItem)
    Public MustOverride Function GetBotDbVersion() As Integer
    Public MustOverride Function GetReportProFileNames() As ReportProFileNameItem
    ''' <summary>
    ''' GetShopManagement overwrites DSN on the returned object, so any DSN filled in here is
    ''' replaced by the config's value.
    ''' </summary>
    Public MustOverride Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
    Public MustOverride Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
    Public MustOverride Function GetInspectionTemplates() As List(Of InspectionItem)
    Public MustOverride Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
    Public MustOverride Function InsertInspectionTemplate(ReportTitle As String) As Integer
    Public MustOverride Sub DeleteInspectionTemplate(MPIHeaderID As String)
    ''' <summary>
    ''' GetInspectionTemplate loads the result into Groups for each header whose ID matches.
    ''' </summary>
    Public MustOverride Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
    Public MustOverride Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
    Public MustOverride Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
    Public MustOverride Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
    Public MustOverride Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
    Public MustOverride Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
    Public MustOverride Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
    Public MustOverride Sub UpdateInspectionTemplate(Inspection As InspectionItem)
    Public MustOverride Function GetInspectionPoints() As List(Of InspectionPointItem)
    ''' <summary>
    ''' First of the three calls GetInspectionPoint combines. A Nothing result here stops the
    ''' canned-item and canned-job lookups.
    ''' </summary>
    Public MustOverride Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
    ''' <summary>
    ''' Also filtered by item type through the public two-argument overload, which removes entries
    ''' from the list returned here.
    ''' </summary>
    Public MustOverride Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer) As List(Of InspectionCannedItem)
    Public MustOverride Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
    Public MustOverride Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
    Public MustOverride Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
    Public MustOverride Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
    Public MustOverride Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
    Public MustOverride Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
    Public MustOverride Sub UpdateInspectionPoint(Point As InspectionPointItem)
    Public MustOverride Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
    Public MustOverride Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
    Public MustOverride Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
    Public MustOverride Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
    Public MustOverride Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
    Public MustOverride Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
    ''' <summary>
    ''' The public overload that takes a key string filters the list returned here.
    ''' </summary>
    Public MustOverride Function GetWelcomeStationUpsells() As List(Of UpsellItem)
    Public MustOverride Function GetInspectionHeaders() As List(Of InspectionItem)
    Public MustOverride Function GetInspectionHeader(MPIID As Integer) As InspectionItem
    Public MustOverride Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
    Public MustOverride Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
    Public MustOverride Sub UpdateImage(Image As ImageItem)
    Public MustOverride Sub DeleteImage(Image As ImageItem)
    Public MustOverride Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
    Public MustOverride Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
    Public MustOverride Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
    Public MustOverride Sub UpdateInspectionHeader(Inspection As InspectionItem)
    Public MustOverride Sub UpdateInspectionDetail(Point As InspectionPointItem)
    Public MustOverride Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
    Public MustOverride Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
    Public MustOverride Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
    Public MustOverride Function GetMobileConfigInfo() As MobileConfigItem
    Public MustOverride Function GetCloudPrint(LastDate As DateTime, ComputerName As String) As List(Of CloudPrintItem)
    Public MustOverride Function GetReviews() As List(Of ReviewItem)
    ''' <summary>
    ''' The list overload in this class calls this once per detail item.
    ''' </summary>
    Public MustOverride Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
    Public MustOverride Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
    Public MustOverride Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
    Public MustOverride Function GetPaymentTypes() As List(Of PaymentTypeItem)
    Public MustOverride Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
    Public MustOverride Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
    Public MustOverride Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
    Public MustOverride Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
    Public MustOverride Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
    Public MustOverride Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
    Public MustOverride Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
    ''' <summary>
    ''' The list overload in this class calls this once per review.
    ''' </summary>
    Public MustOverride Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
    Public MustOverride Sub InsertTextMessageQueueReviewRequests()
    Public MustOverride Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
    Public MustOverride Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
    Public MustOverride Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
    ''' <summary>
    ''' PerformPhoneHome calls the weekly hook when seven or more calendar days have passed since
    ''' the stored weekly date. It calls the daily hook on each new calendar day.
    ''' </summary>
    Friend MustOverride Sub PerformPhoneHomeWeekly()
    Friend MustOverride Sub PerformPhoneHomeDaily()

    ''' <summary>
    ''' RefreshSettings ignores the returned dictionary. Stored values take effect only if they are
    ''' written into the dictionary passed in, whose keys arrive carrying their default or current
    ''' values. RefreshSetting passes a one-entry dictionary instead.
    ''' </summary>
    Protected MustOverride Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
    ''' <summary>
    ''' Called by SettingsManager.Save(Key) without holding the settings lock, possibly on a
    ''' background thread started by SaveAsync.
    ''' </summary>
    Protected MustOverride Sub InsertOrUpdateSetting(Key As String, Value As Object)
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Exact, case-sensitive match against the display strings. Any other text, including a name
    ''' with different spacing or punctuation, yields None. Each case must stay the inverse of
    ''' ManagementTypeToManagementName, or a name listed by GetManagementNames would not convert
    ''' back to its type.
    ''' </summary>
    Public Shared Function ManagementNameToManagementType(ManagementName As String) As ManagementType
        Dim ManageType As ManagementType = ManagementType.None
        Select Case ManagementName
            Case "Mitchell/ShopKey 5.9"
                ManageType = ManagementType.Mitchell59
            Case "Mitchell/ShopKey TeamWorks SE"
                ManageType = ManagementType.MitchellSE
            Case "RO Writer (1.x)"
                ManageType = ManagementType.ROWriter
            Case "RO Writer SQL (2.x)"
                ManageType = ManagementType.ROWriterSQL
            Case "Soldemex TRACS"
                ManageType = ManagementType.Soldemex
            Case "CymeRio Manage"
                ManageType = ManagementType.CymeRio
            Case "Selratix TireWorks HD"
                ManageType = ManagementType.Selratix
            Case "Vast"
                ManageType = ManagementType.Vast
            Case "TCS TirePower"
                ManageType = ManagementType.TCS
            Case "ASA TireMaster"
                ManageType = ManagementType.TireMaster
            Case "MKey"
                ManageType = ManagementType.MKey
            Case "MaxxTraxx"
                ManageType = ManagementType.MaxxTraxx
        End Select
        Return ManageType
    End Function

    ''' <summary>
    ''' Members without a case here keep the empty-string result. Three members besides None have no
    ''' name, and GetManagementNames uses the empty result to leave them out.
    ''' </summary>
    Public Shared Function ManagementTypeToManagementName(ManageType As ManagementType) As String
        Dim ManagementName As String = String.Empty
        Select Case ManageType
            Case ManagementType.Mitchell59
                ManagementName = "Mitchell/ShopKey 5.9"
            Case ManagementType.MitchellSE
                ManagementName = "Mitchell/ShopKey TeamWorks SE"
            Case ManagementType.ROWriter
                ManagementName = "RO Writer (1.x)"
            Case ManagementType.ROWriterSQL
                ManagementName = "RO Writer SQL (2.x)"
            Case ManagementType.Soldemex
                ManagementName = "Soldemex TRACS"
            Case ManagementType.CymeRio
                ManagementName = "CymeRio Manage"
            Case ManagementType.Selratix
                ManagementName = "Selratix TireWorks HD"
            Case ManagementType.Vast
                ManagementName = "Vast"
            Case ManagementType.TCS
                ManagementName = "TCS TirePower"
            Case ManagementType.TireMaster
                ManagementName = "ASA TireMaster"
            Case ManagementType.MKey
                ManagementName = "MKey"
            Case ManagementType.MaxxTraxx
                ManagementName = "MaxxTraxx"
        End Select
        Return ManagementName
    End Function

    ''' <summary>
    ''' Creates a new subclass object for the type but does not set up the shared connection;
    ''' GetShopManagement does that afterwards. Any type without a case, None included, returns
    ''' Nothing. GetShopManagement treats Nothing as a failed configuration and answers with the
    ''' connection dialog.
    ''' </summary>
    Public Shared Function ManagementTypeToShopManagement(ManageType As ManagementType) As ShopManagement
        Dim oShopManagement As ShopManagement = Nothing
        Select Case ManageType
            Case ManagementType.MitchellSE
                oShopManagement = New ShopManagementMitchellSE
            Case ManagementType.Mitchell59
                oShopManagement = New ShopManagementMitchell59
            Case ManagementType.Soldemex
                oShopManagement = New ShopManagementSoldemexFirebird
            Case ManagementType.ROWriter
                oShopManagement = New ShopManagementROWriter
            Case ManagementType.ROWriterSQL
                oShopManagement = New ShopManagementROWriterSQL
            Case ManagementType.CymeRio
                oShopManagement = New ShopManagementCymeRio
            Case ManagementType.TireMaster
                oShopManagement = New ShopManagementTireMaster
            Case ManagementType.Selratix
                oShopManagement = New ShopManagementSelratix
            Case ManagementType.Vast
                oShopManagement = New ShopManagementVast
            Case ManagementType.MKey
                oShopManagement = New ShopManagementMKey
            Case ManagementType.MaxxTraxx
                oShopManagement = New ShopManagementMaxxTraxx
        End Select
        Return oShopManagement
    End Function

    ''' <summary>
    ''' Builds the selectable list by walking every enum value and keeping those with a non-empty
    ''' display name. Adding a name case in ManagementTypeToManagementName is therefore enough to
    ''' list a type. Enum.GetValues orders values by their unsigned binary value, which places None
    ''' (-1) last; it is dropped anyway because its name is empty.
    ''' </summary>
    Public Shared Function GetManagementNames() As List(Of String)
        Dim ManagementNames As New List(Of String)
        For Each ManageType As ManagementType In CType(System.Enum.GetValues(GetType(ManagementType)), ManagementType()).ToList()
            Dim ManagementName As String = ManagementTypeToManagementName(ManageType)
            If ManagementName <> String.Empty Then
                ManagementNames.Add(ManagementName)
            End If
        Next
        Return ManagementNames
    End Function

    ''' <summary>
    ''' Reads the type from the shared config. Before GetShopManagement has run, _Config is Nothing,
    ''' and the result is None instead of an exception.
    ''' </summary>
    Public Function GetManagementType() As ManagementType
        Dim ManagementType As ManagementType = ManagementType.None
        If _Config IsNot Nothing Then
            ManagementType = _Config.ShopManagementType
        End If
        Return ManagementType
    End Function

    ''' <summary>
    ''' Clears only the singleton reference. _Config, _Settings and _DatabaseConnection keep their
    ''' values until the next Instance access rebuilds them through GetShopManagement and a new
    ''' SettingsManager.
    ''' </summary>
    Shared Sub DisposeInstance()
        _ShopManagementInstance = Nothing
    End Sub

    ''' <summary>
    ''' Lazy singleton whose steps must run in this order. GetShopManagement sets _Config and the
    ''' shared connection, CheckDatabaseTables runs against that connection, SettingsManager loads
    ''' settings through the new instance, and only then can PerformPhoneHome read Settings.
    ''' Settings returns the shared _Settings, which would still be Nothing or stale if the steps
    ''' were reordered.
    ''' </summary>
    Public Shared ReadOnly Property Instance As ShopManagement
        Get
            If _ShopManagementInstance Is Nothing Then
                ' May show the connection and location dialogs and block until the user finishes
                ' or cancels.
                _ShopManagementInstance = GetShopManagement()
                ' On cancel nothing is cached, so the next access starts the dialogs again.
                If _ShopManagementInstance IsNot Nothing Then
                    _ShopManagementInstance.CheckDatabaseTables()
                    _Settings = New SettingsManager(_ShopManagementInstance)
                    ' Runs after settings are loaded because both date checks read and save
                    ' settings.
                    _ShopManagementInstance.PerformPhoneHome()
                End If
            End If
            Return _ShopManagementInstance
        End Get
    End Property

    ''' <summary>
    ''' Instance-level view of the shared _Settings. On an object made directly by
    ''' ManagementTypeToShopManagement, this is Nothing unless Instance has already run.
    ''' </summary>
    Public ReadOnly Property Settings As SettingsManager
        Get
            Return _Settings
        End Get
    End Property

    ''' <summary>
    ''' Returns a connected, configured subclass, or Nothing when the user cancels either dialog.
    ''' Each pass rebuilds _Config and the subclass, so a retry after the connection dialog works
    ''' from a newly constructed config object. ConfigExists only becomes True through
    ''' IsValidConnection; an unknown type skips the test, leaves it False and goes straight to the
    ''' dialog.
    ''' </summary>
    Private Shared Function GetShopManagement() As ShopManagement
        Dim oShopManagement As ShopManagement = Nothing
        Dim ConfigExists As Boolean = False
        Dim IsCancelled As Boolean = False
        Do
            ' Create the management type from the configuration file
            _Config = New ConnectionConfig
            oShopManagement = ManagementTypeToShopManagement(_Config.ShopManagementType)

            ' Setup and then test the connection to the database
            If oShopManagement IsNot Nothing Then
                ' The subclass supplies its own connection settings. The DSN is then always taken
                ' from the config and written onto that same object before the connection manager
                ' is built.
                Dim ConnectionSettings As DatabaseConnectionSettings = oShopManagement.GetDatabaseConnectionSettings
                ' The subclass's settings are replaced by _DebugConnectionSettings only when
                ' _IsDebugMode is True and the machine name equals one fixed name.
                If _IsDebugMode AndAlso My.Computer.Name = "devpc.example" Then
                    ConnectionSettings = _DebugConnectionSettings
                End If
                ConnectionSettings.DSN = _Config.DSN
                ' Replaces the shared connection used by every subclass, even when this attempt
                ' then fails validation.
                _DatabaseConnection = New DatabaseConnectionManager(ConnectionSettings)
                ConfigExists = _DatabaseConnection.IsValidConnection()
            End If

            If ConfigExists = False Then
                ' ShowConnectionDialog returns True for cancel. The loop ends on either a valid
                ' connection or that cancel.
                IsCancelled = Dialogs.ShowConnectionDialog()
            End If
        Loop Until ConfigExists = True Or IsCancelled = True
        ' A cancel here means no subclass is returned, even if one was built. Instance then caches
        ' nothing.
        If IsCancelled Then
            Return Nothing
        Else

            If oShopManagement IsNot Nothing Then
                ' A location is asked for only on multi-location back ends, and only when the
                ' config has none yet. A stored location skips the prompt.
                If oShopManagement.IsMultiLocation Then
                    If _Config.Location = String.Empty Then
                        ' Repeats the dialog until a non-empty LocationID is chosen or the dialog
                        ' reports cancel. A dialog that closes with an empty ID and no cancel is
                        ' shown again.
                        Do
                            Dim locForm As New LocationDialog(oShopManagement)
                            locForm.ShowDialog()
                            IsCancelled = locForm.IsCancelled
                            If Not IsCancelled Then
                                ' Written to the shared config, so GetLocationID returns it until
                                ' the config is rebuilt.
                                _Config.Location = locForm.LocationID
                            End If
                        Loop Until _Config.Location <> String.Empty Or IsCancelled = True
                        If IsCancelled Then
                            ' A cancelled location prompt discards the connected instance
                            ' entirely, even though the connection is already in
                            ' _DatabaseConnection.
                            Return Nothing
                        End If
                    End If
                End If
            End If

            Return oShopManagement

        End If
    End Function

    ''' <summary>
    ''' Asks the subclass to stop at the first match and returns element 0. The result is Nothing
    ''' when the list is Nothing or empty, and with several matches only the first is used.
    ''' </summary>
    Public Function GetCustomerFromPhone(PhoneNumber As PhoneNumberItem) As CustomerItem
        Dim _Customer As CustomerItem = Nothing
        Dim _Customers As List(Of CustomerItem) = GetCustomersFromPhone(PhoneNumber, True)
        If _Customers IsNot Nothing AndAlso _Customers.Count > 0 Then
            _Customer = _Customers(0)
        End If
        Return _Customer
    End Function

    ''' <summary>
    ''' Wraps each key/value pair from GetCategories in a CategoryItem, keeping the order. An empty
    ''' category list gives an empty list.
    ''' </summary>
    Public Function GetCategoryItems() As List(Of CategoryItem)
        Dim KeyValueCats As List(Of KeyValuePair(Of String, String)) = GetCategories()
        Dim CatItems As New List(Of CategoryItem)
        For Each item In KeyValueCats
            CatItems.Add(New CategoryItem(item))
        Next
        Return CatItems
    End Function

    ''' <summary>
    ''' Each work-order overload below sets one field of WorkOrderSearchParameters and leaves
    ''' filtering to the subclass's GetWorkOrders(Parameters). Overriding one overload changes only
    ''' that entry point.
    ''' </summary>
    Public Overridable Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim Parms As New WorkOrderSearchParameters With {.WorkInProgress = True}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetWorkOrdersPostedToday() As List(Of WorkOrderItem)
        ' StartDate is midnight today and EndDate is the current moment. A call at 14:30 therefore
        ' covers 00:00 to 14:30 today, with WorkInProgress False.
        Dim Parms As New WorkOrderSearchParameters With {.WorkInProgress = False, .StartDate = Date.Today, .EndDate = Date.Now}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        ' Free-text search; how SearchText is matched is decided entirely by the subclass.
        Dim Parms As New WorkOrderSearchParameters With {.SearchText = SearchText}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Dim Parms As New WorkOrderSearchParameters With {.IsStatusTracker = True}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        ' Both ends of the range are passed through unchanged, so whether EndDate is inclusive
        ' depends on the subclass.
        Dim Parms As New WorkOrderSearchParameters With {.StartDate = StartDate, .EndDate = EndDate}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim Parms As New WorkOrderSearchParameters With {.Customer = Customer}
        Return GetWorkOrders(Parms)
    End Function

    Public Overridable Function GetWorkOrders(Vehicle As VehicleItem) As List(Of WorkOrderItem)
        Dim Parms As New WorkOrderSearchParameters With {.Vehicle = Vehicle}
        Return GetWorkOrders(Parms)
    End Function

    ''' <summary>
    ''' Looks up one work order by passing the item itself as the filter. The first result wins, and
    ''' an empty list gives Nothing.
    ''' </summary>
    Public Overridable Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim Parms As New WorkOrderSearchParameters With {.WorkOrder = WorkOrder}
        Dim WorkOrders As List(Of WorkOrderItem) = GetWorkOrders(Parms)
        Return If(WorkOrders.Count > 0, WorkOrders(0), Nothing)
    End Function

    ''' <summary>
    ''' Same first-or-Nothing pattern as GetWorkOrder, applied to vehicles.
    ''' </summary>
    Public Overridable Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim Parms As New VehicleSearchParameters With {.Vehicle = Vehicle}
        Dim Vehicles As List(Of VehicleItem) = GetVehicles(Parms)
        Return If(Vehicles.Count > 0, Vehicles(0), Nothing)
    End Function

    Public Overridable Function GetVehicles(Customer As CustomerItem) As List(Of VehicleItem)
        Dim Parms As New VehicleSearchParameters With {.Customer = Customer}
        Return GetVehicles(Parms)
    End Function

    ''' <summary>
    ''' Convenience form that builds parameters with only LineItem set.
    ''' </summary>
    Public Overridable Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim Parms As New LineItemEmployeeSearchParameters With {.LineItem = LineItem}
        Return GetLineItemEmployees(Parms)
    End Function

    ''' <summary>
    ''' The base versions of InsertCustomer and InsertVehicle have empty bodies. Unless a subclass
    ''' overrides them, they write nothing and return Nothing.
    ''' </summary>
    Public Overridable Function InsertCustomer(Customer As CustomerItem) As CustomerItem

    End Function

    Public Overridable Function InsertVehicle(Vehicle As VehicleItem) As VehicleItem

    End Function

    ''' <summary>
    ''' Returns Nothing by default, not an empty list, so callers that iterate the result depend on
    ''' an override.
    ''' </summary>
    Public Overridable Function GetStatuses() As List(Of StatusItem)

    End Function

    ''' <summary>
    ''' Does nothing unless a subclass overrides it.
    ''' </summary>
    Public Overridable Sub UpdateWorkOrderWorkflow(WorkOrder As WorkOrderItem)

    End Sub

    ''' <summary>
    ''' The default export is a new, empty History object rather than Nothing.
    ''' </summary>
    Public Overridable Function GetHistoryExport() As BayIQHelper.History
        Return New BayIQHelper.History
    End Function

    ''' <summary>
    ''' Calls the single-item abstract overload once per detail, in list order. An exception on one
    ''' item stops the loop and leaves earlier items already inserted.
    ''' </summary>
    Public Sub InsertReviewDetail(ReviewDetails As List(Of ReviewItem.ReviewDetailItem))
        For Each ReviewDetail In ReviewDetails
            InsertReviewDetail(ReviewDetail)
        Next
    End Sub

    ''' <summary>
    ''' Same per-item pattern for review summaries: one InsertOrUpdateReviewSummary call per review,
    ''' with no batching.
    ''' </summary>
    Public Sub InsertOrUpdateReviewSummary(Reviews As List(Of ReviewItem))
        For Each Review In Reviews
            InsertOrUpdateReviewSummary(Review)
        Next
    End Sub

    ''' <summary>
    ''' The default is an empty list, so back ends without status tracking return no items instead
    ''' of Nothing.
    ''' </summary>
    Public Overridable Function GetStatusTrackerItems() As List(Of WorkOrderStatusItem)
        Return New List(Of WorkOrderStatusItem)
    End Function

    ''' <summary>
    ''' Runs the daily and weekly hooks when their stored last-run date is missing, empty or far
    ''' enough back. DateDiff with DateInterval.Day counts calendar-day boundaries between the
    ''' stored midnight and now. A date stored yesterday gives 1 and fires the daily hook even
    ''' minutes after midnight; the weekly hook needs 7, so a date stored on a Monday fires again
    ''' from the next Monday.
    ''' </summary>
    Public Sub PerformPhoneHome()
        ' The stored value must be in yyyy-MM-dd form, or ParseExact throws. Short-circuit OrElse
        ' keeps ParseExact from running on Nothing or an empty string.
        If Settings("BOT.General.DailyLastDate") = Nothing OrElse Settings("BOT.General.DailyLastDate") = "" OrElse DateDiff(DateInterval.Day, Date.ParseExact(CStr(Settings("BOT.General.DailyLastDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Date.Now) >= 1 Then
            ' The date is persisted before the hook runs, so a hook that throws is not retried
            ' until the next day.
            Settings.SetSettingAndSave("BOT.General.DailyLastDate", Date.Now.ToString("yyyy-MM-dd"))
            PerformPhoneHomeDaily()
        End If
        ' Independent of the daily check. With the default settings, both hooks fire in the same
        ' call, daily first.
        If Settings("BOT.General.WeeklyLastDate") = Nothing OrElse Settings("BOT.General.WeeklyLastDate") = "" OrElse DateDiff(DateInterval.Day, Date.ParseExact(CStr(Settings("BOT.General.WeeklyLastDate")), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), Date.Now) >= 7 Then
            ' As with the daily date, the weekly date is saved before the hook starts.
            Settings.SetSettingAndSave("BOT.General.WeeklyLastDate", Date.Now.ToString("yyyy-MM-dd"))
            PerformPhoneHomeWeekly()
        End If
    End Sub

    ''' <summary>
    ''' The default adds no extra report parameters; subclasses override this to supply key/value
    ''' pairs.
    ''' </summary>
    Public Overridable Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    ''' <summary>
    ''' Filters the subclass's full canned-item list in place down to one ItemType. Walking indexes
    ''' from the end keeps RemoveAt from shifting items not yet checked. With types [X, Y, X] and
    ''' filter X, index 2 stays, index 1 is removed and index 0 stays, giving [X, X].
    ''' </summary>
    Public Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer, Type As InspectionCannedItem.ItemType) As List(Of InspectionCannedItem)
        Dim Items As List(Of InspectionCannedItem) = GetInspectionPointCannedItems(MPIPointID)
        If Items.Count > 0 Then
            For Index = Items.Count - 1 To 0 Step -1
                If Items(Index).CannedItemtype <> Type Then
                    Items.RemoveAt(Index)
                End If
            Next
        End If
        Return Items
    End Function

    ''' <summary>
    ''' Linear search over a freshly fetched GetEmployees list. Both EmployeeID and LocationID must
    ''' match, so the same ID at another location is not returned. The first match wins, and no
    ''' match gives Nothing.
    ''' </summary>
    Public Function GetEmployee(ByVal Employee As EmployeeItem) As EmployeeItem
        Dim matchEmployee As EmployeeItem = Nothing
        For Each e In GetEmployees()
            ' And, unlike AndAlso, evaluates both comparisons on every employee.
            If e.EmployeeID = Employee.EmployeeID And e.LocationID = Employee.LocationID Then
                matchEmployee = e
                Exit For
            End If
        Next
        Return matchEmployee
    End Function
    ''' <summary>
    ''' Keeps upsells whose Key contains the given text, compared case-sensitively. With the seeded
    ''' defaults, "summer" keeps only the four summer_checks items, while "_checks" keeps all 26.
    ''' The filtering runs backwards for the same index-shift reason as the canned-item filter.
    ''' </summary>
    Public Function GetWelcomeStationUpsells(ByVal Key As String) As List(Of UpsellItem)
        Dim Items As List(Of UpsellItem) = GetWelcomeStationUpsells()
        If Items.Count > 0 Then
            For Index = Items.Count - 1 To 0 Step -1
                If Items(Index).Key.Contains(Key) = False Then
                    Items.RemoveAt(Index)
                End If
            Next
        End If
        Return Items
    End Function
    ''' <summary>
    ''' Combines three subclass calls: the point's details, then its canned items and canned jobs
    ''' attached to that same object. When the details lookup returns Nothing, the list lookups are
    ''' skipped and Nothing is returned.
    ''' </summary>
    Public Function GetInspectionPoint(ByVal MPIPointID As Integer) As InspectionPointItem
        Dim Inspection As InspectionPointItem = GetInspectionPointDetails(MPIPointID)
        If Inspection IsNot Nothing Then
            Inspection.CannedItemList = GetInspectionPointCannedItems(MPIPointID)
            Inspection.CannedJobList = GetInspectionPointCannedJobs(MPIPointID)
        End If
        Return Inspection
    End Function

    ''' <summary>
    ''' MPIHeaderID has no declared type, so it is an Object and the comparison below is late-bound.
    ''' Every template is checked without exiting early, so with duplicate IDs each match loads its
    ''' groups and the last match is returned. No match returns Nothing.
    ''' </summary>
    Public Function GetInspectionTemplate(MPIHeaderID) As InspectionItem
        Dim Inspection As InspectionItem = Nothing
        Dim Inspections As List(Of InspectionItem) = GetInspectionTemplates()
        For Each Insp In Inspections
            If Insp.MPIHeaderID = MPIHeaderID Then
                Inspection = Insp
                ' Groups are loaded only for matching templates, so non-matching items from the
                ' list stay without detail.
                Inspection.Groups = GetInspectionTemplateDetails(MPIHeaderID)
            End If
        Next
        Return Inspection
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Shared connection manager set by GetShopManagement; every instance returns the same one.
    ''' </summary>
    Public ReadOnly Property DatabaseConnection As DatabaseConnectionManager
        Get
            Return _DatabaseConnection
        End Get
    End Property

    ''' <summary>
    ''' Reads the location from the shared config. Unlike GetManagementType there is no Nothing
    ''' check, so this needs GetShopManagement to have run first.
    ''' </summary>
    Public Function GetLocationID() As String
        Return _Config.Location
    End Function

    ''' <summary>
    ''' Same unguarded _Config read, converted to its display name. Types without a name give an
    ''' empty string.
    ''' </summary>
    Public Function GetManagementName() As String
        Dim ManageType As ManagementType = _Config.ShopManagementType
        Return ManagementTypeToManagementName(ManageType)
    End Function

    ''' <summary>
    ''' Returns the message number only when it matches the stored key. The three stored parts are
    ''' joined, so "12", "34" and "56" give "123456". The shop phone and that number are joined with
    ''' a bar, encrypted, and compared with the stored sKey. Any mismatch, including a shop phone
    ''' changed since the key was stored, yields an empty string.
    ''' </summary>
    Public Function GetMessageManagerNumber() As String
        Dim Number As String = Settings("BOT.MessageManager.sMsgNum1") & Settings("BOT.MessageManager.sMsgNum2") & Settings("BOT.MessageManager.sMsgNum3")
        ' GetShop is queried on every call, so the check always uses the current shop phone.
        Dim PKey As String = EncryptionManager.Encrypt($"{GetShop.Phone}|{Number}")
        If PKey <> Settings("BOT.MessageManager.sKey") Then
            Number = String.Empty
        End If
        Return Number
    End Function
#End Region

#Region "Setup Procedures"

    ''' <summary>
    ''' Convenience overload that deletes by the template's ID through the string-keyed abstract
    ''' method.
    ''' </summary>
    Public Sub DeleteTextMessageTemplate(Template As TitleDescriptionItem)
        DeleteTextMessageTemplate(Template.ID)
        Return
    End Sub
    ''' <summary>
    ''' Confirms the customer's first appointment from now onward, as returned by
    ''' GetAppointments(Customer, StartDate). The returned date is that appointment's date, or the
    ''' current time when there are none.
    ''' </summary>
    Public Function UpdateAppointmentToConfirmed(Customer As CustomerItem) As Date
        Dim LastApptDate As Date = Date.Now
        Dim Appointments As List(Of AppointmentItem) = GetAppointments(Customer, Date.Now)
        If Appointments.Count > 0 Then
            Dim Appointment As AppointmentItem = Appointments(0)
            LastApptDate = Appointment.AppointmentDate
            ' The label is prefixed only if the note does not already contain it. With the default
            ' label "[Confirmed]", a note "Oil change" becomes "[Confirmed] Oil change" once, and
            ' repeat calls leave it alone.
            If Appointment.Note.Contains(Settings("BOT.MessageManager.sConfirmedLabel")) = False Then
                Appointment.Note = Settings("BOT.MessageManager.sConfirmedLabel") & " " & Appointment.Note
                UpdateAppointment(Appointment)
            End If
            ' Runs whether or not the note changed, so confirming an already-labelled appointment
            ' still reaches the subclass.
            UpdateAppointmentToConfirmed(Appointment)
        End If
        Return LastApptDate
    End Function

    ''' <summary>
    ''' Returns the first appointment from now onward in the order the subclass returns them, or
    ''' Nothing.
    ''' </summary>
    Public Function GetAppointmentNext(Customer As CustomerItem) As AppointmentItem
        Dim NextAppt As AppointmentItem = Nothing
        Dim Appointments As List(Of AppointmentItem) = GetAppointments(Customer, Date.Now)
        If Appointments.Count > 0 Then
            NextAppt = Appointments(0)
        End If
        Return NextAppt
    End Function

    ''' <summary>
    ''' Finds the vehicle's owner and filters that customer's appointments; if no owner is found,
    ''' the list is empty. An appointment with no vehicle, or whose VehicleID is empty, counts as
    ''' customer-only and is kept only when IncludeCustomerOnlyAppointments is True. For vehicle V1
    ''' with the flag False, appointments for V1 are kept, and those for V2 or with no vehicle are
    ''' dropped.
    ''' </summary>
    Public Function GetAppointments(Vehicle As VehicleItem, IncludeCustomerOnlyAppointments As Boolean) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        Dim Customer As CustomerItem = GetCustomerFromVehicle(Vehicle)
        If Customer IsNot Nothing Then
            For Each Appt In GetAppointments(Customer)
                If Appt.Vehicle Is Nothing Then
                    If IncludeCustomerOnlyAppointments Then
                        Appointments.Add(Appt)
                    End If
                Else
                    ' The inner check uses And, so both sides are evaluated, but the result only
                    ' adds appointments for this vehicle or flagged customer-only ones.
                    If Appt.Vehicle.VehicleID = Vehicle.VehicleID OrElse (Appt.Vehicle.VehicleID = String.Empty And IncludeCustomerOnlyAppointments) Then
                        Appointments.Add(Appt)
                    End If
                End If
            Next
        End If
        Return Appointments
    End Function

    ''' <summary>
    ''' Inserts seven English and five Spanish templates on every call. Nothing checks for existing
    ''' ones, so calling it twice stores each template twice. The bracketed tokens are stored here
    ''' as literal text.
    ''' </summary>
    Public Sub CreateTextMessageTemplateDefaults()
        InsertTextMessageTemplate(New TitleDescriptionItem("* Service Due", "Hi [CustomerName], our records indicate your vehicle may be due for service, call [ShopPhone] or reply back to schedule an appointment"))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Vehicle Pickup", "Hi [CustomerName], your vehicle is ready for pickup at [ShopName]! Call [ShopPhone] for special arrangements [OptOut]"))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Thank You", "Hi [CustomerName], Thanks again for your business, we really do appreciate it. If you have any questions please call [ShopName] [ShopPhone]"))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Appointment", "Hi [CustomerName], your [Vehicle] is due for service on [AppointmentDate] at [ShopName] [ShopPhone]. Reply C to Confirm, or text back with alternate date, or STOP to stop all future text communications with our shop."))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Schedule", "Hi [CustomerName], a reminder that your [Vehicle] is scheduled for [AppointmentDate] at [ShopName] [ShopPhone]. [ReplyToConfirm] [OptOut]"))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Estimate Ready", "[CustomerName] Your [Vehicle] has been diagnosed and an estimate prepared. Please call [ShopPhone] so we can discuss repair costs & completion time, Thanks."))
        InsertTextMessageTemplate(New TitleDescriptionItem("* Add To Calendar", "Hi [CustomerName], Press the following link to add your next [Vehicle] service to your calendar: [AppointmentAddToCalendarLink]"))

        'Spanish
        InsertTextMessageTemplate(New TitleDescriptionItem("Mantenimiento de el Carro", "Hola [CustomerName], Nuestros records indican que su vehiculo le podria haber llegado el momento de mantenimiento,Por favor Llame a [ShopPhone] oh responder para atras para programar una cita para el servicio."))
        InsertTextMessageTemplate(New TitleDescriptionItem("Buscar su Vehiculo", "Hola [CustomerName], su vehiculo esta listo para recogerlo en [ShopName] por favor llame a [ShopPhone] para arreglos especiales. Oprima STOP para no recivir estos mensajes mas."))
        InsertTextMessageTemplate(New TitleDescriptionItem("Gracias", "Hola [CustomerName], Gracias otraves por su negocios, nosotros realmente lo apreciamos. Si usted tiene algunas pregunta por favor llame a [ShopName] al [ShopPhone]."))
        InsertTextMessageTemplate(New TitleDescriptionItem("Cita", "Hola [CustomerName], este es un recuerdo de su cita en [Fecha de la Cita] con [ShopName][ShopPhone]. Responda C para confirmar oh oprima STOP para no recivir estos mensajes mas."))
        InsertTextMessageTemplate(New TitleDescriptionItem("Una cita Arreglada", "Hola [CustomerName], este mensaje es un recuerdo de la cita de su [Vehiculo] que usted tiene para [AppointmentDate] con [ShopName] [ShopPhone]. Responda C para confirmar oh oprima STOP para no recivir estos mensajes mas."))
    End Sub

    ''' <summary>
    ''' Seeds 26 upsells across eight keys: four each for summer, winter, fall and spring checks,
    ''' two each for rain and snow, and three each for cold and heat. The third argument is the Key
    ''' that GetWelcomeStationUpsells(Key) filters on. As with the template seeding, repeated calls
    ''' insert duplicates.
    ''' </summary>
    Public Sub CreateWelcomeStationUpsellDefaults()
        'BayIQ Seasonal Upsells
        InsertWelcomeStationUpsell(New UpsellItem("Check A/C", "Let us make sure your air conditioner is operating properly. Don't get stuck in this heat without your a/c. This could leave you hot under the collar.", "summer_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tire Safety", "Let us make sure your tires are up to par. We will check the tread depth, tire pressure, and inside/outside of your tires for any unusual wear.", "summer_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Coolant System", "Your coolant system is vital to keeping your vehicle running smooth in the extreme heat. We will check your radiator, belts, and hoses.", "summer_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Charging System", "The extreme heat can really take a toll on your battery. We will test your battery to make sure it's up to snuff.", "summer_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires are up to par. We will check the tread depth, tire pressure, and inside/outside of your tires for any unusual wear. Good tires are the key for safe winter driving.", "winter_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Heater", "Let us check your heating system for this cold winter season. We will make sure everything is operating properly. Don't get left out in the cold with a faulty heating system.", "winter_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Coolant System", "Your coolant system is vital to keeping your vehicle running smooth in the extreme cold. We will check your radiator, belts, and hoses. Don't get stuck out in the cold.", "winter_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Charging System", "The extreme cold can really take a toll on your battery. We will test your battery to make sure it's up to snuff. Nothing worse than a dead battery on a cold morning.", "winter_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires are up to par. We will check the tread depth, tire pressure, and inside/outside of your tires for any unusual wear. Good tires are the key for the upcoming winter driving.", "fall_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Heater", "Let us check your heating system for this upcoming cold winter season. We will make sure everything is operating properly. Don't get left out in the cold with a faulty heating system.", "fall_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Coolant System", "Your coolant system is vital to keeping your vehicle running smooth when the weather starts getting cold. We will check your radiator, belts, and hoses. Don't get stuck out in the cold.", "fall_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Charging System", "The cold months coming up can really take a toll on your battery. We will test your battery to make sure it's up to snuff. Nothing worse than a dead battery on a cold morning.", "fall_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Charging System", "Let's get ready for the upcoming summer season. The extreme heat can really take a toll on your battery. We will test your battery to make sure it's up to snuff.", "spring_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check A/C", "Let us make sure your air conditioner is operating properly. Don't get stuck in this heat without your air conditioning. This could leave you hot under the collar.", "spring_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires are up to par. We will check the tread depth, tire pressure, and inside/outside of your tires for any unusual wear. nothing worse than changing a tire in the summer's heat.", "spring_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Cooling System", "Let's get your vehicle ready for the summer season! Your coolant system is vital to keeping your vehicle running smooth in the extreme heat. We will check your radiator, belts, and hoses.", "spring_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Wipers", "We will check your wiper operation and make sure your wiper blades are cleaning properly. Clear vision leads to safe driving.", "rain_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires have the proper pressure and are good for the upcoming winter season. When it's cold your tires will lose pressure more frequently. Sound tires are a great foundation for your vehicle.", "rain_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Wipers", "We will check your wiper operation and make sure your wiper blades are cleaning properly. Keeping a clean windshield will lead to safer driving.", "snow_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires have the proper pressure and are good for the upcoming winter season. When it's cold your tires will lose pressure more frequently.", "snow_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Battery", "During the cold months your battery really gets tested. Let us make sure it is cranking properly and we will make sure all your terminals are clean and secure.", "cold_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Coolant System", "Your coolant system is vital to keeping your vehicle running smooth in the extreme cold. We will check your radiator, belts, and hoses. Don't get stranded out in the cold.", "cold_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Tires", "Let us make sure your tires have the proper pressure and are good for the upcoming winter season. When it's cold your tires will lose pressure more frequently.", "cold_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check A/C", "Let us make sure your air conditioner is operating properly. Don't get stuck in this heat without your air conditioning. This could leave you hot under the collar.", "heat_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Coolant System", "Your coolant system is vital to keeping your vehicle running smooth in the extreme heat. We will check your radiator, belts, and hoses.", "heat_checks"))
        InsertWelcomeStationUpsell(New UpsellItem("Check Charging System", "The extreme heat can really take a toll on your battery. We will test your battery to make sure it's up to snuff.", "heat_checks"))
    End Sub
#End Region

    ''' <summary>
    ''' Holds settings in two dictionaries guarded by one lock. _SettingsDictionary is the working
    ''' set callers read and write, and _CachedSettingsDictionary is the last state known to be in
    ''' the store. Saving compares the two and writes only the keys that differ. The key set starts
    ''' from GetSettingsDefaults, so reading a key that is neither a default nor added since throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Class SettingsManager
        ''' <summary>
        ''' Back end used for the GetSettings, InsertOrUpdateSetting and IsFeatureAvailable calls.
        ''' </summary>
        Private _ShopManage As ShopManagement
        Private _SettingsDictionary As Dictionary(Of String, Object)
        ''' <summary>
        ''' Snapshot of stored values. RefreshSettings replaces it as a whole, and Save(Key) updates
        ''' it one key at a time.
        ''' </summary>
        Private _CachedSettingsDictionary As Dictionary(Of String, Object)
        ''' <summary>
        ''' Guards both dictionaries. Save(Key) makes its store call outside this lock, while
        ''' RefreshSettings holds it across the whole load.
        ''' </summary>
        Private ReadOnly _SettingsLock As New Object

        ''' <summary>
        ''' Defaults are loaded first so every known key exists. RefreshSettings then overlays
        ''' stored values and takes the first cache snapshot.
        ''' </summary>
        Public Sub New(ShopManage As ShopManagement)
            _ShopManage = ShopManage
            _SettingsDictionary = GetSettingsDefaults()
            RefreshSettings()
        End Sub

        ''' <summary>
        ''' Builds a one-entry dictionary holding the key and its current working value and hands it
        ''' to GetSettings. Neither the working dictionary nor the cache is touched.
        ''' </summary>
        Protected Function RefreshSetting(Key As String) As Object
            Dim Value As Object
            SyncLock _SettingsLock
                Value = _SettingsDictionary(Key)
            End SyncLock
            Dim SingleSettingDictionary As New Dictionary(Of String, Object)
            SingleSettingDictionary.Add(Key, Value)
            _ShopManage.GetSettings(SingleSettingDictionary)
        End Function

        ''' <summary>
        ''' The load and the snapshot happen under one lock, so no set can land between them.
        ''' </summary>
        Public Sub RefreshSettings()
            SyncLock _SettingsLock
                _ShopManage.GetSettings(_SettingsDictionary)
                ' The cache is a separate copy, so later edits to the working set show up as
                ' changes on the next save.
                _CachedSettingsDictionary = New Dictionary(Of String, Object)(_SettingsDictionary)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Default property, so callers can write Settings("key"). Setting a value only changes
        ''' memory and can add a new key. The value reaches the store only through Save or
        ''' SetSettingAndSave.
        ''' </summary>
        Default Public Property Setting(Key As String) As Object
            Get
                SyncLock _SettingsLock
                    Return _SettingsDictionary(Key)
                End SyncLock
            End Get
            Set(value As Object)
                SyncLock _SettingsLock
                    _SettingsDictionary(Key) = value
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Read-only alias for the default property.
        ''' </summary>
        Public ReadOnly Property Item(Key As String) As Object
            Get
                Return Setting(Key)
            End Get
        End Property

        ''' <summary>
        ''' Updates one key and writes it to the store on the calling thread, then refreshes that
        ''' key's cache entry through Save(Key).
        ''' </summary>
        Public Sub SetSettingAndSave(Key As String, Value As Object)
            SyncLock _SettingsLock
                _SettingsDictionary(Key) = Value
            End SyncLock
            Save(Key)
        End Sub

        ''' <summary>
        ''' Writes every changed key, on a new thread when the back end's feature set enables
        ''' CoreSaveSettingsAsync and synchronously otherwise. In the threaded case, Save returns
        ''' before any write has happened.
        ''' </summary>
        Public Sub Save()
            If _ShopManage.IsFeatureAvailable.CoreSaveSettingsAsync Then
                SaveAsync()
            Else
                SaveNonAsync()
            End If
        End Sub

        ''' <summary>
        ''' Copies the working set under the lock so iteration is not disturbed by concurrent sets.
        ''' It then saves each key whose value differs from the cache or that the cache lacks. A
        ''' full RefreshSettings at the end reloads from the store and resets the cache.
        ''' </summary>
        Private Sub SaveNonAsync()
            Dim NewSettingsDictionary As Dictionary(Of String, Object)
            SyncLock _SettingsLock
                NewSettingsDictionary = New Dictionary(Of String, Object)(_SettingsDictionary)
            End SyncLock
            For Each NewSetting In NewSettingsDictionary
                ' Keys missing from the cache start as changed, so keys added through the setter
                ' are written on the first save.
                Dim SettingChanged As Boolean = True
                SyncLock _SettingsLock
                    If _CachedSettingsDictionary.ContainsKey(NewSetting.Key) Then
                        Dim OldValue As Object = _CachedSettingsDictionary(NewSetting.Key)
                        ' Late-bound equality on Object values, so values of different types that
                        ' VB considers equal count as unchanged.
                        If OldValue = NewSetting.Value Then
                            SettingChanged = False
                        End If
                    End If
                End SyncLock
                If SettingChanged Then
                    ' Each changed key is written through Save(Key), one store call per key.
                    Save(NewSetting.Key)
                End If
            Next
            RefreshSettings()
        End Sub

        ''' <summary>
        ''' Starts a new thread for each call and does not wait for it, so callers get no signal
        ''' when the save finishes or fails.
        ''' </summary>
        Private Sub SaveAsync()
            Dim SavingThread As New Threading.Thread(Sub()
                                                         SaveNonAsync()
                                                     End Sub)
            SavingThread.Start()
        End Sub

        ''' <summary>
        ''' Reads the value under the lock, writes it to the store without holding the lock, then
        ''' records it in the cache. A key absent from the working set throws before anything is
        ''' written. If the store call throws, the cache keeps its old value, so the next full save
        ''' tries that key again.
        ''' </summary>
        Public Sub Save(Key As String)
            Dim Value As Object
            SyncLock _SettingsLock
                Value = _SettingsDictionary(Key)
            End SyncLock
            _ShopManage.InsertOrUpdateSetting(Key, Value)
            SyncLock _SettingsLock
                _CachedSettingsDictionary(Key) = Value
            End SyncLock
        End Sub

        ''' <summary>
        ''' Per-key version of the threaded save; the caller gets no signal when the write finishes
        ''' or fails.
        ''' </summary>
        Public Sub SaveAsync(Key As String)
            Dim SavingThread As New Threading.Thread(Sub()
                                                         Me.Save(Key)
                                                     End Sub)
            SavingThread.Start()
        End Sub

        ''' <summary>
        ''' Every key the application reads must appear here or be set before use, since the getter
        ''' has no fallback. Dictionary.Add throws ArgumentException on a repeated key, so two
        ''' SettingKey constants with the same string would stop SettingsManager from being
        ''' constructed. The type of each value here is what readers get until the store replaces
        ''' it.
        ''' </summary>
        Private Function GetSettingsDefaults() As Dictionary(Of String, Object)
            Dim Defaults As New Dictionary(Of String, Object)
            ' Both last-run dates start far in the past, so the first PerformPhoneHome runs both
            ' hooks. Their yyyy-MM-dd form must match the ParseExact pattern used there.
            Defaults.Add("BOT.General.WeeklyLastDate", "2001-01-01")
            Defaults.Add("BOT.General.DailyLastDate", "2001-01-01")
            Defaults.Add(SettingKey.CymeRioRepairUserName, String.Empty)
            Defaults.Add(SettingKey.CymeRioRepairPassword, String.Empty)
            Defaults.Add("BOT.General.ProductKey", String.Empty)
            Defaults.Add(SettingKey.InspectionCompetitorUserName, String.Empty)
            Defaults.Add(SettingKey.InspectionCompetitorPassword, String.Empty)
            ' GetMessageManagerNumber joins these three parts and checks them against sKey; with
            ' all four empty, the check decides the result.
            Defaults.Add("BOT.MessageManager.sMsgNum1", String.Empty)
            Defaults.Add("BOT.MessageManager.sMsgNum2", String.Empty)
            Defaults.Add("BOT.MessageManager.sMsgNum3", String.Empty)
            Defaults.Add("BOT.MessageManager.sKey", String.Empty)
            Defaults.Add("BOT.MessageManager.iDaysAdvance", 7)
            Defaults.Add("BOT.MessageManager.General.AutoCheckComputer", String.Empty)
            Defaults.Add("BOT.MessageManager.sMobileTitle1", String.Empty)
            Defaults.Add("BOT.MessageManager.sMobileTitle2", String.Empty)
            Defaults.Add("BOT.MessageManager.sSendAt", New DateTime(2012, 1, 20, 12, 30, 0))
            Defaults.Add("BOT.MessageManager.sAutoMessage", "Hi [CustomerName],a reminder of your [Vehicle] appt on [AppointmentDate] at [ShopName] [ShopPhone]. [ReplyToConfirm] [OptOut]")
            Defaults.Add("BOT.MessageManager.iMaxMsg", 50)
            Defaults.Add("BOT.MessageManager.iNewMsgCheck", 30)
            Defaults.Add("BOT.MessageManager.dLastAutoText", "1/1/2012")
            Defaults.Add("BOT.MessageManager.bReplyC", False)
            Defaults.Add("BOT.MessageManager.sConfirm", "([ShopName]) Hi [CustomerName], we have confirmed your appointment for [AppointmentDate].  Call [ShopPhone] for any questions or changes.")
            Defaults.Add("BOT.MessageManager.sDeny", "([ShopName]) Hi [CustomerName], unfortunately we cannot accommodate an appointment for that time, please call [ShopPhone] to arrange a new time.")
            ' Label that UpdateAppointmentToConfirmed prefixes to an appointment note and looks
            ' for before adding it again.
            Defaults.Add("BOT.MessageManager.sConfirmedLabel", "[Confirmed]")
            Defaults.Add("BOT.MessageManager.sLastGuid", String.Empty)
            Defaults.Add("BOT.MessageManager.dLastOptInDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.bRequireOptIn", False)
            Defaults.Add("BOT.MessageManager.sOptInMessage", "([ShopName]) Hi [CustomerName], thank you for your recent visit, reply Y to opt in to appointment reminders for your next service.")
            Defaults.Add("BOT.MessageManager.Language", "English")
            Defaults.Add("BOT.MessageManager.LatestLoadDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.LastCloudCheckDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.IsTeamChatEnable", False)
            Defaults.Add("BOT.MessageManager.bIncludeUnit", False)
            Defaults.Add("BOT.MessageManager.bIncludeApptTime", False)
            Defaults.Add("BOT.MessageManager.bIncludeLicense", False)
            Defaults.Add("BOT.MessageManager.sToCountry", "1")
            Defaults.Add("BOT.MessageManager.IsAutoAppointmentEnabled", True)
            Defaults.Add("BOT.MessageManager.IsStatusTrackerEnabled", False)
            Defaults.Add("BOT.MessageManager.IsReviewManagerEnabled", False)
            Defaults.Add("BOT.MessageManager.IsAutoReviewEnabled", True)
            Defaults.Add("BOT.MessageManager.LastReviewCheckDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.FacebookUrl", "")
            Defaults.Add("BOT.MessageManager.GoogleUrl", "")
            Defaults.Add("BOT.MessageManager.ReviewRequestMessage", "Hi [CustomerName], thank you for your recent visit at [ShopName].  If you have moment, please rate your experience at the following link: [ReviewLink] [OptOut]")
            Defaults.Add("BOT.MessageManager.StatusTrackerLastDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.StatusTrackerMessage", "Hi [CustomerName], click the following link to track the status of your [Vehicle]: [StatusTrackerLink] [OptOut]")
            Defaults.Add("BOT.MessageManager.StatusTrackerLastUploadDate", New DateTime(2012, 1, 1, 8, 0, 0))
            Defaults.Add("BOT.MessageManager.AutoRespondStartTime", New DateTime(2012, 1, 1, 20, 0, 0))
            Defaults.Add("BOT.MessageManager.AutoRespondEndTime", New DateTime(2012, 1, 1, 6, 0, 0))
            Defaults.Add("BOT.MessageManager.AutoRespondMessage", "Hi [CustomerName], this is an automated response to let you know that our shop is currently closed.  We will respond to your inquiry as soon as we are back in.")
            Defaults.Add("BOT.MessageManager.IsAutoRespondEnabled", False)
            Defaults.Add(SettingKey.sOilType1, "Conventional")
            Defaults.Add(SettingKey.sOilType2, "Semi-Synthetic")
            Defaults.Add(SettingKey.sOilType3, "Synthetic")
            Defaults.Add(SettingKey.sOilOdom1, "3000")
            Defaults.Add(SettingKey.sOilOdom2, "5000")
            Defaults.Add(SettingKey.sOilOdom3, "7500")
            Defaults.Add(SettingKey.sOilDays1, "90")
            Defaults.Add(SettingKey.sOilDays2, "150")
            Defaults.Add(SettingKey.sOilDays3, "180")
            Defaults.Add(SettingKey.bCalcVehUsage, True)
            Defaults.Add(SettingKey.bDateDontExceedPreset, True)
            Defaults.Add(SettingKey.bRoundOdom, True)
            Defaults.Add(SettingKey.bOpenMonday, True)
            Defaults.Add(SettingKey.bOpenTuesday, True)
            Defaults.Add(SettingKey.bOpenWednesday, True)
            Defaults.Add(SettingKey.bOpenThursday, True)
            Defaults.Add(SettingKey.bOpenFriday, True)
            Defaults.Add(SettingKey.bOpenSaturday, False)
            Defaults.Add(SettingKey.bOpenSunday, False)
            Defaults.Add(SettingKey.sRecText, "Perform Lube, Oil & Filter Exchange")
            Defaults.Add(SettingKey.sRecCategory, "Maintenance")
            Defaults.Add(SettingKey.sLaborTime, ".65")
            Defaults.Add(SettingKey.sUnitName, "Miles")
            Defaults.Add(SettingKey.bAddRec, True)
            Defaults.Add(SettingKey.bAddApp, True)
            Defaults.Add(SettingKey.bZebraRotateLabel, False)
            Defaults.Add(SettingKey.sZebraLine1, String.Empty)
            Defaults.Add(SettingKey.sZebraLine2, String.Empty)
            Defaults.Add(SettingKey.sZebraLine3, String.Empty)
            Defaults.Add(SettingKey.sDymoLine1, String.Empty)
            Defaults.Add(SettingKey.sDymoLine2, String.Empty)
            Defaults.Add(SettingKey.bDymoUseImage, False)
            Defaults.Add(SettingKey.bDeleteOld, True)
            Defaults.Add(SettingKey.bCommunityIntervalLoaded, False)
            Defaults.Add(SettingKey.bAutoExit, True)
            Defaults.Add(SettingKey.dScheduleTime, New DateTime(2012, 8, 31, 8, 0, 0))
            Defaults.Add(SettingKey.sBrotherLine1, String.Empty)
            Defaults.Add(SettingKey.sBrotherLine2, String.Empty)
            Defaults.Add(SettingKey.sBrotherLine3, String.Empty)
            Defaults.Add(SettingKey.sBrotherLine4, String.Empty)
            Defaults.Add(SettingKey.iMaxAppoints, 10)
            Defaults.Add(SettingKey.iMinutesBetween, 15)
            Defaults.Add(SettingKey.MaxAppointmentsPerTimeSlot, 1)
            Defaults.Add(SettingKey.bIncludeUnitNo, False)
            Defaults.Add(SettingKey.bIncludeLubeLicense, False)
            Defaults.Add(SettingKey.DefaultCalendar, String.Empty)
            Defaults.Add(SettingKey.AppointmentNote, "AUTOMATED OIL CHANGE")
            Defaults.Add(SettingKey.StickerCount, 0)
            Defaults.Add(SettingKey.RestartPrintSpooler, True)
            Defaults.Add(SettingKey.RoundOdometerValue, 100)
            Defaults.Add(SettingKey.optShowPartPrices, -1)
            Defaults.Add(SettingKey.optShowRecs, -1)
            Defaults.Add(SettingKey.optShowUnsoldRevs, -1)
            Defaults.Add(SettingKey.optShowSoldRevs, -1)
            Defaults.Add(SettingKey.optShowLogo, 0)
            Defaults.Add(SettingKey.optRecText, "Recommendations")
            Defaults.Add(SettingKey.optUnsoldRevsText, "Declined Work")
            Defaults.Add(SettingKey.optSoldRevsText, "Customer Authorization")
            Defaults.Add(SettingKey.optShowYouSaved, -1)
            Defaults.Add(SettingKey.optYouSavedText, "You Saved")
            Defaults.Add(SettingKey.optShowMarketingCat, 0)
            Defaults.Add(SettingKey.optMarketingCatText, "Vehicle Facts")
            Defaults.Add(SettingKey.optShowShopName, -1)
            Defaults.Add(SettingKey.optShowShopAddress, -1)
            Defaults.Add(SettingKey.optShowShopPhone, -1)
            Defaults.Add(SettingKey.optShowShopSlogan, -1)
            Defaults.Add(SettingKey.optShowShopLicense1, -1)
            Defaults.Add(SettingKey.optShowShopLicense2, -1)
            Defaults.Add(SettingKey.optShowQrCode, 0)
            Defaults.Add(SettingKey.optShowFacebook, -1)
            Defaults.Add(SettingKey.optShowTwitter, -1)
            Defaults.Add(SettingKey.optShowLinkedIn, -1)
            Defaults.Add(SettingKey.optShowYouTube, -1)
            Defaults.Add(SettingKey.optShowSureCritic, -1)
            Defaults.Add(SettingKey.optQrCode, String.Empty)
            Defaults.Add(SettingKey.optFacebook, String.Empty)
            Defaults.Add(SettingKey.optTwitter, String.Empty)
            Defaults.Add(SettingKey.optLinkedIn, String.Empty)
            Defaults.Add(SettingKey.optYouTube, String.Empty)
            Defaults.Add(SettingKey.optSureCritic, String.Empty)
            Defaults.Add(SettingKey.optShowUnsoldRevPrices, -1)
            Defaults.Add(SettingKey.optShowWebsite, 0)
            Defaults.Add(SettingKey.optWebsite, String.Empty)
            Defaults.Add(SettingKey.optBalDueDisc, String.Empty)
            Defaults.Add(SettingKey.optShowPartNum, -1)
            Defaults.Add(SettingKey.optShowCCVisa, -1)
            Defaults.Add(SettingKey.optShowCCMc, -1)
            Defaults.Add(SettingKey.optShowCCAe, -1)
            Defaults.Add(SettingKey.optShowCCDis, -1)
            Defaults.Add(SettingKey.optShowCC1, 0)
            Defaults.Add(SettingKey.optShowCC2, 0)
            Defaults.Add(SettingKey.optShowAffLogo1, -1)
            Defaults.Add(SettingKey.optShowAffLogo2, -1)
            Defaults.Add(SettingKey.optShowAffLogo3, -1)
            Defaults.Add(SettingKey.optShowAffLogo4, 0)
            Defaults.Add(SettingKey.optShowAffLogo5, 0)
            Defaults.Add(SettingKey.optShowCoupons, -1)
            Defaults.Add(SettingKey.optCouponTitle1, "$119.00")
            Defaults.Add(SettingKey.optCouponTitle2, "$179.00")
            Defaults.Add(SettingKey.optCouponTitle3, "$139.00")
            Defaults.Add(SettingKey.optCouponDesc1, "Coolant Flush " & vbCrLf & "(On Most Vehicles)")
            Defaults.Add(SettingKey.optCouponDesc2, "Trans Flush " & vbCrLf & "(On Most Vehicles)")
            Defaults.Add(SettingKey.optCouponDesc3, "Brake Flush " & vbCrLf & "(On Most Vehicles)")
            Defaults.Add(SettingKey.optCouponDisc, "Coupon cannot be used with any other coupon or discount. Limit one coupon per transaction.")
            Defaults.Add(SettingKey.optShowQRApp, 0)
            Defaults.Add(SettingKey.optPrintDate, 0)
            Defaults.Add(SettingKey.optPaidStamp, -1)
            Defaults.Add(SettingKey.optShowRefNo, 0)
            Defaults.Add(SettingKey.optShowHatNo, 0)
            Defaults.Add(SettingKey.optShowSublet, -1)
            Defaults.Add(SettingKey.optShowLaborParts, -1)
            Defaults.Add(SettingKey.optShowWaterMark, 0)
            Defaults.Add(SettingKey.optWatermarkText, String.Empty)
            Defaults.Add(SettingKey.optGroupJobs, -1)
            Defaults.Add(SettingKey.optAccentR, 214)
            Defaults.Add(SettingKey.optAccentG, 214)
            Defaults.Add(SettingKey.optAccentB, 214)
            Defaults.Add(SettingKey.sNonsig, String.Empty)
            Defaults.Add(SettingKey.sQuickInvoice, "Modern")
            Defaults.Add(SettingKey.sQuickTechWS, "Tech Worksheet")
            Defaults.Add(SettingKey.optShowUnitNo, 0)
            Defaults.Add(SettingKey.optAccent2R, 255)
            Defaults.Add(SettingKey.optAccent2G, 255)
            Defaults.Add(SettingKey.optAccent2B, 255)
            Defaults.Add(SettingKey.optAccentRecR, 255)
            Defaults.Add(SettingKey.optAccentRecG, 255)
            Defaults.Add(SettingKey.optAccentRecB, 185)
            Defaults.Add(SettingKey.sQuickTechWS2, String.Empty)
            Defaults.Add(SettingKey.optShowPastDueRecs, -1)
            Defaults.Add(SettingKey.optWebR, 0)
            Defaults.Add(SettingKey.optWebG, 0)
            Defaults.Add(SettingKey.optWebB, 0)
            Defaults.Add(SettingKey.chkEngine, -1)
            Defaults.Add(SettingKey.chkWarranty, -1)
            Defaults.Add(SettingKey.txtWatermarkImage, String.Empty)
            Defaults.Add(SettingKey.chkTaxDetails, -1)
            Defaults.Add(SettingKey.chkShopSupLabel, -1)
            Defaults.Add(SettingKey.chkHazmatLabel, 0)
            Defaults.Add(SettingKey.chkLaborHours, 0)
            Defaults.Add(SettingKey.chkHideHeaderLabels, 0)
            Defaults.Add(SettingKey.chkFirstLine, 0)
            Defaults.Add(SettingKey.chkRemoveNewLines, 0)
            Defaults.Add(SettingKey.chkHideTotals, 0)
            Defaults.Add(SettingKey.optShowTechLicense, 0)
            Defaults.Add(SettingKey.optShowStateSpecificSections, -1)
            Defaults.Add(SettingKey.DallalixCommissionThreshhold, 50)
            Defaults.Add(SettingKey.optShowJobTotal, -1)
            Defaults.Add(SettingKey.chkJobTotalLabel, 0)
            Defaults.Add(SettingKey.optShowTechName, -1)
            Defaults.Add(SettingKey.optShowTimeWithDate, -1)
            Defaults.Add(SettingKey.optShowAllSoldRevDetails, -1)
            Defaults.Add(SettingKey.sQuickInvoice2, String.Empty)
            Defaults.Add(SettingKey.AdminPassword, String.Empty)
            Defaults.Add(SettingKey.PasswordProtectReports, False)
            Defaults.Add(SettingKey.PasswordProtectInspectionManager, False)
            Defaults.Add(SettingKey.PasswordProtectWorkflowManager, False)
            Defaults.Add(SettingKey.PasswordProtectCustomizeInvoice, False)
            Defaults.Add(SettingKey.PasswordProtectCustomizeTech, False)
            Defaults.Add(SettingKey.PasswordProtectCustomizeInspection, False)
            Defaults.Add(SettingKey.PasswordProtectCustomizeWelcomeStation, False)
            Defaults.Add(SettingKey.PasswordProtectCustomizeCustomCommission, False)
            Defaults.Add(SettingKey.PasswordProtectMoveVehicleHistory, False)
            Defaults.Add(SettingKey.PasswordProtectMovePriceListImport, False)
            Defaults.Add(SettingKey.optShowListPrice, 0)
            Defaults.Add(SettingKey.optIncludeSpouse, -1)
            Defaults.Add(SettingKey.optShowTimeInTimeOut, -1)
            Defaults.Add(SettingKey.IsLogoUploaded, False)
            Defaults.Add(SettingKey.MPIStatsDate, DateTime.MinValue)
            Defaults.Add(SettingKey.optShowRcvTxtDisclaim, -1)
            Defaults.Add(SettingKey.optAbbrevHdr, 0)
            Defaults.Add(SettingKey.optShowOriginalEstNum, 0)
            Defaults.Add(SettingKey.optShowManufactureDate, 0)
            Defaults.Add(SettingKey.optShowInspectDate, 0)
            Defaults.Add(SettingKey.MPIEmailTemplate, "Hi [CUSTOMER], here is a link to your [VEHICLE] inspection: [URL]")
            Defaults.Add(SettingKey.MPITextTemplate, "Hi [CUSTOMER], here is a link to your [VEHICLE] inspection: [URL]")
            Defaults.Add(SettingKey.MPIAutoLabor, 2)
            Defaults.Add(SettingKey.MPIAutoLaborGroupTitle, "Today's Requests")
            Defaults.Add(SettingKey.MPIAutoSureTrack, 2)
            Defaults.Add(SettingKey.MPIAutoSureTrackGroupTitle, "Common Concerns With Your Vehicle")
            Defaults.Add(SettingKey.MPIAutoSureTrackCount, 10)
            Defaults.Add(SettingKey.MPIThemeName, "classic")
            Defaults.Add(SettingKey.MPIThemeSortOrder, "def")
            Defaults.Add(SettingKey.MPIBranding, "1")
            Defaults.Add(SettingKey.PriceImportMapping, String.Empty)
            Defaults.Add(SettingKey.ShopCalendarSelectedTechs, "[]")
            Defaults.Add(SettingKey.ProDemandUserName, String.Empty)
            Defaults.Add(SettingKey.ProDemandPassword, String.Empty)
            Defaults.Add(SettingKey.ProDemandBrand, "0")
            Defaults.Add(SettingKey.BayIQPassword, String.Empty)
            Defaults.Add(SettingKey.BayIQUsername, String.Empty)
            Defaults.Add(SettingKey.BayIQStoreID, String.Empty)
            Defaults.Add(SettingKey.KioskIsSureTrackEnabled, True)
            Defaults.Add(SettingKey.KioskSureTrackCount, 10)
            Defaults.Add(SettingKey.KioskDisclaimer, "By entering my information and digitally signing on this kiosk, I hereby grant you and/or your employees permission to operate the vehicle I have described for the testing and/or inspection.")
            Defaults.Add(SettingKey.KioskCaseStyle, 0)
            Defaults.Add(SettingKey.MPIRulesEnabled, True)
            Defaults.Add(SettingKey.MPIRulesRequired, False)
            Defaults.Add(SettingKey.MPIRuleRedNote, True)
            Defaults.Add(SettingKey.MPIRuleRedRec, True)
            Defaults.Add(SettingKey.MPIRuleRedPictures, 1.5)
            Defaults.Add(SettingKey.MPIRuleYellowNote, True)
            Defaults.Add(SettingKey.MPIRuleYellowRec, False)
            Defaults.Add(SettingKey.MPIRuleYellowPictures, 0.5)
            Defaults.Add(SettingKey.MPIRuleGreenPictures, 0.1)
            Defaults.Add(SettingKey.MPIRuleVehiclePicture, True)
            Defaults.Add(SettingKey.LaborTextR, 0)
            Defaults.Add(SettingKey.LaborTextG, 128)
            Defaults.Add(SettingKey.LaborTextB, 0)
            Defaults.Add(SettingKey.LaborBgR, 255)
            Defaults.Add(SettingKey.LaborBgG, 255)
            Defaults.Add(SettingKey.LaborBgB, 255)
            Defaults.Add(SettingKey.PartsTextR, 0)
            Defaults.Add(SettingKey.PartsTextG, 0)
            Defaults.Add(SettingKey.PartsTextB, 254)
            Defaults.Add(SettingKey.PartsBgR, 255)
            Defaults.Add(SettingKey.PartsBgG, 255)
            Defaults.Add(SettingKey.PartsBgB, 255)
            Defaults.Add(SettingKey.SubletTextR, 128)
            Defaults.Add(SettingKey.SubletTextG, 64)
            Defaults.Add(SettingKey.SubletTextB, 0)
            Defaults.Add(SettingKey.SubletBgR, 255)
            Defaults.Add(SettingKey.SubletBgG, 255)
            Defaults.Add(SettingKey.SubletBgB, 255)
            Defaults.Add(SettingKey.NoteTextR, 255)
            Defaults.Add(SettingKey.NoteTextG, 0)
            Defaults.Add(SettingKey.NoteTextB, 0)
            Defaults.Add(SettingKey.NoteBgR, 255)
            Defaults.Add(SettingKey.NoteBgG, 255)
            Defaults.Add(SettingKey.NoteBgB, 255)
            Defaults.Add(SettingKey.TWAbbrevCustomer, 0)
            Defaults.Add(SettingKey.TWDispTechs, 0)
            Defaults.Add(SettingKey.TWTechPayHrs, 0)
            Defaults.Add(SettingKey.TWDispTechHrs, 0)
            Defaults.Add(SettingKey.TWDispTechsVehHist, 0)
            Defaults.Add(SettingKey.TWReducedHeader, 0)
            Defaults.Add(SettingKey.RecommendTextR, 0)
            Defaults.Add(SettingKey.RecommendTextG, 0)
            Defaults.Add(SettingKey.RecommendTextB, 0)
            Defaults.Add(SettingKey.RecommendBgR, 255)
            Defaults.Add(SettingKey.RecommendBgG, 255)
            Defaults.Add(SettingKey.RecommendBgB, 255)
            Defaults.Add(SettingKey.VehicleMemoTextR, 0)
            Defaults.Add(SettingKey.VehicleMemoTextG, 0)
            Defaults.Add(SettingKey.VehicleMemoTextB, 0)
            Defaults.Add(SettingKey.VehicleMemoBgR, 255)
            Defaults.Add(SettingKey.VehicleMemoBgG, 255)
            Defaults.Add(SettingKey.VehicleMemoBgB, 255)
            Defaults.Add(SettingKey.TWDispWorkPerf, 1)
            Defaults.Add(SettingKey.TWDispCauseCorrect, 0)
            Defaults.Add(SettingKey.HideCustPhoneNumber, 0)
            Defaults.Add(SettingKey.DisplayPromiseDate, 1)
            Defaults.Add(SettingKey.YearsAmount, 3)
            Defaults.Add(SettingKey.GroupDate, -1)
            Defaults.Add(SettingKey.GroupCategory, 0)
            Defaults.Add(SettingKey.LaborOnly, 0)
            Defaults.Add(SettingKey.MostRecent, 0)
            Defaults.Add(SettingKey.NotPerformed, 0)
            Defaults.Add(SettingKey.ReportProComputer, String.Empty)
            Defaults.Add(SettingKey.LubeStickerComputer, String.Empty)
            Defaults.Add(SettingKey.KeyTagComputer, String.Empty)
            Defaults.Add(SettingKey.IsPublicIP, False)
            Defaults.Add(SettingKey.InspectionDisclaimer, String.Empty)
            Defaults.Add(SettingKey.InspectionInterval1, 25)
            Defaults.Add(SettingKey.InspectionInterval2, 90)
            Defaults.Add(SettingKey.InspectionNeverColorR, 0)
            Defaults.Add(SettingKey.InspectionNeverColorG, 0)
            Defaults.Add(SettingKey.InspectionNeverColorB, 0)
            Defaults.Add(SettingKey.InspectionRecentColorR, 0)
            Defaults.Add(SettingKey.InspectionRecentColorG, 192)
            Defaults.Add(SettingKey.InspectionRecentColorB, 0)
            Defaults.Add(SettingKey.InspectionSoonColorR, 213)
            Defaults.Add(SettingKey.InspectionSoonColorG, 213)
            Defaults.Add(SettingKey.InspectionSoonColorB, 0)
            Defaults.Add(SettingKey.InspectionPastColorR, 255)
            Defaults.Add(SettingKey.InspectionPastColorG, 0)
            Defaults.Add(SettingKey.InspectionPastColorB, 0)
            Defaults.Add(SettingKey.InspectionNoCatColorR, 0)
            Defaults.Add(SettingKey.InspectionNoCatColorG, 0)
            Defaults.Add(SettingKey.InspectionNoCatColorB, 0)
            Defaults.Add(SettingKey.InspectionReportColorR, 106)
            Defaults.Add(SettingKey.InspectionReportColorG, 166)
            Defaults.Add(SettingKey.InspectionReportColorB, 209)
            Defaults.Add(SettingKey.QuickChargePaymentProcessor, String.Empty)
            Return Defaults
        End Function
    End Class

    ''' <summary>
    ''' None is 0 here, unlike ManagementType.None, which is -1. The other members count up from 1
    ''' in declared order, so inserting one shifts the integer of every later member.
    ''' </summary>
    Public Enum ServiceHistoryObjectType
        None
        Customer
        Employee
        Vehicle
        CustomerPhone
        Recommendation
        WorkOrder
        LineItem
        Appointment
        Category
        Shop
        LineItemEmployee
        Year
        Make
        Model
        Engine
        ShopCustomerPayment
    End Enum
End Class
