Imports System.Globalization
Imports System.Text

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim BlackOutDates As New List(Of Date)
        ' The location ID goes into the query as a quoted string literal, not through SqlInteger.
        ' ORDER BY returns the dates in ascending order, so the list is chronological. No rows
        ' gives an empty list.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] WHERE LocationID = '{0}' ORDER BY BlackOutDate", GetLocationID))

        For Each Row As DataRow In Results.Rows
            ' Each column value is converted to Date as it is added. A value that cannot be
            ' converted raises an exception and ends the whole call.
            BlackOutDates.Add(Row("BlackOutDate"))
        Next

        Return BlackOutDates
    End Function
    Public Overrides Function GetBotDbVersion() As Integer
        ' Takes the highest VersionNumber in BOT_DbVersion and converts the scalar result to
        ' Integer.
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC")
    End Function
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim Query As String = String.Empty
        ' Reads canned jobs with no location filter, sorted by description. SUB is aliased to
        ' CannedJobID so that ParseCannedJobsDataTable can read the column names it expects.
        Query &= " SELECT SUB AS CannedJobID, DESCR  FROM ADDONHDR ORDER BY DESCR"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Query))
    End Function
    Public Overrides Function GetCannedJobs(ByVal WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        ' This overload ignores the work order and always returns a new empty list.
        Return New List(Of CannedJobItem)
    End Function
    ''' <summary>
    ''' Expects the columns CannedJobID and DESCR. DisplayName is set to the same text as Name, so
    ''' both show the description.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each Row As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            CannedJob.CannedJobID = Row("CannedJobID")
            CannedJob.Name = Row("DESCR")
            CannedJob.DisplayName = CannedJob.Name
            CannedJobs.Add(CannedJob)
        Next

        Return CannedJobs
    End Function
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' Returns CAT as the key and NAME as the value. Only active rows with CatType 0 and a
        ' non-null name are included, sorted by name.
        Return _DatabaseConnection.FillKeyValuePairList("SELECT CAT, NAME FROM INVCAT WHERE Active = 1 AND CatType = 0 AND [Name] IS NOT NULL ORDER BY NAME")
    End Function
    Public Overrides Function GetCustomer(ByVal Customer As CustomerItem) As CustomerItem
        Dim EditedCustomer As CustomerItem = Nothing
        ' Non-numeric IDs skip the lookup and return Nothing. Only numeric IDs reach the query,
        ' where {0} is placed unquoted into an int variable.
        If IsNumeric(Customer.CustomerID) = True Then
            Dim Query As String = String.Empty
            Query &= " 	DECLARE @CustomerID int"
            Query &= " 	DECLARE @EmailAddress nvarchar(255)"
            Query &= " 	SET @CustomerID = {0} "
            ' The email is the CNumber of the first contact with EFLAG = 1 for this customer and
            ' site. No ORDER BY is given, so when several contacts match, which one is used is not
            ' fixed.
            Query &= " 	SET @EmailAddress = (SELECT TOP 1 CNumber FROM  CustContact WHERE EFLAG = 1 AND CUCD = @CustomerID AND SITENO = {1})"
            ' COALESCE turns missing name and address fields into empty strings, so the string
            ' properties set below receive text rather than DBNull.
            Query &= " 	SELECT Customer.CUCD AS CustomerID, COALESCE(CUSTOMER.NAME, '') AS CustomerName, COALESCE(Customer.ADDRESS1, '') AS Address, COALESCE(CUSTOMER.CITY, '') AS City, "
            Query &= " 		COALESCE(Customer.STATE, '') AS State, COALESCE(Customer.ZIP, '') AS Zip, COALESCE(@EmailAddress, '') AS Email"
            Query &= " 	FROM CUSTOMER"
            Query &= " 	WHERE CUSTOMER.CUCD = @CustomerID AND SITENO = {1} "

            ' {0} is used once, in the SET. {1} is used twice: in the email subquery and in the
            ' main WHERE, so both are limited to the same site.
            Query = String.Format(Query, Customer.CustomerID, SqlInteger(Customer.LocationID))

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
            ' Zero matching rows, or more than one, leave EditedCustomer as Nothing.
            If Results.Rows.Count = 1 Then
                With Results.Rows(0)
                    EditedCustomer = New CustomerItem
                    ' The ID and location come from the input customer, not from the row. The rest
                    ' of the returned item comes from the database.
                    EditedCustomer.CustomerID = Customer.CustomerID
                    EditedCustomer.LocationID = Customer.LocationID
                    EditedCustomer.FullName = .Item("CustomerName")
                    EditedCustomer.Address = .Item("Address")
                    EditedCustomer.City = .Item("City")
                    EditedCustomer.State = .Item("State")
                    EditedCustomer.Zip = .Item("Zip")
                    EditedCustomer.Email = .Item("Email")
                End With
            End If
        End If

        Return EditedCustomer
    End Function
    Public Overrides Function GetCustomersFromPhone(ByVal PhoneNumber As PhoneNumberItem, ByVal LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        ' Strips non-digits from the caller's own PhoneNumberItem, so the caller sees the cleaned
        ' value afterwards. For example, "(555) 123-4567" becomes "5551234567".
        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)

        ' Only numbers with exactly 10 digits are searched. Any other length returns an empty list
        ' without querying.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim Query As String = String.Empty
            Query &= "     SELECT  CUCD, CUCD_S"
            Query &= "     FROM CustContact"
            Query &= "     WHERE Active = 1 AND    "
            ' Stored numbers have '-', '(', ')' and spaces removed before comparison, so formatted
            ' entries match the digits-only input. Other separators, such as dots, are not
            ' removed, so numbers stored with them do not match.
            Query &= "     		(REPLACE(REPLACE(REPLACE(REPLACE(CNumber, '-', ''), '(', ''), ')', ''), ' ', '') = '{0}')"

            Query = String.Format(Query, PhoneNumber.PhoneNumber)

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, PhoneNumber.PhoneNumber.toParam))
            For Each Row As DataRow In Results.Rows
                ' Each matching contact's CUCD and CUCD_S become a customer ID and location.
                ' GetCustomer then loads the full record. GetCustomer can return Nothing, so the
                ' list may hold Nothing entries.
                Customers.Add(GetCustomer(New CustomerItem(Row("CUCD"), Row("CUCD_S"))))
                ' With LimitToFirstFound set, only the first row is used. The query has no ORDER
                ' BY, so which matching customer comes first is not fixed.
                If LimitToFirstFound = True Then
                    Exit For
                End If
            Next
        End If

        Return Customers
    End Function
    Public Overrides Function GetCustomerFromVehicle(ByVal Vehicle As VehicleItem) As CustomerItem
        Dim Customer As CustomerItem = Nothing
        ' A Nothing vehicle returns Nothing without querying.
        If Vehicle IsNot Nothing Then
            Dim Query As String = String.Empty
            Query &= "     SELECT TOP 1 CUCD, CUCD_S"
            Query &= "     FROM VEHICLE"
            Query &= "     WHERE VEHICLE.VHNO = {0} AND SiteNO = {1} "

            ' SqlInteger turns both IDs into integer text. A non-numeric vehicle or location ID
            ' raises an exception here instead of returning Nothing.
            Query = String.Format(Query, SqlInteger(Vehicle.VehicleID), SqlInteger(Vehicle.LocationID))

            Dim Result As DataRow = _DatabaseConnection.FillDataRow(Query)

            If Result IsNot Nothing Then
                Customer = New CustomerItem
                Customer.CustomerID = Result("CUCD")
                ' CUCD_S from the vehicle row is the customer's site. It is passed to GetCustomer
                ' as the LocationID so the lookup matches on both ID and site.
                Customer.LocationID = Result("CUCD_S")

                ' Replaced by the full record. This is Nothing when GetCustomer does not find
                ' exactly one customer.
                Customer = GetCustomer(Customer)
            End If
        End If

        Return Customer
    End Function
    Public Overrides Function GetCustomerPhones(ByVal Customer As CustomerItem) As System.Collections.Generic.List(Of PhoneNumberItem)
        Dim Numbers As New List(Of PhoneNumberItem)

        Dim Query As String = String.Empty
        Query &= " SELECT CustContact.ContactID AS PhoneID, CustContact.CNumber AS PhoneNumber, ISNULL(CustContact.ConName, '') AS Extension,"
        Query &= " 			CustConType.CNAME AS PhoneType, TFlag AS IsText"
        Query &= " FROM CUSTOMER INNER JOIN"
        ' The join matches on both customer number and site, so contacts from another site with
        ' the same customer number are excluded.
        Query &= " 		CustContact ON Customer.CUCD = CustContact.CUCD AND Customer.SITENO = CustContact.CUCD_S INNER JOIN"
        Query &= " 		CustConType ON CustContact.ConTypeID = CustConType.ConTypeID  "
        Query &= " WHERE Customer.CUCD = {0} AND CUstomer.SITENO = {1} AND CustContact.Active = 1 "

        ' Both customer fields go through SqlInteger, so a non-numeric ID or location raises an
        ' exception before any query runs.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, SqlInteger(Customer.CustomerID), SqlInteger(Customer.LocationID)))
        For Each Row As DataRow In Results.Rows
            Dim Phone As New PhoneNumberItem
            Phone.PhoneNumber = RemoveNonNumeric(Row("PhoneNumber"))
            ' Contacts whose CNumber does not reduce to exactly 10 digits are skipped entirely.
            ' The stored PhoneNumber is the digits-only form.
            If Phone.PhoneNumber.Length = 10 Then
                Phone.PhoneID = Row("PhoneID")
                Phone.PhoneType = Row("PhoneType")
                Phone.Extension = Row("Extension")

                ' A set TFlag marks the primary SMS number. Otherwise, a type name equal to either
                ' configured mobile title marks a secondary SMS number. A phone never gets both
                ' flags.
                If Row("IsText") = True Then
                    Phone.IsPrimarySMS = True
                ElseIf Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Or Phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                    Phone.IsSecondarySMS = True
                End If

                Numbers.Add(Phone)
            End If
        Next

        Return Numbers
    End Function
    Public Overrides Function GetCustomers(ByVal SearchText As String) As System.Collections.Generic.List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        Dim Query As String = String.Empty
        Query &= "          DECLARE @SearchText nvarchar(255)"
        ' The trailing % makes this a prefix match: "Smi" matches "Smith" but not "Goldsmith".
        Query &= "          SET @SearchText = '{0}%'"
        Query &= " 	    SELECT c.CUCD AS CustomerID, c.SITENO AS CustomerLocationID, COALESCE(c.NAME, '') AS CustomerName, COALESCE(c.ADDRESS1, '') AS Address, COALESCE(c.CITY, '') AS City, "
        Query &= " 	 		COALESCE(c.STATE, '') AS State, COALESCE(c.ZIP, '') AS Zip,"
        ' The email subquery runs per customer row and follows the same EFLAG = 1 rule as
        ' GetCustomer, correlated on the row's own CUCD and SITENO.
        Query &= " 	 		COALESCE((SELECT TOP 1 CNumber FROM  CustContact WHERE EFLAG = 1 AND CUCD = c.CUCD AND SITENO = c.SITENO), '') AS Email"
        Query &= " 	 	FROM CUSTOMER AS c"
        ' Searches active customers at every site, with no location filter and no ORDER BY.
        Query &= " 	 	WHERE c.NAME LIKE @SearchText AND Active = 1 "

        Query = String.Format(Query, Parameter(SearchText))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each Row As DataRow In Results.Rows
            Dim Customer As New CustomerItem
            Customer.CustomerID = Row("CustomerID")
            Customer.LocationID = Row("CustomerLocationID")
            Customer.FullName = Row("CustomerName")
            Customer.Address = Row("Address")
            Customer.City = Row("City")
            Customer.State = Row("State")
            Customer.Zip = Row("Zip")
            Customer.Email = Row("Email")

            Customers.Add(Customer)
        Next

        Return Customers
    End Function
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)
        Dim Query As String = String.Empty
        ' All active employees at every site, sorted by name. The table's ECUCD column is the
        ' employee ID and SITENO is the location.
        Query &= "SELECT * FROM EMPLOYEE WHERE ACTIVE = 1 ORDER BY NAME"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each Row As DataRow In Results.Rows
            Dim Employee As New EmployeeItem
            Employee.Name = Row.Item("Name")
            Employee.EmployeeID = Row.Item("ECUCD")
            Employee.LocationID = Row.Item("SITENO")
            Employees.Add(Employee)
        Next

        Return Employees
    End Function
    Public Overrides Function GetLubeStickerSelection(ByVal Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing

        ' Returns Nothing when the vehicle is Nothing, its ID is not numeric, or no selection row
        ' exists.
        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                ' Takes the newest selection by DatePerformed for this vehicle and its site,
                ' limited to the current shop's location.
                Dim Select_LSP_Selection As String = " SELECT TOP 1 * FROM  BOT_LSP_Selection WHERE VehicleID = '{0}' AND VehicleLocationID = {1} AND LocationID = {2} ORDER BY DatePerformed DESC "
                Select_LSP_Selection = String.Format(Select_LSP_Selection, Parameter(Vehicle.VehicleID), SqlInteger(Vehicle.LocationID), GetLocationID)
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(Select_LSP_Selection)
                If Results.Rows.Count = 1 Then
                    LubeSticker = New LubeStickerItem()
                    LubeSticker.Interval.AddDays = Results.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    ' A missing viscosity becomes an empty string. A missing OilType gets the
                    ' description "Custom Interval".
                    LubeSticker.Viscosity = CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)
                    LubeSticker.Interval.Description = CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return LubeSticker
    End Function
    Public Overrides Function GetPhoneDescriptions() As System.Collections.Generic.List(Of String)
        Dim Descriptions As New List(Of String)
        ' Contact type names are read with no location filter. The Format call below finds no
        ' placeholder to fill.
        Dim Query As String = "SELECT CNAME FROM CustConType WHERE Active = 1  "
        Query = String.Format(Query, GetLocationID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each Row As DataRow In Results.Rows
            Descriptions.Add(Row.Item("CNAME"))
        Next

        Return Descriptions
    End Function
    Public Overrides Function GetRecommendations(ByVal Vehicle As VehicleItem) As List(Of RecommendationItem)
        ' Always returns a new empty list, whatever the vehicle.
        Return New List(Of RecommendationItem)
    End Function
    Public Overrides Function GetRecommendations(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of RecommendationItem)
        ' Always returns a new empty list, whatever the date range.
        Return New List(Of RecommendationItem)
    End Function
    Protected Overrides Function GetSettings(ByVal SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Reads only keys starting with "BOT." for the current location. In LIKE, the dot is
        ' matched literally.
        Dim SharedSettings As DataRowCollection = _DatabaseConnection.FillDataTable(String.Format("SELECT [key], [VALUE] FROM  SharedSettings WHERE [Key] LIKE 'BOT.%' AND LocationID = {0} ", GetLocationID)).Rows

        For Each SharedSetting As DataRow In SharedSettings
            ' Only keys the caller already put in the dictionary are overwritten. Database keys
            ' the caller did not supply are ignored, so the caller's entries act as both the
            ' allowed list and the defaults.
            If SettingsDictionary.ContainsKey(SharedSetting.Item("Key")) = True Then
                SettingsDictionary.Item(SharedSetting.Item("Key")) = SharedSetting.Item("Value")
            End If
        Next

        ' The same dictionary instance passed in is returned, updated in place.
        Return SettingsDictionary
    End Function
    Public Overrides Function GetShop() As ShopItem
        Dim CurrentShop As New ShopItem

        Dim Query As String = " SELECT SiteNo, Name, Address1, City, State, Zip, Phone FROM SITES WHERE SiteNo = {0}"
        Query = String.Format(Query, GetLocationID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        ' When the current location has no SITES row, a blank ShopItem is returned rather than
        ' Nothing.
        If Results.Rows.Count = 1 Then
            Dim Row As DataRow = Results.Rows(0)
            CurrentShop.LocationID = Row.Item("SiteNo")
            CurrentShop.Name = Row.Item("Name")
            CurrentShop.Address = Row.Item("Address1")
            CurrentShop.City = Row.Item("City")
            CurrentShop.State = Row.Item("State")
            CurrentShop.Zip = Row.Item("Zip")
            CurrentShop.Phone = Row.Item("Phone")
        End If

        Return CurrentShop
    End Function
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Shops As New List(Of ShopItem)
        ' Every site, sorted by name, with no active filter.
        Dim Query As String = " SELECT SiteNo, Name, Address1, City, State, Zip, Phone FROM SITES ORDER BY Name"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each Row As DataRow In Results.Rows
            Dim Shop As New ShopItem
            Shop.LocationID = Row.Item("SiteNo")
            Shop.Name = Row.Item("Name")
            Shop.Address = Row.Item("Address1")
            Shop.City = Row.Item("City")
            Shop.State = Row.Item("State")
            Shop.Zip = Row.Item("Zip")
            Shop.Phone = Row.Item("Phone")

            Shops.Add(Shop)
        Next

        Return Shops
    End Function
    Public Overrides Function GetTeamChat(ByVal CurrentUser As EmployeeItem, ByVal ChattingWithEmployee As EmployeeItem) As String
        Dim Query As String = String.Empty

        ' With no chat partner, this reads broadcast messages, those with SentToUserID IS NULL,
        ' for the current location. Otherwise it reads the direct conversation between the two
        ' employees.
        If ChattingWithEmployee Is Nothing Then
            Query &= "                                  SELECT      ISNULL(EMPLOYEE.NAME, '') AS SentFromUserName,"
            Query &= "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            Query &= "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            Query &= "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            ' Style 100 renders the timestamp as month abbreviation, day, year and 12-hour time
            ' with AM/PM. The raw DateTimeStamp is also returned.
            Query &= "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            Query &= "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            Query &= "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            ' A LEFT JOIN keeps messages whose sender has no Employee row. ISNULL then gives those
            ' messages an empty sender name, and a missing sender ID becomes -1.
            Query &= "                                                              Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.ECUCD AND BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO"
            ' Only non-deleted messages from the last seven days, counted from the database
            ' server's clock, are returned.
            Query &= "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            Query &= "                                              AND SentToUserID IS NULL AND LocationID = {0} "
            Query &= "                                  ORDER BY DateTimeStamp"

            Query = String.Format(Query, GetLocationID)
        Else
            Query &= " 			                    DECLARE @CurrentUserID int "
            Query &= "                                DECLARE @ChattingWithUserID int "
            Query &= " 			                    DECLARE @CurrentUserLocationID int "
            Query &= "                                DECLARE @ChattingWithUserLocationID int "
            Query &= "                                DECLARE @LocationID int "
            Query &= "                                SET @CurrentUserID = {0}"
            Query &= "                                SET @ChattingWithUserID = {1}"
            Query &= "                                SET @CurrentUserLocationID = {2}"
            Query &= "                                SET @ChattingWithUserLocationID = {3}"
            Query &= "                                SET @LocationID = {4}"
            Query &= "                                            SELECT    ISNULL(EMPLOYEE.NAME, '')  AS SentFromUserName,"
            Query &= "                                                ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            Query &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            Query &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            Query &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            Query &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
            Query &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            Query &= "                                                                        Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.ECUCD AND  BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO "
            Query &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            Query &= "                                                        AND ("
            ' The two branches match both directions of the conversation. Each requires employee
            ' ID and location together, so employees with the same ID at different sites are kept
            ' apart.
            Query &= "                                                                (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID AND SentFromUserLocationID = @ChattingWithUserLocationID AND SentToUserLocationID = @CurrentUserLocationID)"
            Query &= "                                                                    OR"
            Query &= "                                                                 (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID AND SentFromUserLocationID = @CurrentUserLocationID AND SentToUserLocationID = @ChattingWithUserLocationID)"
            Query &= "                                                        ) AND LocationID = @LocationID "
            Query &= "                                            ORDER BY DateTimeStamp"

            ' Placeholders {0} to {4} map to the SET statements in order. CurrentUser must not be
            ' Nothing in this branch, because its fields are read here.
            Query = String.Format(Query, SqlInteger(CurrentUser.EmployeeID), SqlInteger(ChattingWithEmployee.EmployeeID), SqlInteger(CurrentUser.LocationID), SqlInteger(ChattingWithEmployee.LocationID), GetLocationID)
        End If

        Dim TeamChat As New StringBuilder

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        ' Messages come oldest first. Each row's formatted text is appended in that order, and no
        ' messages gives an empty string.
        For Each Row As DataRow In Results.Rows
            Dim ChatItem As New TeamChatItem(Row)
            TeamChat.Append(ChatItem.CreateChatMessage)
        Next

        Return TeamChat.ToString
    End Function
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim ChatItem As New TeamChatItem
        Dim Query As String = String.Empty
        ' Unlike GetTeamChat, this picks the newest message of any kind, broadcast or direct, with
        ' no seven-day window.
        Query &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentFromUserLocationID, SentToUserID, SentToUserLocationID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(Employee.Name, '') AS SentFromUserName"
        Query &= "             FROM             BOT_Mobile_TeamChat LEFT OUTER JOIN"
        Query &= "                                       Employee ON  BOT_Mobile_TeamChat.SentFromUserID =  Employee.ECUCD AND BOT_Mobile_TeamChat.SentFromUserLocationID = Employee.SITENO"
        Query &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = {0}  "
        Query &= "             ORDER BY DateTimeStamp DESC"

        Query = String.Format(Query, GetLocationID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        ' With no rows, a new TeamChatItem with no fields set is returned rather than Nothing.
        If Results.Rows.Count > 0 Then
            ChatItem.TeamChatID = Results.Rows(0).Item("TeamChatID")
            ' SentFromUser is created only when the sender ID yields non-empty text. A message
            ' without a sender leaves it unset.
            If CheckDbNull(Results.Rows(0).Item("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                ChatItem.SentFromUser = New EmployeeItem(Results.Rows(0).Item("SentFromUserID").ToString)
                ChatItem.SentFromUser.LocationID = CheckDbNull(Results.Rows(0).Item("SentFromUserLocationID"), String.Empty)
                ChatItem.SentFromUser.Name = CheckDbNull(Results.Rows(0).Item("SentFromUserName"), String.Empty)
            End If
            ' Broadcast messages have no recipient ID, so SentToUser stays unset for them. This
            ' matches the SentToUserID IS NULL rule used in GetTeamChat.
            If CheckDbNull(Results.Rows(0).Item("SentToUserID"), String.Empty).ToString <> String.Empty Then
                ChatItem.SentToUser = New EmployeeItem(Results.Rows(0).Item("SentToUserID").ToString)
                ChatItem.SentToUser.LocationID = CheckDbNull(Results.Rows(0).Item("SentToUserLocationID"), String.Empty)
            End If
            ChatItem.MessageText = CheckDbNull(Results.Rows(0).Item("MessageText"), String.Empty)
            ' A missing timestamp falls back to the local machine's current time.
            ChatItem.DateTimeStamp = CheckDbNull(Results.Rows(0).Item("DateTimeStamp"), Date.Now)
        End If

        Return ChatItem
    End Function
    Public Overrides Function GetTextMessages(ByVal NumberOfMessages As Integer) As System.Collections.Generic.List(Of TextMessageItem)
        ' Newest first, limited to NumberOfMessages rows for this location. The count is placed
        ' into TOP as plain text.
        Dim Query As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction WHERE LocationID = {1} ORDER BY TimeSent DESC"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, NumberOfMessages.ToString(), GetLocationID))
        Return ParseTextMessageDataTable(Results)
    End Function
    Public Overrides Function GetTextMessagesByCustomer(ByVal Customer As CustomerItem) As System.Collections.Generic.List(Of TextMessageItem)
        ' Oldest first, so messages read in conversation order, unlike GetTextMessages.
        Dim Query As String = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where CustID = '{0}'  AND LocationID = {1} ORDER BY TimeSent ASC"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, Parameter(Customer.CustomerID), GetLocationID))

        Return ParseTextMessageDataTable(Results)
    End Function
    Public Overrides Function GetTextMessagesByCustomerPhone(ByVal Phone As PhoneNumberItem) As System.Collections.Generic.List(Of TextMessageItem)
        ' The number is compared exactly against PhoneNum, without the digit stripping used in
        ' GetCustomersFromPhone. The caller must therefore pass it in the same format as it is
        ' stored.
        Dim Query As String = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where PhoneNum = '{0}' AND LocationID = {1} ORDER BY TimeSent ASC"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, Parameter(Phone.PhoneNumber), GetLocationID))

        Return ParseTextMessageDataTable(Results)
    End Function
    ''' <summary>
    ''' Converts any numeric value to invariant integer text for direct use in SQL. For example,
    ''' "42" gives "42" and Nothing gives "0". A double such as 6.5 rounds to even, giving "6".
    ''' Non-numeric text throws FormatException, and values beyond the Int64 range throw
    ''' OverflowException.
    ''' </summary>
    Private Shared Function SqlInteger(ByVal Value As Object) As String
        Return Convert.ToInt64(Value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function
End Class
