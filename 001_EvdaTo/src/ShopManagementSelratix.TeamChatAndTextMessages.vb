' Implements the ShopManagement data-access overrides for one shop database. Each method builds a
' SQL string, runs it through _DatabaseConnection, and maps the rows into item objects or lists.
' Most queries are limited to the current shop by splicing GetLocationID() into the text. Text
' values go in with single quotes doubled or pass through Parameter. Team chat reads return either
' ready-built message text or the single newest TeamChatItem, while the three text-message reads
' share ParseTextMessageDataTable for row mapping. Odometer values come either from UI Automation
' controls on the open service request screen or from completed repair orders.
Imports System.Text
Imports System.Windows.Automation

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

    ''' <summary>
    ''' Returns members whose "Last, First" name or company name starts with SearchText. The text
    ''' fills '{0}%', so "Smi" matches "Smith, Anne" and "Smithfield Motors" but not "Goldsmith".
    ''' Because the WHERE clause requires CustomerAddress.CustomerAddressId = 'PRIMARY', members
    ''' without a PRIMARY address row are left out, even though CustomerMember is joined with a
    ''' right outer join.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim customers As New List(Of CustomerItem)

        Dim sql As String = String.Empty

        ' One declared variable holds the prefix pattern, so both LIKE tests below use the same
        ' value.
        sql &= " DECLARE @SearchText nvarchar(255)"
        sql &= " SET @SearchText = '{0}%'"
        sql &= " SELECT        cm.UniqueId AS CustomerID, ISNULL(Customer.CompanyName, '') AS Company, ISNULL(cm.NameLast, '') AS LastName, ISNULL(cm.NameFirst, '') AS FirstName, "
        sql &= "                          ISNULL(CustomerAddress.Address1, '') AS Address, ISNULL(CustomerAddress.Address2, '') "
        sql &= "                          AS Address2, ISNULL(CustomerAddress.City, '') AS City, ISNULL(CustomerAddress.State, '') AS State, ISNULL(CustomerAddress.Zipcode, '') AS Zip,"
        ' The correlated subquery takes one Email contact for the exact member and customer pair,
        ' and COALESCE turns "no email" into an empty string.
        sql &= " 						 COALESCE((SELECT     TOP 1    Contact.ContactData"
        sql &= " 							FROM            Contact INNER JOIN"
        sql &= " 													 ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId"
        sql &= " 							WHERE ContactTypeID = 'Email' AND ContactCustomerMemberXref.CustomerMemberID = cm.CustomerMemberID AND ContactCustomerMemberXref.CustomerID = cm.CustomerID), '') AS Email"
        sql &= " FROM            CustomerAddress INNER JOIN"
        sql &= "                          Customer ON CustomerAddress.CompanyId = Customer.CompanyId AND CustomerAddress.CustomerId = Customer.CustomerId RIGHT OUTER JOIN"
        sql &= "                          CustomerMember cm ON CustomerAddress.CompanyId = cm.CompanyId AND CustomerAddress.CustomerId = cm.CustomerId"
        sql &= " WHERE        (CustomerAddress.CustomerAddressId = 'PRIMARY') AND "
        sql &= " 				(					"
        sql &= " 					cm.NameLast + ', ' + cm.NameFirst LIKE @SearchText"
        sql &= " 					OR"
        sql &= " 					Customer.CompanyName LIKE @SearchText"
        sql &= " 				)"
        ' String.Format fills only the single {0} placeholder, so the rest of the SQL text must
        ' contain no braces.
        Dim results As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, Parameter(SearchText)))
        ' Every mapped column is wrapped in ISNULL or COALESCE, which is why these Object values
        ' can be assigned straight to the item properties without DBNull checks.
        For Each row As DataRow In results.Rows
            Dim cust As New CustomerItem
            cust.CustomerID = row("CustomerID").ToString
            cust.Company = row("Company")
            cust.FirstName = row("FirstName")
            cust.LastName = row("LastName")
            cust.Address = row("Address")
            cust.City = row("City")
            cust.State = row("State")
            cust.Zip = row("Zip")
            cust.Email = row("Email")
            customers.Add(cust)
        Next

        Return customers
    End Function

    ''' <summary>
    ''' Lists technicians linked to the current location where both the link and the technician are
    ''' active, ordered by last name and then first name. EmployeeID is the technician UniqueId cast
    ''' to text, the same value GetTeamChat later compares with SentFromUserID and SentToUserID.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim toReturn As New List(Of EmployeeItem)
        Dim sql As String = String.Empty

        sql &= " SELECT        CAST(Technician.UniqueId AS nvarchar(50)) AS EmployeeID, ISNULL(NameFirst, '') AS FirstName, ISNULL(NameLast, '') AS LastName"
        sql &= " FROM            TechnicianLocationXref INNER JOIN"
        sql &= "                         Technician ON TechnicianLocationXref.CompanyId = Technician.CompanyId AND TechnicianLocationXref.TechnicianId = Technician.TechnicianId"
        sql &= " WHERE LocationID = {0} AND TechnicianLocationXref.IsActive = 1 AND Technician.IsActive = 1"
        sql &= " ORDER BY NameLast,  NameFirst"
        sql = String.Format(sql, GetLocationID())

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim employee As New EmployeeItem
            employee.FirstName = row("FirstName")
            employee.LastName = row("LastName")
            ' Name is built as "Last, First", for example LastName "Lee" and FirstName "Sam" give
            ' "Lee, Sam", which matches the query's sort order.
            employee.Name = employee.LastName & ", " & employee.FirstName
            employee.EmployeeID = row("EmployeeID")
            toReturn.Add(employee)
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' Returns the newest BOT_LSP_Selection row for the vehicle by DatePerformed. It returns
    ''' Nothing when Vehicle is Nothing, its VehicleID is blank, or no row exists, so callers must
    ''' check for Nothing.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim toReturn As LubeStickerItem = Nothing
        ' Check that we have a vehicle selected, then check if it is in the DB
        If Vehicle IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(Vehicle.VehicleID) Then
                Dim sql As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                ' Single quotes in the ID are doubled so they stay inside the SQL string literal.
                sql = String.Format(sql, Replace(Vehicle.VehicleID, "'", "''"))

                Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
                If results.Rows.Count = 1 Then
                    toReturn = New LubeStickerItem
                    ' AddDays and AddOdom are assigned with no DBNull check, while the two text
                    ' columns fall back to defaults, so a missing OilType yields the description
                    ' "Custom Interval".
                    toReturn.Interval.AddDays = results.Rows(0)("AddDays")
                    toReturn.Interval.AddOdometer = results.Rows(0)("AddOdom")
                    toReturn.Viscosity = Utilities.CheckDbNull(results.Rows(0)("OilViscosity"), String.Empty)
                    toReturn.Interval.Description = Utilities.CheckDbNull(results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return toReturn
    End Function

    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        ' Returns the phone type names sorted alphabetically.
        Return _DatabaseConnection.FillList("SELECT [PhoneType] FROM [PhoneType] ORDER BY [PhoneType]")
    End Function

    ''' <summary>
    ''' This overload and the date-range overload below run no query and always return a new empty
    ''' list.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    ''' <summary>
    ''' Overwrites values only for keys the caller already put in SettingsDictionary. Table rows
    ''' whose key is not in the dictionary are ignored, and dictionary keys missing from the table
    ''' keep their defaults. Only keys beginning with "BOT." for the current location are read, and
    ''' the same dictionary instance is returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim sql As String = String.Format("SELECT [key], [VALUE] FROM SharedSettings WHERE LocationID = {0} AND [Key] LIKE 'BOT.%'", GetLocationID())
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            ' The query names the columns [key] and [VALUE], but DataRow column lookup falls back
            ' to a case-insensitive match, so "Key" and "Value" still resolve.
            If SettingsDictionary.ContainsKey(row("Key")) Then
                SettingsDictionary(row("Key")) = row("Value")
            End If
        Next
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Reads the current location's row. If the query returns no row, the ShopItem comes back with
    ''' its default field values rather than Nothing.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim toReturn As New ShopItem
        Dim sql As String = String.Empty

        sql &= " SELECT  TOP 1      LocationId, COALESCE(Name, '') AS ShopName, COALESCE(Phone, '') AS Phone, "
        sql &= " 			COALESCE(Address1, '') AS Address,  COALESCE(City, '') AS City, COALESCE(State, '') AS State, COALESCE(ZipId, '') AS Zip"
        sql &= " FROM            Location"
        sql &= " Where LocationID = {0}"

        sql = String.Format(sql, GetLocationID())

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        If results.Rows.Count = 1 Then
            With results.Rows(0)
                toReturn.LocationID = .Item("LocationId")
                toReturn.Name = .Item("ShopName")
                toReturn.Address = .Item("Address")
                toReturn.City = .Item("City")
                toReturn.State = .Item("State")
                toReturn.Zip = .Item("Zip")
                ' Phone is stored only after passing through RemoveNonNumeric, the same treatment
                ' GetShops applies.
                toReturn.Phone = RemoveNonNumeric(.Item("Phone"))
            End With
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Unlike GetShop, there is no location filter: every Location row is returned, ordered by
    ''' name, with null text columns turned into empty strings.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim toReturn As New List(Of ShopItem)
        Dim sql As String = String.Empty

        sql &= " SELECT        LocationId, COALESCE(Name, '') AS ShopName, COALESCE(Phone, '') AS Phone, "
        sql &= " 			COALESCE(Address1, '') AS Address,  COALESCE(City, '') AS City, COALESCE(State, '') AS State, COALESCE(ZipId, '') AS Zip"
        sql &= " FROM            Location"
        sql &= " ORDER BY Name"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim shop As New ShopItem
            shop.LocationID = row("LocationId")
            shop.Name = row("ShopName")
            shop.Address = row("Address")
            shop.City = row("City")
            shop.State = row("State")
            shop.Zip = row("Zip")
            shop.Phone = RemoveNonNumeric(row("Phone"))
            toReturn.Add(shop)
        Next

        Return toReturn
    End Function

    ''' <summary>
    ''' Builds the chat history as one string by turning each row into a TeamChatItem and appending
    ''' its CreateChatMessage output, oldest first. With no ChattingWithEmployee it shows messages
    ''' sent to everyone (SentToUserID IS NULL); otherwise it shows only messages between the two
    ''' users, in either direction. Both branches keep only messages from the past week at the
    ''' current location.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        Dim sql As String = String.Empty

        ' Make sure the user has selected someone to chat with first
        If ChattingWithEmployee Is Nothing Then
            ' Get the general everyone chat
            sql &= "                                   SELECT      ISNULL(Technician.NameLast, '') + ', ' + ISNULL(Technician.NameFirst, '') AS SentFromUserName,"
            ' ISNULL takes the type of its first argument, so a missing sender ID comes out as the
            ' text "-1". The left join keeps messages whose sender matches no Technician, and
            ' their name then reads ", ".
            sql &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            sql &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            sql &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            ' Style 100 renders the stamp as text with month, day, year and 12-hour time, while
            ' the raw DateTimeStamp is also returned for ordering and other use.
            sql &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            sql &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            sql &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            sql &= "                                                               Technician ON BOT_Mobile_TeamChat.SentFromUserID = Technician.UniqueId"
            ' IsDeleted <> 1 also drops rows where IsDeleted is NULL, because a comparison with
            ' NULL is never true.
            sql &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            sql &= "                                               AND SentToUserID IS NULL AND LocationID = {0}"
            sql &= "                                   ORDER BY DateTimeStamp"
            sql = String.Format(sql, GetLocationID())
        Else

            ' Chatting with a specific person
            sql &= " 			                   DECLARE @CurrentUserID uniqueidentifier"
            sql &= "                                DECLARE @ChattingWithUserID uniqueidentifier"
            sql &= "                                SET @CurrentUserID = '{0}'"
            sql &= "                                SET @ChattingWithUserID = '{1}'"
            ' In the direct-chat branch the sender name is "First Last", not the "Last, First"
            ' used for the everyone chat.
            sql &= "                                   SELECT    ISNULL(Technician.NameFirst, '') + ' ' + ISNULL(Technician.NameLast, '') AS SentFromUserName,"
            sql &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            sql &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            sql &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            sql &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            sql &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            sql &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            sql &= "                                                               Technician ON BOT_Mobile_TeamChat.SentFromUserID = Technician.UniqueId"
            sql &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            sql &= "                                               AND ("
            sql &= "                                                       (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            sql &= "                                                           OR"
            sql &= "                                                        (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            sql &= "                                               ) AND LocationID = {2}"
            sql &= "                                   ORDER BY DateTimeStamp"

            ' CurrentUser is dereferenced only in this branch, so it must be set whenever
            ' ChattingWithEmployee is. Both IDs fill {0} and {1} and must parse as
            ' uniqueidentifier, or the SET statements fail.
            sql = String.Format(sql, Replace(CurrentUser.EmployeeID, "'", "''"), Replace(ChattingWithEmployee.EmployeeID, "'", "''"), GetLocationID())
        End If

        Dim sb As New StringBuilder

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim msg As New TeamChatItem(row)
            sb.Append(msg.CreateChatMessage)
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the newest non-deleted message at the location, with no one-week window and whether
    ''' it went to everyone or to one person. When there are no messages, the result is a new
    ''' TeamChatItem with nothing filled in.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim toReturn As New TeamChatItem
        Dim sql As String = String.Empty

        sql &= " SELECT    TOP 1 TeamChatID, ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), '') AS SentFromUserID, ISNULL(CAST(BOT_Mobile_TeamChat.SentToUserID AS nvarchar(50)), '') AS SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(Technician.NameLast, '') + ', ' + ISNULL(Technician.NameFirst, '') AS SentFromUserName"
        sql &= "             FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
        sql &= "                                      Technician ON BOT_Mobile_TeamChat.SentFromUserID = Technician.UniqueId"
        sql &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = {0}"
        sql &= "             ORDER BY DateTimeStamp DESC"

        sql = String.Format(sql, GetLocationID())

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        If results.Rows.Count > 0 Then
            toReturn.TeamChatID = results.Rows(0)("TeamChatID")
            ' SentFromUser and SentToUser are created only when the ID text is non-empty, so a
            ' message sent to everyone leaves SentToUser unset. Only the sender gets a Name, in
            ' "Last, First" form.
            If CheckDbNull(results.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                toReturn.SentFromUser = New EmployeeItem(results.Rows(0)("SentFromUserID").ToString)
                toReturn.SentFromUser.Name = CheckDbNull(results.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If CheckDbNull(results.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                toReturn.SentToUser = New EmployeeItem(results.Rows(0)("SentToUserID").ToString)
            End If
            toReturn.MessageText = CheckDbNull(results.Rows(0)("MessageText"), String.Empty)
            ' A NULL DateTimeStamp falls back to the current time.
            toReturn.DateTimeStamp = CheckDbNull(results.Rows(0)("DateTimeStamp"), DateTime.Now)
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Returns the NumberOfMessages newest text transactions, newest first; a count of 0 gives TOP
    ''' 0 and an empty list. DISTINCT * drops rows that are identical in every column.
    ''' </summary>
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT TOP {0}  *  FROM BOT_Text_Transaction WHERE LocationID = {1} ORDER BY TimeSent DESC"
        sql = String.Format(sql, NumberOfMessages.ToString, GetLocationID())
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        Return ParseTextMessageDataTable(results)
    End Function

    ''' <summary>
    ''' Returns every text transaction for the customer ID at the location, oldest first, so a
    ''' conversation reads top to bottom. Customer must not be Nothing.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where CustID = '{0}' AND  LocationID = {1}  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(Customer.CustomerID, "'", "''"), GetLocationID())
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        Return ParseTextMessageDataTable(results)
    End Function

    ''' <summary>
    ''' The phone text is compared for exact equality with PhoneNum, so it must be in the same
    ''' format as the stored value. Results come back oldest first.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where PhoneNum = '{0}'AND  LocationID = {1}  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(PhoneNumber.PhoneNumber, "'", "''"), GetLocationID())
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        Return ParseTextMessageDataTable(results)
    End Function

    ''' <summary>
    ''' Used by all three text-message reads so they map rows the same way. direction, phonenum,
    ''' textmessage and TimeSent are assigned with no DBNull check, while CustID, msgGuid, CustName
    ''' and MediaUrl map DBNull to an empty string.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim toReturn As New List(Of TextMessageItem)
        For Each row As DataRow In Results.Rows
            Dim msg As New TextMessageItem
            msg.Direction = TextMessageItem.DirectionFromString(row("direction"))
            msg.Phone = row("phonenum")
            msg.Message = row("textmessage")
            msg.TimeSent = row("TimeSent")
            msg.Customer = New CustomerItem(If(IsDBNull(row("CustID")), "", row("CustID").ToString))
            msg.MessageGuid = If(IsDBNull(row("msgGuid")), "", row("msgGuid").ToString)
            msg.ContactName = If(IsDBNull(row("CustName")), "", row("CustName").ToString)
            msg.MediaUrl = If(IsDBNull(row("MediaUrl")), "", row("MediaUrl").ToString)
            toReturn.Add(msg)
        Next
        Return toReturn
    End Function

    ''' <summary>
    ''' Looks up one template by ID and returns Nothing when none matches; if several match, the
    ''' first row returned wins. TemplateID is declared ByRef but is only read.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim toReturn As TitleDescriptionItem = Nothing
        Dim sql As String = "select * from BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        If results.Rows.Count > 0 Then
            ' The arguments follow the same order as in the list version.
            toReturn = New TitleDescriptionItem(results.Rows(0).Item("TemplateID"), results.Rows(0).Item("TemplateName"), results.Rows(0).Item("TemplateMessage"))
        End If
        Return toReturn
    End Function

    ''' <summary>
    ''' Returns every template, and with no ORDER BY the order is whatever the database returns.
    ''' TemplateID is converted to text with ToString, while name and message are passed as stored.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim toReturn As New List(Of TitleDescriptionItem)
        Dim sql As String = "SELECT * FROM BOT_Text_Template  "
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim Template As New TitleDescriptionItem(row("TemplateID").ToString, row("TemplateName"), row("TemplateMessage"))
            toReturn.Add(Template)
        Next
        Return toReturn
    End Function

    ''' <summary>
    ''' Reads the mileage boxes of the open service request through UI Automation. Returns 0 when no
    ''' elements are available or txtMileageOut is never found.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Dim toReturn As Integer = 0
        Dim elements As AutomationElementCollection = GetServiceRequestElements()
        If elements IsNot Nothing AndAlso elements.Count > 0 Then
            Dim mileageIn As String = "0"
            Dim mileageOut As String = "0"
            ' The decision is made only when the txtMileageOut element is reached. The mileage-in
            ' value therefore counts only if its element comes earlier in the collection;
            ' otherwise mileageIn is still "0".
            For Each el As AutomationElement In elements
                Select Case el.Current.AutomationId
                    Case "txtMileageIn"
                        Dim elm As ValuePattern = Nothing
                        If el.TryGetCurrentPattern(ValuePattern.Pattern, elm) Then
                            mileageIn = elm.Current.Value
                        End If

                    Case "txtMileageOut"
                        Dim elm As ValuePattern = Nothing
                        If el.TryGetCurrentPattern(ValuePattern.Pattern, elm) Then
                            mileageOut = elm.Current.Value
                        End If
                        mileageIn = RemoveNonNumeric(mileageIn)
                        mileageOut = RemoveNonNumeric(mileageOut)
                        ' Mileage out wins whenever it is numeric after stripping. For example, in
                        ' 45120 with a non-numeric out returns 45120, while in 45120 with out
                        ' 45300 returns 45300; the Return converts the string to Integer.
                        If Not IsNumeric(mileageIn) And Not IsNumeric(mileageOut) Then
                            ' no odom exists, return 0
                            Return 0
                        ElseIf Not IsNumeric(mileageOut) Then
                            ' mileage out is not set, use mileage in
                            Return mileageIn
                        Else
                            ' mileage out is set, use it
                            Return mileageOut
                        End If
                End Select
            Next
        End If

        Return toReturn
    End Function

    ''' <summary>
    ''' Estimates miles per day from the completed repair order with the lowest reading to today.
    ''' For example, an odometer of 40,000 ten days ago and a current reading of 40,355 gives 355 / 10 = 35.5.
    ''' Assigning that to an Integer rounds half to even, so the result is 36.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        ' Vehicle must not be Nothing, because its VehicleID is matched against
        ' CustomerVehicle.UniqueId.
        Dim toReturn As Integer = 0

        Dim sql As String = String.Empty
        ' Each completed order's reading is the larger of MileageIn and MileageOut, with nulls
        ' treated as 0; for example, MileageIn 40,000 and MileageOut 40,020 count as 40,020.
        ' Orders with both readings at zero or no DateCompleted are skipped. The ascending ORDER
        ' BY with TOP 1 picks the smallest reading.
        sql &= " SELECT       TOP 1   CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END AS Odom, "
        sql &= " 					SrHeader.DateCompleted AS DatePosted"
        sql &= " FROM            SrHeader INNER JOIN"
        sql &= "                          CustomerVehicle ON SrHeader.CompanyId = CustomerVehicle.CompanyId AND SrHeader.CustomerId = CustomerVehicle.CustomerId AND SrHeader.CustomerVehicleId = CustomerVehicle.CustomerVehicleId"
        sql &= " WHERE (ISNULL(MileageIn, 0) <> 0 OR ISNULL(MileageOut, 0) <> 0) AND DateCompleted IS NOT NULL AND CustomerVehicle.UniqueId = '{0}'"
        sql &= " ORDER BY CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END"

        sql = String.Format(sql, Replace(Vehicle.VehicleID, "'", "''"))

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        If results.Rows.Count > 0 Then
            ' calculate the days
            Dim LastOdom As Integer = results.Rows(0)("Odom")
            Dim LastDate As DateTime = results.Rows(0)("DatePosted")
            ' DateDiff counts day boundaries crossed, so an order completed late yesterday gives 1
            ' and one completed today gives 0. The Days > 0 test turns a 0 into a result of 0
            ' instead of dividing by zero.
            Dim Days As Integer = DateDiff(DateInterval.Day, LastDate, Date.Today)
            ' Diff goes negative when CurrentOdometer is below the stored reading; for example,
            ' 39,900 against 40,000 gives -100, and the resulting negative rate is floored at 0.
            Dim Diff As Integer = CurrentOdometer - LastOdom
            If Days > 0 Then
                toReturn = Diff / Days
                If toReturn < 0 Then toReturn = 0 ' Prevent a negative
            End If
        End If
        Return toReturn
    End Function

End Class
