' Reads and writes shop data in one SQL database through _DatabaseConnection. It covers
' appointments, shop and customer phone details, text-message logging and templates, shared BOT
' settings, team chat and employees. Most methods build SQL text, splice values in with
' String.Format (usually after Utilities.Parameter), run it with FillDataTable, Execute or Scalar,
' and copy columns into item objects; InsertTeamChat instead binds ODBC positional parameters.
' Both appointment queries feed ParseAppointmentsDataTable, so their column aliases must match the
' names that parser reads. GetCustomerPhones relies on GetPhoneDescriptions, whose strings double
' as column aliases, and on two Settings values to flag SMS phones.
Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    ''' <summary>
    ''' Turns each row into an AppointmentItem, keeping row order, and returns an empty list for an
    ''' empty table. Every alias the parser reads must be present in the row or the lookup throws.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim AppointmentList As New List(Of AppointmentItem)
        For Each AppRow As DataRow In Results.Rows
            Dim NewAppointment As AppointmentItem = New AppointmentItem
            ' Values are assigned through late binding, so the queries supply empty strings
            ' (isNull) instead of DBNull for the nullable vehicle columns this parser converts.
            NewAppointment.AppointmentID = AppRow("AppointmentID")
            NewAppointment.AppointmentDate = AppRow("AppointmentDate")
            NewAppointment.Hours = AppRow("ScheduledHours")
            NewAppointment.Note = AppRow("Note")
            NewAppointment.Category = AppRow("Category")
            ' Customer is attached only for a non-empty ID other than "0": a CustomerID of "0"
            ' leaves Customer unset, while "17" builds a CustomerItem from Company, FirstName and
            ' LastName.
            If String.IsNullOrEmpty(AppRow("CustomerID")) = False AndAlso AppRow("CustomerID") <> "0" Then
                Dim NewCustomer As New CustomerItem
                NewCustomer.CustomerID = AppRow("CustomerID")
                NewCustomer.Company = AppRow("Company")
                NewCustomer.FirstName = AppRow("FirstName")
                NewCustomer.LastName = AppRow("LastName")
                NewAppointment.Customer = NewCustomer
            End If
            ' The same rule decides whether Vehicle is set, using VehicleID and the three vehicle
            ' columns.
            If String.IsNullOrEmpty(AppRow("VehicleID")) = False AndAlso AppRow("VehicleID") <> "0" Then
                Dim NewVehicle As New VehicleItem
                NewVehicle.VehicleID = AppRow("VehicleID")
                NewVehicle.Year = AppRow("VehicleYear")
                NewVehicle.Make = AppRow("VehicleMake")
                NewVehicle.Model = AppRow("VehicleModel")
                NewAppointment.Vehicle = NewVehicle
            End If
            AppointmentList.Add(NewAppointment)
        Next
        Return AppointmentList
    End Function

    ''' <summary>
    ''' Returns appointments of every customer in the date range whose Status is anything but
    ''' 'Available'. The inner joins drop any appointment that lacks a matching customer, vehicle or
    ''' service row.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As System.Collections.Generic.List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= "select "
        SQL &= vbTab & "a.AppointmentID, "
        SQL &= vbTab & "c.ID AS CustomerID, "
        SQL &= vbTab & "v.ID AS VehicleID, "
        SQL &= vbTab & "c.Name AS Company, "
        ' The customer table supplies only Name, mapped to Company, so the name columns are empty
        ' literals that exist only because the parser reads them.
        SQL &= vbTab & "'' AS LastName, "
        SQL &= vbTab & "'' AS FirstName, "
        ' veh_year is cast to at most four characters, and isNull turns a missing year, make or
        ' model into '' for the late-bound assignments in the parser.
        SQL &= vbTab & "isNull(CONVERT(nvarchar(4), v.veh_year), '') AS VehicleYear, "
        SQL &= vbTab & "isNull(v.Make, '') AS VehicleMake, "
        SQL &= vbTab & "isNull(v.Model, '') AS VehicleModel, "
        SQL &= vbTab & "a.AppDate AS AppointmentDate, "
        ' Yields 60 for any non-zero HourSessionID and 30 otherwise, and the parser copies it
        ' unchanged into Hours; HourSessionID 5 therefore gives Hours = 60.
        SQL &= vbTab & "(CASE WHEN HourSessionID <> 0 THEN 60 ELSE 30 END) AS ScheduledHours, "
        SQL &= vbTab & "a.Notes AS Note, "
        SQL &= vbTab & "s.[Description] AS Category "
        SQL &= "FROM Appointment a "
        SQL &= "INNER JOIN Customer_Table c "
        SQL &= vbTab & "ON c.Cust_ID = a.CustomerID "
        SQL &= "INNER JOIN Vehicle v "
        SQL &= vbTab & "ON v.Vehicle_ID = a.VehicleID "
        SQL &= "INNER JOIN Services s "
        SQL &= vbTab & "ON a.ServiceID = s.ServiceID "
        ' Both bounds are formatted as yyyy-MM-dd, so the time of day in the passed Dates has no
        ' effect, and passing one day for both returns that whole day.
        SQL &= "WHERE " &
                    "a.[Status] <> 'Available' " &
                    " AND  " &
                    " a.AppDate BETWEEN " &
                    " '{0} 0:0:0' AND '{1} 23:59:59'"
        ' Any literal brace added to this SQL must be doubled, because String.Format runs over the
        ' whole statement. The range covers StartDate from midnight through 23:59:59 of EndDate.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function
    ''' <summary>
    ''' Delegates with a fixed early start date, so in effect it returns all of the customer's
    ''' scheduled appointments on or after that date.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function
    ''' <summary>
    ''' Unlike the range overload, this matches Status = 'Scheduled' exactly, filters c.ID by the
    ''' customer's ID, and has only a lower AppDate bound. That bound is midnight of StartDate
    ''' because the date is formatted without a time.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As System.Collections.Generic.List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= "select "
        SQL &= vbTab & "a.AppointmentID, "
        SQL &= vbTab & "c.ID AS CustomerID, "
        SQL &= vbTab & "v.ID AS VehicleID, "
        SQL &= vbTab & "c.Name AS Company, "
        SQL &= vbTab & "'' AS LastName, "
        SQL &= vbTab & "'' AS FirstName, "
        SQL &= vbTab & "isNull(CONVERT(nvarchar(4), v.veh_year), '') AS VehicleYear, "
        SQL &= vbTab & "isNull(v.Make, '') AS VehicleMake, "
        SQL &= vbTab & "isNull(v.Model, '') AS VehicleModel, "
        SQL &= vbTab & "a.AppDate AS AppointmentDate, "
        SQL &= vbTab & "(CASE WHEN HourSessionID <> 0 THEN 60 ELSE 30 END) AS ScheduledHours, "
        SQL &= vbTab & "a.Notes AS Note, "
        SQL &= vbTab & "s.[Description] AS Category "
        SQL &= "FROM Appointment a "
        SQL &= "INNER JOIN Customer_Table c "
        SQL &= vbTab & "ON c.Cust_ID = a.CustomerID "
        SQL &= "INNER JOIN Vehicle v "
        SQL &= vbTab & "ON v.Vehicle_ID = a.VehicleID "
        SQL &= "INNER JOIN Services s "
        SQL &= vbTab & "ON a.ServiceID = s.ServiceID "
        SQL &= "WHERE " &
                   "a.[Status] = 'Scheduled'" &
                   " AND c.ID = '{0}' AND a.AppDate >= '{1}'"
        ' The customer ID goes through Utilities.Parameter before being spliced; the date string
        ' holds only digits and hyphens.
        SQL = String.Format(SQL, Utilities.Parameter(Customer.CustomerID), StartDate.ToString("yyyy-MM-dd"))
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Maps rows to RecommendationItem objects in row order. It tests CustomerID for presence but
    ''' reads the ID value from CustID, so any table given to it must carry both columns.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim RecommendationList As New List(Of RecommendationItem)
        For Each RecRow As DataRow In Results.Rows
            Dim NewRecommendation As RecommendationItem = New RecommendationItem
            NewRecommendation.RecommendationID = RecRow("RecommendationID")
            NewRecommendation.RecommendText = RecRow("RecommendText")
            NewRecommendation.RecommendDate = RecRow("RecommendDate")
            NewRecommendation.CategoryID = RecRow("CategoryID")
            NewRecommendation.Category = RecRow("Category")
            If String.IsNullOrEmpty(RecRow("CustomerID")) = False AndAlso RecRow("CustomerID") <> "0" Then
                Dim NewCustomer As New CustomerItem
                NewCustomer.CustomerID = RecRow("CustID")
                NewCustomer.Company = RecRow("Company")
                NewCustomer.FirstName = RecRow("FirstName")
                NewCustomer.LastName = RecRow("LastName")
                NewRecommendation.Customer = NewCustomer
            End If
            If String.IsNullOrEmpty(RecRow("VehicleID")) = False AndAlso RecRow("VehicleID") <> "0" Then
                Dim NewVehicle As New VehicleItem
                NewVehicle.VehicleID = RecRow("VehicleID")
                NewVehicle.Year = RecRow("VehicleYear")
                NewVehicle.Make = RecRow("VehicleMake")
                NewVehicle.Model = RecRow("VehicleModel")
                NewRecommendation.Vehicle = NewVehicle
            End If
            RecommendationList.Add(NewRecommendation)
        Next
        Return RecommendationList
    End Function
    ''' <summary>
    ''' Returns a new empty list for any vehicle; no query is run.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As System.Collections.Generic.List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    ''' <summary>
    ''' Likewise returns a new empty list for any date range without querying.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As System.Collections.Generic.List(Of RecommendationItem)
        Return New List(Of RecommendationItem)
    End Function

    ''' <summary>
    ''' Overwrites only keys already present in the passed dictionary, so callers seed it with
    ''' defaults. Database keys absent from the dictionary are ignored, and seeded keys with no row
    ''' keep their value. The same instance is modified and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        For Each SettingRow As DataRow In _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
            If SettingsDictionary.ContainsKey(SettingRow("Key")) Then
                SettingsDictionary(SettingRow("Key")) = SettingRow("Value")
            End If
        Next

        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Upserts in one batch. The updlock and serializable hints on the existence check hold the key
    ''' range until commit, so two concurrent calls for a new key cannot both take the insert
    ''' branch.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim SQL As String = String.Empty
        SQL = "begin tran "
        SQL &= " if exists (select * from SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        SQL &= " begin "
        SQL &= "    update SharedSettings set [value] = '{1}'"
        SQL &= "    where [key] = '{0}'"
        SQL &= " end "
        SQL &= " else "
        SQL &= " begin "
        SQL &= "    insert into SharedSettings ([key], [value]) "
        SQL &= "    values ('{0}', '{1}') "
        SQL &= " end "
        SQL &= " commit tran "
        ' Value must not be Nothing since ToString is called on it, and its single quotes are
        ' doubled, so it's becomes it''s inside the literal; the key goes through
        ' Utilities.Parameter.
        _DatabaseConnection.Execute(String.Format(SQL, Utilities.Parameter(Key), Value.ToString.Replace("'", "''")))
    End Sub
    ''' <summary>
    ''' Always False, matching GetShops, which returns exactly one shop.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    Public Overrides Function GetCategories() As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
        ' DISTINCT applies to the ID and Descr pair, so an ID listed with two descriptions yields
        ' two entries, ordered by description.
        Return _DatabaseConnection.FillKeyValuePairList("select Distinct ID, Descr FROM LineClass ORDER BY Descr")
    End Function

    ''' <summary>
    ''' Fills the ShopItem only when company_info returns exactly one row. Zero or several rows
    ''' return a ShopItem with its default values.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim newShop As New ShopItem
        Dim SQL As String = String.Empty
        SQL &= " select "
        SQL &= " 	isNull(COMPNAME, '') AS ShopName,"
        SQL &= " 	isNull([Address], '') AS [Address],"
        SQL &= " 	isNull(City, '') AS City,"
        SQL &= " 	isNull([State], '') AS [State],"
        SQL &= " 	isNull(Zip, '') AS [ZipCode],"
        SQL &= " 	isNull(Phone, '') AS [Phone]"
        SQL &= " FROM company_info"


        Dim ShopInfoCompany As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If ShopInfoCompany.Rows.Count = 1 Then
            Dim shopInfoRecord As DataRow = ShopInfoCompany.Rows(0)

            newShop.Name = Utilities.CheckDbNull(shopInfoRecord("ShopName"), String.Empty)
            newShop.Address = Utilities.CheckDbNull(shopInfoRecord("Address"), String.Empty)
            newShop.City = Utilities.CheckDbNull(shopInfoRecord("City"), String.Empty)
            newShop.State = Utilities.CheckDbNull(shopInfoRecord("State"), String.Empty)
            newShop.Zip = Utilities.CheckDbNull(shopInfoRecord("ZipCode"), String.Empty)
            newShop.Phone = Utilities.CheckDbNull(shopInfoRecord("Phone"), String.Empty)
            ' Phone is overwritten with Utilities.RemoveNonNumeric applied to the value stored on
            ' the line before.
            newShop.Phone = Utilities.RemoveNonNumeric(Utilities.CheckDbNull(newShop.Phone, String.Empty))
        End If

        Return newShop
    End Function
    ''' <summary>
    ''' Wraps GetShop in a one-element list, which holds one entry even when the company lookup
    ''' filled nothing.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim Shops As New List(Of ShopItem)
        Shops.Add(GetShop)
        Return Shops
    End Function

    ''' <summary>
    ''' These strings serve as phone types and as the column aliases selected in GetCustomerPhones.
    ''' A name added here needs a matching alias there, or the row lookup throws.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim Descriptions() As String = {"Home", "Work", "Other", "Cell", "Cell 2", "Fax"}

        Return Descriptions.ToList
    End Function
    ''' <summary>
    ''' Reads the customer row whose ID matches and makes a PhoneNumberItem for each non-blank phone
    ''' column, in GetPhoneDescriptions order. Only the first row is used, and no match returns an
    ''' empty list.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim customerPhones As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty
        SQL &= "SELECT	isNull(HOME_PHONE, '') AS [Home], "
        SQL &= "		isNull(WORK_PHONE, '') AS [Work], "
        SQL &= "		isNull(OTHE_PHONE, '') AS [Other], "
        SQL &= "		isNull(MOBI_PHONE, '') AS [Cell], "
        SQL &= "		isNull(BEEP_PHONE, '') AS [Cell 2], "
        SQL &= "		isNull(FAX_PHONE, '') AS [Fax] "
        SQL &= "FROM Customer_Table "
        SQL &= vbTab & "WHERE ID = '{0}' "
        SQL = String.Format(SQL, Utilities.Parameter(Customer.CustomerID))

        Dim CustomerInfo As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If CustomerInfo.Rows.Count > 0 Then
            For Each desc As String In GetPhoneDescriptions()
                ' isNull already maps NULL to '', and the whitespace test skips blanks too, so a
                ' Fax column holding only spaces adds no item.
                If IsDBNull(CustomerInfo.Rows(0)(desc)) = False AndAlso
                        String.IsNullOrWhiteSpace(CustomerInfo.Rows(0)(desc)) = False Then
                    Dim newPhone As New PhoneNumberItem
                    ' PhoneID and PhoneType both take the description, so an ID is a column name
                    ' such as "Cell 2", not a database key.
                    newPhone.PhoneID = desc
                    newPhone.PhoneType = desc
                    newPhone.PhoneNumber = Utilities.RemoveNonNumeric(CustomerInfo.Rows(0)(desc))
                    ' Compares the type to two configured titles to flag SMS targets. If both
                    ' settings hold the same title, only IsPrimarySMS is set because of the
                    ' ElseIf.
                    If newPhone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                        newPhone.IsPrimarySMS = True
                    ElseIf newPhone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        newPhone.IsSecondarySMS = True
                    End If
                    customerPhones.Add(newPhone)
                End If
            Next
        End If

        Return customerPhones
    End Function
    ''' <summary>
    ''' Writes one row to BOT_Text_Transaction and returns True once Execute returns. A missing
    ''' customer or empty CustomerID is replaced on the caller's TextMessage object by a
    ''' CustomerItem built from "NULL", which the insert writes as SQL NULL.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        ' {4} is the only unquoted placeholder, so it can carry either the bare keyword NULL or an
        ' ID already wrapped in quotes by the argument list.
        SQL &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"
        ' TimeSent uses the "s" format, a sortable date-time with a T separator and no offset;
        ' Direction is converted to text by TextMessageItem.DirectionToString.
        SQL = String.Format(SQL,
                            Utilities.Parameter(TextMessage.Phone),
                            Utilities.Parameter(TextMessage.Message),
                            TextMessage.TimeSent.ToString("s"),
                            TextMessageItem.DirectionToString(TextMessage.Direction),
                            If(TextMessage.Customer.CustomerID = "NULL", "NULL", "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'"),
                            TextMessage.MessageGuid,
                            Utilities.Parameter(TextMessage.ContactName),
                            Utilities.Parameter(TextMessage.MediaUrl)
                            )

        _DatabaseConnection.Execute(SQL)
        Return True
    End Function

    ''' <summary>
    ''' Saves only the Notes column; other AppointmentItem fields are not written. The ID is passed
    ''' first to fill {0}, although {1} appears first in the text.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim SQL As String = "UPDATE Appointment SET [Notes] = '{1}'  WHERE AppointmentID  = '{0}'"
        SQL = String.Format(SQL,
                            Utilities.Parameter(Appointment.AppointmentID),
                            Utilities.Parameter(Appointment.Note)
                            )
        _DatabaseConnection.Execute(SQL)
    End Sub
    ''' <summary>
    ''' Returns every template row with TemplateID converted to a string; without ORDER BY the order
    ''' is whatever the database returns.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim TemplateItems As New List(Of TitleDescriptionItem)
        Dim SQL As String = "SELECT * FROM BOT_Text_Template  "
        Dim templates As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Template As DataRow In templates.rows
            Dim newTitleDescItem As New TitleDescriptionItem(Template("TemplateID").tostring, Template("TemplateName"), Template("TemplateMessage"))
            TemplateItems.add(newTitleDescItem)
        Next
        Return TemplateItems
    End Function
    ''' <summary>
    ''' Returns Nothing when no template matches. TemplateID is ByRef but never assigned here, so
    ''' the caller's variable stays unchanged.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim TitleDescItem As TitleDescriptionItem = Nothing
        Dim SQL As String = "select * from BOT_Text_Template where templateid = '" & Utilities.Parameter(TemplateID) & "'"
        Dim templates As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If templates.Rows.Count > 0 Then
            TitleDescItem = New TitleDescriptionItem(templates.Rows(0)("TemplateID"),
                                                                templates.Rows(0)("TemplateName"),
                                                                templates.Rows(0)("TemplateMessage")
                                                                )
        End If
        Return TitleDescItem
    End Function

    ''' <summary>
    ''' Inserts the template and, in the same batch, returns SCOPE_IDENTITY. That is the identity
    ''' generated in this scope, not one made by a trigger, and it is converted to Integer on
    ''' return.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL &= " SELECT SCOPE_IDENTITY(); "
        SQL = String.Format(SQL,
                           Utilities.Parameter(TextTemplate.Title),
                           Utilities.Parameter(TextTemplate.Description)
                               )
        Return _DatabaseConnection.Scalar(SQL)
    End Function
    ''' <summary>
    ''' The ID is passed first to fill {0}, which appears last in the WHERE clause; title and
    ''' description fill {1} and {2}.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE [BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = '{1}' "
        SQL &= "       ,[TemplateMessage] = '{2}' "
        SQL &= "  WHERE [TemplateID] = '{0}'"
        SQL = String.Format(SQL,
                           Utilities.Parameter(TextTemplate.ID),
                           Utilities.Parameter(TextTemplate.Title),
                           Utilities.Parameter(TextTemplate.Description)
                               )
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        ' A TemplateID that matches nothing deletes no rows.
        Dim SQL As String = "DELETE FROM BOT_Text_Template WHERE TemplateID = '" & Utilities.Parameter(inID) & "'"
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Returns HTML built by appending each message's CreateChatMessage output, oldest first, for
    ''' messages stamped within one week of the server's current time.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        Dim SQLTeamChat As String = String.Empty
        'If the ChattingWithEmployee is Nothing, then we are including the Company messages (SentToUserID IS NULL)
        If ChattingWithEmployee Is Nothing Then
            SQLTeamChat &= "                                  SELECT    emp.EMP_NAME AS SentFromUserName,"
            SQLTeamChat &= "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQLTeamChat &= "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQLTeamChat &= "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQLTeamChat &= "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQLTeamChat &= "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            SQLTeamChat &= "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQLTeamChat &= "                                                              emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
            ' IsDeleted <> 1 also excludes rows where IsDeleted is NULL, because a comparison with
            ' NULL is not true.
            SQLTeamChat &= "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SQLTeamChat &= "                                                        AND SentToUserID IS NULL"
            SQLTeamChat &= "                                            ORDER BY DateTimeStamp"
        Else
            ' The IDs are held in varchar(3) variables, so only up to three characters of each
            ' employee ID take part in the comparison.
            SQLTeamChat &= " 			                   DECLARE @CurrentUserID varchar(3)"
            SQLTeamChat &= "                                DECLARE @ChattingWithUserID varchar(3)"
            SQLTeamChat &= "                                SET @CurrentUserID = '{0}'"
            SQLTeamChat &= "                                SET @ChattingWithUserID = '{1}'"
            SQLTeamChat &= "                                  SELECT    emp.EMP_NAME AS SentFromUserName,"
            SQLTeamChat &= "                                      ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQLTeamChat &= "                                      ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQLTeamChat &= "                                      ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQLTeamChat &= "                                      CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQLTeamChat &= "                                      BOT_Mobile_TeamChat.DateTimeStamp"
            SQLTeamChat &= "                                  FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQLTeamChat &= "                                                              emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
            SQLTeamChat &= "                                  WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SQLTeamChat &= "                                              AND ("
            ' Matches both directions of the two-person conversation; company messages with a NULL
            ' SentToUserID are left out of this branch.
            SQLTeamChat &= "                                                      (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SQLTeamChat &= "                                                          OR"
            SQLTeamChat &= "                                                       (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SQLTeamChat &= "                                              )"
            SQLTeamChat &= "                                  ORDER BY DateTimeStamp"
            ' Only this branch goes through String.Format; the company query has no placeholders
            ' and runs as written.
            SQLTeamChat = String.Format(SQLTeamChat, Utilities.Parameter(CurrentUser.EmployeeID), Utilities.Parameter(ChattingWithEmployee.EmployeeID))
        End If

        Dim sb As New Text.StringBuilder
        Dim TeamChatTable As DataTable = _DatabaseConnection.FillDataTable(SQLTeamChat)
        'Create the string of HTML
        For Each TeamRow As DataRow In TeamChatTable.Rows
            Dim Item As New TeamChatItem(TeamRow)
            sb.Append(Item.CreateChatMessage)
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the newest non-deleted message from any conversation, company messages included. An
    ''' empty result returns a TeamChatItem left at its defaults.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim TeamChatItem As New TeamChatItem
        Dim SQl As String = String.Empty
        SQl &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, emp.emp_NAME AS SentFromUserName"
        SQl &= "             FROM             BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQl &= "                                       emp ON BOT_Mobile_TeamChat.SentFromUserID = emp.EmpID"
        SQl &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SQl &= "             ORDER BY DateTimeStamp DESC"
        Dim TeamChat As DataTable = _DatabaseConnection.FillDataTable(SQl)
        If TeamChat.rows.count > 0 Then
            TeamChatItem.TeamChatID = TeamChat.rows(0)("TeamChatID")
            If Utilities.CheckDbNull(TeamChat.rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                TeamChatItem.SentFromUser = New EmployeeItem(TeamChat.rows(0)("SentFromUserID").tostring)
                TeamChatItem.SentFromUser.Name = Utilities.CheckDbNull(TeamChat.rows(0)("SentFromUserName"), String.Empty)
            End If
            ' SentToUser is set only when the column has a value, so a company-wide message leaves
            ' it as Nothing.
            If Utilities.CheckDbNull(TeamChat.rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
                TeamChatItem.SentToUser = New EmployeeItem(TeamChat.rows(0)("SentToUserID"))
            End If
            TeamChatItem.MessageText = Utilities.CheckDbNull(TeamChat.rows(0)("MessageText"), String.Empty)
            TeamChatItem.DateTimeStamp = Utilities.CheckDbNull(TeamChat.rows(0)("DateTimeStamp"), Date.Now)
        End If
        Return TeamChatItem

    End Function
    ''' <summary>
    ''' ODBC binds ? markers by position, so the parameter names are ignored and the order of the
    ''' AddWithValue calls must match the column list. DateTimeStamp comes from the server's
    ''' GETDATE, and SentFromUser must not be Nothing.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim sqlInsert As String = String.Empty
        sqlInsert &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        sqlInsert &= "      VALUES  (?, ?, ?, GETDATE())"
        Dim cmd As New System.Data.Odbc.OdbcCommand(sqlInsert)
        cmd.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        ' A missing recipient is stored as NULL, which GetTeamChat treats as a company-wide
        ' message.
        cmd.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        cmd.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(cmd)
    End Sub
    ''' <summary>
    ''' Lists employees with EMP_CODE standing in for a missing EMP_Name. The order follows
    ''' EMP_NAME, so on SQL Server employees without a name sort first.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)
        Dim sql As String = String.Empty
        sql &= "             SELECT COALESCE(EMP_Name,EMP_CODE) AS EmployeeName, EmpID AS EmployeeID FROM EMP ORDER BY EMP_NAME"

        Dim results = _DatabaseConnection.FillDataTable(sql)
        For Each employeeRow As DataRow In results.Rows
            Dim EmployeeItem As New EmployeeItem
            EmployeeItem.Name = employeeRow("EmployeeName")
            EmployeeItem.EmployeeID = employeeRow("EmployeeID")
            Employees.Add(EmployeeItem)
        Next
        Return Employees
    End Function

End Class
