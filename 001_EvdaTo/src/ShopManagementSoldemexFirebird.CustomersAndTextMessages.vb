' Reads a Firebird shop database and turns its rows into the shared item types used by
' ShopManagement: appointments, categories, customers and their phones, employees,
' recommendations, settings, shop details, team chat and text messages. Each public method builds
' a SQL string, runs it through the shared ShopManagement._DatabaseConnection and converts the
' returned DataTable rows into items, in some cases through the private parsers
' ParseRecommendationsDataTable and ParseTextMessageDataTable. Ids supplied by callers are checked
' with TryParseId and written into the SQL as invariant integers; when the check fails, the method
' returns an empty list, Nothing or an empty string without querying. GetCustomersFromPhone calls
' GetCustomer once per match, and GetShops wraps GetShop.
Imports System.Globalization
Imports System.Text

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    '**************************************************************************************
    ' Common dateformat for Firebird
    '**************************************************************************************
    Private Const firebirdDateFormat As String = "MM-dd-yyy HH:mm:ss.FFF"

    ''' <summary>
    ''' Converts any value to invariant text and accepts only a plain integer with an optional sign
    ''' and surrounding whitespace. For example, "42" gives 42 and True, while "4.2" or "1,000"
    ''' gives False. Nothing becomes an empty string, which fails and leaves id at 0.
    ''' </summary>
    Private Shared Function TryParseId(ByVal value As Object, ByRef id As Long) As Boolean
        Return Long.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, id)
    End Function

#Region "Appointments"

    ''' <summary>
    ''' Both dates lose their time of day, so the range runs from the start of StartDate's day to
    ''' the end of EndDate's day. Because the joins are inner joins, an ROH row with no matching
    ''' CUSTOMER or VEH row is left out. Rows whose status is Canceled or Invoice are excluded.
    ''' </summary>
    Public Overrides Function GetAppointments(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of AppointmentItem)
        Dim sStartDate As String = StartDate.ToString("MM-dd-yyy")
        Dim sEndDate As String = EndDate.ToString("MM-dd-yyy")

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " SELECT distinct "
        SQLQuery &= "     ROH.ROID AS AppointmentID, ROH.SCHEDDATE AS AppointmentDate, "
        SQLQuery &= "     COALESCE(ROH.DURATION, 0) AS DURATION,   ROH.ROSTATUS as OrderType,"
        SQLQuery &= "     iif(ROH.RONOTE IS NULL, '', ROH.RONOTE) AS Note, '' AS Category,"
        SQLQuery &= "     ROH.CUSTID as CustomerID, "
        ' When CUSTID is 0, the LASTNAME column carries CUSTNAME instead, so a walk-in style
        ' record still shows a name. In the same way, VehicleMake falls back to VEHICLE when VEHID
        ' is 0.
        SQLQuery &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME,"
        SQLQuery &= "     coalesce(c.FIRSTNAME,'') AS FirstName,"
        SQLQuery &= "     coalesce(c.COMPANY,'') AS Company,"
        SQLQuery &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        SQLQuery &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
        SQLQuery &= "     coalesce(VEH.MODEL,'') AS VehicleModel"
        SQLQuery &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQLQuery &= "   WHERE ROH.SCHEDDATE BETWEEN '{0} 0:0:0:0' AND '{1} 23:59:59:999' "
        SQLQuery &= "     AND ROH.ROSTATUS <> 'Canceled' AND ROH.ROSTATUS <> 'Invoice' "
        SQLQuery &= "   ORDER BY SCHEDDATE; "

        ' Rows come back ordered by SCHEDDATE and are mapped to AppointmentItem objects by
        ' ParseAppointmentsDataTable.
        Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(String.Format(SQLQuery, sStartDate, sEndDate))

        Return ParseAppointmentsDataTable(Results)

    End Function


    ''' <summary>
    ''' Provides a list of categories.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' The category text serves as both the key and the description of each pair.
        Return ShopManagement._DatabaseConnection.FillKeyValuePairList("select CATEGORY AS CategoryID, CATEGORY as Description FROM CATEGORY ORDER BY Category")
    End Function

#End Region


#Region "Customer"

    ''' <summary>
    ''' Returns Nothing unless the id is an integer and exactly one CUSTOMER row matches. The
    ''' returned item keeps the caller's CustomerID value rather than the CUSTID read from the row.
    ''' </summary>
    Public Overrides Function GetCustomer(ByVal Customer As CustomerItem) As CustomerItem
        Dim foundCustomer As CustomerItem = Nothing
        Dim customerNumber As Long

        ' IsNumeric accepts values such as "1.5" that TryParseId rejects, so both checks must pass
        ' before the query runs.
        If IsNumeric(Customer.CustomerID) AndAlso TryParseId(Customer.CustomerID, customerNumber) Then

            Dim SQLQuery As String = String.Empty
            SQLQuery &= " SELECT a.CUSTID, "
            SQLQuery &= "     coalesce(a.LASTNAME,'') AS LastName, "
            SQLQuery &= "     coalesce(a.FIRSTNAME,'') AS FirstName, "
            SQLQuery &= "     coalesce(a.COMPANY,'') AS Company, "
            SQLQuery &= "     coalesce(a.address1,'') AS Address, "
            SQLQuery &= "     coalesce(a.CITY,'') AS City, "
            SQLQuery &= "     coalesce(a.STATE,'') AS State, "
            SQLQuery &= "     coalesce(a.ZIP,'') AS Zip, "
            SQLQuery &= "     coalesce(a.EMAIL,'') AS Email "
            SQLQuery &= " FROM CUSTOMER a "
            SQLQuery &= " WHERE a.CUSTID = {0} "
            SQLQuery = String.Format(SQLQuery, customerNumber.ToString(CultureInfo.InvariantCulture))


            Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)
            ' Zero rows or more than one row leave foundCustomer as Nothing.
            If Results.Rows.Count = 1 Then
                Dim row As DataRow = Results.Rows(0)

                foundCustomer = New CustomerItem
                foundCustomer.CustomerID = Customer.CustomerID
                foundCustomer.Company = row.Item("Company")
                foundCustomer.FirstName = row.Item("FirstName")
                foundCustomer.LastName = row.Item("LastName")
                foundCustomer.Address = row.Item("Address")
                foundCustomer.City = row.Item("City")
                foundCustomer.State = row.Item("State")
                foundCustomer.Zip = row.Item("Zip")
                foundCustomer.Email = row.Item("Email")

            End If
        End If


        Return foundCustomer

    End Function

    ''' <summary>
    ''' This overwrites the caller's PhoneNumber.PhoneNumber with its digits-only form before
    ''' searching. Only a 10-digit result is searched; any other length returns an empty list.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(ByVal PhoneNumber As PhoneNumberItem, ByVal LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)

        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)
        If PhoneNumber.PhoneNumber.Length = 10 Then
            ' assume we have a US number
            Dim SQLQuery As String

            ' Each stored phone column is stripped of spaces, dashes and parentheses and cut to
            ' its first 10 characters before it is compared. For example, "(555) 123-4567" becomes
            ' "5551234567". A match on any of the four columns selects the customer.
            SQLQuery = "
             SELECT a.CUSTID 
             FROM CUSTOMER a 
             WHERE LEFT(REPLACE(REPLACE(REPLACE(REPLACE( a.CELLNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10) = '{0}' 
                 OR LEFT(REPLACE(REPLACE(REPLACE(REPLACE( a.CONTACTPHONE, ' ', ''), '-', ''), '(', ''), ')', ''), 10) = '{0}' 
                 OR LEFT(REPLACE(REPLACE(REPLACE(REPLACE( a.DAYNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10) = '{0}' 
                 OR LEFT(REPLACE(REPLACE(REPLACE(REPLACE( a.EVENINGNUM, ' ', ''), '-', ''), '(', ''), ')', ''), 10) = '{0}' 
           "
            SQLQuery = String.Format(SQLQuery, PhoneNumber.PhoneNumber)
            Dim QueryResults As DataTable = ShopManagement._DatabaseConnection.FillDataTable(String.Format(SQLQuery, PhoneNumber.PhoneNumber.toParam))

            ' There is no ORDER BY, so with LimitToFirstFound the customer kept is whichever
            ' matching row the database returns first. Each row costs a further GetCustomer query,
            ' and a row that GetCustomer cannot resolve adds Nothing to the list.
            For Each row As DataRow In QueryResults.Rows
                Results.Add(Me.GetCustomer(New CustomerItem(row.Item("CUSTID"))))
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Returns an empty list when the id is not an integer or no customer row exists. Otherwise it
    ''' adds up to four numbers in the order Business, Day, Evening, Cell.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(ByVal Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim Results As New List(Of PhoneNumberItem)

        Dim customerNumber As Long
        If Not TryParseId(Customer.CustomerID, customerNumber) Then Return Results

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " SELECT "
        SQLQuery &= "     coalesce(a.LASTNAME,'') AS LastName"
        SQLQuery &= "     ,coalesce(a.FIRSTNAME,'') AS FirstName"
        SQLQuery &= "     ,coalesce(a.COMPANY,'') AS Company"
        SQLQuery &= "     ,coalesce(a.CONTACTPHONE,'') AS ContactPhone"
        SQLQuery &= "     ,coalesce(a.DAYNUM,'') AS DayNumber"
        SQLQuery &= "     ,coalesce(a.EVENINGNUM,'') AS EveningNumber"
        SQLQuery &= "     ,coalesce(a.CELLNUM,'') AS Cell"
        SQLQuery &= " FROM CUSTOMER a"
        SQLQuery &= " WHERE a.CUSTID = " & customerNumber.ToString(CultureInfo.InvariantCulture)

        Dim QueryResults As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)
        If QueryResults.Rows.Count > 0 Then
            Dim row As DataRow = QueryResults.Rows(0)

            ' we only add numbers if not blank
            If Not String.IsNullOrEmpty(row.Item("ContactPhone").ToString) Then Results.Add(BuildOnePhoneNumber("Business", row.Item("ContactPhone")))
            ' The columns are coalesced to '' in SQL, so the emptiness test is what skips numbers
            ' that are missing.
            If Not String.IsNullOrEmpty(row.Item("DayNumber").ToString) Then Results.Add(BuildOnePhoneNumber("Day", row.Item("DayNumber")))
            If Not String.IsNullOrEmpty(row.Item("EveningNumber").ToString) Then Results.Add(BuildOnePhoneNumber("Evening", row.Item("EveningNumber")))
            If Not String.IsNullOrEmpty(row.Item("Cell").ToString) Then Results.Add(BuildOnePhoneNumber("Cell", row.Item("Cell")))

        End If


        Return Results
    End Function

    ''' <summary>
    ''' Stores the label unchanged and the number as digits only. This is the same digit stripping
    ''' that GetCustomersFromPhone applies to the number it searches for.
    ''' </summary>
    Private Function BuildOnePhoneNumber(ByVal inType As String, ByVal inPhoneNum As String) As PhoneNumberItem
        Dim _phone As New PhoneNumberItem
        _phone.PhoneType = inType
        _phone.PhoneNumber = RemoveNonNumeric(inPhoneNum)
        ' The flags are set only when a setting exactly equals the label passed in.
        ' GetCustomerPhones passes only Business, Day, Evening or Cell.
        If _phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then _phone.IsPrimarySMS = True
        If _phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then _phone.IsSecondarySMS = True
        Return _phone
    End Function

    ''' <summary>
    ''' These are the same four labels that GetCustomerPhones assigns, listed here in a different
    ''' order.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim Results As New List(Of String)

        Results.Add("Cell")
        Results.Add("Day")
        Results.Add("Evening")
        Results.Add("Business")

        Return Results
    End Function

    ''' <summary>
    ''' Performs a case-insensitive prefix match on "LastName, FirstName" or on Company, and only
    ''' for customers with CUSTACTIVE = 'Y'. For example, "smi" matches "Smith, John" through the
    ''' first condition. If either name column is null, the SQL concatenation is null, so such a
    ''' customer can match only through Company. Empty search text turns the pattern into '%'.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As System.Collections.Generic.List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " SELECT a.CUSTID AS CustomerID, "
        SQLQuery &= "     coalesce(a.LASTNAME,'') AS LastName, "
        SQLQuery &= "     coalesce(a.FIRSTNAME,'') AS FirstName,"
        SQLQuery &= "     coalesce(a.COMPANY,'') AS Company,"
        SQLQuery &= "     coalesce(a.address1,'') AS Address, "
        SQLQuery &= "     coalesce(a.CITY,'') AS City,"
        SQLQuery &= "     coalesce(a.STATE,'') AS State,"
        SQLQuery &= "     coalesce(a.ZIP,'') AS Zip,"
        SQLQuery &= "     coalesce(a.EMAIL,'') AS Email"
        SQLQuery &= " FROM CUSTOMER a"
        SQLQuery &= " WHERE (UPPER(a.LastName || ', ' || a.FirstName) LIKE UPPER('{0}%') OR UPPER(a.Company) LIKE UPPER('{0}%')) AND CUSTACTIVE = 'Y' "
        SQLQuery &= " ORDER BY LastName, FirstName, Company"

        Dim QueryResults As DataTable = ShopManagement._DatabaseConnection.FillDataTable(String.Format(SQLQuery, Parameter(SearchText)))

        For Each row As DataRow In QueryResults.Rows
            Dim foundCustomer As New CustomerItem
            foundCustomer.CustomerID = row.Item("CustomerID")
            foundCustomer.Company = row.Item("Company")
            foundCustomer.FirstName = row.Item("FirstName")
            foundCustomer.LastName = row.Item("LastName")
            foundCustomer.Address = row.Item("Address")
            foundCustomer.City = row.Item("City")
            foundCustomer.State = row.Item("State")
            foundCustomer.Zip = row.Item("Zip")
            foundCustomer.Email = row.Item("Email")

            Results.Add(foundCustomer)
        Next

        Return Results
    End Function

#End Region

#Region "Employees"

    ''' <summary>
    ''' Only active employees with an id above zero are returned, ordered by name. Only EmployeeID
    ''' and Name are filled.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " SELECT a.EMPCODE, a.EMPLOYEEID, a.NAME "
        SQLQuery &= " FROM EMPLOYEE a "
        SQLQuery &= " WHERE a.ACTIVEFLAG = 'Y' AND  a.EMPLOYEEID > 0 "
        SQLQuery &= " ORDER BY Name "

        Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        For Each row As DataRow In Results.Rows
            Dim Employee As New EmployeeItem
            Employee.EmployeeID = row.Item("EmployeeID")
            Employee.Name = row.Item("Name")

            Employees.Add(Employee)
        Next

        Return Employees
    End Function

#End Region

#Region "Recommendations"

    ''' <summary>
    ''' Expects the columns produced by both GetRecommendations queries. A customer is attached only
    ''' when CustID is 0 or more, and a vehicle, holding just its id, only when VehicleID is 0 or
    ''' more. Company is always '' because both queries select a literal '' for it.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(ByVal Results As DataTable) As List(Of RecommendationItem)
        Dim Recommendations As New List(Of RecommendationItem)

        For Each row As DataRow In Results.Rows
            Dim Recommendation As New RecommendationItem()
            Recommendation.RecommendationID = row.Item("RecommendationID")
            Recommendation.RecommendText = row.Item("RecommendText")
            Recommendation.RecommendDate = row.Item("RecommendDate")
            Recommendation.CategoryID = row.Item("CategoryID")
            Recommendation.Category = row.Item("Category")
            If row.Item("CustID") >= 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = row.Item("CustID")
                Customer.Company = row.Item("Company")
                Customer.FirstName = row.Item("FirstName")
                Customer.LastName = row.Item("LastName")
                Recommendation.Customer = Customer
            End If
            If row.Item("VehicleID") >= 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = row.Item("VehicleID")
                Recommendation.Vehicle = Vehicle
            End If

            Recommendations.Add(Recommendation)
        Next

        Return Recommendations
    End Function

    ''' <summary>
    ''' Returns an empty list, without querying, when the vehicle id is not an integer. Only
    ''' recommendations not yet performed (PERFORMED = 'N') are returned.
    ''' </summary>
    Public Overrides Function GetRecommendations(ByVal Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQLQuery As String = String.Empty

        SQLQuery &= "          SELECT RECSERV.RSID AS RecommendationID, "
        SQLQuery &= "                  CUSTOMER.CUSTID AS CustID, "
        SQLQuery &= "                  iif(customer.lastname is null, '', customer.lastname) as lastname, "
        SQLQuery &= "                  iif(customer.FIRSTNAME is null, '', customer.firstname) as firstname, "
        SQLQuery &= "                  '' as company, "
        ' RecommendDate is the later of DAYDLIN and MDAYDLIN, with a null treated as the 1970
        ' fallback for the comparison only. If DAYDLIN is null and MDAYDLIN is set, the test is
        ' false and MDAYDLIN is used. If both are null, the test is true and the null DAYDLIN is
        ' returned.
        SQLQuery &= "                  coalesce(RECSERV.NOTE,'') as RecommendText, CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END AS RecommendDate ,"
        SQLQuery &= "                  COALESCE(ITEM.CATEGORY, '') AS CategoryID, COALESCE(ITEM.CATEGORY, '') AS Category, RECSERV.VEHID AS VehicleID"
        SQLQuery &= "              FROM CUSTOMER INNER JOIN "
        ' The inner join drops recommendations with no customer row, while the left join keeps
        ' those with no item and gives them '' as their category.
        SQLQuery &= "                     RECSERV ON CUSTOMER.CUSTID = RECSERV.CUSTID LEFT OUTER JOIN"
        SQLQuery &= "                     ITEM ON RECSERV.ITEMID = ITEM.ITEMID"

        SQLQuery &= "              WHERE PERFORMED = 'N'  AND RECSERV.VEHID = {0} ORDER BY RecommendDate"


        Dim vehicleNumber As Long
        If Not TryParseId(Vehicle.VehicleID, vehicleNumber) Then Return New List(Of RecommendationItem)

        SQLQuery = String.Format(SQLQuery, vehicleNumber.ToString(CultureInfo.InvariantCulture))

        Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        Return ParseRecommendationsDataTable(Results)

    End Function

    ''' <summary>
    ''' The same RecommendDate expression is repeated in the WHERE clause because the column alias
    ''' cannot be used there. A row where both dates are null yields a null date, fails BETWEEN and
    ''' is excluded.
    ''' </summary>
    Public Overrides Function GetRecommendations(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of RecommendationItem)
        Dim SQLQuery As String = String.Empty

        SQLQuery &= "          SELECT RECSERV.RSID AS RecommendationID, "
        SQLQuery &= "                  CUSTOMER.CUSTID AS CustID, "
        SQLQuery &= "                  iif(customer.lastname is null, '', customer.lastname) as lastname, "
        SQLQuery &= "                  iif(customer.FIRSTNAME is null, '', customer.firstname) as firstname, "
        SQLQuery &= "                  '' as company, "
        SQLQuery &= "                  coalesce(RECSERV.NOTE,'') as RecommendText, CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END AS RecommendDate ,"
        SQLQuery &= "                  COALESCE(ITEM.CATEGORY, '') AS CategoryID, COALESCE(ITEM.CATEGORY, '') AS Category, RECSERV.VEHID AS VehicleID"
        SQLQuery &= "              FROM CUSTOMER INNER JOIN "
        SQLQuery &= "                     RECSERV ON CUSTOMER.CUSTID = RECSERV.CUSTID LEFT OUTER JOIN"
        SQLQuery &= "                     ITEM ON RECSERV.ITEMID = ITEM.ITEMID"

        SQLQuery &= "              WHERE PERFORMED = 'N'  AND  "
        SQLQuery &= "                    CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END  BETWEEN '{0} 0:0:0:0' AND '{1} 23:59:59:999'"
        SQLQuery &= "              ORDER BY RecommendDate"


        ' As in GetAppointments, the range covers whole days from StartDate through EndDate.
        SQLQuery = String.Format(SQLQuery, StartDate.ToString("MM-dd-yyy"), EndDate.ToString("MM-dd-yyy"))

        Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        Return ParseRecommendationsDataTable(Results)

    End Function

#End Region

#Region "Settings"

    ''' <summary>
    ''' Only keys already present in the dictionary are overwritten; rows for other keys are
    ''' ignored, and keys missing from the table keep their incoming values. The same dictionary
    ''' instance is changed and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(ByVal SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

        Dim SQLQuery As String = "select MyKey, MyValue from sharedsettings WHERE MyKey LIKE 'BOT.%'"
        Dim r As DataRowCollection = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery).Rows
        For Each row As DataRow In r
            If SettingsDictionary.ContainsKey(row.Item("MyKey")) Then SettingsDictionary(row.Item("MyKey")) = row.Item("MyValue")
        Next

        Return SettingsDictionary
    End Function

#End Region

#Region "Shops"

    ''' <summary>
    ''' Reads the first dealer row. If there is none, an empty ShopItem is returned rather than
    ''' Nothing. The phone is reduced to digits.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Results As New ShopItem

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " select FIRST 1 "
        SQLQuery &= "     coalesce(dealer.name,'') AS ShopName "
        SQLQuery &= "     ,coalesce( dealer.address1 ,'') AS Address "
        SQLQuery &= "     ,coalesce( dealer.city,'') AS City "
        SQLQuery &= "     ,coalesce( dealer.state ,'') AS State "
        SQLQuery &= "     ,coalesce( dealer.zip ,'') AS ZipCode "
        SQLQuery &= "     ,coalesce( dealer.phone,'') AS Phone "
        SQLQuery &= " from dealer "

        Dim QueryResults As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)
        If QueryResults.Rows.Count = 1 Then
            Dim row As DataRow = QueryResults.Rows(0)

            Results.Name = row.Item("ShopName")
            Results.Address = row.Item("Address")
            Results.City = row.Item("City")
            Results.State = row.Item("State")
            Results.Zip = row.Item("ZipCode")
            Results.Phone = RemoveNonNumeric(row.Item("Phone").ToString)
        End If

        Return Results

    End Function

    ''' <summary>
    ''' This database holds a single shop, so the list always has exactly one element.
    ''' </summary>
    Public Overrides Function GetShops() As System.Collections.Generic.List(Of ShopItem)
        Dim Results As New List(Of ShopItem)

        Results.Add(GetShop)

        Return Results
    End Function

#End Region

#Region "Team Chat"

    ''' <summary>
    ''' Fetches the newest message that is not deleted. With no rows, an empty TeamChatItem is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

        Dim TeamChat As New TeamChatItem

        Dim SQLQuery As String = String.Empty
        SQLQuery &= " SELECT    FIRST  1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, coalesce(Employee.Name, '') AS SentFromUserName"
        SQLQuery &= "   FROM BOT_Mobile_TeamChat LEFT OUTER JOIN "
        SQLQuery &= "         Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId "
        SQLQuery &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0 "
        SQLQuery &= "   ORDER BY DateTimeStamp DESC; "

        Dim Results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)
        If Results.Rows.Count > 0 Then
            TeamChat.TeamChatID = Results.Rows(0).Item("TeamChatID")
            ' The sender is set only when SentFromUserID is non-null and non-empty, and the
            ' recipient likewise. A null SentToUserID marks a message that is not addressed to one
            ' person, which is the kind GetTeamChat reads when no chat partner is given.
            If CheckDbNull(Results.Rows(0).Item("SentFromUserID"), String.Empty).ToString = String.Empty Then
            Else
                TeamChat.SentFromUser = New EmployeeItem(Results.Rows(0).Item("SentFromUserID").ToString)
                TeamChat.SentFromUser.Name = CheckDbNull(Results.Rows(0).Item("SentFromUserName"), String.Empty)
            End If
            If CheckDbNull(Results.Rows(0).Item("SentToUserID"), String.Empty).ToString = String.Empty Then
            Else
                TeamChat.SentToUser = New EmployeeItem(Results.Rows(0).Item("SentToUserID").ToString)
            End If
            TeamChat.MessageText = CheckDbNull(Results.Rows(0).Item("MessageText"), String.Empty)
            ' CheckDbNull is given DateTime.Now as its fallback when the stored timestamp is
            ' missing.
            TeamChat.DateTimeStamp = CheckDbNull(Results.Rows(0).Item("DateTimeStamp"), DateTime.Now())
        End If

        Return TeamChat

    End Function

    ''' <summary>
    ''' Covers only the last seven days. With no ChattingWithEmployee, it reads messages whose
    ''' recipient is null; otherwise, it reads messages between the two employees in both
    ''' directions. The rows are oldest first, and each is rendered with CreateChatMessage and
    ''' concatenated into one string, which is empty when nothing matches.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim SQLQuery As New StringBuilder
        ' The cutoff is seven days before the local current time, written into the SQL with
        ' firebirdDateFormat.
        Dim _startingPoint As Date = DateAdd(DateInterval.Day, -7, Now)

        Dim SQLWhere As String = String.Empty

        If ChattingWithEmployee Is Nothing Then
            SQLWhere = "
                     SELECT coalesce(Employee.Name, '') AS SentFromUserName, 
                            coalesce(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID, 
                            coalesce(BOT_Mobile_TeamChat.MessageText, '') AS MessageText, 
                            coalesce( ImageUnique, '') AS ImageUnique, 
                            BOT_Mobile_TeamChat.DateTimeStamp 
                       FROM BOT_Mobile_TeamChat LEFT OUTER JOIN 
                            Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId 
                       WHERE BOT_Mobile_TeamChat.SentToUserID IS NULL AND  BOT_Mobile_TeamChat.IsDeleted = 0 
                                AND DateTimeStamp >= '" & _startingPoint.ToString(firebirdDateFormat) & "' 
                       ORDER BY DateTimeStamp; 
            "
        Else
            SQLWhere = "

                     SELECT coalesce(Employee.Name, '') AS SentFromUserName, 
                            coalesce(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID, 
                            coalesce(BOT_Mobile_TeamChat.MessageText, '') AS MessageText, 
                            coalesce( ImageUnique, '') AS ImageUnique, 
                            BOT_Mobile_TeamChat.DateTimeStamp 
                       FROM BOT_Mobile_TeamChat LEFT OUTER JOIN 
                            Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId 
                    WHERE BOT_Mobile_TeamChat.IsDeleted = 0 AND DateTimeStamp >= '" & _startingPoint.ToString(firebirdDateFormat) & "' 
                                AND (
                                        (SentFromUserID = {1} AND SentToUserID = {0})
                                            OR
                                        (SentFromUserID = {0} AND SentToUserID = {1})
                                )
                    ORDER BY DateTimeStamp
                "
            Dim currentUserNumber As Long
            Dim chattingWithNumber As Long
            ' CurrentUser is read only in this branch, and a non-integer id on either side returns
            ' an empty string without querying.
            If Not TryParseId(CurrentUser.EmployeeID, currentUserNumber) OrElse Not TryParseId(ChattingWithEmployee.EmployeeID, chattingWithNumber) Then
                Return String.Empty
            End If
            SQLWhere = String.Format(SQLWhere, currentUserNumber.ToString(CultureInfo.InvariantCulture), chattingWithNumber.ToString(CultureInfo.InvariantCulture))
        End If

        Dim QueryResults As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLWhere)

        For Each row As DataRow In QueryResults.Rows
            Dim _item As New TeamChatItem(row)
            SQLQuery.Append(_item.CreateChatMessage)
        Next

        Return SQLQuery.ToString

    End Function

#End Region

#Region "Text Messages"

    ''' <summary>
    ''' The direction, phonenum, textmessage and TimeSent columns are read directly. CustID,
    ''' msgGuid, CustName and MediaUrl may be null and become "" in that case, so a message without
    ''' a customer still gets a CustomerItem with an empty id.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim TextMessages As New List(Of TextMessageItem)

        For Each row As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem
            TextMessage.Direction = TextMessageItem.DirectionFromString(row.Item("direction"))
            TextMessage.Phone = row.Item("phonenum")
            TextMessage.Message = row.Item("textmessage")
            TextMessage.TimeSent = row.Item("TimeSent")
            TextMessage.Customer = New CustomerItem(If(IsDBNull(row.Item("CustID")), "", row.Item("CustID").ToString))
            TextMessage.MessageGuid = If(IsDBNull(row.Item("msgGuid")), "", row.Item("msgGuid").ToString)
            TextMessage.ContactName = If(IsDBNull(row.Item("CustName")), "", row.Item("CustName").ToString)
            TextMessage.MediaUrl = If(IsDBNull(row.Item("MediaUrl")), "", row.Item("MediaUrl").ToString)
            TextMessages.Add(TextMessage)
        Next

        Return TextMessages
    End Function

    ''' <summary>
    ''' Returns the newest NumberOfMessages rows, newest first. DISTINCT * removes only rows that
    ''' are identical in every column.
    ''' </summary>
    Public Overrides Function GetTextMessages(ByVal NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim SQLQuery As String = "SELECT  FIRST {0} DISTINCT *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        SQLQuery = String.Format(SQLQuery, NumberOfMessages.ToString)

        Dim results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        Return Me.ParseTextMessageDataTable(results)

    End Function

    ''' <summary>
    ''' Returns the customer's whole history oldest first, with CustID compared as quoted text.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(ByVal Customer As CustomerItem) As List(Of TextMessageItem)
        Dim SQLQuery As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        SQLQuery = String.Format(SQLQuery, Parameter(Customer.CustomerID))

        Dim results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        Return Me.ParseTextMessageDataTable(results)
    End Function

    ''' <summary>
    ''' Matches PhoneNum exactly, so the caller's number must be in the same form as the stored one;
    ''' no digit stripping is done here.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As List(Of TextMessageItem)
        Dim SQLQuery As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SQLQuery = String.Format(SQLQuery, Parameter(Phone.PhoneNumber))

        Dim results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        Return Me.ParseTextMessageDataTable(results)
    End Function

    ''' <summary>
    ''' Get the description of the template from the datatabase.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        ' TemplateID is declared ByRef but is never assigned here. A non-integer id returns
        ' Nothing without querying.
        Dim templateNumber As Long
        If Not TryParseId(TemplateID, templateNumber) Then Return Nothing

        Dim SQLQuery As String = "select * from BOT_Text_Template where templateid = " & templateNumber.ToString(CultureInfo.InvariantCulture)

        Dim results As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SQLQuery)

        If results.Rows.Count > 0 Then
            ' Only the first matching row is used. Assigning to the function name sets the value
            ' returned when execution reaches End Function.
            GetTextMessageTempate = New TitleDescriptionItem(results.Rows(0).Item("TemplateID"), results.Rows(0).Item("TemplateName"), results.Rows(0).Item("TemplateMessage"))
        Else
            Return Nothing
        End If

    End Function

#End Region

End Class
