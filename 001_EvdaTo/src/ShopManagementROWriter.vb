Imports System.Text

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement


    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)

        'If the phone number isn't a complete phone number with area code don't bother look for it
        If PhoneNumber.PhoneNumber.Length <> 10 Then Return Customers

        Dim SQL As String

        SQL = String.Empty
        SQL += "SELECT  CUST_NO AS CustomerID "
        SQL += "FROM CUSTOMER "
        SQL += "WHERE (AC1 = '{0}' AND PHONE1 = '{1}')  "
        SQL += "	OR (AC2 = '{0}' AND PHONE2 = '{1}') "
        SQL += "	OR (AC3 = '{0}' AND PHONE3 = '{1}') "
        SQL += "	OR (AC4 = '{0}' AND PHONE4 = '{1}') "
        SQL += "	OR (AC5 = '{0}' AND PHONE5 = '{1}') "
        SQL += "	OR (AC6 = '{0}' AND PHONE6 = '{1}') "

        ' The same area code and seven digits are tested against all six AC/PHONE slot pairs, so a
        ' number stored in any slot finds the customer.
        Dim Result As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, PhoneNumber.GetAreaCode(), PhoneNumber.GetLast7(True)))

        For Each Row As DataRow In Result.Rows
            Customers.Add(GetCustomer(New CustomerItem(Row.Item("CustomerID"))))
            ' There is no ORDER BY, so which customer counts as first is left to the database.
            ' Every match costs a separate GetCustomer lookup.
            If LimitToFirstFound Then Exit For
        Next

        Return Customers
    End Function

    ''' <summary>
    ''' Returns the slot numbers whose phonefields description matches either mobile title. It
    ''' returns Nothing when phonefields has no rows, but an empty list when no slot matches. A slot
    ''' matching both titles is added twice.
    ''' </summary>
    Private Function PhoneDescToFieldNumber() As List(Of String)
        Dim SQL As String = "select * from phonefields"
        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Result.Rows.Count > 0 Then
            Dim List As New List(Of String)
            For Index = 1 To 6
                If Instance.Settings.Item("BOT.MessageManager.sMobileTitle1") = Result.Rows(0).Item("Phone" & Index) Then List.Add(Index.ToString)
                If Instance.Settings.Item("BOT.MessageManager.sMobileTitle2") = Result.Rows(0).Item("Phone" & Index) Then List.Add(Index.ToString)
            Next
            Return List
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As System.Collections.Generic.List(Of PhoneNumberItem)
        Dim NumberList As New List(Of PhoneNumberItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT Customer.AC1, Customer.PHONE1, Customer.EXT1, PhoneFields.PHONE1 AS PDesc1, "
        SQL += "        Customer.AC2, Customer.PHONE2, Customer.EXT2, PhoneFields.PHONE2 AS PDesc2, "
        SQL += "        Customer.AC3, Customer.PHONE3, Customer.EXT3, PhoneFields.PHONE3 AS PDesc3, "
        SQL += "        Customer.AC4, Customer.PHONE4, Customer.EXT4, PhoneFields.PHONE4 AS PDesc4, "
        SQL += "        Customer.AC5, Customer.PHONE5, Customer.EXT5, PhoneFields.PHONE5 AS PDesc5, "
        SQL += "        Customer.AC6, Customer.PHONE6, Customer.EXT6, PhoneFields.PHONE6 AS PDesc6 "
        ' PhoneFields is cross-joined with no condition. It is expected to hold a single row of
        ' slot descriptions, and only the first result row is used.
        SQL += " FROM Customer, PhoneFields "
        SQL += " WHERE Customer.CUST_NO = '{0}' "

        Dim Result As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(Customer.CustomerID)))

        If Result.Rows.Count > 0 Then
            Dim RowData As DataRow = Result.Rows(0)
            For Index = 1 To 6
                ' A slot is skipped when its description, area code or number is null. The
                ' extension is optional.
                If Not IsDBNull(RowData.Item("PDesc" & Index.ToString)) _
                    AndAlso
                    Not IsDBNull(RowData.Item("AC" & Index.ToString)) _
                    AndAlso
                    Not IsDBNull(RowData.Item("PHONE" & Index.ToString)) Then

                    Dim LinePhoneNumber As New PhoneNumberItem
                    ' PhoneID is the slot number 1 to 6, so it maps back to the ACn/PHONEn
                    ' columns.
                    LinePhoneNumber.PhoneID = Index.ToString
                    LinePhoneNumber.PhoneType = RowData.Item("PDesc" & Index.ToString)

                    If Not IsDBNull(RowData.Item("EXT" & Index.ToString)) Then
                        LinePhoneNumber.Extension = RowData.Item("EXT" & Index.ToString)
                    End If

                    ' The area code is joined before non-digits are stripped. For example, "555"
                    ' and "123-4567" give "5551234567", which is 10 digits and is kept.
                    LinePhoneNumber.PhoneNumber = RemoveNonNumeric(RowData.Item("AC" & Index.ToString) & RowData.Item("PHONE" & Index.ToString))

                    ' A slot matching both titles counts as primary only, because the secondary
                    ' title is checked only when the first does not match.
                    If LinePhoneNumber.PhoneType = Settings.Item("BOT.MessageManager.sMobileTitle1") Then
                        LinePhoneNumber.IsPrimarySMS = True
                    ElseIf LinePhoneNumber.PhoneType = Settings.Item("BOT.MessageManager.sMobileTitle2") Then
                        LinePhoneNumber.IsSecondarySMS = True
                    End If

                    'Only add the phone number if it appears to have an area code
                    If LinePhoneNumber.PhoneNumber.Length = 10 Then
                        NumberList.Add(LinePhoneNumber)
                    End If
                End If
            Next
        End If
        Return NumberList
    End Function


    Public Overrides Function GetCustomers(ByVal SearchText As String) As List(Of CustomerItem)
        Dim CustomerList As New List(Of CustomerItem)
        Dim SQL As String = String.Empty

        SQL += " SELECT Customer.CUST_NO,  "
        SQL += " 	Customer.FNAME, Customer.LNAME, "
        SQL += " 	Customer.BNAME AS Company, Customer.Address, "
        SQL += " 	Customer.City, Customer.State, Customer.Zip, "
        SQL += " 	Customer.Email "
        SQL += " FROM Customer "
        ' This is a prefix match on "LNAME, FNAME" or on the business name, so the search text
        ' must start with the last name to match a person.
        SQL += " WHERE (Customer.LNAME + ', ' + Customer.FNAME) LIKE '{0}%' OR Customer.BNAME LIKE '{0}%' "
        SQL = String.Format(SQL, Parameter(SearchText))

        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Result.Rows
            Dim Customer As New CustomerItem
            Customer.CustomerID = Row.Item("CUST_NO")

            If Not IsDBNull(Row.Item("FNAME")) Then Customer.FirstName = Row.Item("FNAME")
            If Not IsDBNull(Row.Item("LNAME")) Then Customer.LastName = Row.Item("LNAME")

            If Not IsDBNull(Row.Item("Company")) Then
                ' The business name is dropped when it only repeats "Last, First". Only the stored
                ' value is trimmed before the comparison.
                If Row.Item("Company").ToString.Trim <> Customer.LastName & ", " & Customer.FirstName Then
                    Customer.Company = Row.Item("Company")
                End If
            End If

            If Not IsDBNull(Row.Item("Address")) Then Customer.Address = Row.Item("Address")
            If Not IsDBNull(Row.Item("City")) Then Customer.City = Row.Item("City")
            If Not IsDBNull(Row.Item("State")) Then Customer.State = Row.Item("State")
            If Not IsDBNull(Row.Item("Zip")) Then Customer.Zip = Row.Item("Zip")
            If Not IsDBNull(Row.Item("Email")) Then Customer.Email = Row.Item("Email")

            CustomerList.Add(Customer)
        Next

        Return CustomerList
    End Function


    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        'Employee types    1 - Technician    2 - Writer    3 - User    4 - Writer and Technician
        Dim EmployeeList As New List(Of EmployeeItem)
        Dim SQL As String = String.Empty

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

        Dim Result As DataTable

        Try
            Result = _DatabaseConnection.FillDataTable(SQL)
        Catch ex As Exception
            ' This retry drops the WRITER Inactive filter, so if the first query fails for any
            ' reason, inactive writers are returned too. If this query also fails, the exception
            ' propagates to the caller.
            SQL = "
                SELECT row_GUID AS EmployeeID, TECH_NAME AS Employee, 1 AS EmployeeType
                FROM TECH
                WHERE Inactive = 0
                UNION ALL
                SELECT row_GUID AS EmployeeID, WRITER_NAM AS Employee, 2 AS EmployeeType
                FROM WRITER
                ORDER BY Employee
               "
            Result = _DatabaseConnection.FillDataTable(SQL)
        End Try

        Dim InactiveColumnExists As Boolean = False
        If Result.Columns.Contains("Inactive") Then InactiveColumnExists = True

        For Each Row As DataRow In Result.Rows
            Dim Tech As New EmployeeItem
            Tech.LastName = CheckDbNull(Row.Item("Employee"), String.Empty)
            Tech.Name = Tech.LastName 'This is not an error. For legacy reasons
            ' ToString runs before CheckDbNull, so a null GUID becomes an empty string, and the
            ' check below then drops that row.
            Tech.EmployeeID = CheckDbNull(Row.Item("EmployeeID").ToString, String.Empty)
            ' These queries only ever produce type 1 or 2. Types 3 and 4 from the list above never
            ' come from here.
            Tech.EmployeeType = CheckDbNull(Row.Item("EmployeeType"), 0)

            'Make sure the employee has a UID
            If Tech.Name <> String.Empty AndAlso Tech.EmployeeID <> String.Empty Then
                EmployeeList.Add(Tech)
            End If
        Next
        Return EmployeeList
    End Function


    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim Message As New TeamChatItem
        Dim SQL As String = String.Empty

        ' The sender's name is taken from Employee first, then Tech, then Writer, and is empty if
        ' none match. SentFromUserID is compared with EMPLOYEE_NO as is, and with the Tech and
        ' Writer GUIDs converted to text.
        SQL = "
                SELECT  TOP 1  BOT_Mobile_TeamChat.TeamChatID, BOT_Mobile_TeamChat.SentFromUserID, BOT_Mobile_TeamChat.SentToUserID, BOT_Mobile_TeamChat.MessageText, BOT_Mobile_TeamChat.DateTimeStamp, 
                    IIF(Employee.BNAME  IS NULL, IIF(Tech.TECH_NAME  IS NULL, IIF(WRITER.WRITER_NAM  IS NULL, '',WRITER.WRITER_NAM),Tech.TECH_NAME),Employee.BNAME)  AS SentFromUserName
                FROM Writer RIGHT JOIN (Tech RIGHT JOIN (Employee RIGHT JOIN BOT_Mobile_TeamChat ON Employee.EMPLOYEE_NO = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Tech.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID) ON CSTR(Writer.row_GUID) = BOT_Mobile_TeamChat.SentFromUserID
                WHERE (((BOT_Mobile_TeamChat.IsDeleted)=False))
                ORDER BY BOT_Mobile_TeamChat.DateTimeStamp DESC;

        "

        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' If no undeleted message exists, an empty TeamChatItem is returned rather than Nothing.
        ' Only the first row is read.
        If Result.Rows.Count > 0 Then
            Message.TeamChatID = Result.Rows(0).Item("TeamChatID")

            If CheckDbNull(Result.Rows(0).Item("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                ' Braces are stripped so the sender ID is held as a bare GUID.
                Message.SentFromUser = New EmployeeItem(Result.Rows(0).Item("SentFromUserID").ToString.Replace("{", "").Replace("}", ""))
                Message.SentFromUser.Name = CheckDbNull(Result.Rows(0).Item("SentFromUserName"), String.Empty)
            End If
            If CheckDbNull(Result.Rows(0).Item("SentToUserID"), String.Empty).ToString <> String.Empty Then
                Message.SentToUser = New EmployeeItem(Result.Rows(0).Item("SentToUserID").ToString.Replace("{", "").Replace("}", ""))
            End If
            Message.MessageText = CheckDbNull(Result.Rows(0).Item("MessageText"), String.Empty)
            ' A missing timestamp falls back to the current time.
            Message.DateTimeStamp = CheckDbNull(Result.Rows(0).Item("DateTimeStamp"), Date.Now)
        End If

        Return Message
    End Function

    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim PhoneDescriptions As New List(Of String)
        Dim SQL As String = "SELECT PHONE1, PHONE2, PHONE3, PHONE4, PHONE5, PHONE6 FROM PhoneFields "
        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Result.Rows.Count > 0 Then
            Dim RowData As DataRow = Result.Rows(0)
            For Index = 1 To 6
                If Not IsDBNull(RowData.Item("PHONE" & Index.ToString)) Then
                    PhoneDescriptions.Add(RowData.Item("PHONE" & Index.ToString))
                End If
            Next
        End If

        Return PhoneDescriptions
    End Function

    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim ReturnValue As New List(Of RecommendationItem)
        For Each Row As DataRow In Results.Rows
            Dim RecommendationItem As New RecommendationItem
            RecommendationItem.RecommendationID = Row.Item("row_GUID").ToString
            If Not IsDBNull(Row.Item("CHECK_DESC")) Then RecommendationItem.RecommendText = Row.Item("CHECK_DESC")
            ' DUE_DATE is read without a null check. Both queries exclude null due dates: one with
            ' IS NOT NULL, the other through BETWEEN.
            RecommendationItem.RecommendDate = Row.Item("DUE_DATE")
            If Not IsDBNull(Row.Item("CATAGORY")) Then RecommendationItem.CategoryID = Row.Item("CATAGORY")
            If Not IsDBNull(Row.Item("DESCRIPT")) Then RecommendationItem.Category = Row.Item("DESCRIPT")

            ' Every recommendation with a customer or vehicle triggers its own lookup, so n rows
            ' can cost up to 2n extra queries.
            If Not IsDBNull(Row.Item("Cust")) AndAlso Not String.IsNullOrWhiteSpace(Row.Item("Cust")) Then
                Dim Customer As CustomerItem = GetCustomer(New CustomerItem(Row.Item("Cust")))
                RecommendationItem.Customer = Customer
            End If
            If Not IsDBNull(Row.Item("VEH")) AndAlso Not String.IsNullOrWhiteSpace(Row.Item("VEH")) Then
                Dim Vehicle As VehicleItem = GetVehicle(New VehicleItem(Row.Item("VEH")))
                RecommendationItem.Vehicle = Vehicle
            End If
            ReturnValue.Add(RecommendationItem)
        Next
        Return ReturnValue
    End Function

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT Due.DUE_DATE, Due.CHECK_DESC, Due.CUST, Due.VEH, "
        SQL += "            Due.OPERATION, Due.row_GUID, "
        SQL += "            Labor_Op.CATAGORY, Catagory.DESCRIPT "
        ' Labor_Op matches when its category code followed by its op code equals Due.OPERATION.
        ' The left joins keep dues with no match, so CATAGORY and DESCRIPT may be null.
        SQL += " FROM (Due LEFT JOIN Labor_Op ON  Labor_Op.Catagory + Labor_Op.Labor_op = Due.OPERATION) "
        SQL += "                   LEFT JOIN Catagory ON Catagory.Catagory = Labor_Op.Catagory "
        SQL += " WHERE Due.VEH = '{0}' AND Due.DUE_DATE IS NOT NULL "
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(Vehicle.VehicleID))))
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT Due.DUE_DATE, Due.CHECK_DESC, Due.CUST, Due.VEH, "
        SQL += "            Due.OPERATION, Due.row_GUID, "
        SQL += "            Labor_Op.CATAGORY, Catagory.DESCRIPT "
        SQL += " FROM (Due LEFT JOIN Labor_Op ON  Labor_Op.Catagory + Labor_Op.Labor_op = Due.OPERATION) "
        SQL += "                   LEFT JOIN Catagory ON Catagory.Catagory = Labor_Op.Catagory "
        ' The range covers whole days, from midnight on StartDate through 23:59:59 on EndDate.
        ' Dates go into # literals in month/day/year order.
        SQL += " WHERE Due.DUE_DATE BETWEEN #{0} 00:00:00# AND #{1} 23:59:59# "
        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("MM/dd/yyyy"), EndDate.ToString("MM/dd/yyyy"))))
    End Function


    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        ' Only keys starting with "BOT." are read. A key is applied only when the dictionary
        ' already holds it, so unknown keys are ignored and absent keys keep their defaults. If a
        ' key repeats, the last row wins.
        Dim Rows As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each Row As DataRow In Rows
            If SettingsDictionary.ContainsKey(Row.Item("Key")) Then SettingsDictionary(Row.Item("Key")) = Row.Item("Value")
        Next
        Return SettingsDictionary
    End Function

    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem

        Dim SQL As String = String.Empty
        SQL += " SELECT "
        SQL += "    -1 AS ShopNumber, StoreInfo.StoreName AS ShopName, StoreInfo.Street AS Address, "
        SQL += "       	StoreInfo.City, StoreInfo.[State], StoreInfo.Zip AS ZipCode, "
        ' Area code and number are joined with a dash, and the dash is stripped again further
        ' down, so Phone holds digits only.
        SQL += "    	StoreInfo.AC1 & '-' & StoreInfo.PHONE AS Phone "
        SQL += " FROM StoreInfo "

        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' Fields are filled only when exactly one StoreInfo row exists. Zero or several rows
        ' return an empty ShopItem.
        If Result.Rows.Count = 1 Then
            Dim RowData As DataRow = Result.Rows(0)
            Shop.Name = CheckDbNull(RowData.Item("ShopName"), String.Empty)
            Shop.Address = CheckDbNull(RowData.Item("Address"), String.Empty)
            Shop.City = CheckDbNull(RowData.Item("City"), String.Empty)
            Shop.State = CheckDbNull(RowData.Item("State"), String.Empty)
            Shop.Zip = CheckDbNull(RowData.Item("ZipCode"), String.Empty)
            Shop.Phone = CheckDbNull(RowData.Item("Phone"), String.Empty)
            Shop.Phone = RemoveNonNumeric(Shop.Phone)
        End If

        Return Shop
    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Shops As New List(Of ShopItem)
        ' Exactly one shop is always returned, even when GetShop found no StoreInfo row.
        Shops.Add(GetShop)
        Return Shops
    End Function

    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim Conversation As New StringBuilder
        Dim SQL As String = String.Empty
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
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows
            Dim TeamChatMessage As New TeamChatItem(Row)
            Conversation.Append(TeamChatMessage.CreateChatMessage)
        Next

        Return Conversation.ToString
    End Function



    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim ReturnValue As New List(Of TextMessageItem)
        For Each Row As DataRow In Results.Rows
            Dim TextMessage As New TextMessageItem
            TextMessage.Direction = TextMessageItem.DirectionFromString(Row.Item("direction"))
            TextMessage.Phone = Row.Item("phonenum")
            TextMessage.Message = Row.Item("textmessage")
            TextMessage.TimeSent = Row.Item("TimeSent")
            ' A null CustID still yields a CustomerItem, with an empty ID, rather than Nothing.
            TextMessage.Customer = New CustomerItem(If(IsDBNull(Row.Item("CustID")), "", Row.Item("CustID").ToString))
            TextMessage.MessageGuid = If(IsDBNull(Row.Item("msgGuid")), "", Row.Item("msgGuid").ToString)
            TextMessage.ContactName = If(IsDBNull(Row.Item("CustName")), "", Row.Item("CustName").ToString)
            TextMessage.MediaUrl = If(IsDBNull(Row.Item("MediaUrl")), "", Row.Item("MediaUrl").ToString)
            ReturnValue.Add(TextMessage)
        Next

        Return ReturnValue
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        ' DISTINCT collapses fully identical rows. This query lists newest first, while the
        ' per-customer queries list oldest first.
        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        SQL = String.Format(SQL, NumberOfMessages.ToString)

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Parameter(Customer.CustomerID))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim SQL As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, Parameter(PhoneNumber.PhoneNumber))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim ReturnValue As TitleDescriptionItem
        ' A non-numeric ID returns Nothing before any query runs. The ID is then appended as a
        ' bare number.
        If Not IsNumeric(TemplateID) Then Return Nothing
        Dim SQL As String = "select * from BOT_Text_Template where templateid = " & TemplateID
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count > 0 Then
            ' TemplateMessage fills both the second and the third constructor argument.
            ReturnValue = New TitleDescriptionItem(Results.Rows(0).Item("TemplateID"), Results.Rows(0).Item("TemplateMessage"), Results.Rows(0).Item("TemplateMessage"))
            Return ReturnValue
        Else
            Return Nothing
        End If
    End Function

End Class
