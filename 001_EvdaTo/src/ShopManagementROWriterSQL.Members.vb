Imports System.Data.Odbc
Imports System.Text

Partial Public Class ShopManagementROWriterSQL

#Region "Database Checks"

    ''' <summary>
    ''' Creates each add-on table that is missing, then applies the version steps.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        Dim TableList As List(Of String) = _DatabaseConnection.FillList("SELECT TABLE_NAME FROM information_schema.tables WHERE TABLE_TYPE = 'BASE TABLE'")
        Dim Tables As New Dictionary(Of String, String) From {
            {"SharedSettings", "[Key] nvarchar(255), [Value] nvarchar(max), [timestamp] datetime"},
            {"BOT_Text_Transaction", "PhoneNum nvarchar(255), TextMessage nvarchar(2000), TimeSent datetime, Direction nvarchar(20), CustID nvarchar(50), MsgGuid nvarchar(255), CustName nvarchar(255)"},
            {"BOT_Text_Template", "TemplateID int PRIMARY KEY IDENTITY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int"},
            {"BOT_Mobile_TeamChat", "TeamChatID int IDENTITY(1,1) NOT NULL, SentFromUserID nvarchar(50), SentToUserID nvarchar(50), MessageText nvarchar(2000), ImageUnique uniqueidentifier, DateTimeStamp datetime DEFAULT getdate(), IsDeleted bit DEFAULT 0"},
            {"BOT_LSP_BlackOut", "BlackOutID int PRIMARY KEY IDENTITY, BlackOutDate datetime"},
            {"BOT_LSP_AutoPrint", "AutoPrintID int IDENTITY(1,1), PrintType int NOT NULL, VehicleID nvarchar(50), CurrentMiles int, SelectedInterval int, ComputerName nvarchar(50), DateTimeStamp datetime DEFAULT getdate(), StickerData nvarchar(2000)"},
            {"BOT_LSP_AdvSched", "AdvSchedId int IDENTITY(1,1) NOT NULL, [Rank] int NOT NULL, CannedJobId uniqueidentifier, AutoAddRec bit, RecText nvarchar(1000), DeleteOldRec bit DEFAULT 0, AutoAddAppt bit, ApptLaborHrs decimal(5, 2), OdoInterval int, DaysInterval int, DaysIntervalUoM nvarchar(1)"},
            {"BOT_LSP_Selection", "SelectionID int PRIMARY KEY IDENTITY, VehicleID nvarchar(50), AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50), OilType nvarchar(255)"},
            {"BOT_Report_Coupons", "CouponID int PRIMARY KEY IDENTITY, CategoryID nvarchar(50), CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255)"},
            {"BOT_Mobile_VehicleImage", "VehicleImageID int IDENTITY(1,1) NOT NULL, VehicleID nvarchar(50) NOT NULL, VehicleImage nvarchar(max), DateTimeStamp datetime DEFAULT getdate(), ImageUnique uniqueidentifier"},
            {"BOT_Mobile_LineItemImage", "LineItemImageID int IDENTITY(1,1) NOT NULL, LineItemID uniqueidentifier NOT NULL, LineItemImage nvarchar(max), DateTimeStamp datetime NOT NULL DEFAULT getdate(), ImageUnique uniqueidentifier"},
            {"BOT_Mobile_MPIImage", "MPIImageID int IDENTITY(1,1) NOT NULL, MPIDetailID int NOT NULL, MPIImage nvarchar(max), DateTimeStamp datetime NOT NULL DEFAULT getdate(), ImageUnique uniqueidentifier"},
            {"BOT_Mobile_SignatureImage", "SignatureImageID int IDENTITY(1,1) NOT NULL, RepairOrderID nvarchar(50) NOT NULL, SignatureImage nvarchar(max) NOT NULL, DateTimeStamp datetime DEFAULT getdate(), ImageUnique uniqueidentifier"},
            {"BOT_Mobile_MPI_Header", "MPIID int IDENTITY(1,1) PRIMARY KEY, MPITypeID int, RepairNumber nvarchar(50), RepairOrderId nvarchar(50), CustID nvarchar(50), VehicleID nvarchar(50), Odometer int, GreenTotal int, YellowTotal int, RedTotal int, NoneTotal int, TechnicianID nvarchar(50), Technician nvarchar(200), DateTimeStamp datetime, ReportTitle nvarchar(200), InspectionStatus nvarchar(200), StartDateTime datetime, EndDateTime datetime, OrderRevisionID int, OrderTotalBeforeInspection money"},
            {"BOT_Mobile_MPI_Detail", "MPIDetailID int IDENTITY(1,1) PRIMARY KEY, MPIID int, Category nvarchar(255), GroupName nvarchar(255), MonthInterval int, MileInterval int, Description nvarchar(255), LastMiles int, LastDate datetime, MilesPercent int, DatePercent int, FinalPercent int, RecommendText nvarchar(2000), Note nvarchar(1000), Decision int, CalculatedDecision int, RecommendationID nvarchar(50), MPIPointID int, SequenceNo int"},
            {"BOT_MPI_Header", "MPIHeaderID int IDENTITY(1,1) NOT NULL, ReportTitle nvarchar(200) NOT NULL, IsDeleted bit NOT NULL DEFAULT 0, DateTimeStamp datetime NOT NULL DEFAULT getdate()"},
            {"BOT_MPI_Group", "MPIGroupID int IDENTITY(1,1) NOT NULL, MPIHeaderID int NOT NULL, GroupName nvarchar(255) NOT NULL, SequenceNo int NOT NULL, IsDeleted bit NOT NULL DEFAULT 0, DateTimeStamp datetime NOT NULL DEFAULT getdate()"},
            {"BOT_MPI_GroupPoint", "MPIGroupPointID int IDENTITY(1,1) NOT NULL, MPIGroupID int NOT NULL, MPIPointID int NOT NULL, SequenceNo int NOT NULL DEFAULT 0"},
            {"BOT_MPI_Point", "MPIPointID int IDENTITY(1,1) NOT NULL, Description nvarchar(255) NOT NULL, MonthInterval int NOT NULL DEFAULT 0, MileInterval int NOT NULL DEFAULT 0, CategoryID nvarchar(50), IsDeleted bit NOT NULL DEFAULT 0, DateTimeStamp datetime NOT NULL DEFAULT getdate()"},
            {"BOT_MPI_PointCannedItem", "MPIPointCannedItemID int IDENTITY(1,1) NOT NULL, MPIPointID int NOT NULL, CannedItemType int NOT NULL, Title nvarchar(200) NOT NULL, Description nvarchar(2000) NOT NULL, IsDefaultYellow bit NOT NULL DEFAULT 0, IsDefaultRed bit NOT NULL DEFAULT 0, IsDeleted bit NOT NULL DEFAULT 0, DateTimeStamp datetime NOT NULL DEFAULT getdate()"},
            {"BOT_MPI_PointCannedJob", "MPIPointCannedJobID int IDENTITY(1,1) NOT NULL, MPIPointID int NOT NULL, CannedJobId uniqueidentifier NOT NULL"},
            {"BOT_Kiosk_Joblist", "JobId int IDENTITY(1,1) NOT NULL, CannedJobId uniqueidentifier"},
            {"BOT_Kiosk_Upsell_Jobs", "ID int IDENTITY(1,1) NOT NULL, Title nvarchar(30) NOT NULL, [Key] nvarchar(30) NOT NULL, Description nvarchar(4000)"},
            {"BOT_Text_Queue", "QueueID int IDENTITY(1,1) NOT NULL, QueueTypeID int, CustID nvarchar(50) NOT NULL, CustName nvarchar(255), TextMessage nvarchar(2000), IsSent bit DEFAULT 0, IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT getdate()"},
            {"BOT_Text_ReviewDetail", "ReviewDetailID int IDENTITY(1,1) NOT NULL, SourceID int, RatingValue int, Person nvarchar(255), CustomerID nvarchar(50), ReviewText nvarchar(4000), ReviewDate datetime, DateTimeStamp datetime DEFAULT getdate()"},
            {"BOT_Text_ReviewSummary", "ReviewSummaryID int IDENTITY(1,1) NOT NULL, SourceID int, AverageRating decimal(9, 2), TotalRatings int NOT NULL, DateTimeStamp datetime DEFAULT getdate()"},
            {"BOT_Text_ReviewSummaryLog", "ReviewSummaryLogID int IDENTITY(1,1) NOT NULL, SourceID int, AverageRating decimal(9, 2), TotalRatings int NOT NULL, DateTimeStamp datetime DEFAULT getdate()"},
            {"BOT_CallerID_Log", "LogID int IDENTITY(1,1), CallDate datetime, CallName nvarchar(150), PhoneNum nvarchar(50), CustID nvarchar(50), CallType nvarchar(10), CallDuration int, Rings int, LineNumber int"},
            {"BOT_DbVersion", "VersionNumber int"}}

        BotTables.CreateMissing(Me, TableList, Tables, "ADD MediaUrl nvarchar(500)")
    End Sub

    ''' <summary>
    ''' R.O. Writer keeps one shop per database.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

#End Region

#Region "Settings"

    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        For Each Row As DataRow In _DatabaseConnection.FillDataTable("SELECT [Key], [Value] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
            If SettingsDictionary.ContainsKey(Row("Key")) Then SettingsDictionary(Row("Key")) = Row("Value")
        Next
        Return SettingsDictionary
    End Function

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @Key nvarchar(255) = ?, @Value nvarchar(max) = ?"
        SQL &= " IF EXISTS (SELECT * FROM SharedSettings WHERE [Key] = @Key)"
        SQL &= "     UPDATE SharedSettings SET [Value] = @Value, [timestamp] = getdate() WHERE [Key] = @Key"
        SQL &= " ELSE"
        SQL &= "     INSERT INTO SharedSettings ([Key], [Value], [timestamp]) VALUES (@Key, @Value, getdate())"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@Key", Key)
        Command.Parameters.AddWithValue("@Value", Value.ToString)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Shop"

    ''' <summary>
    ''' Fields are filled only when StoreInfo has exactly one row.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem
        Dim Table As DataTable = _DatabaseConnection.FillDataTable("SELECT StoreName AS ShopName, Street AS Address, City, [State], Zip AS ZipCode, COALESCE(AC1, '') + '-' + COALESCE(PHONE, '') AS Phone FROM StoreInfo")
        If Table.Rows.Count = 1 Then
            Dim Row As DataRow = Table.Rows(0)
            Shop.Name = CheckDbNull(Row("ShopName"), String.Empty)
            Shop.Address = CheckDbNull(Row("Address"), String.Empty)
            Shop.City = CheckDbNull(Row("City"), String.Empty)
            Shop.State = CheckDbNull(Row("State"), String.Empty)
            Shop.Zip = CheckDbNull(Row("ZipCode"), String.Empty)
            Shop.Phone = RemoveNonNumeric(CheckDbNull(Row("Phone"), String.Empty))
        End If
        Return Shop
    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Return New List(Of ShopItem) From {GetShop()}
    End Function

#End Region

#Region "Customers and Vehicles"

    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Return ROWriterSchema.FindCustomers(Me, Parameters)
    End Function

    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Return ROWriterSchema.CustomerOfVehicle(Me, Vehicle)
    End Function

    ''' <summary>
    ''' Miles per day since the lowest reading on a closed order of the vehicle; 0 without one.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim SQL As String = String.Empty
        SQL &= " SELECT TOP 1 Odom, Closed FROM ("
        SQL &= "     SELECT CASE WHEN ISNULL(TRY_CAST(NULLIF(MileageIn, '') AS int), 0) > ISNULL(TRY_CAST(NULLIF(MILAGE, '') AS int), 0)"
        SQL &= "         THEN ISNULL(TRY_CAST(NULLIF(MileageIn, '') AS int), 0) ELSE ISNULL(TRY_CAST(NULLIF(MILAGE, '') AS int), 0) END AS Odom, Closed"
        SQL &= "     FROM HRO WHERE VEH_NO = ? AND Closed IS NOT NULL) AS Readings"
        SQL &= " WHERE Odom <> 0 ORDER BY Odom"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@VEH_NO", Vehicle.VehicleID)
        Return ROWriterSchema.MilesPerDay(_DatabaseConnection.FillDataTable(Command), CurrentOdometer)
    End Function

    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Return ROWriterSchema.FindLineItemEmployees(Me, Parameters)
    End Function

#End Region

#Region "Screen"

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Return ROWriterSchema.WorkOrderOnScreen(Me)
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return ROWriterSchema.OdometerOnScreen(Me)
    End Function

#End Region

#Region "Appointments"

    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        Dim Command As New OdbcCommand("INSERT INTO Appoints (CUST_NO, VEH_NO, [Date], [Time], HOURS, DESC_LINES) VALUES (?, ?, ?, ?, ?, ?) SELECT CAST(SCOPE_IDENTITY() AS nvarchar(50))")
        Command.Parameters.AddWithValue("@CUST_NO", If(Appointment.Customer Is Nothing, String.Empty, Appointment.Customer.CustomerID))
        Command.Parameters.AddWithValue("@VEH_NO", If(Appointment.Vehicle Is Nothing, String.Empty, Appointment.Vehicle.VehicleID))
        Command.Parameters.AddWithValue("@Date", Appointment.AppointmentDate.Date)
        Command.Parameters.AddWithValue("@Time", ROWriterSchema.AppointmentTime(Appointment.AppointmentDate))
        Command.Parameters.AddWithValue("@HOURS", Appointment.Hours)
        Command.Parameters.AddWithValue("@DESC_LINES", Appointment.Note)
        Appointment.AppointmentID = CStr(CheckDbNull(_DatabaseConnection.Scalar(Command), String.Empty))
        Return Appointment
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim Command As New OdbcCommand("UPDATE Appoints SET [Date] = ?, [Time] = ?, HOURS = ?, DESC_LINES = ? WHERE ROWID = ?")
        Command.Parameters.AddWithValue("@Date", Appointment.AppointmentDate.Date)
        Command.Parameters.AddWithValue("@Time", ROWriterSchema.AppointmentTime(Appointment.AppointmentDate))
        Command.Parameters.AddWithValue("@HOURS", Appointment.Hours)
        Command.Parameters.AddWithValue("@DESC_LINES", Appointment.Note)
        Command.Parameters.AddWithValue("@ROWID", Appointment.AppointmentID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Return ROWriterSchema.BlackOutDates(Me)
    End Function

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(ROWriterSchema.InsertBlackOut(BlackOutDate))
    End Sub

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(ROWriterSchema.DeleteBlackOut(BlackOutDate))
    End Sub

    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        _DatabaseConnection.Execute(ROWriterSchema.InsertAutoPrint(CloudPrint, "getdate()"))
    End Sub

#End Region

#Region "Recommendations"

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim Command As New OdbcCommand(RecommendationsSQL & " WHERE Due.VEH = ? AND Due.DUE_DATE IS NOT NULL")
        Command.Parameters.AddWithValue("@VEH", Vehicle.VehicleID)
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim Command As New OdbcCommand(RecommendationsSQL & " WHERE Due.DUE_DATE >= ? AND Due.DUE_DATE < ?")
        Command.Parameters.AddWithValue("@From", StartDate.Date)
        Command.Parameters.AddWithValue("@To", EndDate.Date.AddDays(1))
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    ''' <summary>
    ''' A due item joins its labor operation by category plus labor op, e.g. "BR" and "01" give
    ''' OPERATION "BR01".
    ''' </summary>
    Private Const RecommendationsSQL As String = " SELECT Due.DUE_DATE, Due.CHECK_DESC, Due.CUST, Due.VEH, Due.OPERATION, Due.row_GUID, Labor_Op.CATAGORY, Catagory.DESCRIPT " &
        " FROM Due LEFT JOIN Labor_Op ON Labor_Op.Catagory + Labor_Op.Labor_op = Due.OPERATION LEFT JOIN Catagory ON Catagory.Catagory = Labor_Op.Catagory "

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Return ROWriterSchema.InsertDue(Me, Recommendation)
    End Function

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        Dim RowGuid As Guid
        If Guid.TryParse(Recommendation.RecommendationID, RowGuid) Then _DatabaseConnection.Execute(ROWriterSchema.DeleteDue(RowGuid))
    End Sub

#End Region

#Region "Text Messaging"

    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim Messages As New List(Of TextMessageItem)
        For Each Row As DataRow In Results.Rows
            Dim Message As New TextMessageItem
            Message.Direction = TextMessageItem.DirectionFromString(Row("Direction"))
            Message.Phone = Row("PhoneNum")
            Message.Message = Row("TextMessage")
            Message.TimeSent = Row("TimeSent")
            Message.Customer = New CustomerItem(CheckDbNull(Row("CustID"), String.Empty).ToString)
            Message.MessageGuid = CheckDbNull(Row("MsgGuid"), String.Empty).ToString
            Message.ContactName = CheckDbNull(Row("CustName"), String.Empty).ToString
            Message.MediaUrl = CheckDbNull(Row("MediaUrl"), String.Empty).ToString
            Messages.Add(Message)
        Next
        Return Messages
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim Command As New OdbcCommand("SELECT DISTINCT TOP (?) * FROM BOT_Text_Transaction ORDER BY TimeSent DESC")
        Command.Parameters.AddWithValue("@Count", NumberOfMessages)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim Command As New OdbcCommand("SELECT DISTINCT * FROM BOT_Text_Transaction WHERE CustID = ? ORDER BY TimeSent ASC")
        Command.Parameters.AddWithValue("@CustID", Customer.CustomerID)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As List(Of TextMessageItem)
        Dim Command As New OdbcCommand("SELECT DISTINCT * FROM BOT_Text_Transaction WHERE PhoneNum = ? ORDER BY TimeSent ASC")
        Command.Parameters.AddWithValue("@PhoneNum", Phone.PhoneNumber)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        _DatabaseConnection.Execute(ROWriterSchema.InsertTextMessage(TextMessage))
        Return True
    End Function

    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Return ROWriterSchema.TextMessageTemplates(Me)
    End Function

    ''' <summary>
    ''' Returns Nothing for a non-numeric or unknown ID.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        If Not IsNumeric(TemplateID) Then Return Nothing
        Dim Command As New OdbcCommand("SELECT * FROM BOT_Text_Template WHERE TemplateID = ?")
        Command.Parameters.AddWithValue("@TemplateID", CInt(TemplateID))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Command)
        If Results.Rows.Count = 0 Then Return Nothing
        Return New TitleDescriptionItem(Results.Rows(0)("TemplateID"), Results.Rows(0)("TemplateName"), Results.Rows(0)("TemplateMessage"))
    End Function

    Public Overrides Function InsertTextMessageTemplate(Template As TitleDescriptionItem) As Integer
        Dim Command As New OdbcCommand("INSERT INTO BOT_Text_Template (TemplateName, TemplateMessage) VALUES (?, ?) SELECT CAST(SCOPE_IDENTITY() AS int)")
        Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        Return CInt(_DatabaseConnection.Scalar(Command))
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(Template As TitleDescriptionItem)
        _DatabaseConnection.Execute(ROWriterSchema.UpdateTemplate(Template))
    End Sub

#End Region

#Region "Team Chat"

    ''' <summary>
    ''' The last week's undeleted messages, oldest first. The sender name is the employee, tech or
    ''' writer whose number or GUID the sender ID holds.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim Chat As New StringBuilder
        Dim SQL As String = "
            SELECT BOT_Mobile_TeamChat.TeamChatID,
                COALESCE(Employee.BNAME, Tech.TECH_NAME, Writer.WRITER_NAM, '') AS SentFromUserName,
                BOT_Mobile_TeamChat.SentFromUserID, BOT_Mobile_TeamChat.SentToUserID,
                BOT_Mobile_TeamChat.MessageText, BOT_Mobile_TeamChat.DateTimeStamp
            FROM BOT_Mobile_TeamChat LEFT OUTER JOIN
                Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EMPLOYEE_NO LEFT OUTER JOIN
                Tech ON BOT_Mobile_TeamChat.SentFromUserID = CAST(Tech.row_GUID AS nvarchar(50)) LEFT OUTER JOIN
                Writer ON BOT_Mobile_TeamChat.SentFromUserID = CAST(Writer.row_GUID AS nvarchar(50))
            WHERE BOT_Mobile_TeamChat.IsDeleted = 0 AND BOT_Mobile_TeamChat.DateTimeStamp >= DATEADD(week, -1, getdate())
            ORDER BY BOT_Mobile_TeamChat.DateTimeStamp"
        For Each Row As DataRow In _DatabaseConnection.FillDataTable(SQL).Rows
            Chat.Append(New TeamChatItem(Row).CreateChatMessage)
        Next
        Return Chat.ToString
    End Function

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        _DatabaseConnection.Execute(ROWriterSchema.InsertTeamChat(TeamChat, "getdate()"))
    End Sub

#End Region

End Class
