' Reads customers, phone numbers, employees, team chat, service recommendations, shared settings
' and shop details by building SQL text, running it through _DatabaseConnection.FillDataTable and
' copying the returned rows into item objects. Lookups chain: phone searches and recommendation
' parsing call GetCustomer once per matched row, and recommendations also call GetVehicle, so each
' such row costs an extra query. Customer and vehicle IDs spliced into queries have single quotes
' doubled, and nullable columns pass through IsDBNull or Utilities.CheckDbNull before assignment.
' Phone handling assumes six numbered AC/PHONE/EXT slots in Customer, labelled by the first
' PhoneFields row, with two mobile-title settings marking which labels are SMS numbers.
Imports System.Text

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

#Region " Customer Functions "


    ''' <summary>
    ''' Returns Nothing when no Customer row has this CUST_NO; otherwise only the first row is used,
    ''' and properties whose columns are NULL keep the CustomerItem defaults.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim cust As CustomerItem = Nothing

        Dim SQL As String = String.Empty
        SQL &= " SELECT Customer.CUST_NO,  "
        SQL &= " 	Customer.FNAME, Customer.LNAME, "
        SQL &= " 	Customer.BNAME AS Company, Customer.Address, "
        SQL &= " 	Customer.City, Customer.State, Customer.Zip, "
        SQL &= " 	Customer.Email "
        SQL &= " FROM Customer "
        SQL &= " WHERE Customer.CUST_NO = '{0}' "

        ' Doubling apostrophes keeps an ID such as O'Brien inside the quoted literal as O''Brien.
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Customer.CustomerID, "'", "''")))
        If Table.Rows.Count > 0 Then
            Dim r As DataRow = Table.Rows(0)
            cust = New CustomerItem
            cust.CustomerID = r("CUST_NO")

            If Not IsDBNull(r("FNAME")) Then cust.FirstName = r("FNAME")
            If Not IsDBNull(r("LNAME")) Then cust.LastName = r("LNAME")
            If Not IsDBNull(r("Company")) Then
                ' Example: LNAME Smith, FNAME Ann and BNAME "Smith, Ann" leave Company unset,
                ' while BNAME "Smith Auto" is copied; the comparison trims only the database
                ' value.
                If r("Company").ToString.Trim <> cust.LastName & ", " & cust.FirstName Then  'don't set company if company is just the person's name
                    cust.Company = r("Company")
                End If
            End If
            If Not IsDBNull(r("Address")) Then cust.Address = r("Address")
            If Not IsDBNull(r("City")) Then cust.City = r("City")
            If Not IsDBNull(r("State")) Then cust.State = r("State")
            If Not IsDBNull(r("Zip")) Then cust.Zip = r("Zip")
            If Not IsDBNull(r("Email")) Then cust.Email = r("Email")

        End If

        Return cust

    End Function

    ''' <summary>
    ''' Returns one CustomerItem per row, or an empty list when nothing matches.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT Customer.CUST_NO,  "
        SQL &= " 	Customer.FNAME, Customer.LNAME, "
        SQL &= " 	Customer.BNAME AS Company, Customer.Address, "
        SQL &= " 	Customer.City, Customer.State, Customer.Zip, "
        SQL &= " 	Customer.Email "
        SQL &= " FROM Customer "
        ' Both tests are prefix matches, so "Smi" finds "Smith, Ann" through the combined name or
        ' a business named "Smith Auto". With +, a NULL first or last name makes the combined
        ' value NULL, so such customers can match only through BNAME.
        SQL &= " WHERE (Customer.LNAME + ', ' + Customer.FNAME) LIKE '{0}%' OR Customer.BNAME LIKE '{0}%' "
        SQL = String.Format(SQL, Utilities.Parameter(SearchText))

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In Table.Rows
            Dim cust As New CustomerItem
            cust.CustomerID = r("CUST_NO")

            If Not IsDBNull(r("FNAME")) Then cust.FirstName = r("FNAME")
            If Not IsDBNull(r("LNAME")) Then cust.LastName = r("LNAME")
            If Not IsDBNull(r("Company")) Then
                ' Same name-versus-business rule as GetCustomer, so both lookups fill Company
                ' identically.
                If r("Company").ToString.Trim <> cust.LastName & ", " & cust.FirstName Then  'don't set company if company is just the person's name
                    cust.Company = r("Company")
                End If
            End If
            If Not IsDBNull(r("Address")) Then cust.Address = r("Address")
            If Not IsDBNull(r("City")) Then cust.City = r("City")
            If Not IsDBNull(r("State")) Then cust.State = r("State")
            If Not IsDBNull(r("Zip")) Then cust.Zip = r("Zip")
            If Not IsDBNull(r("Email")) Then cust.Email = r("Email")

            Customers.Add(cust)
        Next

        Return Customers
    End Function

#End Region

#Region " Customer Phone Functions "

    ''' <summary>
    ''' The caller's PhoneNumberItem is changed in place: its PhoneNumber is replaced with the
    ''' cleaned value before any check.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        ' Anything other than exactly ten characters after cleaning returns an empty list without
        ' touching the database.
        If PhoneNumber.PhoneNumber.Length <> 10 Then
            Return Customers
        End If

        Dim SQL As String = String.Empty
        SQL &= "SELECT  CUST_NO AS CustomerID "
        SQL &= "FROM CUSTOMER "
        ' A customer matches when any one of the six area-code/number slot pairs equals the split
        ' number; the same two format arguments feed every pair.
        SQL &= "WHERE (AC1 = '{0}' AND PHONE1 = '{1}')  "
        SQL &= "	OR (AC2 = '{0}' AND PHONE2 = '{1}') "
        SQL &= "	OR (AC3 = '{0}' AND PHONE3 = '{1}') "
        SQL &= "	OR (AC4 = '{0}' AND PHONE4 = '{1}') "
        SQL &= "	OR (AC5 = '{0}' AND PHONE5 = '{1}') "
        SQL &= "	OR (AC6 = '{0}' AND PHONE6 = '{1}') "

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, PhoneNumber.GetAreaCode, PhoneNumber.GetLast7(True)))
        For Each r As DataRow In Table.Rows
            ' Each matched ID is reloaded through GetCustomer to get the full record, so results
            ' come back in query row order.
            Customers.Add(GetCustomer(New CustomerItem(r("CustomerID"))))
            ' With LimitToFirstFound the list holds at most one customer even when several share
            ' the number.
            If LimitToFirstFound Then
                Exit For
            End If
        Next

        Return Customers
    End Function

    ''' <summary>
    ''' Returns the slot numbers, as strings "1" to "6", whose label in the first phonefields row
    ''' equals either mobile-title setting; for example Phone3 equal to sMobileTitle1 yields "3". A
    ''' slot equal to both settings is added twice, and Nothing is returned when phonefields has no
    ''' rows.
    ''' </summary>
    Private Function PhoneDescToFieldNumber() As List(Of String)
        Dim SQL As String = "select * from phonefields"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Table.Rows.Count > 0 Then
            Dim fields As New List(Of String)
            For i As Integer = 1 To 6
                If ShopManagement.Instance.Settings("BOT.MessageManager.sMobileTitle1") = Table.Rows(0)("Phone" & i) Then fields.Add(i.ToString)
                If ShopManagement.Instance.Settings("BOT.MessageManager.sMobileTitle2") = Table.Rows(0)("Phone" & i) Then fields.Add(i.ToString)
            Next
            Return fields
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim phones As New List(Of PhoneNumberItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT Customer.AC1, Customer.PHONE1, Customer.EXT1, PhoneFields.PHONE1 AS PDesc1, "
        SQL &= "        Customer.AC2, Customer.PHONE2, Customer.EXT2, PhoneFields.PHONE2 AS PDesc2, "
        SQL &= "        Customer.AC3, Customer.PHONE3, Customer.EXT3, PhoneFields.PHONE3 AS PDesc3, "
        SQL &= "        Customer.AC4, Customer.PHONE4, Customer.EXT4, PhoneFields.PHONE4 AS PDesc4, "
        SQL &= "        Customer.AC5, Customer.PHONE5, Customer.EXT5, PhoneFields.PHONE5 AS PDesc5, "
        SQL &= "        Customer.AC6, Customer.PHONE6, Customer.EXT6, PhoneFields.PHONE6 AS PDesc6 "
        ' Customer and PhoneFields are listed without a join condition, so every customer row is
        ' paired with each PhoneFields row; only the first result row is read below.
        SQL &= " FROM Customer, PhoneFields "
        SQL &= " WHERE Customer.CUST_NO = '{0}' "

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Customer.CustomerID, "'", "''")))
        If Table.Rows.Count > 0 Then
            Dim r As DataRow = Table.Rows(0)
            For i As Integer = 1 To 6
                ' A slot is skipped unless its label, area code and number are all present; the
                ' extension stays optional.
                If Not IsDBNull(r("PDesc" & i.ToString)) AndAlso Not IsDBNull(r("AC" & i.ToString)) AndAlso Not IsDBNull(r("PHONE" & i.ToString)) Then
                    Dim phone As New PhoneNumberItem
                    ' PhoneID records which of the six slots the number came from.
                    phone.PhoneID = i.ToString
                    phone.PhoneType = r("PDesc" & i.ToString)
                    If Not IsDBNull(r("EXT" & i.ToString)) Then phone.Extension = r("EXT" & i.ToString)
                    ' Area code and number are concatenated before cleaning, so area code 555 with
                    ' number 123-4567 becomes 5551234567.
                    phone.PhoneNumber = Utilities.RemoveNonNumeric(r("AC" & i.ToString) & r("PHONE" & i.ToString))
                    ' The first mobile title is checked first, so a label matching both settings
                    ' is flagged only as primary SMS.
                    If phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                        phone.IsPrimarySMS = True
                    ElseIf phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        phone.IsSecondarySMS = True
                    End If
                    ' Numbers that do not come to exactly ten characters are dropped, matching the
                    ' length rule in GetCustomersFromPhone.
                    If phone.PhoneNumber.Length = 10 Then phones.Add(phone)
                End If
            Next
        End If

        Return phones
    End Function

#End Region

#Region " Employee Functions "

    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)

        Dim SQL As String = String.Empty
        ' Techs get EmployeeType 1 and writers 2; both come from one sorted union so the list is
        ' ordered by name across both tables.
        SQL = "
                SELECT row_GUID AS EmployeeID, TECH_NAME AS Employee, 1 AS EmployeeType
                FROM TECH
                WHERE Inactive = 0
                UNION ALL
                SELECT row_GUID AS EmployeeID, WRITER_NAM AS Employee, 2 AS EmployeeType
                FROM WRITER
                WHERE Inactive = 0
                ORDER BY Employee
          "
        Dim Table As DataTable
        Try
            Table = _DatabaseConnection.FillDataTable(SQL)
        Catch ex As Exception
            ' Any failure of the first query triggers this retry, which drops the Inactive filter
            ' on WRITER so inactive writers are included; an exception here is not caught.
            SQL = "
                SELECT row_GUID AS EmployeeID, TECH_NAME AS Employee, 1 AS EmployeeType
                FROM TECH
                WHERE Inactive = 0
                UNION ALL
                SELECT row_GUID AS EmployeeID, WRITER_NAM AS Employee, 2 AS EmployeeType
                FROM WRITER
                ORDER BY Employee
               "
            Table = _DatabaseConnection.FillDataTable(SQL)
        End Try

        For Each r As DataRow In Table.Rows
            Dim e As New EmployeeItem
            e.LastName = Utilities.CheckDbNull(r("Employee"), String.Empty)
            ' Only one name column exists, so Name and LastName receive the same text.
            e.Name = e.LastName
            e.EmployeeID = Utilities.CheckDbNull(r("EmployeeID").ToString, String.Empty)
            e.EmployeeType = Utilities.CheckDbNull(r("EmployeeType"), 0)

            ' Rows with an empty name or ID are left out of the result.
            If e.Name <> String.Empty AndAlso e.EmployeeID <> String.Empty Then
                Employees.Add(e)
            End If
        Next

        Return Employees
    End Function

#End Region

#Region "Teamchat"

    ''' <summary>
    ''' Returns an empty TeamChatItem when no undeleted chat exists, so callers get an object rather
    ''' than Nothing.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim ti As New TeamChatItem
        Dim SQL As String = String.Empty
        ' The sender is joined against EMPLOYEE_NO and against the text form of Tech and Writer
        ' row_GUID; the nested IIF takes the first non-NULL of Employee, Tech and Writer name,
        ' falling back to an empty string.
        SQL = "
                SELECT  TOP 1  BOT_Mobile_TeamChat.TeamChatID, BOT_Mobile_TeamChat.SentFromUserID, BOT_Mobile_TeamChat.SentToUserID, BOT_Mobile_TeamChat.MessageText, BOT_Mobile_TeamChat.DateTimeStamp, 
                    IIF(Employee.BNAME  IS NULL, IIF(Tech.TECH_NAME  IS NULL, IIF(WRITER.WRITER_NAM  IS NULL, '',WRITER.WRITER_NAM),Tech.TECH_NAME),Employee.BNAME)  AS SentFromUserName
                FROM Writer RIGHT JOIN (Tech RIGHT JOIN (Employee RIGHT JOIN BOT_Mobile_TeamChat ON Employee.EMPLOYEE_NO = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Tech.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Writer.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID
                WHERE (((BOT_Mobile_TeamChat.IsDeleted)=False))
                ORDER BY BOT_Mobile_TeamChat.DateTimeStamp DESC;

        "
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Table.Rows.Count > 0 Then
            ti.TeamChatID = Table.Rows(0)("TeamChatID")
            If Utilities.CheckDbNull(Table.Rows(0)("SentFromUserID"), "").ToString <> "" Then
                ' Braces are stripped so the ID matches the bare-GUID form used for employee IDs
                ' elsewhere.
                ti.SentFromUser = New EmployeeItem(Table.Rows(0)("SentFromUserID").ToString.Replace("{", "").Replace("}", ""))
                ti.SentFromUser.Name = Utilities.CheckDbNull(Table.Rows(0)("SentFromUserName"), "")
            End If
            If Utilities.CheckDbNull(Table.Rows(0)("SentToUserID"), "").ToString <> "" Then
                ' The recipient gets only an ID; its name is not resolved by this query.
                ti.SentToUser = New EmployeeItem(Table.Rows(0)("SentToUserID").ToString.Replace("{", "").Replace("}", ""))
            End If
            ti.MessageText = Utilities.CheckDbNull(Table.Rows(0)("MessageText"), "")
            ' A NULL DateTimeStamp falls back to the current time.
            ti.DateTimeStamp = CType(Utilities.CheckDbNull(Table.Rows(0)("DateTimeStamp"), Date.Now), Date)
        End If

        Return ti
    End Function

#End Region

#Region " Recommendation Functions "

    ''' <summary>
    ''' Returns the non-NULL slot labels in slot order, so the list may hold fewer than six entries
    ''' and position no longer equals slot number; empty when PhoneFields has no rows.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim phones As New List(Of String)

        Dim SQL As String = "SELECT PHONE1, PHONE2, PHONE3, PHONE4, PHONE5, PHONE6 FROM PhoneFields "
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Table.Rows.Count > 0 Then
            Dim r As DataRow = Table.Rows(0)
            For i As Integer = 1 To 6
                If Not IsDBNull(r("PHONE" & i.ToString)) Then
                    phones.Add(r("PHONE" & i.ToString))
                End If
            Next
        End If

        Return phones
    End Function

    ''' <summary>
    ''' Shared by both GetRecommendations overloads, whose queries must return these exact column
    ''' names.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim Recommendations As New List(Of RecommendationItem)

        For Each row As DataRow In Results.Rows
            Dim rec As New RecommendationItem
            rec.RecommendationID = row("row_GUID").ToString
            If Not IsDBNull(row("CHECK_DESC")) Then rec.RecommendText = row("CHECK_DESC")
            ' DUE_DATE is cast without a NULL check, which the callers' WHERE clauses rely on: one
            ' excludes NULL dates explicitly and BETWEEN never matches NULL.
            rec.RecommendDate = CType(row("DUE_DATE"), Date)
            If Not IsDBNull(row("CATAGORY")) Then rec.CategoryID = row("CATAGORY")
            If Not IsDBNull(row("DESCRIPT")) Then rec.Category = row("DESCRIPT")
            ' Blank or whitespace-only customer and vehicle IDs skip the lookup, leaving Customer
            ' or Vehicle unset.
            If Not IsDBNull(row("Cust")) AndAlso Not String.IsNullOrWhiteSpace(row("Cust")) Then
                rec.Customer = GetCustomer(New CustomerItem(row("Cust")))
            End If
            If Not IsDBNull(row("VEH")) AndAlso Not String.IsNullOrWhiteSpace(row("VEH")) Then
                rec.Vehicle = GetVehicle(New VehicleItem(row("VEH")))
            End If
            Recommendations.Add(rec)
        Next

        Return Recommendations
    End Function

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT Due.DUE_DATE, Due.CHECK_DESC, Due.CUST, Due.VEH, "
        SQL &= "            Due.OPERATION, Due.row_GUID, "
        SQL &= "            Labor_Op.CATAGORY, Catagory.DESCRIPT "
        ' OPERATION holds the category code followed by the labour-op code, so Catagory BR and
        ' Labor_op 01 match OPERATION BR01. LEFT JOINs keep due items without a matching
        ' operation, with CATAGORY and DESCRIPT NULL.
        SQL &= " FROM (Due LEFT JOIN Labor_Op ON  Labor_Op.Catagory + Labor_Op.Labor_op = Due.OPERATION) "
        SQL &= "                   LEFT JOIN Catagory ON Catagory.Catagory = Labor_Op.Catagory "
        SQL &= " WHERE Due.VEH = '{0}' AND Due.DUE_DATE IS NOT NULL "

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(Vehicle.VehicleID, "'", "''")))

        Return ParseRecommendationsDataTable(Results)
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT Due.DUE_DATE, Due.CHECK_DESC, Due.CUST, Due.VEH, "
        SQL &= "            Due.OPERATION, Due.row_GUID, "
        SQL &= "            Labor_Op.CATAGORY, Catagory.DESCRIPT "
        SQL &= " FROM (Due LEFT JOIN Labor_Op ON  Labor_Op.Catagory + Labor_Op.Labor_op = Due.OPERATION) "
        SQL &= "                   LEFT JOIN Catagory ON Catagory.Catagory = Labor_Op.Catagory "
        ' The range covers whole days: the time parts of StartDate and EndDate are ignored and the
        ' end day runs to 23:59:59.
        SQL &= " WHERE Due.DUE_DATE BETWEEN #{0} 00:00:00# AND #{1} 23:59:59# "

        ' Dates are formatted MM/dd/yyyy with the invariant culture so the #-delimited literals
        ' don't change with the machine's regional settings.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(
            String.Format(SQL, StartDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), EndDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture)))

        Return ParseRecommendationsDataTable(Results)
    End Function

#End Region

#Region " ShopSettings "

    ''' <summary>
    ''' Only rows whose key starts with "BOT." are read, and only keys already present in
    ''' SettingsDictionary are overwritten; unknown keys are ignored. The passed dictionary itself
    ''' is updated and returned, and a key appearing twice ends with the later row's value.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim SQL As String = "SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'"
        Dim Table = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In Table.Rows
            If SettingsDictionary.ContainsKey(r("Key")) Then
                SettingsDictionary(r("Key")) = r("Value")
            End If
        Next

        Return SettingsDictionary
    End Function

#End Region

#Region " Shop Information "

    Public Overrides Function GetShop() As ShopItem
        Dim shop As New ShopItem


        Dim SQL As String = String.Empty

        SQL &= " SELECT "
        SQL &= "    -1 AS ShopNumber, StoreInfo.StoreName AS ShopName, StoreInfo.Street AS Address, "
        SQL &= "       	StoreInfo.City, StoreInfo.[State], StoreInfo.Zip AS ZipCode, "
        SQL &= "    	StoreInfo.AC1 & '-' & StoreInfo.PHONE AS Phone "
        SQL &= " FROM StoreInfo "

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Exactly one StoreInfo row is required; zero or several rows return a ShopItem with none
        ' of these fields set.
        If Table.Rows.Count = 1 Then
            Dim r As DataRow = Table.Rows(0)
            shop.Name = Utilities.CheckDbNull(r("ShopName"), String.Empty)
            shop.Address = Utilities.CheckDbNull(r("Address"), String.Empty)
            shop.City = Utilities.CheckDbNull(r("City"), String.Empty)
            shop.State = Utilities.CheckDbNull(r("State"), String.Empty)
            shop.Zip = Utilities.CheckDbNull(r("ZipCode"), String.Empty)
            shop.Phone = Utilities.CheckDbNull(r("Phone"), String.Empty)

            ' The phone is built as area code, dash, number in SQL and then cleaned, so the stored
            ' value has the dash removed.
            shop.Phone = Utilities.RemoveNonNumeric(shop.Phone)
        End If

        Return shop
    End Function

    ''' <summary>
    ''' Always returns a one-element list wrapping GetShop, even when that shop is blank.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim shops As New List(Of ShopItem)

        shops.Add(GetShop)

        Return shops
    End Function

#End Region

#Region " Shop Chat "

    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim sb As New StringBuilder
        Dim SQL As String = String.Empty
        ' Uses the same sender-name resolution as GetTeamChatMostRecent but returns every
        ' undeleted message inside the DATEADD window, oldest first.
        SQL = "
             SELECT BOT_Mobile_TeamChat.TeamChatID, 
         	     iif(Employee.BNAME  IS NULL, iif(Tech.TECH_NAME  IS NULL, iif(WRITER.WRITER_NAM  IS NULL, '',WRITER.WRITER_NAM),Tech.TECH_NAME),Employee.BNAME)  AS SentFromUserName, 
         	    BOT_Mobile_TeamChat.SentFromUserID, 
			    BOT_Mobile_TeamChat.SentToUserID, 
         	    BOT_Mobile_TeamChat.MessageText, 
         	    BOT_Mobile_TeamChat.DateTimeStamp 
             FROM Writer RIGHT JOIN (Tech RIGHT JOIN (Employee RIGHT JOIN BOT_Mobile_TeamChat ON Employee.EMPLOYEE_NO = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Tech.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Writer.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID
             WHERE IsDeleted <> True   AND DateTimeStamp >= DATEADD('w', -1, now()) 
             ORDER BY DateTimeStamp 
        "

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In Table.Rows
            ' Each row is turned into a message by TeamChatItem, whose constructor reads the
            ' columns selected above, and the messages are joined with nothing between them.
            Dim ti As New TeamChatItem(r)
            sb.Append(ti.CreateChatMessage)
        Next

        Return sb.ToString
    End Function


#End Region

End Class
