' Reads shop, team chat, text message, template, vehicle, odometer and work order data for one
' shop from a SQL database and turns rows into the application's item objects. Nearly every query
' is built by string formatting and scoped to the current shop through GetLocationID. Single
' quotes in text values are doubled before they are embedded. Each method runs one query through
' _DatabaseConnection.FillDataTable and maps the result columns onto items. Most methods return an
' empty item, empty list or Nothing when no row matches rather than raising an error.
Imports System.Text
Imports AngleSharp

Partial Public Class ShopManagementVast
    Inherits ShopManagement

    ''' <summary>
    ''' Returns a new empty list for any date range; StartDate and EndDate are not read.
    ''' </summary>
    Public Overrides Function GetRecommendations(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    ''' <summary>
    ''' Overlays stored values onto the defaults the caller passes in and returns that same
    ''' dictionary instance. Only rows for the current location whose key starts with "BOT." are
    ''' read. A stored key updates an entry only when the caller's dictionary already holds it, so
    ''' unknown keys are dropped and defaults with no stored row stay as given. If two rows share a
    ''' key, the later row in the result wins.
    ''' </summary>
    Protected Overrides Function GetSettings(ByVal SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection = _DatabaseConnection.FillDataTable(String.Format("SELECT [key], [VALUE] FROM SharedSettings WHERE LocationID = '{0}' AND [Key] LIKE 'BOT.%'", Replace(GetLocationID, "'", "''"))).Rows

        For Each Row As DataRow In Results
            If SettingsDictionary.ContainsKey(Row("Key")) Then SettingsDictionary(Row("Key")) = Row("Value")
        Next Row

        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' The phone column joins area code and both phone parts into one string, so 555 + 123 + 4567
    ''' comes back as 5551234567.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim NewItem As New ShopItem()
        Dim SqlQuery As String = String.Empty

        SqlQuery &= " SELECT        COMPANY_NUMBER AS LocationID,  NAME AS ShopName, ADDRESS, CITY, STATE, ZIP_CODE AS ZipCode, AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2 AS Phone"
        SqlQuery &= " FROM            COMPANY  "
        SqlQuery &= " Where COMPANY_NUMBER = '{0}' "

        SqlQuery = String.Format(SqlQuery, Replace(GetLocationID, "'", "''"))
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        ' Anything but exactly one match, whether none or duplicate company numbers, leaves every
        ' field of the returned ShopItem at its default, so callers get an empty shop rather than
        ' Nothing.
        If ResultsDataTable.Rows.Count = 1 Then
            Dim ResultRow As DataRow = ResultsDataTable.Rows(0)
            NewItem.LocationID = ResultRow("LocationId")
            NewItem.Name = ResultRow("ShopName")
            NewItem.Address = ResultRow("Address")
            NewItem.City = ResultRow("City")
            NewItem.State = ResultRow("State")
            NewItem.Zip = ResultRow("ZipCode")
            NewItem.Phone = ResultRow("Phone")
        End If
        Return NewItem
    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim NewList As New List(Of ShopItem)
        Dim SqlQuery As String = String.Empty
        SqlQuery &= " SELECT        COMPANY_NUMBER AS LocationID,  NAME AS ShopName, ADDRESS, CITY, STATE, ZIP_CODE AS ZipCode, AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2 AS Phone"
        ' Only companies whose joined phone is exactly 10 characters are listed, so a shop with a
        ' missing or short phone part is left out.
        SqlQuery &= " FROM            COMPANY WHERE LEN(AREA_CODE + PHONE_NUMBER + PHONE_NUMBER2) = 10"
        SqlQuery &= " ORDER BY NAME"

        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        For Each ResultRow As DataRow In ResultsDataTable.Rows
            Dim NewItem As ShopItem = New ShopItem()
            NewItem.LocationID = ResultRow("LocationId")
            NewItem.Name = ResultRow("ShopName")
            NewItem.Address = ResultRow("Address")
            NewItem.City = ResultRow("City")
            NewItem.State = ResultRow("State")
            NewItem.Zip = ResultRow("ZipCode")
            NewItem.Phone = ResultRow("Phone")
            NewList.Add(NewItem)
        Next
        Return NewList
    End Function


    ''' <summary>
    ''' Builds the chat history from the last week, oldest first, and returns the concatenated
    ''' output of each message's CreateChatMessage. With no chat partner it reads the shop-wide
    ''' channel. With a partner it reads both directions of the private thread between the two
    ''' employees. An empty string comes back when nothing matches.
    ''' </summary>
    Public Overrides Function GetTeamChat(ByVal CurrentUser As EmployeeItem, ByVal ChattingWithEmployee As EmployeeItem) As String
        Dim SqlQuery As String = String.Empty

        ' Shop-wide messages are those with no recipient (SentToUserID IS NULL), which keeps
        ' private messages out of the group view.
        If ChattingWithEmployee Is Nothing Then
            SqlQuery &= "                                   SELECT      ISNULL(MECHANIC.MECHANIC_NAME, '')   AS SentFromUserName,"
            ' A message with no sender comes back with SentFromUserID -1, and the left join gives
            ' an empty sender name when no MECHANIC row matches.
            SqlQuery &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SqlQuery &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SqlQuery &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            ' Style 100 gives a text timestamp in the form "mon dd yyyy hh:miAM" for display,
            ' while the raw DateTimeStamp is still selected for ordering.
            SqlQuery &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SqlQuery &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            SqlQuery &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SqlQuery &= "                                                               MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
            SqlQuery &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SqlQuery &= "                                               AND SentToUserID IS NULL AND BOT_Mobile_TeamChat.LocationID = '{0}'"
            SqlQuery &= "                                   ORDER BY DateTimeStamp"
            SqlQuery = String.Format(SqlQuery, Replace(GetLocationID, "'", "''"))
        Else
            ' The two IDs are put into varchar(6) T-SQL variables so the OR condition below can
            ' use each of them twice. An ID longer than six characters is cut to six by SQL
            ' Server.
            SqlQuery &= " 			                   DECLARE @CurrentUserID varchar(6)"
            SqlQuery &= "                                DECLARE @ChattingWithUserID varchar(6)"
            SqlQuery &= "                                SET @CurrentUserID = '{0}'"
            SqlQuery &= "                                SET @ChattingWithUserID = '{1}'"
            SqlQuery &= "                                   SELECT    ISNULL(MECHANIC.MECHANIC_NAME, '') AS SentFromUserName,"
            SqlQuery &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            SqlQuery &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SqlQuery &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SqlQuery &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SqlQuery &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            SqlQuery &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SqlQuery &= "                                                               MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
            SqlQuery &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())  AND BOT_Mobile_TeamChat.LocationID = '{2}'"
            SqlQuery &= "                                               AND ("
            SqlQuery &= "                                                       (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SqlQuery &= "                                                           OR"
            SqlQuery &= "                                                        (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SqlQuery &= "                                               )  AND BOT_Mobile_TeamChat.LocationID = '{2}' "
            SqlQuery &= "                                   ORDER BY DateTimeStamp"
            ' Placeholder order matters here: {0} is the current user, {1} the partner and {2} the
            ' location.
            SqlQuery = String.Format(SqlQuery, Replace(CurrentUser.EmployeeID, "'", "''"), Replace(ChattingWithEmployee.EmployeeID, "'", "''"), Replace(GetLocationID, "'", "''"))
        End If

        Dim ReturnableHtml As New StringBuilder
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        For Each ResultRow As DataRow In ResultsDataTable.Rows
            ' Each row is handed whole to TeamChatItem, which reads its own columns, so the column
            ' aliases above must match what that constructor expects.
            Dim NewTeamChat As New TeamChatItem(ResultRow)
            ReturnableHtml.Append(NewTeamChat.CreateChatMessage())
        Next


        Return ReturnableHtml.ToString()
    End Function

    ''' <summary>
    ''' Returns the newest non-deleted chat message for the shop, whether shop-wide or private. With
    ''' no messages it returns a blank TeamChatItem, not Nothing, so callers have to check its
    ''' fields.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim NewItem As TeamChatItem = New TeamChatItem()
        Dim SqlQuery As String = String.Empty
        SqlQuery &= " SELECT    TOP 1 TeamChatID, ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), '') AS SentFromUserID, ISNULL(CAST(BOT_Mobile_TeamChat.SentToUserID AS nvarchar(50)), '') AS SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(MECHANIC.MECHANIC_NAME, '') AS SentFromUserName"
        SqlQuery &= "             FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SqlQuery &= "                                      MECHANIC ON BOT_Mobile_TeamChat.SentFromUserID = MECHANIC.MECHANIC_NUMBER"
        SqlQuery &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = '{0}'"
        SqlQuery &= "             ORDER BY DateTimeStamp DESC"
        SqlQuery = String.Format(SqlQuery, Replace(GetLocationID, "'", "''"))


        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        If ResultsDataTable.Rows.Count > 0 Then
            NewItem.TeamChatID = ResultsDataTable.Rows(0)("TeamChatID")
            ' Sender and recipient IDs are turned into '' by the query when null, so an empty
            ' value here means no sender or no recipient and that EmployeeItem stays unset. A
            ' shop-wide message therefore has no SentToUser.
            If Not Utilities.CheckDbNull(ResultsDataTable.Rows(0)("SentFromUserID"), String.Empty).ToString() = String.Empty Then
                NewItem.SentFromUser = New EmployeeItem(ResultsDataTable.Rows(0)("SentFromUserID").ToString())
                NewItem.SentFromUser.Name = Utilities.CheckDbNull(ResultsDataTable.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If Not Utilities.CheckDbNull(ResultsDataTable.Rows(0)("SentToUserID"), String.Empty).ToString() = String.Empty Then
                NewItem.SentToUser = New EmployeeItem(ResultsDataTable.Rows(0)("SentToUserID").ToString())
            End If
            NewItem.MessageText = Utilities.CheckDbNull(ResultsDataTable.Rows(0)("MessageText"), String.Empty)
            ' A null timestamp falls back to the current time.
            NewItem.DateTimeStamp = Utilities.CheckDbNull(ResultsDataTable.Rows(0)("DateTimeStamp"), DateTime.Now)

        End If
        Return NewItem
    End Function

    ''' <summary>
    ''' Returns the newest NumberOfMessages texts for the shop, newest first. The count is formatted
    ''' straight into TOP, so 20 becomes "TOP 20". DISTINCT over all columns removes rows that are
    ''' identical in every column.
    ''' </summary>
    Public Overrides Function GetTextMessages(ByVal NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim Sql As String = "SELECT DISTINCT TOP {0}  *  FROM BOT_Text_Transaction WHERE LocationID = '{1}' ORDER BY TimeSent DESC"
        Sql = String.Format(Sql, NumberOfMessages.ToString(), Replace(GetLocationID, "'", "''"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)
        Return ParseTextMessageDataTable(Results)
    End Function

    ''' <summary>
    ''' Returns one customer's conversation in time order, oldest first, so it reads top to bottom.
    ''' It is limited to the current shop.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(ByVal Customer As CustomerItem) As List(Of TextMessageItem)
        Dim Sql As String = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where CustID = '{0}' AND  LocationID = '{1}'  ORDER BY TimeSent ASC"
        Sql = String.Format(Sql, Replace(Customer.CustomerID, "'", "''"), Replace(GetLocationID, "'", "''"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)
        Return ParseTextMessageDataTable(Results)
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(ByVal Phone As PhoneNumberItem) As List(Of TextMessageItem)
        ' Same as the customer lookup, but it matches on the stored phone number text, so the
        ' number must be in the same format as PhoneNum in the table.
        Dim Sql As String = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where PhoneNum = '{0}'AND  LocationID = '{1}'  ORDER BY TimeSent ASC"
        Sql = String.Format(Sql, Replace(Phone.PhoneNumber, "'", "''"), Replace(GetLocationID, "'", "''"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)
        Return ParseTextMessageDataTable(Results)
    End Function

    ''' <summary>
    ''' Shared mapper for the three text-message queries, which all select every column from
    ''' BOT_Text_Transaction. Direction, phone, text and time are assigned without a null check.
    ''' CustID, msgGuid, CustName and MediaUrl become "" when null. Every message gets a
    ''' CustomerItem, even with an empty ID. DataRow column lookup by name ignores case, so
    ''' "phonenum" matches PhoneNum.
    ''' </summary>
    Private Function ParseTextMessageDataTable(ByVal Results As DataTable) As List(Of TextMessageItem)
        Dim ReturnList As New List(Of TextMessageItem)
        For Each R As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem
            TextMessage.Direction = TextMessageItem.DirectionFromString(R("direction"))
            TextMessage.Phone = R("phonenum")
            TextMessage.Message = R("textmessage")
            TextMessage.TimeSent = R("TimeSent")
            TextMessage.Customer = New CustomerItem(If(IsDBNull(R("CustID")), "", R("CustID").ToString()))
            TextMessage.MessageGuid = If(IsDBNull(R("msgGuid")), "", R("msgGuid").ToString())
            TextMessage.ContactName = If(IsDBNull(R("CustName")), "", R("CustName").ToString())
            TextMessage.MediaUrl = If(IsDBNull(R("MediaUrl")), "", R("MediaUrl").ToString())
            ReturnList.Add(TextMessage)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Looks up one template by ID and returns Nothing when there is no match, so callers must
    ''' check for Nothing. This query has no location filter. If several rows match, the first row
    ''' returned is used.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim NewItem As TitleDescriptionItem = Nothing
        Dim SqlQuery As String = "select * from BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        If ResultsDataTable.Rows.Count > 0 Then
            NewItem = New TitleDescriptionItem(ResultsDataTable.Rows(0)("TemplateID"), ResultsDataTable.Rows(0)("TemplateName"), ResultsDataTable.Rows(0)("TemplateMessage"))
        End If
        Return NewItem
    End Function

    ''' <summary>
    ''' Lists every template in the table with no location filter and no ordering. The ID is
    ''' converted to text.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim NewList As New List(Of TitleDescriptionItem)
        Dim SqlQuery As String = "SELECT * FROM BOT_Text_Template  "
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        For Each ResultRow As DataRow In ResultsDataTable.Rows
            Dim NewItem As TitleDescriptionItem = New TitleDescriptionItem(ResultRow("TemplateID").ToString(), ResultRow("TemplateName"), ResultRow("TemplateMessage"))
            NewList.Add(NewItem)
        Next
        Return NewList
    End Function

    Public Overrides Function GetVehicle(ByVal Vehicle As VehicleItem) As VehicleItem
        Dim NewItem As VehicleItem = Nothing
        ' The ID is written into the SQL without quotes, so only values that IsNumeric accepts are
        ' queried. Anything else returns Nothing without touching the database.
        If IsNumeric(Vehicle.VehicleID) Then
            Dim SqlQuery As String = String.Empty
            SqlQuery &= "              SELECT        ISNULL(CAR_NUMBER, '') AS VehicleID, "
            SqlQuery &= "              				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, "
            SqlQuery &= "                                       ISNULL(MODEL, '') AS VehicleModel,"
            SqlQuery &= "              						 ISNULL(UNIT_NUMBER, '') AS UnitNo, ISNULL(LIC_NUMBER, '') AS License, ISNULL(VIN_NUMBER, '') AS Vin,"
            SqlQuery &= " 									 ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
            SqlQuery &= "              FROM            CAR LEFT OUTER JOIN"
            ' The left join to vehicle images adds a row for each image stored for the car. A car
            ' with two image rows therefore fails the single-row check below and returns Nothing,
            ' and a car with no image gets an empty ImageUnique.
            SqlQuery &= " 								BOT_Mobile_VehicleImage ON CAR.CAR_NUMBER = BOT_Mobile_VehicleImage.VehicleID"
            SqlQuery &= "              WHERE CAR_NUMBER = {0}"
            SqlQuery = String.Format(SqlQuery, Vehicle.VehicleID)


            Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
            If ResultsDataTable.Rows.Count = 1 Then
                Dim ResultRow As DataRow = ResultsDataTable.Rows(0)
                NewItem = New VehicleItem()
                ' The returned ID is copied from the request rather than read from CAR_NUMBER. All
                ' other fields come from the row, with nulls already turned into '' by the query.
                NewItem.VehicleID = Vehicle.VehicleID
                NewItem.Year = ResultRow("VehicleYear")
                NewItem.Make = ResultRow("VehicleMake")
                NewItem.Model = ResultRow("VehicleModel")
                NewItem.License = ResultRow("License")
                NewItem.VIN = ResultRow("Vin")
                NewItem.UnitNumber = ResultRow("UnitNo")
                NewItem.ImageUnique = ResultRow("VehicleImage")
            End If
        End If
        Return NewItem
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        ' Returning Nothing from an Integer function yields 0, so callers always get 0 from this
        ' override.
        Return Nothing
    End Function

    ''' <summary>
    ''' Estimates miles per day from one past reading and the odometer the caller supplies. Each
    ''' history row's reading is the larger of mileage in and mileage out, and rows with both zero
    ''' or no invoice date are skipped. The result is 0 when there is no history, when the reading
    ''' date is today or later, or when the current odometer is below the old reading.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim ODPerDay As Integer = 0
        Dim SqlQuery As String = String.Empty
        SqlQuery &= "             SELECT TOP 1 Odom = CASE WHEN ISNULL(MILEAGE_IN, 0) > ISNULL(MILEAGE_OUT, 0) THEN ISNULL(MILEAGE_IN, 0) ELSE ISNULL(MILEAGE_OUT, 0) END, INVOICE_DATE AS DatePosted"
        SqlQuery &= "            FROM HISTHDR WHERE (ISNULL(MILEAGE_IN, 0) <> 0 OR ISNULL(MILEAGE_OUT, 0) <> 0) AND INVOICE_DATE IS NOT NULL AND CAR_NUMBER = '{0}'"
        ' The sort is ascending on the larger mileage, so TOP 1 picks the history row with the
        ' smallest such reading for this car.
        SqlQuery &= "            ORDER BY CASE WHEN MILEAGE_IN > MILEAGE_OUT THEN MILEAGE_IN ELSE MILEAGE_OUT END"
        SqlQuery = String.Format(SqlQuery, Replace(Vehicle.VehicleID, "'", "''"))
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        If ResultsDataTable.Rows.Count > 0 Then
            Dim LastOdometerReading As Integer = ResultsDataTable.Rows(0)("Odom")
            Dim LastDate As Date = ResultsDataTable.Rows(0)("DatePosted")

            ' Whole days from the reading's date to today. A reading taken earlier today gives 0
            ' days and the default result of 0.
            Dim TotalDays As Integer = DateDiff(DateInterval.Day, LastDate, DateTime.Today)
            Dim TotalMiles As Integer = CurrentOdometer - LastOdometerReading

            If TotalDays > 0 Then
                ' "/" divides as floating point and the result is rounded when stored in the
                ' Integer. For example, 50,000 current minus 47,000 over 30 days gives 100, and
                ' 1,000 miles over 3 days gives 333.
                ODPerDay = TotalMiles / TotalDays
                If ODPerDay < 0 Then ODPerDay = 0
            End If
        End If

        Return ODPerDay

    End Function


    ''' <summary>
    ''' Lists open estimates for the shop. Only estimates that are not phone quotes or quick quotes
    ''' and whose STATUS sorts below '4' are included. STATUS is compared as text. Every row is
    ''' labelled 'Estimate', so only the first Case branch below is reached in this method. No ORDER
    ''' BY is given, so list order is whatever the database returns.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim NewList As New List(Of WorkOrderItem)

        Dim SqlQuery As String = String.Empty
        SqlQuery &= " 	         		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        ' The order date is the invoice date when present, otherwise the estimate's date stamp.
        SqlQuery &= "          			ISNULL(CAR_NUMBER, 0) AS VehicleID, COALESCE(INVOICE_DATE, DATESTAMP) AS OrderDate, "
        SqlQuery &= "          				'Estimate' AS OrderType,"
        SqlQuery &= "          				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SqlQuery &= "          				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SqlQuery &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SqlQuery &= "          		FROM            ESTMTEHDR  "
        SqlQuery &= " 				WHERE ESTMTEHDR.PHONE_QUOTE = 0 AND ESTMTEHDR.STATUS < '4' AND ESTMTEHDR.QUICK_QUOTE = 0 "
        SqlQuery &= "          					AND  Company = '{0}'  "
        SqlQuery = String.Format(SqlQuery, Replace(GetLocationID, "'", "''"))
        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        For Each ResultRow As DataRow In ResultsDataTable.Rows
            Dim NewItem As WorkOrderItem = New WorkOrderItem()
            NewItem.WorkOrderID = ResultRow("OrderID")
            NewItem.WorkOrderNumber = ResultRow("OrderNumber")
            NewItem.OdometerIn = ResultRow("OdometerIn")
            NewItem.OdometerOut = ResultRow("OdometerOut")
            Select Case ResultRow("OrderType")
                Case "Estimate"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' The query turns a null customer or car number into 0, so these checks skip only a
            ' blank value. A missing customer shows up as CustomerID 0 rather than no customer.
            If Not String.IsNullOrWhiteSpace(ResultRow("CustomerID")) Then
                Dim NewCustomer As New CustomerItem()
                NewCustomer.CustomerID = ResultRow("CustomerID")
                ' Company is always '' from the query, so the customer's company is always empty
                ' here.
                NewCustomer.Company = ResultRow("Company")
                NewCustomer.FirstName = ResultRow("FirstName")
                NewCustomer.LastName = ResultRow("LastName")
                NewItem.Customer = NewCustomer
            End If
            If Not String.IsNullOrWhiteSpace(ResultRow("VehicleID")) Then
                Dim NewVehicle As New VehicleItem()
                NewVehicle.VehicleID = ResultRow("VehicleID")
                NewVehicle.Year = ResultRow("VehicleYear")
                NewVehicle.Make = ResultRow("VehicleMake")
                NewVehicle.Model = ResultRow("VehicleModel")
                NewItem.Vehicle = NewVehicle
            End If
            NewList.Add(NewItem)

        Next
        Return NewList
    End Function

    ''' <summary>
    ''' Finds a work order by estimate number in both the history table and the open estimates
    ''' table, joined with UNION ALL. A history row is a 'Repair Order' when its invoice number is
    ''' 0, otherwise an 'Invoice'. An open estimate is an 'Estimate', and its order number is its
    ''' estimate number. The result is Nothing unless exactly one row matches.
    ''' </summary>
    Public Overrides Function GetWorkOrder(ByVal WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim NewItem As WorkOrderItem = Nothing
        Dim SqlQuery As String = String.Empty

        SqlQuery &= "          SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SqlQuery &= "          				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        ' For history rows OrderNumber is the invoice number, so a repair order comes back with
        ' WorkOrderNumber 0.
        SqlQuery &= "          					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        SqlQuery &= "          					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SqlQuery &= "          					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SqlQuery &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SqlQuery &= "          FROM            HISTHDR  "
        SqlQuery &= "          WHERE Company = '{0}' AND ESTIMATE_NUMBER = '{1}'"
        SqlQuery &= " 		 UNION ALL"
        SqlQuery &= " 		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SqlQuery &= " 			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        SqlQuery &= " 				'Estimate' AS OrderType,"
        SqlQuery &= " 				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SqlQuery &= " 				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SqlQuery &= "          				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SqlQuery &= " 		FROM            ESTMTEHDR  "
        SqlQuery &= " 		WHERE Company = '{0}' AND ESTIMATE_NUMBER = '{1}'"

        ' {0} and {1} appear in both halves of the union, so the location and estimate number are
        ' applied to each table.
        SqlQuery = String.Format(SqlQuery, Replace(GetLocationID(), "'", "''"), Replace(WorkOrder.WorkOrderID, "'", "''"))

        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
        ' An estimate number present in both tables yields two rows, and the method then returns
        ' Nothing rather than picking one.
        If ResultsDataTable.Rows.Count = 1 Then
            Dim ResultRow As DataRow = ResultsDataTable.Rows(0)
            NewItem = New WorkOrderItem()
            NewItem.WorkOrderID = ResultRow("OrderID")
            NewItem.WorkOrderNumber = ResultRow("OrderNumber")


            NewItem.OdometerIn = ResultRow("OdometerIn")
            NewItem.OdometerOut = ResultRow("OdometerOut")
            Select Case ResultRow("OrderType")
                Case "Estimate"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    NewItem.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' The ISNULL defaults make these IDs "0" rather than empty, so the customer and
            ' vehicle are built unless the stored value is itself blank.
            If Not ResultRow("CustomerID").ToString() = String.Empty Then
                Dim NewCustomer As New CustomerItem()
                NewCustomer.CustomerID = ResultRow("CustomerID")
                NewCustomer.Company = ResultRow("Company")
                NewCustomer.FirstName = ResultRow("FirstName")
                NewCustomer.LastName = ResultRow("LastName")
                NewItem.Customer = NewCustomer
            End If
            If Not ResultRow("VehicleID").ToString() = String.Empty Then
                Dim NewVehicle As New VehicleItem()
                NewVehicle.VehicleID = ResultRow("VehicleID")
                NewVehicle.Year = ResultRow("VehicleYear")
                NewVehicle.Make = ResultRow("VehicleMake")
                NewVehicle.Model = ResultRow("VehicleModel")
                NewItem.Vehicle = NewVehicle
            End If
        End If
        Return NewItem

    End Function

End Class
