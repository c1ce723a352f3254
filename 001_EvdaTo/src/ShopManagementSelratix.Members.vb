Imports System.Data.Odbc
Imports System.Windows.Automation

Partial Public Class ShopManagementSelratix

#Region "Connection"

    ''' <summary>
    ''' The login comes from the BOT_SELRATIX data source that CreateDatabaseConnection sets up, so
    ''' no credentials are given here.
    ''' </summary>
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings(String.Empty, String.Empty)
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return True
    End Function

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim FileNames As New ReportProFileNameItem
        FileNames.Data = "DATAALL.BOT"
        FileNames.Est = "ESTALL.BOT"
        FileNames.Options = "OPTIONSALL.BOT"
        FileNames.Reports = "REPORTSALL.XML"
        Return FileNames
    End Function

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        Dim Command As New OdbcCommand("UPDATE BOT_DbVersion SET VersionNumber = ?")
        Command.Parameters.AddWithValue("@VersionNumber", Version)
        _DatabaseConnection.Execute(Command)
    End Sub

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @Key nvarchar(255) = ?, @Value nvarchar(max) = ?, @LocationID int = ?"
        SQL &= " IF EXISTS (SELECT * FROM SharedSettings WHERE [Key] = @Key AND LocationID = @LocationID)"
        SQL &= "     UPDATE SharedSettings SET [Value] = @Value, [timestamp] = getdate() WHERE [Key] = @Key AND LocationID = @LocationID"
        SQL &= " ELSE"
        SQL &= "     INSERT INTO SharedSettings ([Key], [Value], LocationID, [timestamp]) VALUES (@Key, @Value, @LocationID, getdate())"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@Key", Key)
        Command.Parameters.AddWithValue("@Value", Value.ToString)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Screen"

    ''' <summary>
    ''' The open service request window of the shop program, or Nothing when none is open.
    ''' </summary>
    Private Function GetServiceRequestWindow() As AutomationElement
        For Each Window As AutomationElement In AutomationElement.RootElement.FindAll(TreeScope.Children, Condition.TrueCondition)
            If Window.Current.Name IsNot Nothing AndAlso Window.Current.Name.Contains("Service Request") Then Return Window
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Every element of the service request window, for reading its fields by AutomationId;
    ''' Nothing when the window is not open.
    ''' </summary>
    Private Function GetServiceRequestElements() As AutomationElementCollection
        Dim ServiceRequest As AutomationElement = GetServiceRequestWindow()
        If ServiceRequest Is Nothing Then Return Nothing
        Return ServiceRequest.FindAll(TreeScope.Descendants, Condition.TrueCondition)
    End Function

    ''' <summary>
    ''' The service request open on screen; its number follows the "#" in the window title.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim ServiceRequest As AutomationElement = GetServiceRequestWindow()
        If ServiceRequest Is Nothing Then Return Nothing
        Dim Title As String = ServiceRequest.Current.Name
        Dim OrderNumber As String = RemoveNonNumeric(Title.Substring(Title.IndexOf("#"c) + 1).Split(" "c)(0))
        If OrderNumber = String.Empty Then Return Nothing
        Return GetWorkOrder(New WorkOrderItem(OrderNumber))
    End Function

#End Region

#Region "Search"

    ''' <summary>
    ''' Names, company and e-mail are prefix matches and the phone is compared as in
    ''' GetCustomersFromPhone. With no field filled the list is empty.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty

        If Not String.IsNullOrEmpty(Parameters.CustomerId) Then
            Where &= " AND CAST(cm.UniqueId AS nvarchar(50)) = ?"
            Command.Parameters.AddWithValue("@CustomerID", Parameters.CustomerId)
        End If
        For Each Field As KeyValuePair(Of String, String) In {
                New KeyValuePair(Of String, String)("cm.NameFirst", Parameters.FirstName),
                New KeyValuePair(Of String, String)("cm.NameLast", Parameters.LastName),
                New KeyValuePair(Of String, String)("Customer.CompanyName", Parameters.Company)}
            If Not String.IsNullOrEmpty(Field.Value) Then
                Where &= " AND " & Field.Key & " LIKE ?"
                Command.Parameters.AddWithValue("@Name", Field.Value & "%")
            End If
        Next
        For Each Contact As KeyValuePair(Of String, String) In {
                New KeyValuePair(Of String, String)(" AND Contact.ContactTypeID = 'Email' AND Contact.ContactData LIKE ?", If(String.IsNullOrEmpty(Parameters.Email), String.Empty, Parameters.Email & "%")),
                New KeyValuePair(Of String, String)(" AND Contact.ContactData = ?", RemoveNonNumeric(Parameters.PhoneNumber))}
            If Contact.Value <> String.Empty Then
                Where &= " AND EXISTS (SELECT 1 FROM Contact INNER JOIN ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId"
                Where &= "     WHERE ContactCustomerMemberXref.CustomerMemberID = cm.CustomerMemberID AND ContactCustomerMemberXref.CustomerID = cm.CustomerID" & Contact.Key & ")"
                Command.Parameters.AddWithValue("@Contact", Contact.Value)
            End If
        Next
        If Where = String.Empty Then Return Customers

        Command.CommandText = "SELECT CAST(cm.UniqueId AS nvarchar(50)) AS CustomerID FROM CustomerMember cm INNER JOIN Customer ON cm.CustomerId = Customer.CustomerId WHERE 1 = 1 " & Where & " ORDER BY cm.NameLast, cm.NameFirst"
        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Dim Customer As CustomerItem = GetCustomer(New CustomerItem(CStr(Row("CustomerID"))))
            If Customer IsNot Nothing Then Customers.Add(Customer)
        Next
        Return Customers
    End Function

    ''' <summary>
    ''' A line item gives its own technicians; a work order gives those of each of its lines.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim Employees As New List(Of LineItemEmployeeItem)
        If Parameters.LineItem IsNot Nothing AndAlso Parameters.LineItem.LineItemID <> String.Empty Then
            Employees.AddRange(GetLineItemEmployees(Parameters.LineItem))
        ElseIf Parameters.WorkOrder IsNot Nothing AndAlso IsNumeric(Parameters.WorkOrder.WorkOrderID) Then
            Dim Command As New OdbcCommand("SELECT CAST(UniqueId AS nvarchar(50)) AS LineItemID FROM SrLineItem WHERE CompanyId = 1 AND LocationId = ? AND SrOrderId = ?")
            Command.Parameters.AddWithValue("@LocationID", GetLocationID())
            Command.Parameters.AddWithValue("@SrOrderID", Parameters.WorkOrder.WorkOrderID)
            For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Employees.AddRange(GetLineItemEmployees(New LineItemItem With {.LineItemID = CStr(Row("LineItemID")), .WorkOrder = Parameters.WorkOrder}))
            Next
        End If
        Return Employees
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Signature As New SignatureItem
        If WorkOrder.WorkOrderID <> String.Empty Then
            Dim Command As New OdbcCommand("SELECT TOP 1 SignatureImage, DateTimeStamp FROM BOT_Mobile_SignatureImage WHERE RepairOrderID = ? AND LocationID = ? ORDER BY DateTimeStamp DESC")
            Command.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
            Command.Parameters.AddWithValue("@LocationID", GetLocationID())
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(Command)
            If Results.Rows.Count = 1 Then
                Signature.Signature = CStr(Results.Rows(0)("SignatureImage"))
                Signature.DateTimeStamp = CDate(Results.Rows(0)("DateTimeStamp"))
            End If
        End If
        Return Signature
    End Function

#End Region

#Region "Appointments"

    ''' <summary>
    ''' This shop system provides no calendars, so the list is always empty.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    ''' <summary>
    ''' Appointments are service requests in state 7; the shop program has no confirmed state.
    ''' </summary>
    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

    ''' <summary>
    ''' Writes the appointment as a service request in state 7 with its calendar entry, the rows
    ''' GetAppointments reads, and returns it with the new order id.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer Is Nothing OrElse Appointment.Customer.CustomerID = String.Empty Then Return Appointment

        Dim SQL As String = String.Empty
        SQL &= " DECLARE @LocationID int = ?, @CustomerUniqueID nvarchar(50) = ?, @VehicleUniqueID nvarchar(50) = ?"
        SQL &= " DECLARE @AppointmentDate datetime = ?, @Minutes int = ?, @Note nvarchar(max) = ?"
        SQL &= " DECLARE @SrOrderID int = (SELECT ISNULL(MAX(SrOrderId), 0) + 1 FROM SrHeader WHERE CompanyId = 1 AND LocationId = @LocationID)"
        SQL &= " INSERT INTO SrHeader (CompanyId, LocationId, SrOrderId, SrOrderStateId, CustomerId, CustomerMemberId, CustomerVehicleId, AppointmentDate, ServiceDuration, PublicComment, DateCreated)"
        SQL &= " SELECT 1, @LocationID, @SrOrderID, 7, cm.CustomerId, cm.CustomerMemberId,"
        SQL &= "     (SELECT CustomerVehicleId FROM CustomerVehicle WHERE CAST(UniqueId AS nvarchar(50)) = @VehicleUniqueID AND CustomerId = cm.CustomerId),"
        SQL &= "     @AppointmentDate, @Minutes, @Note, getdate()"
        SQL &= " FROM CustomerMember cm WHERE CAST(cm.UniqueId AS nvarchar(50)) = @CustomerUniqueID"
        SQL &= " INSERT INTO AppointmentCalendarXRef (CompanyId, LocationId, SrOrderId) VALUES (1, @LocationID, @SrOrderID)"
        SQL &= " SELECT @SrOrderID"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@CustomerUniqueID", Appointment.Customer.CustomerID)
        Command.Parameters.AddWithValue("@VehicleUniqueID", If(Appointment.Vehicle Is Nothing, String.Empty, Appointment.Vehicle.VehicleID))
        Command.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate)
        Command.Parameters.AddWithValue("@Minutes", CInt(Appointment.Hours * 60))
        Command.Parameters.AddWithValue("@Note", Appointment.Note)
        Appointment.AppointmentID = CStr(_DatabaseConnection.Scalar(Command))
        Return Appointment
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim Command As New OdbcCommand("UPDATE SrHeader SET AppointmentDate = ?, ServiceDuration = ?, PublicComment = ? WHERE CompanyId = 1 AND LocationId = ? AND SrOrderId = ?")
        Command.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate)
        Command.Parameters.AddWithValue("@Minutes", CInt(Appointment.Hours * 60))
        Command.Parameters.AddWithValue("@Note", Appointment.Note)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@SrOrderID", Appointment.AppointmentID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_BlackOut (LocationID, BlackOutDate) VALUES (?, ?)")
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@BlackOutDate", BlackOutDate.Date)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_LSP_AdvSched (LocationID, [Rank], CannedJobId, AutoAddRec, RecText, AutoAddAppt, ApptLaborHrs, OdoInterval, DaysInterval)"
        SQL &= " VALUES (?, (SELECT ISNULL(MAX([Rank]) + 1, 1) FROM BOT_LSP_AdvSched), ?, ?, ?, ?, ?, ?, ?)"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        Command.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        Command.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        Command.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        Command.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        Command.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        Command.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder Is Nothing OrElse LubeSticker.WorkOrder.Vehicle Is Nothing OrElse LubeSticker.WorkOrder.Vehicle.VehicleID = String.Empty Then Exit Sub
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_Selection (LocationID, VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, ?, getdate())")
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
        Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
        Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
        Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
        Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim Command As New OdbcCommand("INSERT INTO BOT_LSP_AutoPrint (LocationID, PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp) VALUES (?, ?, ?, ?, ?, ?, ?, getdate())")
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' This shop system keeps no recommendations (GetRecommendations lists none), so nothing is
    ''' written and the recommendation comes back as given.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Return Recommendation
    End Function

#End Region

#Region "Messaging"

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim Command As New OdbcCommand("INSERT INTO BOT_Mobile_TeamChat (LocationID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp) VALUES (?, ?, ?, ?, getdate())")
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, CObj(TeamChat.SentToUser.EmployeeID), DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Function InsertTextMessageTemplate(Template As TitleDescriptionItem) As Integer
        Dim Command As New OdbcCommand("INSERT INTO BOT_Text_Template (TemplateName, TemplateMessage) VALUES (?, ?) SELECT CAST(SCOPE_IDENTITY() AS int)")
        Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        Return CInt(_DatabaseConnection.Scalar(Command))
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(Template As TitleDescriptionItem)
        Dim Command As New OdbcCommand("UPDATE BOT_Text_Template SET TemplateName = ?, TemplateMessage = ? WHERE TemplateID = ?")
        Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        Command.Parameters.AddWithValue("@TemplateID", Template.ID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        Dim SQL As String = "INSERT INTO BOT_Text_Transaction (LocationID, PhoneNum, TextMessage, TimeSent, Direction, CustID, MsgGuid, CustName, MediaUrl) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@PhoneNum", TextMessage.Phone)
        Command.Parameters.AddWithValue("@TextMessage", TextMessage.Message)
        Command.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent)
        Command.Parameters.AddWithValue("@Direction", TextMessageItem.DirectionToString(TextMessage.Direction))
        Command.Parameters.AddWithValue("@CustID", If(TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty, DBNull.Value, CObj(TextMessage.Customer.CustomerID)))
        Command.Parameters.AddWithValue("@MsgGuid", TextMessage.MessageGuid)
        Command.Parameters.AddWithValue("@CustName", TextMessage.ContactName)
        Command.Parameters.AddWithValue("@MediaUrl", TextMessage.MediaUrl)
        _DatabaseConnection.Execute(Command)
        Return True
    End Function

#End Region

End Class
