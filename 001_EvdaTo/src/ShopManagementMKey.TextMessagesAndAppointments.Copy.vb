' Reads and writes shop data for one database: appointments, settings, shop details, customer
' phones, text-message logs, text templates, team chat and employees. Each method builds SQL text,
' runs it through _DatabaseConnection, and maps the DataTable rows it gets back into item objects.
' Both appointment queries return the same column set, so ParseAppointmentsDataTable can map the
' results of either one. Most values are placed into the SQL with String.Format after single
' quotes are doubled. The template update and the team-chat insert use positional ODBC parameters
' instead. Settings live in SharedSettings under keys that start with "BOT.", and
' GetCustomerPhones reads two of those keys through Settings to flag SMS numbers.
Imports System.Text
Imports System.Data.Common
Imports System.IO
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

#Region " Appointments "

    ''' <summary>
    ''' Maps each row to an AppointmentItem. The row must carry every column that both
    ''' GetAppointments queries select, and each column read here must be non-null for the CStr,
    ''' CDate and CDec casts to succeed. The vehicle columns already arrive as '' instead of NULL
    ''' because the queries wrap them in isNull.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(ByVal Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)

        For Each Row As DataRow In Results.Rows

            Dim Appointment As New AppointmentItem

            ' //Appointment ID and Date
            Appointment.AppointmentID = CStr(Row("AppointmentID"))
            Appointment.AppointmentDate = CDate(Row("AppointmentDate"))
            ' ScheduledHours holds the 60 or 30 chosen by the CASE in the query, converted to
            ' Decimal.
            Appointment.Hours = CDec(Row("ScheduledHours"))

            Appointment.Note = CStr(Row("Note"))
            Appointment.Category = CStr(Row("Category"))

            ' //Customer Info
            If Not String.IsNullOrEmpty(CStr(Row("CustomerID"))) AndAlso (Row("CustomerID") <> "0") Then
                ' A customer is attached only when CustomerID is non-empty and not "0". Otherwise
                ' Appointment.Customer keeps whatever default AppointmentItem gives it.
                Dim Customer As New CustomerItem
                Customer.CustomerID = CStr(Row("CustomerID"))
                Customer.Company = CStr(Row("Company"))
                ' Both queries select '' for FirstName and LastName, so for this database the
                ' customer's name arrives only through Company.
                Customer.FirstName = CStr(Row("FirstName"))
                Customer.LastName = CStr(Row("LastName"))
                Appointment.Customer = Customer
            End If

            ' //[VehicleInfo]
            If Not String.IsNullOrEmpty(CStr(Row("VehicleID"))) AndAlso Row("VehicleID") <> "0" Then
                ' Uses the same rule as the customer: a vehicle is built only for a non-empty
                ' VehicleID other than "0".
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = CStr(Row("VehicleID"))
                Vehicle.Year = CStr(Row("VehicleYear"))
                Vehicle.Make = CStr(Row("VehicleMake"))
                Vehicle.Model = CStr(Row("VehicleModel"))
                Appointment.Vehicle = Vehicle
            End If

            ' Every row produces one appointment, even if it has no customer or vehicle attached.
            Appointments.Add(Appointment)
        Next

        Return Appointments
    End Function

    ''' <summary>
    ''' Because the joins are INNER, an appointment that lacks a matching customer, vehicle or
    ''' service row is left out of the result.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim query_string As String = String.Empty
        query_string &= "select "
        query_string &= vbTab & "a.AppointmentID, "
        query_string &= vbTab & "c.ID AS CustomerID, "
        query_string &= vbTab & "v.ID AS VehicleID, "
        query_string &= vbTab & "c.Name AS Company, "
        query_string &= vbTab & "'' AS LastName, "
        query_string &= vbTab & "'' AS FirstName, "
        ' veh_year is turned into text of at most four characters, and a NULL year becomes ''.
        query_string &= vbTab & "isNull(CONVERT(nvarchar(4), v.veh_year), '') AS VehicleYear, "
        query_string &= vbTab & "isNull(v.Make, '') AS VehicleMake, "
        query_string &= vbTab & "isNull(v.Model, '') AS VehicleModel, "
        query_string &= vbTab & "a.AppDate AS AppointmentDate, "
        ' A nonzero HourSessionID gives 60, and zero gives 30. A NULL HourSessionID also falls to
        ' 30, because the comparison is not true.
        query_string &= vbTab & "(CASE WHEN HourSessionID <> 0 THEN 60 ELSE 30 END) AS ScheduledHours, "
        query_string &= vbTab & "a.Notes AS Note, "
        ' The appointment's category is the description of its service, not a customer or vehicle
        ' field.
        query_string &= vbTab & "s.[Description] AS Category "
        query_string &= "FROM Appointment a "
        query_string &= "INNER JOIN Customer_Table c "
        ' The join matches on Cust_ID, but the ID returned as CustomerID, and filtered on by the
        ' customer overload, is c.ID.
        query_string &= vbTab & "ON c.Cust_ID = a.CustomerID "
        query_string &= "INNER JOIN Vehicle v "
        query_string &= vbTab & "ON v.Vehicle_ID = a.VehicleID "
        query_string &= "INNER JOIN Services s "
        query_string &= vbTab & "ON a.ServiceID = s.ServiceID "
        ' Dates are formatted as yyyy-MM-dd so the literals parse the same under any culture. The
        ' window runs from midnight on StartDate to 23:59:59 on EndDate. Slots with status
        ' 'Available' are left out.
        query_string &= "WHERE a.[Status] <> 'Available'  AND   a.AppDate BETWEEN  '{0} 0:0:0' AND '{1} 23:59:59'"

        ' Only the date part of each argument is used, so a StartDate and EndDate on the same day
        ' return that whole day.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(query_string, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        ' Uses 1/1/1970 as the start date, so the result is every scheduled appointment for the
        ' customer from that date onward.
        Return GetAppointments(Customer, #1/1/1970#)
    End Function

    ''' <summary>
    ''' Unlike the range overload, this query has no upper date bound and matches the customer on
    ''' c.ID.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, ByVal StartDate As Date) As List(Of AppointmentItem)
        Dim query_string As String = String.Empty
        query_string &= "select "
        query_string &= vbTab & "a.AppointmentID, "
        query_string &= vbTab & "c.ID AS CustomerID, "
        query_string &= vbTab & "v.ID AS VehicleID, "
        query_string &= vbTab & "c.Name AS Company, "
        query_string &= vbTab & "'' AS LastName, "
        query_string &= vbTab & "'' AS FirstName, "
        query_string &= vbTab & "isNull(CONVERT(nvarchar(4), v.veh_year), '') AS VehicleYear, "
        query_string &= vbTab & "isNull(v.Make, '') AS VehicleMake, "
        query_string &= vbTab & "isNull(v.Model, '') AS VehicleModel, "
        query_string &= vbTab & "a.AppDate AS AppointmentDate, "
        query_string &= vbTab & "(CASE WHEN HourSessionID <> 0 THEN 60 ELSE 30 END) AS ScheduledHours, "
        query_string &= vbTab & "a.Notes AS Note, "
        query_string &= vbTab & "s.[Description] AS Category "
        query_string &= "FROM Appointment a "
        query_string &= "INNER JOIN Customer_Table c "
        query_string &= vbTab & "ON c.Cust_ID = a.CustomerID "
        query_string &= "INNER JOIN Vehicle v "
        query_string &= vbTab & "ON v.Vehicle_ID = a.VehicleID "
        query_string &= "INNER JOIN Services s "
        query_string &= vbTab & "ON a.ServiceID = s.ServiceID "
        ' Only rows with status 'Scheduled' are kept, whereas the range query keeps every status
        ' except 'Available'. StartDate is given without a time, so the comparison starts from
        ' midnight of that day.
        query_string &= "WHERE a.[Status] = 'Scheduled' AND c.ID = '{0}' AND a.AppDate >= '{1}'"

        ' The customer ID has its quotes doubled before it goes into the literal, so an ID like
        ' 12'3 is sent as 12''3.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(query_string, Replace(Customer.CustomerID, "'", "''"), StartDate.ToString("yyyy-MM-dd"))))
    End Function

#End Region

#Region " Recommendations "

    ''' <summary>
    ''' Maps rows to RecommendationItem using the same customer and vehicle rules as the appointment
    ''' parser. The row must carry both a CustomerID column, which is tested, and a CustID column,
    ''' which is copied into the item.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(ByVal Results As DataTable) As List(Of RecommendationItem)
        Dim Recommendations As New List(Of RecommendationItem)

        For Each Row As DataRow In Results.Rows

            Dim Recommendation As New RecommendationItem

            ' //Recommendation ID and Date
            Recommendation.RecommendationID = CStr(Row("RecommendationID"))
            Recommendation.RecommendText = CStr(Row("RecommendText"))
            Recommendation.RecommendDate = CDate(Row("RecommendDate"))

            ' //Category and Group
            Recommendation.CategoryID = CStr(Row("CategoryID"))
            Recommendation.Category = CStr(Row("Category"))

            ' //Customer Info
            If Not String.IsNullOrEmpty(CStr(Row("CustomerID"))) AndAlso Row("CustomerID") <> "0" Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = CStr(Row("CustID"))
                Customer.Company = CStr(Row("Company"))
                Customer.FirstName = CStr(Row("FirstName"))
                Customer.LastName = CStr(Row("LastName"))
                Recommendation.Customer = Customer
            End If

            ' //[VehicleInfo]
            If Not String.IsNullOrEmpty(CStr(Row("VehicleID"))) AndAlso Row("VehicleID") <> "0" Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = CStr(Row("VehicleID"))
                Vehicle.Year = CStr(Row("VehicleYear"))
                Vehicle.Make = CStr(Row("VehicleMake"))
                Vehicle.Model = CStr(Row("VehicleModel"))
                Recommendation.Vehicle = Vehicle
            End If

            Recommendations.Add(Recommendation)
        Next

        Return Recommendations
    End Function

    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)

        ' Returns a new empty list without querying, so every vehicle gets zero recommendations.
        Return New List(Of RecommendationItem)
    End Function

    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)

        ' Returns a new empty list without querying, for any date range.
        Return New List(Of RecommendationItem)
    End Function

#End Region

#Region " Settings "

    ''' <summary>
    ''' Populates the list of settings. Settings function much like a configuration file.
    ''' </summary>
    ''' <param name="SettingsDictionary"></param>
    ''' <returns></returns>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)

        ' Fetches every SharedSettings row whose key starts with "BOT.". The SQL aliases are [key]
        ' and [VALUE], but the lookups below still work because a DataRow column lookup falls back
        ' to a case-insensitive match.
        Dim Results = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows

        For Each Row As DataRow In Results
            ' Only keys the caller already put in the dictionary are overwritten. Unknown database
            ' keys are ignored, and keys missing from the table keep the caller's defaults. Values
            ' are stored as the raw database Object.
            If SettingsDictionary.ContainsKey(CStr(Row("Key"))) Then
                SettingsDictionary(CStr(Row("Key"))) = Row("Value")
            End If
        Next

        ' Returns the same dictionary instance that was passed in, now updated, not a copy.
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Allows us to add and update settings with one line of code.
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    Protected Overrides Sub InsertOrUpdateSetting(ByVal Key As String, ByVal Value As Object)
        ' Performs an upsert in one transaction. The updlock,serializable hints hold a lock on the
        ' key from the existence check until commit, so two concurrent calls for the same key
        ' cannot both take the insert branch. Value must not be Nothing, because it is converted
        ' with ToString.
        Dim query_string As String = String.Empty

        query_string = "begin tran "
        query_string &= " if exists (select * from SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        query_string &= " begin "
        query_string &= "    update SharedSettings set [value] = '{1}'"
        query_string &= "    where [key] = '{0}'"
        query_string &= " end "
        query_string &= " else "
        query_string &= " begin "
        query_string &= "    insert into SharedSettings ([key], [value]) "
        query_string &= "    values ('{0}', '{1}') "
        query_string &= " end "
        query_string &= " commit tran "

        ' {0} appears three times in the template, so the escaped key is substituted into every
        ' place it occurs.
        _DatabaseConnection.Execute(String.Format(query_string, Replace(Key, "'", "''"), Value.ToString.Replace("'", "''")))
    End Sub

#End Region

#Region " Shop "

    Public Overrides Function IsMultiLocation() As Boolean
        ' Reports a single location, which matches GetShops returning exactly one shop.
        Return False
    End Function

    ''' <summary>
    ''' Retrieves a list of recommendation categories that can be used for appointments.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))

        ' Returns each distinct ID and description pair from LineClass, sorted by description.
        Return _DatabaseConnection.FillKeyValuePairList("select Distinct ID, Descr FROM LineClass ORDER BY Descr")

    End Function

    Public Overrides Function GetShop() As ShopItem

        Dim Shop As New ShopItem

        Dim query_string As String = String.Empty

        query_string &= " select "
        query_string &= " " & vbTab & "isNull(COMPNAME, '') AS ShopName,"
        query_string &= " " & vbTab & "isNull([Address], '') AS [Address],"
        query_string &= " " & vbTab & "isNull(City, '') AS City,"
        query_string &= " " & vbTab & "isNull([State], '') AS [State],"
        query_string &= " " & vbTab & "isNull(Zip, '') AS [ZipCode],"
        query_string &= " " & vbTab & "isNull(Phone, '') AS [Phone]"
        query_string &= " FROM company_info"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(query_string)

        ' Fields are filled only when company_info has exactly one row. Zero rows or several rows
        ' both return a ShopItem with its default values.
        If results.Rows.Count = 1 Then
            Dim row As DataRow

            row = results.Rows(0)
            ' The query already maps NULLs to '' with isNull, and CheckDbNull adds a second
            ' fallback to String.Empty.
            Shop.Name = CStr(CheckDbNull(row("ShopName"), String.Empty))
            Shop.Address = CStr(CheckDbNull(row("Address"), String.Empty))
            Shop.City = CStr(CheckDbNull(row("City"), String.Empty))
            Shop.State = CStr(CheckDbNull(row("State"), String.Empty))
            Shop.Zip = CStr(CheckDbNull(row("ZipCode"), String.Empty))
            Shop.Phone = CStr(CheckDbNull(row("Phone"), String.Empty))
            ' The phone number is stored only after passing through RemoveNonNumeric.
            Shop.Phone = RemoveNonNumeric(CStr(CheckDbNull(Shop.Phone, String.Empty)))
        End If

        Return Shop
    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Shops As New List(Of ShopItem)
        ' Wraps the single shop from GetShop so that callers expecting a list get one entry.
        Shops.Add(Me.GetShop())
        Return Shops
    End Function

#End Region

#Region "Customers"

    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        ' These strings serve both as phone types and as the column aliases GetCustomerPhones
        ' reads, and their order sets the order of its output. Changing one here requires the same
        ' change to the matching alias in that query.
        Dim aDesc() As String = {"Home", "Work", "Other", "Cell", "Cell 2", "Fax"}
        Return aDesc.ToList
    End Function

    ''' <summary>
    ''' Reads the phone columns of one customer row and returns one PhoneNumberItem for each
    ''' non-blank number. For example, a customer with only Home and Cell filled gets two items,
    ''' typed Home and Cell, in that order.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim PhoneNumbers As New List(Of PhoneNumberItem)

        Dim query_string As String = String.Empty

        query_string &= "SELECT" & vbTab & "isNull(HOME_PHONE, '') AS [Home], "
        query_string &= vbTab & vbTab & "isNull(WORK_PHONE, '') AS [Work], "
        query_string &= vbTab & vbTab & "isNull(OTHE_PHONE, '') AS [Other], "
        query_string &= vbTab & vbTab & "isNull(MOBI_PHONE, '') AS [Cell], "
        query_string &= vbTab & vbTab & "isNull(BEEP_PHONE, '') AS [Cell 2], "
        query_string &= vbTab & vbTab & "isNull(FAX_PHONE, '') AS [Fax] "
        query_string &= "FROM Customer_Table "
        query_string &= vbTab & "WHERE ID = '{0}' "

        Dim results As DataTable = _DatabaseConnection.FillDataTable(String.Format(query_string, Replace(Customer.CustomerID, "'", "''")))

        ' Only the first matching row is used. If no row matches, an empty list is returned.
        If results.Rows.Count > 0 Then
            For Each sDescription As String In GetPhoneDescriptions()
                ' Because the query turns NULLs into '', the whitespace check is what actually
                ' drops empty numbers.
                If Not IsDBNull(results.Rows(0).Item(sDescription)) AndAlso Not String.IsNullOrWhiteSpace(CStr(results.Rows(0).Item(sDescription))) Then
                    Dim NewPhoneNumber As New PhoneNumberItem
                    ' PhoneID and PhoneType are both set to the description, so for example "Cell"
                    ' identifies the number as well as naming its type.
                    NewPhoneNumber.PhoneID = sDescription
                    NewPhoneNumber.PhoneType = sDescription
                    NewPhoneNumber.PhoneNumber = RemoveNonNumeric(CStr(results.Rows(0).Item(sDescription)))
                    ' The phone type is compared with two configured mobile titles. Because of the
                    ' ElseIf, a number can be flagged primary or secondary SMS, but never both.
                    If NewPhoneNumber.PhoneType = Settings.Item("BOT.MessageManager.sMobileTitle1") Then
                        NewPhoneNumber.IsPrimarySMS = True
                    ElseIf NewPhoneNumber.PhoneType = Settings.Item("BOT.MessageManager.sMobileTitle2") Then
                        NewPhoneNumber.IsSecondarySMS = True
                    End If
                    PhoneNumbers.Add(NewPhoneNumber)
                End If
            Next
        End If

        Return PhoneNumbers
    End Function

#End Region


    Public Overrides Function InsertTextMessageTransaction(ByVal TextMessage As TextMessageItem) As Boolean
        ' A missing customer, or one with an empty ID, is replaced on the caller's TextMessage
        ' object by a CustomerItem whose ID is the text "NULL".
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then TextMessage.Customer = New CustomerItem("NULL")

        ' insert into text table
        Dim sSql As String = String.Empty
        sSql &= " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        sSql &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"
        ' The "NULL" ID becomes a bare SQL NULL. Any other ID is quoted with its quotes doubled.
        ' This is why {4} has no quotes around it in the VALUES template.
        Dim CustomerIDValue As String = If(TextMessage.Customer.CustomerID = "NULL", "NULL", "'" & Replace(TextMessage.Customer.CustomerID, "'", "''") & "'")
        ' The "s" format writes TimeSent as a sortable yyyy-MM-ddTHH:mm:ss string with no time
        ' zone.
        sSql = String.Format(sSql,
                             Parameter(TextMessage.Phone),
                             Parameter(TextMessage.Message),
                             TextMessage.TimeSent.ToString("s"),
                             TextMessageItem.DirectionToString(TextMessage.Direction),
                             CustomerIDValue,
                             TextMessage.MessageGuid,
                             Parameter(TextMessage.ContactName),
                             Parameter(TextMessage.MediaUrl))
        _DatabaseConnection.Execute(sSql)

        ' Returns True whenever Execute returns without throwing.
        Return True
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        ' Only the Notes column is updated, and every other appointment field is ignored. In this
        ' template {1} is the note and {0} is the ID.
        Dim sSql As String = "UPDATE Appointment SET [Notes] = '{1}'  WHERE AppointmentID  = '{0}'"
        sSql = String.Format(sSql, Replace(Appointment.AppointmentID, "'", "''"), Parameter(Appointment.Note))
        _DatabaseConnection.Execute(sSql)
    End Sub


#Region "Text Templates"

    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim TextMessateTemplates As New List(Of TitleDescriptionItem)
        Dim sSql As String = "SELECT * FROM BOT_Text_Template  "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSql)

        For Each dr As DataRow In dt.Rows
            ' TemplateID is read with ToString, so a numeric column works. Name and message are
            ' read with CStr and must be non-null.
            Dim ttItem As New TitleDescriptionItem(dr("TemplateID").ToString(), CStr(dr("TemplateName")), CStr(dr("TemplateMessage")))
            TextMessateTemplates.Add(ttItem)
        Next
        Return TextMessateTemplates
    End Function
    ''' <summary>
    ''' Created to inject the template into the message from the messageview 
    ''' </summary>
    ''' <param name="TemplateID"></param>
    ''' <returns></returns>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        ' Returns Nothing when no template has the given ID. TemplateID is passed ByRef but is not
        ' changed here.
        Dim ttItem As TitleDescriptionItem = Nothing
        Dim sSql As String = "select * from BOT_Text_Template where templateid = '" & Replace(TemplateID, "'", "''") & "'"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSql)

        If dt.Rows.Count > 0 Then
            ttItem = New TitleDescriptionItem(CStr(dt.Rows(0)("TemplateID")), CStr(dt.Rows(0)("TemplateName")), CStr(dt.Rows(0)("TemplateMessage")))
        End If

        Return ttItem
    End Function
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer

        Dim sqlQueryInsert As String = String.Empty

        sqlQueryInsert &= " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        sqlQueryInsert &= " VALUES('{0}', '{1}') "
        ' Running SCOPE_IDENTITY in the same batch returns the identity created by this insert,
        ' not one from another session. Scalar's result is converted with CInt, so an identity of
        ' 42 comes back as 42.
        sqlQueryInsert &= " SELECT SCOPE_IDENTITY(); "
        sqlQueryInsert = String.Format(sqlQueryInsert, Parameter(TextTemplate.Title), Parameter(TextTemplate.Description))

        Return CInt(_DatabaseConnection.Scalar(sqlQueryInsert))

    End Function

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim sqlQuery As String = String.Empty

        sqlQuery &= " UPDATE [BOT_Text_Template]"
        sqlQuery &= "    SET [TemplateName] = ? "
        sqlQuery &= "       ,[TemplateMessage] = ? "
        sqlQuery &= "  WHERE [TemplateID] = ?"

        ' ODBC matches ? markers by position and ignores the parameter names. The parameters must
        ' therefore be added in the same order as the markers: title, message, ID.
        Dim query As New OdbcCommand(sqlQuery)
        query.Parameters.AddWithValue("@TemplateName", TextTemplate.Title)
        query.Parameters.AddWithValue("@TemplateMessage", TextTemplate.Description)
        query.Parameters.AddWithValue("@TemplateID", TextTemplate.ID)

        _DatabaseConnection.Execute(query)
    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim sqlQuery As String = String.Empty

        ' Deleting an ID that does not exist affects no rows and raises nothing in this method.
        sqlQuery = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Replace(inID, "'", "''") & "'"

        _DatabaseConnection.Execute(sqlQuery)
    End Sub

#End Region

#Region " TEAM CHAT "

    ''' <summary>
    ''' Returns rendered chat markup for the last seven days, oldest first, or an empty string if
    ''' there are no messages. When ChattingWithEmployee is Nothing, the result is the group chat,
    ''' meaning messages with no recipient. Otherwise it is the two-way conversation between the two
    ''' employees. Each row is turned into markup by TeamChatItem.CreateChatMessage.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim query_string As String = String.Empty
        If ChattingWithEmployee Is Nothing Then
            query_string &= "                                  SELECT    emp.EMP_NAME AS SentFromUserName,"
            query_string &= "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            query_string &= "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            query_string &= "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            ' Style 100 formats the timestamp as month, day, year and a 12-hour time with AM or
            ' PM, for display.
            query_string &= "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            query_string &= "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            query_string &= "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            query_string &= "                                                              emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
            ' A row whose IsDeleted is NULL is excluded as well, because NULL <> 1 is not true.
            query_string &= "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            query_string &= "                                                        AND SentToUserID IS NULL"
            query_string &= "                                            ORDER BY DateTimeStamp"
        Else
            ' Both user IDs are held in varchar(3), so only their first three characters take part
            ' in matching.
            query_string &= " " & vbTab & vbTab & vbTab & "                   DECLARE @CurrentUserID varchar(3)"
            query_string &= "                                DECLARE @ChattingWithUserID varchar(3)"
            query_string &= "                                SET @CurrentUserID = '{0}'"
            query_string &= "                                SET @ChattingWithUserID = '{1}'"
            query_string &= "                                  SELECT    emp.EMP_NAME AS SentFromUserName,"
            query_string &= "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            query_string &= "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            query_string &= "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            query_string &= "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            query_string &= "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            query_string &= "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            query_string &= "                                                              emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
            query_string &= "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            query_string &= "                                              AND ("
            query_string &= "                                                      (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            query_string &= "                                                          OR"
            query_string &= "                                                       (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            query_string &= "                                              )"
            query_string &= "                                  ORDER BY DateTimeStamp"
            ' String.Format is applied only in this branch, because the group query has no
            ' placeholders.
            query_string = String.Format(query_string, Replace(CurrentUser.EmployeeID, "'", "''"), Replace(ChattingWithEmployee.EmployeeID, "'", "''"))
        End If

        Dim ChatCodeBuilder As New System.Text.StringBuilder

        'Pass the query into the database connection object.
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(query_string)
        For Each Row As DataRow In tbl.Rows
            Dim Item As New TeamChatItem(Row)
            ChatCodeBuilder.Append(Item.CreateChatMessage())
        Next

        Return ChatCodeBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns the newest non-deleted message from any conversation, with no age limit. With no
    ''' rows, it returns a TeamChatItem holding its default values. This query tests IsDeleted = 0,
    ''' unlike the &lt;&gt; 1 test used in GetTeamChat.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim returnItem As New TeamChatItem
        Dim query_string As String = String.Empty

        query_string &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, emp.emp_NAME AS SentFromUserName"
        query_string &= "             FROM             BOT_Mobile_TeamChat LEFT OUTER JOIN"
        query_string &= "                                       emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
        query_string &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        query_string &= "             ORDER BY DateTimeStamp DESC"

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(query_string)
        If tbl.Rows.Count > 0 Then
            returnItem.TeamChatID = CType(tbl.Rows(0)("TeamChatID"), Integer)
            ' A sender is attached only when SentFromUserID is non-null, and its name falls back
            ' to String.Empty.
            If CheckDbNull(tbl.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                returnItem.SentFromUser = New EmployeeItem(tbl.Rows(0)("SentFromUserID").ToString)
                returnItem.SentFromUser.Name = CStr(CheckDbNull(tbl.Rows(0)("SentFromUserName"), String.Empty))
            End If
            If CheckDbNull(tbl.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                returnItem.SentToUser = New EmployeeItem(CStr(tbl.Rows(0)("SentToUserID")))
            End If
            returnItem.MessageText = CStr(CheckDbNull(tbl.Rows(0)("MessageText"), String.Empty))

            ' A NULL timestamp is replaced with the local current time.
            returnItem.DateTimeStamp = CType(CheckDbNull(tbl.Rows(0)("DateTimeStamp"), Date.Now), Date)

        End If

        Return returnItem
    End Function

    Public Overrides Sub InsertTeamChat(ByVal TeamChat As TeamChatItem)
        Dim query_string As String = String.Empty

        query_string &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        query_string &= "      VALUES  (?, ?, ?, GETDATE())"

        Dim query As New OdbcCommand(query_string)
        query.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        ' When SentToUser is Nothing, DBNull is stored, which makes this a group message that
        ' GetTeamChat's SentToUserID IS NULL branch will pick up. The timestamp comes from GETDATE
        ' on the server, not from the client clock. SentFromUser must be set.
        query.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, CObj(TeamChat.SentToUser.EmployeeID), DBNull.Value))
        query.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(query)
    End Sub

    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim EmployeeList As New List(Of EmployeeItem)

        Dim query_string As String = String.Empty

        ' The employee name falls back to EMP_CODE when EMP_Name is NULL. Ordering is by EMP_NAME,
        ' so on SQL Server employees with no name sort first.
        query_string &= "             SELECT COALESCE(EMP_Name,EMP_CODE) AS EmployeeName, EmpID AS EmployeeID FROM EMP ORDER BY EMP_NAME"

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(query_string)

        For Each Row As DataRow In tbl.Rows
            Dim EmployeeItem As New EmployeeItem
            EmployeeItem.Name = CType(Row("EmployeeName"), String)
            EmployeeItem.EmployeeID = CType(Row("EmployeeID"), String)
            EmployeeList.Add(EmployeeItem)
        Next

        Return EmployeeList

    End Function

#End Region

End Class
