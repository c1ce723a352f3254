Imports System.Data.Odbc
Imports Microsoft.Win32

Partial Public Class ShopManagementROWriter

#Region "Database"

    ''' <summary>
    ''' Creates each add-on table that is missing from the Access database, then applies the
    ''' version steps. Access has no column defaults here, so inserts give every flag and stamp.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        Dim TableList As List(Of String) = _DatabaseConnection.GetTables(False)
        Dim Tables As New Dictionary(Of String, String) From {
            {"SharedSettings", "[Key] text(255), [Value] memo, [timestamp] datetime"},
            {"BOT_Text_Transaction", "PhoneNum text(255), TextMessage memo, TimeSent datetime, Direction text(20), CustID text(50), MsgGuid text(255), CustName text(255)"},
            {"BOT_Text_Template", "TemplateID counter PRIMARY KEY, TemplateName text(255), TemplateMessage text(255), TemplateShow long"},
            {"BOT_Mobile_TeamChat", "TeamChatID counter PRIMARY KEY, SentFromUserID text(50), SentToUserID text(50), MessageText memo, ImageUnique guid, DateTimeStamp datetime, IsDeleted bit"},
            {"BOT_LSP_BlackOut", "BlackOutID counter PRIMARY KEY, BlackOutDate datetime"},
            {"BOT_LSP_AutoPrint", "AutoPrintID counter PRIMARY KEY, PrintType long, VehicleID text(50), CurrentMiles long, SelectedInterval long, ComputerName text(50), DateTimeStamp datetime, StickerData memo"},
            {"BOT_LSP_AdvSched", "AdvSchedId counter PRIMARY KEY, [Rank] long, CannedJobId guid, AutoAddRec bit, RecText memo, DeleteOldRec bit, AutoAddAppt bit, ApptLaborHrs double, OdoInterval long, DaysInterval long, DaysIntervalUoM text(1)"},
            {"BOT_LSP_Selection", "SelectionID counter PRIMARY KEY, VehicleID text(50), AddOdom long, AddDays long, DatePerformed datetime, OilViscosity text(50), OilType text(255)"},
            {"BOT_Report_Coupons", "CouponID counter PRIMARY KEY, CategoryID text(50), CouponTitle text(255), CouponDescription text(255), CouponDisclaimer text(255)"},
            {"BOT_Mobile_VehicleImage", "VehicleImageID counter PRIMARY KEY, VehicleID text(50), VehicleImage memo, DateTimeStamp datetime, ImageUnique guid"},
            {"BOT_Mobile_LineItemImage", "LineItemImageID counter PRIMARY KEY, LineItemID guid, LineItemImage memo, DateTimeStamp datetime, ImageUnique guid"},
            {"BOT_Mobile_MPIImage", "MPIImageID counter PRIMARY KEY, MPIDetailID long, MPIImage memo, DateTimeStamp datetime, ImageUnique guid"},
            {"BOT_Mobile_SignatureImage", "SignatureImageID counter PRIMARY KEY, RepairOrderID text(50), SignatureImage memo, DateTimeStamp datetime, ImageUnique guid"},
            {"BOT_Mobile_MPI_Header", "MPIID counter PRIMARY KEY, MPITypeID long, RepairNumber text(50), RepairOrderId text(50), CustID text(50), VehicleID text(50), Odometer long, GreenTotal long, YellowTotal long, RedTotal long, NoneTotal long, TechnicianID text(50), Technician text(200), DateTimeStamp datetime, ReportTitle text(200), InspectionStatus text(200), StartDateTime datetime, EndDateTime datetime, OrderRevisionID long, OrderTotalBeforeInspection currency"},
            {"BOT_Mobile_MPI_Detail", "MPIDetailID counter PRIMARY KEY, MPIID long, Category text(255), GroupName text(255), MonthInterval long, MileInterval long, Description text(255), LastMiles long, LastDate datetime, MilesPercent long, DatePercent long, FinalPercent long, RecommendText memo, Note memo, Decision long, CalculatedDecision long, RecommendationID text(50), MPIPointID long, SequenceNo long"},
            {"BOT_MPI_Header", "MPIHeaderID counter PRIMARY KEY, ReportTitle text(200), IsDeleted bit, DateTimeStamp datetime"},
            {"BOT_MPI_Group", "MPIGroupID counter PRIMARY KEY, MPIHeaderID long, GroupName text(255), SequenceNo long, IsDeleted bit, DateTimeStamp datetime"},
            {"BOT_MPI_GroupPoint", "MPIGroupPointID counter PRIMARY KEY, MPIGroupID long, MPIPointID long, SequenceNo long"},
            {"BOT_MPI_Point", "MPIPointID counter PRIMARY KEY, Description text(255), MonthInterval long, MileInterval long, CategoryID text(50), IsDeleted bit, DateTimeStamp datetime"},
            {"BOT_MPI_PointCannedItem", "MPIPointCannedItemID counter PRIMARY KEY, MPIPointID long, CannedItemType long, Title text(200), Description memo, IsDefaultYellow bit, IsDefaultRed bit, IsDeleted bit, DateTimeStamp datetime"},
            {"BOT_MPI_PointCannedJob", "MPIPointCannedJobID counter PRIMARY KEY, MPIPointID long, CannedJobId guid"},
            {"BOT_Kiosk_Joblist", "JobId counter PRIMARY KEY, CannedJobId guid"},
            {"BOT_Kiosk_Upsell_Jobs", "ID counter PRIMARY KEY, Title text(30), [Key] text(30), Description memo"},
            {"BOT_Text_Queue", "QueueID counter PRIMARY KEY, QueueTypeID long, CustID text(50), CustName text(255), TextMessage memo, IsSent bit, IsDeleted bit, DateTimeStamp datetime"},
            {"BOT_Text_ReviewDetail", "ReviewDetailID counter PRIMARY KEY, SourceID long, RatingValue long, Person text(255), CustomerID text(50), ReviewText memo, ReviewDate datetime, DateTimeStamp datetime"},
            {"BOT_Text_ReviewSummary", "ReviewSummaryID counter PRIMARY KEY, SourceID long, AverageRating double, TotalRatings long, DateTimeStamp datetime"},
            {"BOT_Text_ReviewSummaryLog", "ReviewSummaryLogID counter PRIMARY KEY, SourceID long, AverageRating double, TotalRatings long, DateTimeStamp datetime"},
            {"BOT_CallerID_Log", "LogID counter PRIMARY KEY, CallDate datetime, CallName text(150), PhoneNum text(50), CustID text(50), CallType text(10), CallDuration long, Rings long, LineNumber long"},
            {"BOT_DbVersion", "VersionNumber long"}}

        BotTables.CreateMissing(Me, TableList, Tables, "ADD COLUMN MediaUrl text(255)")
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        Return CInt(_DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion"))
    End Function

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        Dim Command As New OdbcCommand("UPDATE BOT_DbVersion SET VersionNumber = ?")
        Command.Parameters.AddWithValue("@VersionNumber", Version)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' The computer that holds the database file: the server of a \\server\share path, otherwise
    ''' this one.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostComputerName As String = Environment.MachineName
        Try
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\ODBC.INI\" & _DatabaseConnection.ConnectionSettings.DSN)
                Dim DatabaseFile As String = CStr(Key.GetValue("DBQ", String.Empty))
                If DatabaseFile.StartsWith("\\") Then HostComputerName = DatabaseFile.Substring(2).Split("\"c)(0)
            End Using
        Catch ex As Exception
            'do nothing
        End Try
        Return HostComputerName
    End Function

    ''' <summary>
    ''' R.O. Writer keeps one shop per database.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim Command As New OdbcCommand("UPDATE SharedSettings SET [Value] = ?, [timestamp] = Now() WHERE [Key] = ?")
        Command.Parameters.AddWithValue("@Value", Value.ToString)
        Command.Parameters.AddWithValue("@Key", Key)
        Dim Exists As New OdbcCommand("SELECT COUNT(*) FROM SharedSettings WHERE [Key] = ?")
        Exists.Parameters.AddWithValue("@Key", Key)
        If CInt(_DatabaseConnection.Scalar(Exists)) = 0 Then
            Command.CommandText = "INSERT INTO SharedSettings ([Value], [Key], [timestamp]) VALUES (?, ?, Now())"
        End If
        _DatabaseConnection.Execute(Command)
    End Sub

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
    ''' The mileage columns are text, read through Val.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim Odometer As String = "IIF(Val(MileageIn & '') > Val(MILAGE & ''), Val(MileageIn & ''), Val(MILAGE & ''))"
        Dim Command As New OdbcCommand("SELECT TOP 1 " & Odometer & " AS Odom, Closed FROM HRO WHERE VEH_NO = ? AND Closed IS NOT NULL AND " & Odometer & " <> 0 ORDER BY " & Odometer)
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

#Region "Canned Jobs and Categories"

    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each Row As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem()
            CannedJob.CannedJobID = Row("CannedJobID").ToString.Trim("{"c, "}"c)
            CannedJob.Name = CheckDbNull(Row("Name"), String.Empty)
            CannedJob.Description = CheckDbNull(Row("Description"), String.Empty)
            CannedJob.CategoryID = CheckDbNull(Row("CategoryID"), String.Empty)
            CannedJob.Category = CheckDbNull(Row("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.CategoryID & CannedJob.Name & " - " & CannedJob.Description
            CannedJobs.Add(CannedJob)
        Next
        Return CannedJobs
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category" &
            " FROM Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY" &
            " WHERE Labor_Op.DESC_LINES <> ''" &
            " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES"
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' The labor operations on the estimate and on the repair order, declined ones left out.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        For Each LaborTable As String In {"ELABOR", "LABOR"}
            SQL &= If(SQL = String.Empty, String.Empty, " UNION ALL ")
            SQL &= " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
            SQL &= String.Format(" FROM {0} INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON ({0}.CATAGORY = Labor_Op.CATAGORY) AND ({0}.LABOR_OP = Labor_Op.LABOR_OP)", LaborTable)
            SQL &= String.Format(" WHERE Labor_Op.DESC_LINES <> '' AND {0}.RO_NO = ? AND {0}.DECLINED = False", LaborTable)
        Next
        Dim Command As New OdbcCommand(SQL & " ORDER BY Name, Description")
        Command.Parameters.AddWithValue("@RO_NO", WorkOrder.WorkOrderID)
        Command.Parameters.AddWithValue("@RO_NO", WorkOrder.WorkOrderID)
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    ''' <summary>
    ''' Active, visible categories sorted by their trimmed description.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Return _DatabaseConnection.FillKeyValuePairList("SELECT Catagory, Trim(DESCRIPT) FROM Catagory WHERE Inactive = False AND Hidden = False ORDER BY Trim(DESCRIPT)")
    End Function

#End Region

#Region "Appointments"

    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        For Each Row As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem
            Appointment.AppointmentID = Row("AppointmentID").ToString.Trim("{"c, "}"c)
            ' Time holds the meridiem letter and the clock time, e.g. "P9:30" for 9:30 PM.
            Dim Time As String = CStr(CheckDbNull(Row("Time"), String.Empty))
            Appointment.AppointmentDate = CDate(Row("AppointmentDate")).Date
            If Time.Length > 1 Then Appointment.AppointmentDate = Date.Parse(Appointment.AppointmentDate.ToShortDateString & " " & Time.Substring(1) & " " & Time.Substring(0, 1) & "M")
            Appointment.Hours = CheckDbNull(Row("ScheduledHours"), 0)
            Appointment.Note = CheckDbNull(Row("Note"), String.Empty)
            If CheckDbNull(Row("CustomerID"), String.Empty) <> String.Empty Then
                Appointment.Customer = New CustomerItem(CStr(Row("CustomerID")))
                Appointment.Customer.FirstName = CheckDbNull(Row("FirstName"), String.Empty)
                Appointment.Customer.LastName = CheckDbNull(Row("LastName"), String.Empty)
                Dim Company As String = CheckDbNull(Row("Company"), String.Empty)
                If Company.Trim <> Appointment.Customer.LastName & ", " & Appointment.Customer.FirstName Then Appointment.Customer.Company = Company
            End If
            If CheckDbNull(Row("VehicleID"), String.Empty) <> String.Empty Then
                Appointment.Vehicle = New VehicleItem With {
                    .VehicleID = CStr(Row("VehicleID")),
                    .Year = CheckDbNull(Row("VehicleYear"), String.Empty),
                    .Make = CheckDbNull(Row("VehicleMake"), String.Empty),
                    .Model = CheckDbNull(Row("VehicleModel"), String.Empty)}
            End If
            Appointments.Add(Appointment)
        Next
        Return Appointments
    End Function

    Private Function FindAppointments(Where As String, ParamArray Values() As Object) As List(Of AppointmentItem)
        Dim Command As New OdbcCommand("
            SELECT Appoints.row_GUID AS AppointmentID, Appoints.CUST_NO AS CustomerID, Appoints.VEH_NO AS VehicleID,
                Customer.BNAME AS Company, Customer.FNAME AS FirstName, Customer.LNAME AS LastName,
                Trim(IIF(Vehicle.Year IS NULL, '', Vehicle.Year)) AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,
                Appoints.DESC_LINES AS [Note], Appoints.[Date] AS AppointmentDate, Appoints.HOURS AS ScheduledHours, Appoints.[Time]
            FROM (Appoints LEFT JOIN Customer ON Appoints.CUST_NO = Customer.CUST_NO)
                LEFT JOIN Vehicle ON Appoints.VEH_NO = Vehicle.VEH_NO
            WHERE Appoints.[Date] IS NOT NULL " & Where & "
            ORDER BY Appoints.[Date]")
        For Each Value As Object In Values
            Command.Parameters.AddWithValue("@Value", Value)
        Next
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Return FindAppointments(" AND Appoints.CUST_NO = ? AND Appoints.[Date] >= ?", Customer.CustomerID, StartDate.Date)
    End Function

    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Return FindAppointments(" AND Appoints.[Date] >= ? AND Appoints.[Date] < ?", StartDate.Date, EndDate.Date.AddDays(1))
    End Function

    ''' <summary>
    ''' The new row gets its row_GUID here, which is the appointment's ID from then on.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        Dim RowGuid As Guid = Guid.NewGuid
        Dim Command As New OdbcCommand("INSERT INTO Appoints (row_GUID, CUST_NO, VEH_NO, [Date], [Time], HOURS, DESC_LINES) VALUES (?, ?, ?, ?, ?, ?, ?)")
        Command.Parameters.AddWithValue("@row_GUID", RowGuid)
        Command.Parameters.AddWithValue("@CUST_NO", If(Appointment.Customer Is Nothing, String.Empty, Appointment.Customer.CustomerID))
        Command.Parameters.AddWithValue("@VEH_NO", If(Appointment.Vehicle Is Nothing, String.Empty, Appointment.Vehicle.VehicleID))
        Command.Parameters.AddWithValue("@Date", Appointment.AppointmentDate.Date)
        Command.Parameters.AddWithValue("@Time", ROWriterSchema.AppointmentTime(Appointment.AppointmentDate))
        Command.Parameters.AddWithValue("@HOURS", Appointment.Hours)
        Command.Parameters.AddWithValue("@DESC_LINES", Appointment.Note)
        _DatabaseConnection.Execute(Command)
        Appointment.AppointmentID = RowGuid.ToString
        Return Appointment
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim RowGuid As Guid
        If Not Guid.TryParse(Appointment.AppointmentID, RowGuid) Then Exit Sub
        Dim Command As New OdbcCommand("UPDATE Appoints SET [Date] = ?, [Time] = ?, HOURS = ?, DESC_LINES = ? WHERE row_GUID = ?")
        Command.Parameters.AddWithValue("@Date", Appointment.AppointmentDate.Date)
        Command.Parameters.AddWithValue("@Time", ROWriterSchema.AppointmentTime(Appointment.AppointmentDate))
        Command.Parameters.AddWithValue("@HOURS", Appointment.Hours)
        Command.Parameters.AddWithValue("@DESC_LINES", Appointment.Note)
        Command.Parameters.AddWithValue("@row_GUID", RowGuid)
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
        _DatabaseConnection.Execute(ROWriterSchema.InsertAutoPrint(CloudPrint, "Now()"))
    End Sub

#End Region

#Region "Advanced Scheduling"

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim Schedules As New List(Of AdvancedScheduleItem)
        Dim SQL As String = " SELECT BOT_LSP_AdvSched.AdvSchedId, Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category," &
            " BOT_LSP_AdvSched.AutoAddRec, BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs" &
            " FROM BOT_LSP_AdvSched INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON BOT_LSP_AdvSched.CannedJobId = Labor_Op.row_GUID" &
            " WHERE Labor_Op.DESC_LINES <> ''" &
            " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Dim CannedJobs As List(Of CannedJobItem) = ParseCannedJobsDataTable(Results)
        For i As Integer = 0 To Results.Rows.Count - 1
            Dim Row As DataRow = Results.Rows(i)
            Dim Schedule As New AdvancedScheduleItem With {
                .AdvancedScheduleID = Row("AdvSchedId").ToString,
                .CannedJob = CannedJobs(i),
                .AutoAddRecommendation = CheckDbNull(Row("AutoAddRec"), False),
                .AutoAddAppointment = CheckDbNull(Row("AutoAddAppt"), False),
                .LaborHours = CheckDbNull(Row("ApptLaborHrs"), 0),
                .Recommendation = CheckDbNull(Row("RecText"), String.Empty),
                .OdometerInterval = CheckDbNull(Row("OdoInterval"), 0),
                .DaysInterval = CheckDbNull(Row("DaysInterval"), 0)}
            Schedules.Add(Schedule)
        Next
        Return Schedules
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_AdvSched ([Rank], CannedJobId, AutoAddRec, RecText, AutoAddAppt, ApptLaborHrs, OdoInterval, DaysInterval, DeleteOldRec) VALUES (1, ?, ?, ?, ?, ?, ?, ?, False)")
        Command.Parameters.AddWithValue("@CannedJobID", Guid.Parse(AdvancedSchedule.CannedJob.CannedJobID))
        Command.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        Command.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        Command.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        Command.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        Command.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        Command.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        Command.Parameters.AddWithValue("@AdvSchedID", CInt(AdvancedSchedule.AdvancedScheduleID))
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Recommendations"

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Return ROWriterSchema.InsertDue(Me, Recommendation)
    End Function

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        Dim RowGuid As Guid
        If Guid.TryParse(Recommendation.RecommendationID, RowGuid) Then _DatabaseConnection.Execute(ROWriterSchema.DeleteDue(RowGuid))
    End Sub

#End Region

#Region "Text Messaging and Team Chat"

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        _DatabaseConnection.Execute(ROWriterSchema.InsertTextMessage(TextMessage))
        Return True
    End Function

    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Return ROWriterSchema.TextMessageTemplates(Me)
    End Function

    ''' <summary>
    ''' Access gives no identity back to another connection, so the new ID is read as the highest,
    ''' as the inspection inserts of this backend do.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(Template As TitleDescriptionItem) As Integer
        Dim Command As New OdbcCommand("INSERT INTO BOT_Text_Template (TemplateName, TemplateMessage) VALUES (?, ?)")
        Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        _DatabaseConnection.Execute(Command)
        Return CInt(_DatabaseConnection.Scalar("SELECT MAX(TemplateID) FROM BOT_Text_Template"))
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(Template As TitleDescriptionItem)
        _DatabaseConnection.Execute(ROWriterSchema.UpdateTemplate(Template))
    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        If Not IsNumeric(TemplateID) Then Exit Sub
        Dim Command As New OdbcCommand("DELETE FROM BOT_Text_Template WHERE TemplateID = ?")
        Command.Parameters.AddWithValue("@TemplateID", CInt(TemplateID))
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        _DatabaseConnection.Execute(ROWriterSchema.InsertTeamChat(TeamChat, "Now()"))
    End Sub

#End Region

End Class
