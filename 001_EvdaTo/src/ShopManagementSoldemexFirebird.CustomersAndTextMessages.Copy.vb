' Reads a shop's appointments, customers, phone numbers, employees, team chat, service
' recommendations, settings, shop details and text messages from a Firebird database and turns the
' rows into business item objects. Nearly every method builds a SQL string, fills in values with
' String.Format or concatenation, runs it through _DatabaseConnection.FillDataTable and copies
' columns into items. Nullable text columns are usually coalesced to '' in SQL so that the mapping
' code can assign them without DBNull checks. The shared parsers, ParseAppointmentsDataTable,
' ParseRecommendationsDataTable and ParseTextMessageDataTable, read columns by name, so each
' query's aliases must match what its parser expects. GetCustomersFromPhone runs GetCustomer once
' per match, and BuildOnePhoneNumber compares phone labels with values read from Settings.
Imports RalroVexBusinessObjects.Interfaces
Imports RalroVexBusinessObjects

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    ''' <summary>
    ''' Returns open scheduled orders whose SCHEDDATE falls anywhere within the StartDate to EndDate
    ''' days, both inclusive, leaving out Canceled and Invoice statuses. Each date is written as
    ''' month-day-year text and padded with midnight and end-of-day times so the whole last day is
    ''' included. For example, StartDate = EndDate = 3 March 2024 gives BETWEEN '03-03-2024 0:0:0:0'
    ''' AND '03-03-2024 23:59:59:999'.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim DateBegin As String = StartDate.ToString("MM-dd-yyy")
        Dim DateEnd As String = EndDate.ToString("MM-dd-yyy")
        Dim selectCommand As String
        selectCommand = String.Empty

        selectCommand += " SELECT distinct "
        selectCommand += "     ROH.ROID AS AppointmentID, ROH.SCHEDDATE AS AppointmentDate, "
        selectCommand += "     COALESCE(ROH.DURATION, 0) AS DURATION,   ROH.ROSTATUS as OrderType,"
        selectCommand += "     iif(ROH.RONOTE IS NULL, '', ROH.RONOTE) AS Note, '' AS Category,"
        selectCommand += "     ROH.CUSTID as CustomerID, "
        ' A customer row with CUSTID 0 takes its last name from CUSTNAME instead of LASTNAME.
        selectCommand += "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME,"
        selectCommand += "     coalesce(c.FIRSTNAME,'') AS FirstName,"
        selectCommand += "     coalesce(c.COMPANY,'') AS Company,"
        selectCommand += "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        ' In the same way, a vehicle row with VEHID 0 takes its make from the VEHICLE text instead
        ' of MAKE.
        selectCommand += "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
        selectCommand += "     coalesce(VEH.MODEL,'') AS VehicleModel"
        ' These are inner joins, so an order whose customer or vehicle row is missing is not
        ' returned.
        selectCommand += "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        selectCommand += "   WHERE ROH.SCHEDDATE BETWEEN '{0} 0:0:0:0' AND '{1} 23:59:59:999' "
        selectCommand += "     AND ROH.ROSTATUS <> 'Canceled' AND ROH.ROSTATUS <> 'Invoice' "
        selectCommand += "   ORDER BY SCHEDDATE; "

        ' The column aliases above are the names the appointment parser reads, so renaming one
        ' here means changing it there as well.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(selectCommand, DateBegin, DateEnd)))
    End Function

    Public Overrides Function GetCategories() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        ' The category text is used as both the key and the description of each pair.
        Return _DatabaseConnection.FillKeyValuePairList("select CATEGORY AS CategoryID, CATEGORY as Description FROM CATEGORY ORDER BY Category")
    End Function

    ''' <summary>
    ''' Looks up a customer only when the ID passes IsNumeric. It returns Nothing for a non-numeric
    ''' ID without querying, and also when zero rows or more than one row match. The item it returns
    ''' keeps the caller's CustomerID string rather than the value stored in the database.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim MyCustomer As CustomerItem = Nothing

        If IsNumeric(Customer.CustomerID) Then
            Dim sqlString As String
            sqlString = String.Empty
            sqlString += " SELECT a.CUSTID, "
            sqlString += "     coalesce(a.LASTNAME,'') AS LastName, "
            sqlString += "     coalesce(a.FIRSTNAME,'') AS FirstName, "
            sqlString += "     coalesce(a.COMPANY,'') AS Company, "
            sqlString += "     coalesce(a.address1,'') AS Address, "
            sqlString += "     coalesce(a.CITY,'') AS City, "
            sqlString += "     coalesce(a.STATE,'') AS State, "
            sqlString += "     coalesce(a.ZIP,'') AS Zip, "
            sqlString += "     coalesce(a.EMAIL,'') AS Email "
            sqlString += " FROM CUSTOMER a "
            sqlString += " WHERE a.CUSTID = {0} "

            sqlString = String.Format(sqlString, Customer.CustomerID)
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sqlString)
            ' Exactly one matching row is required before a customer is built.
            If dt.Rows.Count = 1 Then
                Dim r As DataRow
                r = dt.Rows(0)

                MyCustomer = New CustomerItem()
                MyCustomer.CustomerID = Customer.CustomerID
                MyCustomer.Company = r("Company")
                MyCustomer.FirstName = r("FirstName")
                MyCustomer.LastName = r("LastName")
                MyCustomer.Address = r("Address")
                MyCustomer.City = r("City")
                MyCustomer.State = r("State")
                MyCustomer.Zip = r("Zip")
                MyCustomer.Email = r("Email")
            End If
        End If
        Return MyCustomer
    End Function

    ''' <summary>
    ''' Finds customers whose cell, contact, day or evening number equals the given number. The SQL
    ''' removes spaces, dashes and parentheses from each stored number before comparing. For
    ''' example, a stored "(555) 123-4567" becomes 5551234567, which matches an input of
    ''' "555.123.4567" once it is reduced to digits.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As System.Collections.Generic.List(Of CustomerItem)
        Dim Items As New List(Of CustomerItem)

        ' The digits-only value is written back into the caller's PhoneNumberItem, so the caller
        ' sees the changed number after the call.
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
        ' Only numbers with exactly ten digits are searched. Any other length returns an empty
        ' list without touching the database.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim sqlString As String
            sqlString = String.Empty
            sqlString += " SELECT a.CUSTID "
            sqlString += " FROM CUSTOMER a "
            sqlString += " WHERE REPLACE(REPLACE(REPLACE(REPLACE( a.CELLNUM, ' ', ''), '-', ''), '(', ''), ')', '') = '{0}' "
            sqlString += "     OR REPLACE(REPLACE(REPLACE(REPLACE( a.CONTACTPHONE, ' ', ''), '-', ''), '(', ''), ')', '') = '{0}' "
            sqlString += "     OR REPLACE(REPLACE(REPLACE(REPLACE( a.DAYNUM, ' ', ''), '-', ''), '(', ''), ')', '') = '{0}' "
            sqlString += "     OR REPLACE(REPLACE(REPLACE(REPLACE( a.EVENINGNUM, ' ', ''), '-', ''), '(', ''), ')', '') = '{0}' "

            sqlString = String.Format(sqlString, PhoneNumber.PhoneNumber)
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sqlString, PhoneNumber.PhoneNumber.toParam))

            ' There is no ORDER BY, so the row kept when LimitToFirstFound is set is whichever row
            ' the database returns first.
            For Each r As DataRow In dt.Rows
                ' Each match runs a second query through GetCustomer to load the full customer.
                Items.Add(GetCustomer(New CustomerItem(r("CUSTID"))))
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If
        Return Items
    End Function

    ''' <summary>
    ''' Returns the customer's non-blank phone numbers, labelled Business, Day, Evening and Cell.
    ''' CLng(Val()) turns the ID into a number before it is placed in the SQL. For example, "12abc"
    ''' becomes 12 and a non-numeric ID becomes 0.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As System.Collections.Generic.List(Of PhoneNumberItem)
        Dim Numbers As New List(Of PhoneNumberItem)

        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += " SELECT "
        selectCommand += "     coalesce(a.LASTNAME,'') AS LastName"
        selectCommand += "     ,coalesce(a.FIRSTNAME,'') AS FirstName"
        selectCommand += "     ,coalesce(a.COMPANY,'') AS Company"
        selectCommand += "     ,coalesce(a.CONTACTPHONE,'') AS ContactPhone"
        selectCommand += "     ,coalesce(a.DAYNUM,'') AS DayNumber"
        selectCommand += "     ,coalesce(a.EVENINGNUM,'') AS EveningNumber"
        selectCommand += "     ,coalesce(a.CELLNUM,'') AS Cell"
        selectCommand += " FROM CUSTOMER a"
        selectCommand += " WHERE a.CUSTID = " & CLng(Val(Customer.CustomerID))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(selectCommand)
        ' Only the first row is used. An unknown customer returns an empty list.
        If dt.Rows.Count > 0 Then
            Dim r As DataRow
            r = dt.Rows(0)

            ' Numbers are added in the order Business, Day, Evening, Cell. Blank values are skipped
            ' because null columns were coalesced to ''.
            If Not String.IsNullOrEmpty(r("ContactPhone").ToString) Then Numbers.Add(BuildOnePhoneNumber("Business", r("ContactPhone")))
            If Not String.IsNullOrEmpty(r("DayNumber").ToString) Then Numbers.Add(BuildOnePhoneNumber("Day", r("DayNumber")))
            If Not String.IsNullOrEmpty(r("EveningNumber").ToString) Then Numbers.Add(BuildOnePhoneNumber("Evening", r("EveningNumber")))
            If Not String.IsNullOrEmpty(r("Cell").ToString) Then Numbers.Add(BuildOnePhoneNumber("Cell", r("Cell")))
        End If
        Return Numbers
    End Function

    ''' <summary>
    ''' Builds one phone item from a label and a number, keeping digits only, so "(555) 123-4567" is
    ''' stored as 5551234567.
    ''' </summary>
    Private Function BuildOnePhoneNumber(inType As String, inPhoneNum As String) As PhoneNumberItem
        Dim PhoneNumber As New PhoneNumberItem
        PhoneNumber.PhoneType = inType
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(inPhoneNum)
        ' The setting titles are compared against the labels passed in (Business, Day, Evening,
        ' Cell). When both settings hold the same title, only the primary flag is set.
        If PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
            PhoneNumber.IsPrimarySMS = True
        ElseIf PhoneNumber.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
            PhoneNumber.IsSecondarySMS = True
        End If
        Return PhoneNumber
    End Function


    ''' <summary>
    ''' Does a case-insensitive prefix search on "LastName, FirstName" or Company, limited to active
    ''' customers. SearchText passes through Utilities.Parameter before it is placed in the SQL. For
    ''' example, "smi" matches "Smith, John" and also the company "Smithfield". In Firebird, || with
    ''' a NULL operand yields NULL, so a customer missing either name can only be found by company.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As System.Collections.Generic.List(Of CustomerItem)
        Dim Items As New List(Of CustomerItem)

        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += " SELECT a.CUSTID AS CustomerID, "
        selectCommand += "     coalesce(a.LASTNAME,'') AS LastName, "
        selectCommand += "     coalesce(a.FIRSTNAME,'') AS FirstName,"
        selectCommand += "     coalesce(a.COMPANY,'') AS Company,"
        selectCommand += "     coalesce(a.address1,'') AS Address, "
        selectCommand += "     coalesce(a.CITY,'') AS City,"
        selectCommand += "     coalesce(a.STATE,'') AS State,"
        selectCommand += "     coalesce(a.ZIP,'') AS Zip,"
        selectCommand += "     coalesce(a.EMAIL,'') AS Email"

        selectCommand += " FROM CUSTOMER a"
        selectCommand += " WHERE (UPPER(a.LastName || ', ' || a.FirstName) LIKE UPPER('{0}%') OR UPPER(a.Company) LIKE UPPER('{0}%')) AND CUSTACTIVE = 'Y' "
        selectCommand += " ORDER BY LastName, FirstName, Company"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(selectCommand, Utilities.Parameter(SearchText)))
        For Each r As DataRow In dt.Rows
            Dim CustomerItem As New CustomerItem
            CustomerItem.CustomerID = r("CustomerID")
            CustomerItem.Company = r("Company")
            CustomerItem.FirstName = r("FirstName")
            CustomerItem.LastName = r("LastName")
            CustomerItem.Address = r("Address")
            CustomerItem.City = r("City")
            CustomerItem.State = r("State")
            CustomerItem.Zip = r("Zip")
            CustomerItem.Email = r("Email")

            Items.Add(CustomerItem)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Returns active employees with an ID greater than zero, sorted by name. Only the ID and the
    ''' name are copied into each item.
    ''' </summary>
    Public Overrides Function GetEmployees() As System.Collections.Generic.List(Of EmployeeItem)
        Dim MyList As New List(Of EmployeeItem)

        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += " SELECT a.EMPCODE, a.EMPLOYEEID, a.NAME "
        selectCommand += " FROM EMPLOYEE a "
        selectCommand += " WHERE a.ACTIVEFLAG = 'Y' AND  a.EMPLOYEEID > 0 "
        selectCommand += " ORDER BY Name "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(selectCommand)
        For Each r As DataRow In dt.Rows
            Dim item As New EmployeeItem
            item.EmployeeID = r("EmployeeID")
            item.Name = r("Name")
            MyList.Add(item)
        Next

        Return MyList
    End Function

    ''' <summary>
    ''' Returns the newest message that is not deleted, using FIRST 1 with a descending timestamp
    ''' order. If there is no such message, it returns an empty TeamChatItem, never Nothing.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim Item As New TeamChatItem

        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += " SELECT    FIRST  1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, coalesce(Employee.Name, '') AS SentFromUserName"
        selectCommand += "   FROM BOT_Mobile_TeamChat LEFT OUTER JOIN "
        selectCommand += "         Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId "
        selectCommand += "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0 "
        selectCommand += "   ORDER BY DateTimeStamp DESC; "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(selectCommand)
        If dt.Rows.Count > 0 Then
            Item.TeamChatID = dt.Rows(0)("TeamChatID")
            ' The sender is attached only when SentFromUserID is not null. The left join means the
            ' sender's name is '' when no employee row matches.
            If Utilities.CheckDbNull(dt.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                Item.SentFromUser = New EmployeeItem(dt.Rows(0)("SentFromUserID").ToString)
                Item.SentFromUser.Name = Utilities.CheckDbNull(dt.Rows(0)("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(dt.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                Item.SentToUser = New EmployeeItem(dt.Rows(0)("SentToUserID").ToString)
            End If
            Item.MessageText = Utilities.CheckDbNull(dt.Rows(0)("MessageText"), String.Empty)
            ' A null timestamp falls back to the current time.
            Item.DateTimeStamp = Utilities.CheckDbNull(dt.Rows(0)("DateTimeStamp"), Date.Now)
        End If

        Return Item
    End Function

    ''' <summary>
    ''' These are the same four labels that GetCustomerPhones passes to BuildOnePhoneNumber.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As System.Collections.Generic.List(Of String)
        Dim MyList As New List(Of String)

        MyList.Add("Cell")
        MyList.Add("Day")
        MyList.Add("Evening")
        MyList.Add("Business")

        Return MyList
    End Function

    ''' <summary>
    ''' Both GetRecommendations overloads use this parser, so it depends on their shared aliases:
    ''' RecommendationID, RecommendText, RecommendDate, CategoryID, Category, CustID, Company,
    ''' FirstName, LastName and VehicleID.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim Items As New List(Of RecommendationItem)
        For Each r As DataRow In Results.Rows
            Dim Item As New RecommendationItem
            Item.RecommendationID = r("RecommendationID")
            Item.RecommendText = r("RecommendText")
            Item.RecommendDate = r("RecommendDate")
            Item.CategoryID = r("CategoryID")
            Item.Category = r("Category")

            ' A customer is attached only for a CustID of zero or more, and it is filled with
            ' names only.
            If r("CustID") >= 0 Then
                Dim Cust As New CustomerItem
                Cust.CustomerID = r("CustID")
                Cust.Company = r("Company")
                Cust.FirstName = r("FirstName")
                Cust.LastName = r("LastName")
                Item.Customer = Cust
            End If
            ' The vehicle is attached with its ID alone. No other vehicle details are loaded here.
            If r("VehicleID") >= 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = r("VehicleID")
                Item.Vehicle = Vehicle
            End If
            Items.Add(Item)
        Next

        Return Items
    End Function
    ''' <summary>
    ''' Returns the recommendations not yet performed for one vehicle, ordered by their derived
    ''' date. The vehicle ID goes through CLng(Val()), so a non-numeric ID becomes 0.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += "          SELECT RECSERV.RSID AS RecommendationID, "
        selectCommand += "                  CUSTOMER.CUSTID AS CustID, "
        selectCommand += "                  iif(customer.lastname is null, '', customer.lastname) as lastname, "
        selectCommand += "                  iif(customer.FIRSTNAME is null, '', customer.firstname) as firstname, "
        selectCommand += "                  '' as company, "
        ' RecommendDate is the later of DAYDLIN and MDAYDLIN, with NULL counted as 1970-01-01 only
        ' for the comparison. For example, DAYDLIN NULL and MDAYDLIN 2024-05-01 give MDAYDLIN.
        ' When both are NULL the comparison is 1970 >= 1970, so DAYDLIN is chosen and the result
        ' is NULL. Company is always returned as ''.
        selectCommand += "                  coalesce(RECSERV.NOTE,'') as RecommendText, CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END AS RecommendDate ,"
        selectCommand += "                  COALESCE(ITEM.CATEGORY, '') AS CategoryID, COALESCE(ITEM.CATEGORY, '') AS Category, RECSERV.VEHID AS VehicleID"
        selectCommand += "              FROM CUSTOMER INNER JOIN "
        selectCommand += "                     RECSERV ON CUSTOMER.CUSTID = RECSERV.CUSTID LEFT OUTER JOIN"
        ' The left join keeps recommendations that have no matching item, and their category is
        ' ''.
        selectCommand += "                     ITEM ON RECSERV.ITEMID = ITEM.ITEMID"
        selectCommand += "              WHERE PERFORMED = 'N'  AND RECSERV.VEHID = {0} ORDER BY RecommendDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(selectCommand, CLng(Val(Vehicle.VehicleID)))))
    End Function

    ''' <summary>
    ''' Returns the same columns as the vehicle overload, but filters on the derived recommendation
    ''' date within an inclusive day range instead of on a vehicle.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim DateBegin As String = StartDate.ToString("MM-dd-yyy")
        Dim DateEnd As String = EndDate.ToString("MM-dd-yyy")
        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += "          SELECT RECSERV.RSID AS RecommendationID, "
        selectCommand += "                  CUSTOMER.CUSTID AS CustID, "
        selectCommand += "                  iif(customer.lastname is null, '', customer.lastname) as lastname, "
        selectCommand += "                  iif(customer.FIRSTNAME is null, '', customer.firstname) as firstname, "
        selectCommand += "                  '' as company, "
        selectCommand += "                  coalesce(RECSERV.NOTE,'') as RecommendText, CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END AS RecommendDate ,"
        selectCommand += "                  COALESCE(ITEM.CATEGORY, '') AS CategoryID, COALESCE(ITEM.CATEGORY, '') AS Category, RECSERV.VEHID AS VehicleID"
        selectCommand += "              FROM CUSTOMER INNER JOIN "
        selectCommand += "                     RECSERV ON CUSTOMER.CUSTID = RECSERV.CUSTID LEFT OUTER JOIN"
        selectCommand += "                     ITEM ON RECSERV.ITEMID = ITEM.ITEMID"
        selectCommand += "              WHERE PERFORMED = 'N'  AND  "
        ' The CASE expression is repeated here because a SELECT alias such as RecommendDate cannot
        ' be used in a WHERE clause.
        selectCommand += "                    CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END  BETWEEN '{0} 0:0:0:0' AND '{1} 23:59:59:999'"
        selectCommand += "              ORDER BY RecommendDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(selectCommand, DateBegin, DateEnd)))
    End Function

    ''' <summary>
    ''' Overwrites only keys that already exist in the dictionary, using sharedsettings rows whose
    ''' key starts with "BOT.". Other BOT.* rows are ignored. The same dictionary is changed in
    ''' place and then returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        'As of 2-5-18 BOT settings are now in SharedSettings
        Dim selectCommand As String
        selectCommand = "select MyKey, MyValue from sharedsettings WHERE MyKey LIKE 'BOT.%'"

        Dim drc As DataRowCollection = _DatabaseConnection.FillDataTable(selectCommand).Rows
        For Each r As DataRow In drc
            If SettingsDictionary.ContainsKey(r("MyKey")) Then
                SettingsDictionary(r("MyKey")) = r("MyValue")
            End If
        Next
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Reads the first dealer row. If there are no rows, it returns an empty ShopItem. The phone is
    ''' kept as digits only.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem

        Dim selectCommand As String
        selectCommand = String.Empty
        selectCommand += " select FIRST 1 "
        selectCommand += "     coalesce(dealer.name,'') AS ShopName "
        selectCommand += "     ,coalesce( dealer.address1 ,'') AS Address "
        selectCommand += "     ,coalesce( dealer.city,'') AS City "
        selectCommand += "     ,coalesce( dealer.state ,'') AS State "
        selectCommand += "     ,coalesce( dealer.zip ,'') AS ZipCode "
        selectCommand += "     ,coalesce( dealer.phone,'') AS Phone "
        selectCommand += " from dealer "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(selectCommand)
        If dt.Rows.Count = 1 Then
            Dim r As DataRow
            r = dt.Rows(0)
            Shop.Name = r("ShopName")
            Shop.Address = r("Address")
            Shop.City = r("City")
            Shop.State = r("State")
            Shop.Zip = r("ZipCode")
            Shop.Phone = Utilities.RemoveNonNumeric(r("Phone").ToString)
        End If

        Return Shop
    End Function

    ''' <summary>
    ''' Always returns a single-item list holding the one shop from GetShop.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Results As New List(Of ShopItem)
        Results.Add(GetShop)
        Return Results
    End Function

    ''' <summary>
    ''' Builds the chat history from the last seven days as one string. Each row becomes a
    ''' TeamChatItem, and its CreateChatMessage text is appended in timestamp order.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim Message As New System.Text.StringBuilder

        Dim DaySpan As Integer = -7
        ' The cutoff is exactly seven days before now, including the time of day. For example,
        ' noon on 10 March gives noon on 3 March.
        Dim MyDate As Date = DateAdd(DateInterval.Day, DaySpan, Now)
        Dim sqlString As String = String.Empty
        ' When no chat partner is given, the query returns group messages, which are the ones with
        ' a NULL SentToUserID. This branch never goes through String.Format.
        If ChattingWithEmployee Is Nothing Then
            sqlString = "
                     SELECT coalesce(Employee.Name, '') AS SentFromUserName, 
                            coalesce(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID, 
                            coalesce(BOT_Mobile_TeamChat.MessageText, '') AS MessageText, 
                            coalesce( ImageUnique, '') AS ImageUnique, 
                            BOT_Mobile_TeamChat.DateTimeStamp 
                       FROM BOT_Mobile_TeamChat LEFT OUTER JOIN 
                            Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId 
                       WHERE BOT_Mobile_TeamChat.SentToUserID IS NULL AND  BOT_Mobile_TeamChat.IsDeleted = 0 
                                AND DateTimeStamp >= '" & MyDate.ToString(firebirdDateFormat) & "' 
                       ORDER BY DateTimeStamp; 
            "
        Else
            ' With a partner, the query matches messages sent in either direction between the two
            ' employees.
            sqlString = "

                     SELECT coalesce(Employee.Name, '') AS SentFromUserName, 
                            coalesce(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID, 
                            coalesce(BOT_Mobile_TeamChat.MessageText, '') AS MessageText, 
                            coalesce( ImageUnique, '') AS ImageUnique, 
                            BOT_Mobile_TeamChat.DateTimeStamp 
                       FROM BOT_Mobile_TeamChat LEFT OUTER JOIN 
                            Employee ON BOT_Mobile_TeamChat.SentFromUserID = Employee.EmployeeId 
                    WHERE BOT_Mobile_TeamChat.IsDeleted = 0 AND DateTimeStamp >= '" & MyDate.ToString(firebirdDateFormat) & "' 
                                AND (
                                        (SentFromUserID = {1} AND SentToUserID = {0})
                                            OR
                                        (SentFromUserID = {0} AND SentToUserID = {1})
                                )
                    ORDER BY DateTimeStamp
                "

            ' {0} is the current user and {1} is the partner. Both IDs go through CLng(Val()), so
            ' a non-numeric ID becomes 0.
            sqlString = String.Format(sqlString, CLng(Val(CurrentUser.EmployeeID)), CLng(Val(ChattingWithEmployee.EmployeeID)))
        End If

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sqlString)
        For Each r As DataRow In dt.Rows
            Dim Item As New TeamChatItem(r)
            Message.Append(Item.CreateChatMessage)
        Next
        Return Message.ToString
    End Function

    ''' <summary>
    ''' Maps rows from SELECT * on BOT_Text_Transaction, so the names read here are that table's
    ''' column names. CustID, msgGuid, CustName and MediaUrl become "" when null. Direction,
    ''' phonenum, textmessage and TimeSent are assigned with no null check.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim Items As New List(Of TextMessageItem)
        For Each r As DataRow In Results.Rows
            Dim Item As New TextMessageItem

            Item.Direction = TextMessageItem.DirectionFromString(r("direction"))
            Item.Phone = r("phonenum")
            Item.Message = r("textmessage")
            Item.TimeSent = r("TimeSent")
            Item.Customer = New CustomerItem(If(IsDBNull(r("CustID")), "", r("CustID").ToString))
            Item.MessageGuid = If(IsDBNull(r("msgGuid")), "", r("msgGuid").ToString)
            Item.ContactName = If(IsDBNull(r("CustName")), "", r("CustName").ToString)
            Item.MediaUrl = If(IsDBNull(r("MediaUrl")), "", r("MediaUrl").ToString)
            Items.Add(Item)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Returns the newest NumberOfMessages rows, newest first. The count is placed directly into
    ''' FIRST.
    ''' </summary>
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim selectCommand As String = "SELECT  FIRST {0} DISTINCT *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        selectCommand = String.Format(selectCommand, NumberOfMessages.ToString)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(selectCommand))
    End Function
    ''' <summary>
    ''' Returns all of a customer's messages, oldest first. Single quotes in the ID are doubled so
    ''' the ID stays inside the SQL string literal.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim selectCommand As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        selectCommand = String.Format(selectCommand, Replace(Customer.CustomerID, "'", "''"))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(selectCommand))
    End Function

    ''' <summary>
    ''' PhoneNum is compared exactly as given, without removing non-digits. A formatted number
    ''' therefore matches only rows stored in that same format.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(Phone As PhoneNumberItem) As System.Collections.Generic.List(Of TextMessageItem)
        Dim selectCommand As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        selectCommand = String.Format(selectCommand, Replace(Phone.PhoneNumber, "'", "''"))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(selectCommand))
    End Function

    ''' <summary>
    ''' Looks up a template by numeric ID, using CLng(Val()), and returns Nothing when no row
    ''' exists. TemplateID is passed ByRef but is never assigned here.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim selectCommand As String = "select * from BOT_Text_Template where templateid = " & CLng(Val(TemplateID))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(selectCommand)
        If dt.Rows.Count > 0 Then
            Return New TitleDescriptionItem(dt.Rows(0)("TemplateID"), dt.Rows(0)("TemplateName"), dt.Rows(0)("TemplateMessage"))
        End If
        Return Nothing
    End Function

End Class
