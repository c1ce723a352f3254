' Reads shop, customer, employee, team chat, text message and template data from a SQL Server
' database. It builds SQL text with String.Format, runs it through
' _DatabaseConnection.fillDataTable or fillList, and maps each returned DataRow into the program's
' item types. Many queries are limited to the current location through GetLocationID, and string
' values placed inside quoted SQL literals mostly have their single quotes doubled before
' formatting. GetVehicleOdometerFromScreen reads mileage text from another window through UI
' Automation instead of the database, and GetVehicleOdometerPerDay combines a stored odometer
' reading with one the caller supplies. Apart from the connection and the location lookup, the
' methods keep no shared state, so they can be called in any order.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Text
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Mail
Imports System.Web.Script.Serialization
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Windows.Automation
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


#Region "Get"

    ''' <summary>
    ''' The search text goes through Parameter and into the '{0}%' pattern, so matching is by prefix
    ''' against either "Last, First" or the company name. For example, "Lo" matches a member whose
    ''' last name starts with Lo, or a company whose name starts with Lo.
    ''' </summary>
    Public Overrides Function GetCustomers(ByVal SearchText As String) As List(Of CustomerItem)
        Dim List As New List(Of CustomerItem)
        Dim sql As String = String.Empty
        sql &= " DECLARE @SearchText nvarchar(255)"
        sql &= " SET @SearchText = '{0}%'"
        ' The Email column comes from a correlated subquery that takes one Email-type contact
        ' linked to that member, or '' when there is none. Every text column is wrapped in ISNULL,
        ' so the mapping loop below never receives DBNull for them.
        sql &= " SELECT        cm.UniqueId AS CustomerID, ISNULL(Customer.CompanyName, '') AS Company, ISNULL(cm.NameLast, '') AS LastName, ISNULL(cm.NameFirst, '') AS FirstName, "
        sql &= "                          ISNULL(CustomerAddress.Address1, '') AS Address, ISNULL(CustomerAddress.Address2, '') "
        sql &= "                          AS Address2, ISNULL(CustomerAddress.City, '') AS City, ISNULL(CustomerAddress.State, '') AS State, ISNULL(CustomerAddress.Zipcode, '') AS Zip,"
        sql &= " 						 COALESCE((SELECT     TOP 1    Contact.ContactData"
        sql &= " 							FROM            Contact INNER JOIN"
        sql &= " 													 ContactCustomerMemberXref ON Contact.ContactId = ContactCustomerMemberXref.ContactId"
        sql &= " 							WHERE ContactTypeID = 'Email' AND ContactCustomerMemberXref.CustomerMemberID = cm.CustomerMemberID AND ContactCustomerMemberXref.CustomerID = cm.CustomerID), '') AS Email"
        sql &= " FROM            CustomerAddress INNER JOIN"
        sql &= "                          Customer ON CustomerAddress.CompanyId = Customer.CompanyId AND CustomerAddress.CustomerId = Customer.CustomerId RIGHT OUTER JOIN"
        sql &= "                          CustomerMember cm ON CustomerAddress.CompanyId = cm.CompanyId AND CustomerAddress.CustomerId = cm.CustomerId"
        ' This WHERE clause tests a CustomerAddress column, so only members with a PRIMARY address
        ' row are returned even though CustomerMember sits on the outer side of the join.
        sql &= " WHERE        (CustomerAddress.CustomerAddressId = 'PRIMARY') AND "
        sql &= " 				(					"
        sql &= " 					cm.NameLast + ', ' + cm.NameFirst LIKE @SearchText"
        sql &= " 					OR"
        sql &= " 					Customer.CompanyName LIKE @SearchText"
        sql &= " 				)"

        Dim dt As DataTable = _DatabaseConnection.fillDataTable(String.Format(sql, Parameter(SearchText)))
        For Each dr As DataRow In dt.Rows
            Dim NewItem As New CustomerItem
            NewItem.CustomerID = dr("CustomerID").ToString
            NewItem.Company = dr("Company")
            NewItem.FirstName = dr("FirstName")
            NewItem.LastName = dr("LastName")
            NewItem.Address = dr("Address")
            NewItem.City = dr("City")
            NewItem.State = dr("State")
            NewItem.Zip = dr("Zip")
            NewItem.Email = dr("Email")
            List.Add(NewItem)
        Next
        Return List
    End Function
    ''' <summary>
    ''' Returns technicians that are active themselves and also active at the current location,
    ''' ordered by last name and then first name. EmployeeID is the technician UniqueId cast to
    ''' text, and GetTeamChat later places that text into uniqueidentifier variables.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim List As New List(Of EmployeeItem)
        Dim sql As String = String.Empty
        sql &= " SELECT        CAST(Technician.UniqueId AS nvarchar(50)) AS EmployeeID, ISNULL(NameFirst, '') AS FirstName, ISNULL(NameLast, '') AS LastName"
        sql &= " FROM            TechnicianLocationXref INNER JOIN"
        sql &= "                         Technician ON TechnicianLocationXref.CompanyId = Technician.CompanyId AND TechnicianLocationXref.TechnicianId = Technician.TechnicianId"
        sql &= " WHERE LocationID = {0} AND TechnicianLocationXref.IsActive = 1 AND Technician.IsActive = 1"
        sql &= " ORDER BY NameLast,  NameFirst"
        sql = String.Format(sql, GetLocationID)
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        For Each r As DataRow In dt.Rows
            Dim NewItem As New EmployeeItem
            NewItem.FirstName = r("FirstName")
            NewItem.LastName = r("LastName")
            ' Name uses the same "Last, First" form as the sender names in the team chat query.
            NewItem.Name = NewItem.LastName & ", " & NewItem.FirstName
            NewItem.EmployeeID = r("EmployeeID")
            List.Add(NewItem)
        Next
        Return List
    End Function
    ''' <summary>
    ''' Returns Nothing when the vehicle is Nothing, its VehicleID is blank, or no selection row
    ''' exists. Otherwise it uses the most recent selection by DatePerformed.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Result As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(Vehicle.VehicleID) Then
                Dim sql As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                sql = String.Format(sql, Replace(Vehicle.VehicleID, "'", "''"))
                Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
                If dt.Rows.Count = 1 Then
                    Result = New LubeStickerItem
                    ' AddDays and AddOdom are read directly. A NULL OilViscosity becomes an empty
                    ' string, and a NULL OilType labels the interval "Custom Interval".
                    Result.Interval.AddDays = dt.Rows(0)("AddDays")
                    Result.Interval.AddOdometer = dt.Rows(0)("AddOdom")
                    Result.Viscosity = Utilities.CheckDbNull(dt.Rows(0)("OilViscosity"), String.Empty)
                    Result.Interval.Description = Utilities.CheckDbNull(dt.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Returns the PhoneType names in alphabetical order as a flat list of strings.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Return _DatabaseConnection.fillList("SELECT [PhoneType] FROM [PhoneType] ORDER BY [PhoneType]")
    End Function
    ''' <summary>
    ''' Both GetRecommendations overloads return a new empty list without querying the database.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim List As New List(Of RecommendationItem)
        Return List
    End Function
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim List As New List(Of RecommendationItem)
        Return List
    End Function
    ''' <summary>
    ''' Only keys the caller already put in the dictionary are updated. Each row at this location
    ''' whose key starts with "BOT." replaces the caller's default when the key matches, rows with
    ''' other keys are ignored, and keys with no row keep their default. The same dictionary
    ''' instance is returned, with values stored as the raw column objects.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection = _DatabaseConnection.fillDataTable(String.Format("SELECT [key], [VALUE] FROM SharedSettings WHERE LocationID = {0} AND [Key] LIKE 'BOT.%'", GetLocationID)).Rows
        For Each r As DataRow In Results
            If SettingsDictionary.ContainsKey(r("Key")) Then
                SettingsDictionary(r("Key")) = r("Value")
            End If
        Next
        Return SettingsDictionary
    End Function
    ''' <summary>
    ''' Always returns a ShopItem. When no Location row matches the current location, its fields
    ''' keep their ShopItem defaults rather than the result being Nothing.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Result As New ShopItem
        '
        Dim sql As String = String.Empty
        sql &= " SELECT  TOP 1      LocationId, COALESCE(Name, '') AS ShopName, COALESCE(Phone, '') AS Phone, "
        sql &= " 			COALESCE(Address1, '') AS Address,  COALESCE(City, '') AS City, COALESCE(State, '') AS State, COALESCE(ZipId, '') AS Zip"
        sql &= " FROM            Location"
        sql &= " Where LocationID = {0}"
        sql = String.Format(sql, GetLocationID)
        '
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        If dt.Rows.Count = 1 Then
            Dim r As DataRow = dt.Rows(0)
            Result.LocationID = r("LocationId")
            Result.Name = r("ShopName")
            Result.Address = r("Address")
            Result.City = r("City")
            Result.State = r("State")
            Result.Zip = r("Zip")
            ' Phone is passed through RemoveNonNumeric before it is stored; GetShops stores it the
            ' same way.
            Result.Phone = RemoveNonNumeric(r("Phone"))
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Lists every Location row, not only the current one, ordered by name. It uses the same
    ''' COALESCE mapping as GetShop.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim List As New List(Of ShopItem)
        '
        Dim sql As String = String.Empty
        sql &= " SELECT        LocationId, COALESCE(Name, '') AS ShopName, COALESCE(Phone, '') AS Phone, "
        sql &= " 			COALESCE(Address1, '') AS Address,  COALESCE(City, '') AS City, COALESCE(State, '') AS State, COALESCE(ZipId, '') AS Zip"
        sql &= " FROM            Location"
        sql &= " ORDER BY Name"
        '
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        For Each r As DataRow In dt.Rows
            Dim NewShop As New ShopItem
            NewShop.LocationID = r("LocationId")
            NewShop.Name = r("ShopName")
            NewShop.Address = r("Address")
            NewShop.City = r("City")
            NewShop.State = r("State")
            NewShop.Zip = r("Zip")
            NewShop.Phone = RemoveNonNumeric(r("Phone"))
            List.Add(NewShop)
        Next
        Return List
    End Function
    ''' <summary>
    ''' When ChattingWithEmployee is Nothing, returns the location's group chat: messages with no
    ''' recipient from the past week. Otherwise it returns messages between the two employees in
    ''' both directions. CurrentUser is used only in the direct branch. The result is the
    ''' concatenated CreateChatMessage output of each row, oldest first.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim sql As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            'REQUEST THE TEAM CHAT
            sql &= "                                   SELECT      ISNULL(Technician.NameLast, '') + ', ' + ISNULL(Technician.NameFirst, '') AS SentFromUserName,"
            sql &= "                                       ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
            sql &= "                                       ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            sql &= "                                       ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            sql &= "                                       CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            sql &= "                                       BOT_Mobile_TeamChat.DateTimeStamp"
            sql &= "                                   FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            sql &= "                                                               Technician ON BOT_Mobile_TeamChat.SentFromUserID = Technician.UniqueId"
            ' DATEADD(WEEK, -1, GETDATE()) uses the database server's clock, so the one-week
            ' window is measured in server time.
            sql &= "                                   WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            sql &= "                                               AND SentToUserID IS NULL AND LocationID = {0}"
            sql &= "                                   ORDER BY DateTimeStamp"
            sql = String.Format(sql, GetLocationID)
        Else
            'REQUEST THE VIEW CHAT
            sql &= " 			                   DECLARE @CurrentUserID uniqueidentifier"
            sql &= "                                DECLARE @ChattingWithUserID uniqueidentifier"
            ' Both IDs are placed in quoted literals assigned to uniqueidentifier variables. SQL
            ' Server raises a conversion error when either value is not GUID text.
            sql &= "                                SET @CurrentUserID = '{0}'"
            sql &= "                                SET @ChattingWithUserID = '{1}'"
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
            ' Placeholder {2} is the location, and {0} and {1} are the two employee IDs with
            ' quotes doubled.
            sql = String.Format(sql, Replace(CurrentUser.EmployeeID, "'", "''"), Replace(ChattingWithEmployee.EmployeeID, "'", "''"), GetLocationID)
        End If
        Dim oStringBuilder As StringBuilder = New StringBuilder()
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        For Each r As DataRow In dt.Rows
            Dim ChatItem As New TeamChatItem(r)
            oStringBuilder.Append(ChatItem.CreateChatMessage)
        Next
        Return oStringBuilder.ToString()
    End Function
    ''' <summary>
    ''' Returns the newest non-deleted message at the location, whether it is a group message or a
    ''' direct one. When there are no messages, it returns a new TeamChatItem with its defaults.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim Result As New TeamChatItem
        '
        Dim sql As String = String.Empty
        ' Both user IDs are turned into '' when NULL. The checks below can therefore tell a group
        ' message apart, because it gets no SentToUser.
        sql &= " SELECT    TOP 1 TeamChatID, ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), '') AS SentFromUserID, ISNULL(CAST(BOT_Mobile_TeamChat.SentToUserID AS nvarchar(50)), '') AS SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(Technician.NameLast, '') + ', ' + ISNULL(Technician.NameFirst, '') AS SentFromUserName"
        sql &= "             FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
        sql &= "                                      Technician ON BOT_Mobile_TeamChat.SentFromUserID = Technician.UniqueId"
        sql &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  AND LocationID = {0}"
        sql &= "             ORDER BY DateTimeStamp DESC"
        sql = String.Format(sql, GetLocationID)
        '
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        If dt.Rows.Count > 0 Then
            Dim r As DataRow = dt.Rows(0)
            Result.TeamChatID = r("TeamChatID")
            If Utilities.CheckDbNull(r("SentFromUserID"), String.Empty).ToString() <> String.Empty Then
                Result.SentFromUser = New EmployeeItem(r("SentFromUserID").ToString)
                Result.SentFromUser.Name = Utilities.CheckDbNull(r("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(r("SentToUserID"), String.Empty).ToString() <> String.Empty Then
                Result.SentToUser = New EmployeeItem(r("SentToUserID").ToString)
            End If
            Result.MessageText = Utilities.CheckDbNull(r("MessageText"), String.Empty)
            ' A NULL timestamp is replaced with the local current time.
            Result.DateTimeStamp = Utilities.CheckDbNull(r("DateTimeStamp"), Date.Now())
        End If
        Return Result
    End Function
    ''' <summary>
    ''' NumberOfMessages becomes the TOP count, so 20 returns the 20 newest rows and 0 returns none.
    ''' DISTINCT over every column drops only rows that are identical in all columns. These results
    ''' come newest first, while the customer and phone lookups return oldest first.
    ''' </summary>
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim sql As String
        sql = "SELECT DISTINCT TOP {0}  *  FROM BOT_Text_Transaction WHERE LocationID = {1} ORDER BY TimeSent DESC"
        sql = String.Format(sql, NumberOfMessages.ToString, GetLocationID)
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        Return ParseTextMessageDataTable(dt)
    End Function
    ''' <summary>
    ''' Returns every stored message for this customer ID at the current location in time order,
    ''' oldest first, for display as a conversation.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim sql As String
        sql = "SELECT DISTINCT  *  FROM  BOT_Text_Transaction Where CustID = '{0}' AND  LocationID = {1}  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(Customer.CustomerID, "'", "''"), GetLocationID)
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        Return ParseTextMessageDataTable(dt)
    End Function
    ''' <summary>
    ''' Returns the same kind of time-ordered conversation as GetTextMessagesByCustomer, but matched
    ''' on the stored phone number text. The number must therefore match PhoneNum exactly.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim sql As String
        sql = "SELECT DISTINCT  *  from  BOT_Text_Transaction Where PhoneNum = '{0}'AND  LocationID = {1}  ORDER BY TimeSent ASC"
        sql = String.Format(sql, Replace(PhoneNumber.PhoneNumber, "'", "''"), GetLocationID)
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        Return ParseTextMessageDataTable(dt)
    End Function
    ''' <summary>
    ''' Shared by the three GetTextMessages queries, which all select every column of
    ''' BOT_Text_Transaction. Direction, phone, message and TimeSent are read directly, while
    ''' CustID, msgGuid, CustName and MediaUrl fall back to "" when NULL.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim List As New List(Of TextMessageItem)
        For Each r As DataRow In Results.Rows
            Dim NewItem As New TextMessageItem
            NewItem.Direction = TextMessageItem.DirectionFromString(r("direction"))
            NewItem.Phone = r("phonenum")
            NewItem.Message = r("textmessage")
            NewItem.TimeSent = r("TimeSent")
            ' A CustomerItem is created for every row, even when CustID is NULL, in which case its
            ' ID is "".
            NewItem.Customer = New CustomerItem(If(IsDBNull(r("CustID")), "", r("CustID").ToString))
            NewItem.MessageGuid = If(IsDBNull(r("msgGuid")), "", r("msgGuid").ToString)
            NewItem.ContactName = If(IsDBNull(r("CustName")), "", r("CustName").ToString)
            NewItem.MediaUrl = If(IsDBNull(r("MediaUrl")), "", r("MediaUrl").ToString)
            List.Add(NewItem)
        Next
        Return List
    End Function
    ''' <summary>
    ''' Looks up one template by exact ID and returns Nothing when no row matches; only the first
    ''' matching row is used.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim g As TitleDescriptionItem = Nothing
        '
        Dim sql As String = "select * from BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"

        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)

        If dt.Rows.Count > 0 Then
            ' TemplateName is passed second and TemplateMessage third, as in
            ' GetTextMessageTemplates.
            g = New TitleDescriptionItem(dt.Rows(0)("TemplateID"), dt.Rows(0)("TemplateName"), dt.Rows(0)("TemplateMessage"))
        End If

        Return g
    End Function
    ''' <summary>
    ''' Returns every template in the table without filtering or an ORDER BY, so the list order is
    ''' whatever the database returns.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim List As New List(Of TitleDescriptionItem)
        Dim sql As String
        sql = "SELECT * FROM BOT_Text_Template  "
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        For Each r As DataRow In dt.Rows
            ' TemplateID is converted with ToString here, so a non-string ID column still fits the
            ' constructor.
            Dim t As New TitleDescriptionItem(r("TemplateID").ToString, r("TemplateName"), r("TemplateMessage"))
            List.Add(t)
        Next
        Return List
    End Function
    ''' <summary>
    ''' Scans the service-request window's UI elements for the txtMileageIn and txtMileageOut fields
    ''' and returns 0 when neither is found or no element collection is available. The decision is
    ''' made only when txtMileageOut is reached, so txtMileageIn counts only if it comes earlier in
    ''' the collection.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        '
        Dim Elements As AutomationElementCollection = GetServiceRequestElements()
        '
        If Elements IsNot Nothing Then
            If Elements.Count > 0 Then
                Dim MilesInText As String = "0"
                Dim MilesOutText As String = "0"
                '
                For Each AE As AutomationElement In Elements
                    Dim AutomationId As String = AE.Current.AutomationId
                    '
                    Select Case AutomationId
                        Case "txtMileageIn"
                            Dim vp As ValuePattern = Nothing
                            ' ValuePattern gives the current text of an edit field. When the
                            ' element does not support it, the "0" default remains.
                            If AE.TryGetCurrentPattern(ValuePattern.Pattern, vp) Then
                                MilesInText = vp.Current.Value
                            End If
                        Case "txtMileageOut"
                            Dim vp As ValuePattern = Nothing
                            If AE.TryGetCurrentPattern(ValuePattern.Pattern, vp) Then
                                MilesOutText = vp.Current.Value
                            End If
                            '
                            MilesInText = RemoveNonNumeric(MilesInText)
                            MilesOutText = RemoveNonNumeric(MilesOutText)
                            ' 
                            If Not IsNumeric(MilesInText) And Not IsNumeric(MilesOutText) Then
                                Return 0
                            ElseIf IsNumeric(MilesOutText) Then
                                ' The numeric string is converted to Integer by the implicit
                                ' return conversion.
                                Return MilesOutText
                            ElseIf IsNumeric(MilesInText) Then
                                Return MilesInText
                            End If
                    End Select
                    '
                Next
            End If
        End If
        '
        Return 0
    End Function
    ''' <summary>
    ''' Estimates miles driven per day from one stored odometer reading and CurrentOdometer. It
    ''' returns 0 when the vehicle has no completed visit with mileage, when that visit was
    ''' completed today, or when the difference is negative.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim Result As Integer = 0
        Dim OldOdometer As Integer = 0
        Dim OldDate As Date
        Dim Days As Integer
        Dim Miles As Integer
        Dim sql As String = String.Empty
        ' Each visit's odometer is the larger of MileageIn and MileageOut, with NULL counted as 0.
        ' Only completed visits with at least one nonzero reading qualify.
        sql &= " SELECT       TOP 1   CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END AS Odom, "
        sql &= " 					SrHeader.DateCompleted AS DatePosted"
        sql &= " FROM            SrHeader INNER JOIN"
        sql &= "                          CustomerVehicle ON SrHeader.CompanyId = CustomerVehicle.CompanyId AND SrHeader.CustomerId = CustomerVehicle.CustomerId AND SrHeader.CustomerVehicleId = CustomerVehicle.CustomerVehicleId"
        sql &= " WHERE (ISNULL(MileageIn, 0) <> 0 OR ISNULL(MileageOut, 0) <> 0) AND DateCompleted IS NOT NULL AND CustomerVehicle.UniqueId = '{0}'"
        ' The sort is ascending on the same NULL-safe odometer, so TOP 1 is the first row in
        ' odometer order, not the latest visit.
        sql &= " ORDER BY CASE WHEN ISNULL(MileageIn, 0) > ISNULL(MileageOut, 0) THEN ISNULL(MileageIn, 0) ELSE ISNULL(MileageOut, 0) END"
        sql = String.Format(sql, Replace(Vehicle.VehicleID, "'", "''"))
        Dim dt As DataTable = _DatabaseConnection.fillDataTable(sql)
        If dt.Rows.Count > 0 Then
            OldOdometer = dt.Rows(0)("Odom")
            OldDate = dt.Rows(0)("DatePosted")
            Miles = CurrentOdometer - OldOdometer
            ' DateDiff with DateInterval.Day counts calendar-day boundaries, so a visit completed
            ' late yesterday already gives Days = 1.
            Days = DateDiff(DateInterval.Day, OldDate, Today())
            If Days > 0 Then
                ' The / operator yields a Double, and assigning it to Integer rounds to the
                ' nearest whole number with halves going to even. For example, 30,000 current
                ' minus 26,900 old is 3,100 miles; over 60 days that is 51.67, which becomes 52,
                ' and 100 miles over 8 days is 12.5, which becomes 12.
                Result = Miles / Days
                If Result < 0 Then
                    'Users are finding an incorrect old odometer value that is > current odometer value
                    Result = 0
                End If
            End If
        End If
        Return Result
    End Function

#End Region

End Class
