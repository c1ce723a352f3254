#Region "Imports"

Imports System.Data
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Text
#End Region

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

#Region "Get Records Functions"

#Region "Shop"

    Public Overrides Function GetShop() As ShopItem

        Dim newShop As ShopItem = Nothing

        Dim SQL As String
        SQL = String.Empty

        SQL += " SELECT  Shop.NameShop AS ShopName, "
        SQL += " 		isNull(Shop.Address1,'') AS [Address], "

        SQL += " 		isNull(Shop.City,'') AS City, "
        SQL += " 		isNull(Shop.State,'') AS [State], "
        SQL += " 		isNull(Shop.Zip,'') AS ZipCode, "
        SQL += " 	    isNull(Shop.Phone,'') AS Phone "
        SQL += " FROM dbo.SHOP Shop "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            newShop = New ShopItem
            newShop.Name = dr("ShopName")
            newShop.Address = dr("Address")
            newShop.City = dr("City")
            newShop.State = dr("State")
            newShop.Zip = dr("ZipCode")
            newShop.Phone = dr("Phone")
            newShop.Phone = Utilities.RemoveNonNumeric(newShop.Phone)

        End If
        Return newShop

    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim allShops As New List(Of ShopItem)
        allShops.Add(GetShop())
        Return allShops
    End Function

#End Region


#Region "Team Chat"

    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim sbTeamChat As New StringBuilder

        Dim SQL As String
        SQL = String.Empty

        SQL += " SELECT      ISNULL(dbo.Employee.[Name], '') AS SentFromUserName,"
        SQL += "              ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
        SQL += "              ISNULL(dbo.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
        SQL += "              ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
        SQL += "              CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
        SQL += "              dbo.BOT_Mobile_TeamChat.DateTimeStamp"
        SQL += "  FROM            dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL += "                           dbo.Employee ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employee.EmployeeId"
        SQL += "  WHERE BOT_Mobile_TeamChat.IsDeleted = 0 AND DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())  "
        If CurrentUser IsNot Nothing AndAlso ChattingWithEmployee IsNot Nothing Then
            SQL += String.Format(" AND ((BOT_Mobile_TeamChat.SentFromUserID = '{0}' AND BOT_Mobile_TeamChat.SentToUserID = '{1}') OR (BOT_Mobile_TeamChat.SentFromUserID = '{1}' AND BOT_Mobile_TeamChat.SentToUserID = '{0}')) ",
                                 Replace(CurrentUser.EmployeeID.ToString, "'", "''"),
                                 Replace(ChattingWithEmployee.EmployeeID.ToString, "'", "''"))
        End If
        SQL += " ORDER BY DateTimeStamp"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each dr As DataRow In dt.Rows
            Dim newTeamChat As New TeamChatItem(dr)
            sbTeamChat.Append(newTeamChat.CreateChatMessage)
        Next

        Return sbTeamChat.ToString

    End Function

#End Region

#Region "Text"


    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim textMessages As New List(Of TextMessageItem)
        For Each dr As DataRow In Results.Rows
            Dim newTextMessage As New TextMessageItem

            newTextMessage.Direction = TextMessageItem.DirectionFromString(dr("direction"))
            newTextMessage.Phone = dr("phonenum")
            newTextMessage.Message = dr("textmessage")
            newTextMessage.TimeSent = dr("TimeSent")
            newTextMessage.Customer = New CustomerItem(If(IsDBNull(dr("CustID")),
                                                          "",
                                                          dr("CustID").ToString))
            newTextMessage.MessageGuid = If(IsDBNull(dr("msgGuid")),
                                             "",
                                             dr("msgGuid").ToString)
            newTextMessage.ContactName = If(IsDBNull(dr("CustName")),
                                             "",
                                             dr("CustName").ToString)

            newTextMessage.MediaUrl = If(IsDBNull(dr("MediaUrl")),
                                             "",
                                             dr("MediaUrl").ToString)

            textMessages.Add(newTextMessage)

        Next
        Return textMessages
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)


        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from dbo.BOT_Text_Transaction ORDER BY TimeSent DESC"
        SQL = String.Format(SQL, NumberOfMessages.ToString)

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return ParseTextMessageDataTable(results)


    End Function
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)

        ' Get Text Messages

        Dim SQL As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Replace(Customer.CustomerID, "'", "''"))

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseTextMessageDataTable(results)

    End Function
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)

        ' Get Text Messages

        Dim SQL As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Replace(PhoneNumber.PhoneNumber, "'", "''"))

        Dim results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseTextMessageDataTable(results)

    End Function

    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        '  Sql
        Dim SQL As String
        SQL = "select * from dbo.BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim response As DataTable
        response = _DatabaseConnection.FillDataTable(SQL)
        If response.Rows.Count > 0 Then
            Return New TitleDescriptionItem(response.Rows(0).Item("TemplateID"), response.Rows(0).Item("TemplateName"), response.Rows(0).Item("TemplateMessage"))
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim textMessageTemplates As New List(Of TitleDescriptionItem)
        Dim SQL As String
        SQL = "SELECT * FROM dbo.BOT_Text_Template  "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim newTextTemplate As New TitleDescriptionItem(
                                dr("TemplateID").ToString,
                                dr("TemplateName"),
                                dr("TemplateMessage"))
            textMessageTemplates.Add(newTextTemplate)
        Next

        Return textMessageTemplates

    End Function

#End Region

#Region "Vehicle"
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim newItem As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) Then

            Dim SQL As String
            SQL = String.Empty
            SQL += "              SELECT V.VehicleID"
            SQL += "              		,ISNULL(V.Year, '') AS VehicleYear"
            SQL += "              		,ISNULL(V.Make, '') AS VehicleMake"
            SQL += "              		,ISNULL(V.Model, '') AS VehicleModel"
            SQL += "              		,ISNULL(V.License,'') AS License"
            SQL += "              		,ISNULL(V.VIN,'') AS Vin"
            SQL += "              		,ISNULL(V.UnitNumber,'') AS UnitNo"
            SQL += " 					,ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
            SQL += "              	FROM dbo.Vehicle V  LEFT OUTER JOIN"
            SQL += " 						BOT_Mobile_VehicleImage ON V.VehicleID = BOT_Mobile_VehicleImage.VehicleID "

            SQL += "              	WHERE V.VehicleID = " &
                   Vehicle.VehicleID

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)

                newItem = New VehicleItem
                newItem.VehicleID = Vehicle.VehicleID
                newItem.Year = dr("VehicleYear")
                newItem.Make = dr("VehicleMake")
                newItem.Model = dr("VehicleModel")
                newItem.License = dr("License")
                newItem.VIN = dr("Vin")
                newItem.UnitNumber = dr("UnitNo")
                newItem.ImageUnique = dr("VehicleImage")
            End If

        End If

        Return newItem
    End Function

#End Region

#Region "WorkOrder"

    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim allWorkOrders As New List(Of WorkOrderItem)

        Dim SQL As String
        SQL = String.Empty

        SQL += " SELECT ERC.ERCID AS OrderID, "
        SQL += "		ERC.EstimateNumber, ERC.RONumber, "
        SQL += "      c.CustomerID, Vehicle.VehicleID, "
        SQL += " 	  ISNULL(c.BusName, '') AS Company, "
        SQL += " 	  ISNULL(c.NameFirst, '') AS FirstName, "
        SQL += " 	  ISNULL(c.NameLast, '') AS LastName, "
        SQL += " 	  ISNULL(Vehicle.Year, '') AS VehicleYear, "
        SQL += " 	  ISNULL(Vehicle.Make, '') AS VehicleMake, "
        SQL += " 	  ISNULL(Vehicle.Model, '') AS VehicleModel, "
        SQL += " 	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL += " 	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL += " 	  ERC.ERCType AS OrderType "
        SQL += "  FROM Customer c "
        SQL += "  INNER JOIN ERC ON c.CustomerID = ERC.CustomerID "
        SQL += "  INNER JOIN Vehicle ON ERC.VehicleID = Vehicle.VehicleID "
        SQL += "  WHERE RONumber IS NOT NULL AND ERCStatus = 'Open' "
        SQL += "  ORDER BY ISNULL(c.NameLast, '') "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each dr As DataRow In dt.Rows

            Dim newWorkOrder As New WorkOrderItem
            newWorkOrder.WorkOrderID = dr("OrderID")
            newWorkOrder.OdometerIn = dr("OdometerIn")
            newWorkOrder.OdometerOut = dr("OdometerOut")

            Select Case dr("OrderType")
                Case "85"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "86"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "87"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            If newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate Then
                newWorkOrder.WorkOrderNumber = dr("EstimateNumber")
            Else
                newWorkOrder.WorkOrderNumber = dr("RONumber")
            End If

            'Customer
            If Not String.IsNullOrWhiteSpace(dr("CustomerID")) AndAlso dr("CustomerID") > 0 Then
                Dim newCustomer As New CustomerItem
                newCustomer.CustomerID = dr("CustomerID")
                newCustomer.Company = dr("Company")
                newCustomer.FirstName = dr("FirstName")
                newCustomer.LastName = dr("LastName")
                newWorkOrder.Customer = newCustomer
            End If

            'Vehicle
            If Not String.IsNullOrWhiteSpace(dr("VehicleID")) AndAlso dr("VehicleID") > 0 Then
                Dim newVehicle As New VehicleItem
                newVehicle.VehicleID = dr("VehicleID")
                newVehicle.Year = dr("VehicleYear")
                newVehicle.Make = dr("VehicleMake")
                newVehicle.Model = dr("VehicleModel")

                newWorkOrder.Vehicle = newVehicle
            End If

            allWorkOrders.Add(newWorkOrder)

        Next

        Return allWorkOrders
    End Function

    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim newWorkOrder As WorkOrderItem = Nothing

        Dim SQL As String
        SQL = String.Empty

        SQL += " select Head.ERCID AS OrderID, "
        SQL += " 		Head.EstimateNumber AS OrderNumber,"
        SQL += " 		Head.RONumber, Head.EstimateNumber, "
        SQL += " 		Head.CustomerID, "
        SQL += " 		ISNULL(c.BusName,'') AS Company,"
        SQL += " 		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL += " 		ISNULL(c.NameLast,'') AS LastName,"
        SQL += " 		Head.VehicleID, "
        SQL += " 		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL += " 		ISNULL(v.Make,'') AS VehicleMake,"
        SQL += " 		ISNULL(v.Model,'') AS VehicleModel,"
        SQL += " 	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL += " 	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL += " 		Head.ERCType as OrderType "
        SQL += " FROM dbo.ERC Head"
        SQL += " LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL += " LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL += " WHERE Head.ERCID = '{0}'"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(WorkOrder.WorkOrderID, "'", "''")))

        If dt.Rows.Count = 1 Then

            Dim dr As DataRow = dt.Rows(0)

            newWorkOrder = New WorkOrderItem
            newWorkOrder.WorkOrderID = dr("OrderID")

            newWorkOrder.WorkOrderNumber = dr("OrderID")

            newWorkOrder.OdometerIn = dr("OdometerIn")
            newWorkOrder.OdometerOut = dr("OdometerOut")

            'Order Type
            Select Case dr("OrderType")
                Case "85"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    newWorkOrder.WorkOrderNumber = dr("EstimateNumber")
                Case "86"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    newWorkOrder.WorkOrderNumber = dr("RONumber")
                Case "87"
                    newWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
                    newWorkOrder.WorkOrderNumber = dr("RONumber")
            End Select

            'Customer
            If Not IsDBNull(dr("CustomerID")) AndAlso dr("CustomerID") > 0 Then
                Dim newCustomer As New CustomerItem
                newCustomer.CustomerID = dr("CustomerID")
                newCustomer.Company = dr("Company")
                newCustomer.FirstName = dr("FirstName")
                newCustomer.LastName = dr("LastName")
                newWorkOrder.Customer = newCustomer
            End If

            'Vehicle
            If Not IsDBNull(dr("VehicleID")) AndAlso dr("VehicleID") > 0 Then
                Dim newVehicle As New VehicleItem
                newVehicle.VehicleID = dr("VehicleID")
                newVehicle.Year = dr("VehicleYear")
                newVehicle.Make = dr("VehicleMake")
                newVehicle.Model = dr("VehicleModel")
                newWorkOrder.Vehicle = newVehicle
            End If


        End If

        Return newWorkOrder

    End Function

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem


        Dim WorkOrderNumber As String = String.Empty
        Dim WorkOrderID As String
        WorkOrderID = String.Empty

        ' Get the handle of the shop program's main window
        Dim mainWindowHandle As IntPtr = Win32Helper.FindWindow("ThunderRT6MDIForm", Nothing)

        Dim mdiClientHandle As IntPtr = Win32Helper.FindWindowEx(mainWindowHandle, IntPtr.Zero, "MDIClient", Nothing)
        Dim ordersHandle As IntPtr = Win32Helper.FindWindowEx(mdiClientHandle, IntPtr.Zero, "ThunderRT6FormDC", Nothing)
        ' Get the form title
        Dim ordersTitle As String = Win32Helper.GetTextFromHandle(ordersHandle)

        If (ordersTitle.Contains("Repair Order") Or ordersTitle.Contains("Estimate") Or ordersTitle.Contains("Invoice")) Then
            Dim index As Integer = ordersTitle.IndexOf(": ")

            If index <> -1 Then

                'Moves Index by two to allow reading of number
                index += 2
                WorkOrderNumber = ordersTitle.Substring(index)

                If IsNumeric(WorkOrderNumber) Then

                    If ordersTitle.Contains("Repair Order") Or ordersTitle.Contains("Invoice") Then

                        WorkOrderID = _DatabaseConnection.Scalar(String.Format("SELECT ERCID FROM ERC WHERE RONumber = {0}", WorkOrderNumber))

                    ElseIf ordersTitle.Contains("Estimate") Then

                        WorkOrderID = _DatabaseConnection.Scalar(String.Format("SELECT ERCID FROM ERC WHERE EstimateNumber = {0}", WorkOrderNumber))

                    End If

                    If WorkOrderID IsNot Nothing AndAlso WorkOrderID > String.Empty Then
                        WorkOrderNumber = WorkOrderID
                    End If

                End If

            End If

        End If

        If WorkOrderNumber IsNot Nothing AndAlso WorkOrderNumber <> String.Empty Then

            Return GetWorkOrder(New WorkOrderItem(WorkOrderNumber))
        Else

            Return Nothing

        End If

    End Function

#End Region

#End Region

#Region "Inserts and Updates"

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)

        Dim SQL As String
        SQL = String.Empty

        SQL = "begin tran "
        SQL += " if exists (select * from dbo.SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        SQL += " begin "
        SQL += "    update dbo.SharedSettings set [value] = '{1}'"
        SQL += "    where [key] = '{0}'"
        SQL += " end "
        SQL += " else "
        SQL += " begin "
        SQL += "    insert into dbo.SharedSettings ([key], [value]) "
        SQL += "    values ('{0}', '{1}') "
        SQL += " end "
        SQL += " commit tran "

        _DatabaseConnection.Execute(String.Format(SQL, Replace(Key, "'", "''"), Value.ToString.Replace("'", "''")))

    End Sub

#Region "Team Chat"

    Public Overrides Sub InsertTeamChat(TeamChat As EvdaTo.TeamChatItem)
        Dim SQL As String
        SQL = String.Empty

        SQL += " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL += "      VALUES  (?, ?, ?, GETDATE())"

        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        cmd.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser Is Nothing, System.DBNull.Value, TeamChat.SentToUser.EmployeeID))
        cmd.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region

#Region "Text"

    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty

        SQL += " INSERT INTO dbo.BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL += " VALUES('{0}', '{1}') "
        SQL += " SELECT SCOPE_IDENTITY(); "

        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title),
                                 Utilities.Parameter(TextTemplate.Description))

        Return _DatabaseConnection.Scalar(SQL)

    End Function

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")

        End If

        Dim SQL As String = String.Empty

        SQL += " INSERT INTO dbo.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        SQL += " VALUES (?, ?, ?, ?, ?, ?, ?, ?)"

        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@PhoneNum", If(TextMessage.Phone, String.Empty))
        cmd.Parameters.AddWithValue("@TextMessage", If(TextMessage.Message, String.Empty))
        cmd.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent.ToString("s"))
        cmd.Parameters.AddWithValue("@Direction", If(TextMessageItem.DirectionToString(TextMessage.Direction), String.Empty))
        cmd.Parameters.AddWithValue("@CustID", If(TextMessage.Customer.CustomerID Is Nothing OrElse TextMessage.Customer.CustomerID = "NULL",
                                                  CObj(System.DBNull.Value),
                                                  CObj(TextMessage.Customer.CustomerID)))
        cmd.Parameters.AddWithValue("@msgGUID", If(TextMessage.MessageGuid, String.Empty))
        cmd.Parameters.AddWithValue("@CustName", If(TextMessage.ContactName, String.Empty))
        cmd.Parameters.AddWithValue("@MediaUrl", If(TextMessage.MediaUrl, String.Empty))

        _DatabaseConnection.Execute(cmd)

        Return True

    End Function

#End Region


#End Region

#Region "Checks"

    Public Overrides Function IsMultiLocation() As Boolean

        Return False

    End Function


#End Region

#Region "Updates"

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)

        Dim SQL As String = "
                 DECLARE @AppointmentID int
                 DECLARE @StartDate datetime
                 DECLARE @EndDate datetime
                 DECLARE @JobName varchar(100)

                 SET @AppointmentID = {0}
                 SET @JobName = '{1}'
                 SET @StartDate = '{2}'
                 SET @EndDate = '{3}'



                DECLARE @AppointmentHour int
                SET @AppointmentHour = DATEPART(HOUR, @StartDate)

                DECLARE @TimeOfDay nvarchar(20) 
                SET @TimeOfDay = CASE   WHEN @AppointmentHour < 12 THEN 'Morning'
         			                WHEN @AppointmentHour >= 18 THEN 'Evening'
         			                ELSE 'Afternoon' END


                UPDATE dbo.Appointment 
		                SET 
			                TimeOfDay = @TimeOfDay,
			                AppointmentDate = DATEADD(dd, 0, DATEDIFF(dd, 0, @StartDate)),
			                JobName = @JobName,
			                StartTime = @StartDate,
			                EndTime = @EndDate
                WHERE AppointmentID = @AppointmentID

            "

        SQL = String.Format(SQL, Appointment.AppointmentID,
                                 Utilities.Parameter(Utilities.Truncate(Appointment.Note, 100)),
                                 Appointment.AppointmentDate.ToString("s"),
                                 Appointment.AppointmentEndDate.ToString("s"))

        _DatabaseConnection.Execute(SQL)
    End Sub


    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty

        SQL += " UPDATE [dbo].[BOT_Text_Template]"
        SQL += "    SET [TemplateName] = ? "
        SQL += "       ,[TemplateMessage] = ? "
        SQL += "  WHERE [TemplateID] = ?"


        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TemplateName", If(TextTemplate.Title, String.Empty))
        cmd.Parameters.AddWithValue("@TemplateMessage", If(TextTemplate.Description, String.Empty))
        cmd.Parameters.AddWithValue("@TemplateID", TextTemplate.ID)

        _DatabaseConnection.Execute(cmd)

    End Sub


    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim OdometerPerDay As Integer = 0

        Dim SQL As String
        SQL = String.Empty
        SQL += "   SELECT TOP 1 Odom = CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END, PostedDate as DatePosted"
        SQL += "  FROM ERCHistory " &
                "WHERE (ISNULL(MileageIn, 0) <> 0 OR ISNULL(MileageOut, 0) <> 0) " &
                "AND PostedDate IS NOT NULL  " &
                "AND VehicleID =  '{0}'"
        SQL += "  ORDER BY CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END"

        SQL = String.Format(SQL, Replace(Vehicle.VehicleID, "'", "''"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count > 0 Then

            Dim dr As DataRow = dt.Rows(0)

            Dim PreviousOdometer As Integer = dr("Odom")
            Dim PreviousDate As Date = dr("DatePosted")
            Dim CurrentOdom As Integer = CurrentOdometer
            Dim CurrentDate As Date = Date.Today
            Dim DaysOnOdometer As Integer = DateDiff(DateInterval.Day, PreviousDate, CurrentDate)

            Dim CurrentMileage As Integer = CurrentOdom - PreviousOdometer

            If DaysOnOdometer > 0 Then
                OdometerPerDay = CurrentMileage / DaysOnOdometer
                If OdometerPerDay < 0 Then
                    OdometerPerDay = 0
                End If
            End If

        End If

        Return OdometerPerDay

    End Function

#End Region

End Class
