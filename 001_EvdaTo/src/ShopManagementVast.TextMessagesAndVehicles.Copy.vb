Imports EvdaTo.ShopManagement
Partial Public Class ShopManagementVast
    Inherits ShopManagement


    Public Overrides Function GetRecommendations(ByVal StartDate As Date, ByVal EndDate As Date) As System.Collections.Generic.List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    Protected Overrides Function GetSettings(ByVal SettingsDictionary As System.Collections.Generic.Dictionary(Of String, Object)) As System.Collections.Generic.Dictionary(Of String, Object)
        Dim settingsData = _DatabaseConnection.FillDataTable($"SELECT [key], [VALUE] FROM SharedSettings WHERE LocationID = '{GetLocationID()}' AND [Key] LIKE 'BOT.%'")
        For Each dr As DataRow In settingsData.Rows
            If SettingsDictionary.ContainsKey(dr("Key")) Then
                SettingsDictionary(dr("Key")) = dr("Value")    ' assuming those is all we have to do
            End If
        Next

        Return SettingsDictionary
    End Function

    Public Overrides Function GetShop() As ShopItem
        Dim MyShop As New ShopItem
        Dim sql As String = String.Empty

        sql &= " SELECT        COMPANY_NUMBER AS LocationID,  NAME AS ShopName, ADDRESS, CITY, STATE, ZIP_CODE AS ZipCode, AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2 AS Phone"
        sql &= " FROM            COMPANY  "
        sql &= " Where COMPANY_NUMBER = '{0}' "
        sql = String.Format(sql, GetLocationID())
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(sql)
        If DT.Rows.Count = 1 Then
            With DT.Rows(0)
                MyShop.LocationID = .Item("LocationId")
                MyShop.Name = .Item("ShopName")
                MyShop.Address = .Item("Address")
                MyShop.City = .Item("City")
                MyShop.State = .Item("State")
                MyShop.Zip = .Item("ZipCode")
                MyShop.Phone = .Item("Phone")
            End With
        End If

        Return MyShop
    End Function

    Public Overrides Function GetShops() As System.Collections.Generic.List(Of ShopItem)
        Dim ShopList As New List(Of ShopItem)
        Dim sql As String = String.Empty

        sql &= " SELECT        COMPANY_NUMBER AS LocationID,  NAME AS ShopName, ADDRESS, CITY, STATE, ZIP_CODE AS ZipCode, AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2 AS Phone"
        sql &= " FROM            COMPANY WHERE LEN(AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2) = 10"
        sql &= " ORDER BY NAME"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim si As New ShopItem
            si.LocationID = dr("LocationId")
            si.Name = dr("ShopName")
            si.Address = dr("Address")
            si.City = dr("City")
            si.State = dr("State")
            si.Zip = dr("ZipCode")
            si.Phone = dr("Phone")
            ShopList.Add(si)
        Next

        Return ShopList
    End Function

    Public Overrides Function GetTeamChat(ByVal CurrentUser As EmployeeItem, ByVal ChattingWithEmployee As EmployeeItem) As String
        Dim sql As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            'If no chatting with lets just get all messages that are incomming.
            sql &= "                                   SELECT      ISNULL(MECHANIC.MECHANIC_NAME, '')   AS SentFromUserName,"
            sql &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            sql &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            sql &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            sql &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            sql &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            sql &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            sql &= "                                                               MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
            sql &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            sql &= "                                               AND SentToUserID IS NULL AND BOT_Mobile_TeamChat.LocationID = '{0}'"
            sql &= "                                   ORDER BY DateTimeStamp"
            sql = String.Format(sql, GetLocationID())
        Else
            sql &= " 			                   DECLARE @CurrentUserID varchar(6)"
            sql &= "                                DECLARE @ChattingWithUserID varchar(6)"
            sql &= "                                SET @CurrentUserID = '{0}'"
            sql &= "                                SET @ChattingWithUserID = '{1}'"
            sql &= "                                   SELECT    ISNULL(MECHANIC.MECHANIC_NAME, '') AS SentFromUserName,"
            sql &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            sql &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            sql &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            sql &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            sql &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            sql &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            sql &= "                                                               MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
            sql &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())  AND BOT_Mobile_TeamChat.LocationID = '{2}'"
            sql &= "                                               AND ("
            sql &= "                                                       (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            sql &= "                                                           OR"
            sql &= "                                                        (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            sql &= "                                               )  AND BOT_Mobile_TeamChat.LocationID = '{2}' "
            sql &= "                                   ORDER BY DateTimeStamp"
            sql = String.Format(sql, Replace(CurrentUser.EmployeeID, "'", "''"), Replace(ChattingWithEmployee.EmployeeID, "'", "''"), GetLocationID())
        End If

        Dim MySB As New Text.StringBuilder

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In DT.Rows
            Dim NewTeamChat As New TeamChatItem(dr)
            MySB.Append(NewTeamChat.CreateChatMessage)
        Next
        Return MySB.ToString
    End Function

    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim MyTeamChatItem As New TeamChatItem

        Dim sql As String = String.Empty
        sql &= " SELECT    TOP 1 TeamChatID, ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), '') AS SentFromUserID, ISNULL(CAST(BOT_Mobile_TeamChat.SentToUserID AS nvarchar(50)), '') AS SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(MECHANIC.MECHANIC_NAME, '') AS SentFromUserName"
        sql &= "             FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
        sql &= "                                      MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
        sql &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = '{0}'"
        sql &= "             ORDER BY DateTimeStamp DESC"
        sql = String.Format(sql, GetLocationID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        If dt.Rows.Count > 0 Then
            MyTeamChatItem.TeamChatID = dt.Rows(0).Item("TeamChatID")
            If Not (Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserID"), String.Empty).ToString = String.Empty) Then
                MyTeamChatItem.SentFromUser = New EmployeeItem(dt.Rows(0).Item("SentFromUserID").ToString)
                MyTeamChatItem.SentFromUser.Name = Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserName"), String.Empty)
            End If
            If Not (Utilities.CheckDbNull(dt.Rows(0).Item("SentToUserID"), String.Empty).ToString = String.Empty) Then
                MyTeamChatItem.SentToUser = New EmployeeItem(dt.Rows(0).Item("SentToUserID").ToString)
            End If

            MyTeamChatItem.MessageText = Utilities.CheckDbNull(dt.Rows(0).Item("MessageText"), String.Empty)

            MyTeamChatItem.DateTimeStamp = Utilities.CheckDbNull(dt.Rows(0).Item("DateTimeStamp"), Date.Now)
        End If

        Return MyTeamChatItem
    End Function


    Public Overrides Function GetTextMessages(ByVal NumberOfMessages As Integer) As System.Collections.Generic.List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT TOP {0}  *  FROM BOT_Text_Transaction WHERE LocationID = '{1}' ORDER BY TimeSent DESC"
        sql = String.Format(sql, NumberOfMessages.ToString(), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(ByVal Customer As CustomerItem) As System.Collections.Generic.List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where CustID = '{0}' AND  LocationID = '{1}'  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(Customer.CustomerID, "'", "''"), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(ByVal Phone As PhoneNumberItem) As System.Collections.Generic.List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where PhoneNum = '{0}'AND  LocationID = '{1}'  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(Phone.PhoneNumber, "'", "''"), GetLocationID())
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    Private Function ParseTextMessageDataTable(ByVal Results As DataTable) As System.Collections.Generic.List(Of TextMessageItem)
        Dim ReturnList As New List(Of TextMessageItem)
        For Each dr As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem
            TextMessage.Direction = TextMessageItem.DirectionFromString(dr("direction"))
            TextMessage.Phone = dr("phonenum")
            TextMessage.Message = dr("textmessage")
            TextMessage.TimeSent = dr("TimeSent")
            TextMessage.Customer = New CustomerItem(If(IsDBNull(dr("CustID")), "", dr("CustID").ToString))
            TextMessage.MessageGuid = If(IsDBNull(dr("msgGuid")), "", dr("msgGuid").ToString)
            TextMessage.ContactName = If(IsDBNull(dr("CustName")), "", dr("CustName").ToString)
            TextMessage.MediaUrl = If(IsDBNull(dr("MediaUrl")), "", dr("MediaUrl").ToString)
            ReturnList.Add(TextMessage)
        Next

        Return ReturnList
    End Function

    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim MyReturn As TitleDescriptionItem = Nothing
        Dim sql As String = "select * from BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count > 0 Then
            MyReturn = New TitleDescriptionItem(dt.Rows(0).Item("TemplateID"), dt.Rows(0).Item("TemplateName"), dt.Rows(0).Item("TemplateMessage"))
        End If
        Return MyReturn

    End Function

    Public Overrides Function GetTextMessageTemplates() As System.Collections.Generic.List(Of TitleDescriptionItem)
        Dim ReturnList As New List(Of TitleDescriptionItem)
        Dim sql As String = "SELECT * FROM BOT_Text_Template  "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim NewItem As New TitleDescriptionItem(dr("TemplateID").ToString, dr("TemplateName"), dr("TemplateMessage"))
            ReturnList.Add(NewItem)
        Next

        Return ReturnList
    End Function


    Public Overrides Function GetVehicle(ByVal Vehicle As VehicleItem) As VehicleItem
        Dim ReturnVehicle As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) Then
            Dim sql As String = String.Empty
            sql &= "              SELECT        ISNULL(CAR_NUMBER, '') AS VehicleID, "
            sql &= "              				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, "
            sql &= "                                       ISNULL(MODEL, '') AS VehicleModel,"
            sql &= "              						 ISNULL(UNIT_NUMBER, '') AS UnitNo, ISNULL(LIC_NUMBER, '') AS License, ISNULL(VIN_NUMBER, '') AS Vin,"
            sql &= " 									 ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
            sql &= "              FROM            CAR LEFT OUTER JOIN"
            sql &= " 								BOT_Mobile_VehicleImage ON CAR.CAR_NUMBER = BOT_Mobile_VehicleImage.VehicleID"
            sql &= "              WHERE CAR_NUMBER = {0}"
            sql = String.Format(sql, Vehicle.VehicleID)
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

            If dt.Rows.Count = 1 Then
                With dt.Rows(0)
                    ReturnVehicle = New VehicleItem
                    ReturnVehicle.VehicleID = Vehicle.VehicleID
                    ReturnVehicle.Year = .Item("VehicleYear")
                    ReturnVehicle.Make = .Item("VehicleMake")
                    ReturnVehicle.Model = .Item("VehicleModel")
                    ReturnVehicle.License = .Item("License")
                    ReturnVehicle.VIN = .Item("Vin")
                    ReturnVehicle.UnitNumber = .Item("UnitNo")
                    ReturnVehicle.ImageUnique = .Item("VehicleImage")
                End With
            End If
        End If
        Return ReturnVehicle
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function

    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim ReturnOdometerPerDay As Integer = 0
        Dim LastOdometerReading As Integer
        Dim LastDate As Date
        Dim MilesSinceLastOdometer As Integer
        Dim sql As String = String.Empty

        sql &= "             SELECT TOP 1 Odom = CASE WHEN ISNULL(MILEAGE_IN, 0) > ISNULL(MILEAGE_OUT, 0) THEN ISNULL(MILEAGE_IN, 0) ELSE ISNULL(MILEAGE_OUT, 0) END, INVOICE_DATE AS DatePosted"
        sql &= "            FROM HISTHDR WHERE (ISNULL(MILEAGE_IN, 0) <> 0 OR ISNULL(MILEAGE_OUT, 0) <> 0) AND INVOICE_DATE IS NOT NULL AND CAR_NUMBER = '{0}'"
        sql &= "            ORDER BY CASE WHEN MILEAGE_IN > MILEAGE_OUT THEN MILEAGE_IN ELSE MILEAGE_OUT END"
        sql = String.Format(sql, Replace(Vehicle.VehicleID, "'", "''"))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count > 0 Then
            LastOdometerReading = dt.Rows(0).Item("Odom")
            LastDate = dt.Rows(0).Item("DatePosted")
            MilesSinceLastOdometer = CurrentOdometer - LastOdometerReading
            Dim DaysSinceLastOdometer As Integer = DateDiff(DateInterval.Day, LastDate, Date.Today)
            If DaysSinceLastOdometer > 0 Then
                ReturnOdometerPerDay = MilesSinceLastOdometer / DaysSinceLastOdometer
                If ReturnOdometerPerDay < 0 Then
                    ReturnOdometerPerDay = 0
                End If
            End If

        End If

        Return ReturnOdometerPerDay
    End Function

    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        Dim ListOfWorkOrders = New List(Of WorkOrderItem)

        sql &= " 	         		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        sql &= "          			ISNULL(CAR_NUMBER, 0) AS VehicleID, COALESCE(INVOICE_DATE, DATESTAMP) AS OrderDate, "
        sql &= "          				'Estimate' AS OrderType,"
        sql &= "          				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        sql &= "          				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        sql &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        sql &= "          		FROM            ESTMTEHDR  "
        sql &= " 				WHERE ESTMTEHDR.PHONE_QUOTE = 0 AND ESTMTEHDR.STATUS < '4' AND ESTMTEHDR.QUICK_QUOTE = 0 "
        sql &= "          					AND  Company = '{0}'  "
        sql = String.Format(sql, GetLocationID())
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim NewItem As New WorkOrderItem
            NewItem.WorkOrderID = dr("OrderID")
            NewItem.WorkOrderNumber = dr("OrderNumber")
            NewItem.OdometerIn = dr("OdometerIn")
            NewItem.OdometerOut = dr("OdometerOut")
            Select Case dr("OrderType")
                Case "Estimate"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If Not (String.IsNullOrWhiteSpace(dr("CustomerID"))) Then
                Dim c As New CustomerItem
                c.CustomerID = dr("CustomerID")
                c.Company = dr("Company")
                c.FirstName = dr("FirstName")
                c.LastName = dr("LastName")
                NewItem.Customer = c
            End If

            If Not (String.IsNullOrWhiteSpace(dr("VehicleID"))) Then
                Dim v As New VehicleItem
                v.VehicleID = dr("VehicleID")
                v.Year = dr("VehicleYear")
                v.Make = dr("VehicleMake")
                v.Model = dr("VehicleModel")
                NewItem.Vehicle = v
            End If
            ListOfWorkOrders.Add(NewItem)
        Next

        Return ListOfWorkOrders

    End Function

    Public Overrides Function GetWorkOrder(ByVal WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim ReturnWorkOrder As WorkOrderItem = Nothing
        Dim sql As String = String.Empty

        sql &= "          SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        sql &= "          				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        sql &= "          					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        sql &= "          					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        sql &= "          					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        sql &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        sql &= "          FROM            HISTHDR  "
        sql &= "          WHERE Company = '{0}' AND ESTIMATE_NUMBER = '{1}'"
        sql &= " 		 UNION ALL"
        sql &= " 		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        sql &= " 			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        sql &= " 				'Estimate' AS OrderType,"
        sql &= " 				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        sql &= " 				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        sql &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        sql &= " 		FROM            ESTMTEHDR  "
        sql &= " 		WHERE Company = '{0}' AND ESTIMATE_NUMBER = '{1}'"
        sql = String.Format(sql, GetLocationID(), Replace(WorkOrder.WorkOrderID, "'", "''"))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count = 1 Then
            With dt.Rows(0)
                ReturnWorkOrder = New WorkOrderItem
                ReturnWorkOrder.WorkOrderID = .Item("OrderID")
                ReturnWorkOrder.WorkOrderNumber = .Item("OrderNumber")
                ReturnWorkOrder.OdometerIn = .Item("OdometerIn")
                ReturnWorkOrder.OdometerOut = .Item("OdometerOut")
                Select Case .Item("OrderType")
                    Case "Estimate"
                        ReturnWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    Case "Repair Order"
                        ReturnWorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    Case "Invoice"
                        ReturnWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
                End Select
                If Not (.Item("CustomerID").ToString = String.Empty) Then
                    Dim c As New CustomerItem
                    c.CustomerID = .Item("CustomerID")
                    c.Company = .Item("Company")
                    c.FirstName = .Item("FirstName")
                    c.LastName = .Item("LastName")
                    ReturnWorkOrder.Customer = c
                End If
                If Not (.Item("VehicleID").ToString = String.Empty) Then
                    Dim v As New VehicleItem
                    v.VehicleID = .Item("VehicleID")
                    v.Year = .Item("VehicleYear")
                    v.Make = .Item("VehicleMake")
                    v.Model = .Item("VehicleModel")
                    ReturnWorkOrder.Vehicle = v
                End If
            End With
        End If

        Return ReturnWorkOrder
    End Function


End Class
