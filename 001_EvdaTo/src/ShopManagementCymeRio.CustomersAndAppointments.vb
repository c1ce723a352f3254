' Reads and writes a shop's SQL Server tables for appointments, customers, phone numbers,
' employees, team chat, service recommendations, text templates and settings, as overrides of
' ShopManagement members. Each method builds a SQL string and formats ids and dates into it with
' String.Format or concatenation. It then runs the string through the inherited
' _DatabaseConnection and maps the DataTable rows onto item objects. Both GetAppointments queries
' select the same column names, so one private parser serves them, and both GetRecommendations
' queries share the other parser in the same way. GetCustomersFromPhone calls GetCustomer once per
' matching row. GetCustomerPhones takes its column list from GetPhoneDescriptions and its SMS
' flags from Settings.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Overwrites VersionNumber in every row of BOT_DbVersion with the given number, because the
    ''' statement has no WHERE clause.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        ' Reads VersionNumber from one row. TOP 1 has no ORDER BY, so the server picks the row
        ' when more than one exists, and the Scalar result is converted to Integer on return.
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function


    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim TemplateID As Long
        ' A non-numeric id ends the call with no query, so only a parsed Long reaches the DELETE.
        ' For example, "42" deletes template 42 and "abc" deletes nothing.
        If Not Long.TryParse(inID, TemplateID) Then
            Exit Sub
        End If
        Dim SqlString As String = "DELETE FROM dbo.BOT_Text_Template WHERE TemplateID = " & TemplateID
        _DatabaseConnection.Execute(SqlString)
    End Sub

    ''' <summary>
    ''' Maps rows carrying the columns selected by both GetAppointments queries into one
    ''' AppointmentItem per row, in table order. A customer or vehicle object is attached only when
    ''' its id is present and positive, so an appointment without one leaves that property unset.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)

        Dim OutItems As New List(Of AppointmentItem)
        For Each Row As DataRow In Results.Rows
            Dim Item As New AppointmentItem
            Item.AppointmentID = Row.Item("AppointmentID")
            Dim ApptDate As Date = Row.Item("AppointmentDate")
            ' A null StartTime defaults to 08:00 on the appointment day. Only the time part of
            ' StartTime is used later, because the day always comes from AppointmentDate.
            Dim StartTime As Date = If(IsDBNull(Row.Item("StartTime")), New Date(ApptDate.Year, ApptDate.Month, ApptDate.Day, 8, 0, 0), Row.Item("StartTime"))
            ' Joins AppointmentDate's day with StartTime's hour, minute and second. For example, a
            ' StartTime of 14:30:15 yields that day at 14:30:15, and any time stored in
            ' AppointmentDate itself is discarded.
            Item.AppointmentDate = New Date(ApptDate.Year, ApptDate.Month, ApptDate.Day, StartTime.Hour, StartTime.Minute, StartTime.Second)
            ' ScheduledHours arrives as minutes divided by 60, or null when StartTime or EndTime
            ' is null, and null becomes 1 hour. Rounding to two places turns 100 minutes (1.6666…)
            ' into 1.67.
            Item.Hours = Math.Round(If(IsDBNull(Row.Item("ScheduledHours")), 1, Row.Item("ScheduledHours")), 2)
            Item.Note = CheckDbNull(Row.Item("Note"), String.Empty)
            Item.Category = CheckDbNull(Row.Item("Category"), String.Empty)

            ' AndAlso keeps the > 0 comparison from running on DBNull, and an id of 0 or below
            ' counts as no customer.
            If Not IsDBNull(Row.Item("CustomerID")) AndAlso Row.Item("CustomerID") > 0 Then
                Dim cust As New CustomerItem
                cust.CustomerID = Row.Item("CustomerID")
                cust.Company = CheckDbNull(Row.Item("Company"), String.Empty)
                cust.FirstName = CheckDbNull(Row.Item("FirstName"), String.Empty)
                cust.LastName = CheckDbNull(Row.Item("LastName"), String.Empty)
                Item.Customer = cust
            End If

            ' Uses the same null-and-positive rule as the customer id, applied to VehicleID.
            If Not IsDBNull(Row.Item("VehicleID")) AndAlso Row.Item("VehicleID") > 0 Then
                Dim veh As New VehicleItem
                veh.VehicleID = Row.Item("VehicleID")
                veh.Year = CheckDbNull(Row.Item("VehicleYear"), String.Empty)
                veh.Make = CheckDbNull(Row.Item("VehicleMake"), String.Empty)
                veh.Model = CheckDbNull(Row.Item("VehicleModel"), String.Empty)
                Item.Vehicle = veh
            End If

            OutItems.Add(Item)
        Next
        Return OutItems

    End Function

    ''' <summary>
    ''' Delegates with a fixed start date far in the past, so in effect every non-deleted
    ''' appointment of the customer is returned.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)

        ' A non-numeric id returns an empty list before any query runs, so only numeric ids are
        ' written into the WHERE clause.
        If Not IsNumeric(Customer.CustomerID) Then
            Return New List(Of AppointmentItem)
        End If

        Dim SQL As String = String.Empty
        SQL &= " SELECT AppointmentID,"
        SQL &= " 	Customer.CustomerID, Vehicle.VehicleID, "
        SQL &= " 	ISNULL(Customer.NameLast, '') AS LastName, "
        SQL &= " 	ISNULL(Customer.NameFirst, '') AS FirstName, "
        SQL &= " 	ISNULL(Customer.BusName,'') AS Company, "
        SQL &= " 	Appointment.JobName AS Note, "
        SQL &= "    Appointment.AppointmentDate, "
        SQL &= "    Appointment.StartTime, "
        SQL &= "    Appointment.EndTime, "
        ' The minute difference is cast to decimal before dividing by 60, so fractions survive.
        ' Integer division would turn 90 minutes into 1 rather than 1.5.
        SQL &= "    CAST(DateDiff(minute, Appointment.StartTime, Appointment.EndTime) AS decimal(9,2)) / 60 AS ScheduledHours, "
        SQL &= " 	Appointment.ServiceCategory AS Category, "
        SQL &= " 	ISNULL(Vehicle.Year, '') AS VehicleYear, "
        SQL &= " 	ISNULL(Vehicle.Make, '') AS VehicleMake, "
        SQL &= " 	ISNULL(Vehicle.Model, '') AS VehicleModel, "
        SQL &= " 	ISNULL(TimeOfDay,'') AS TimeOfDay "
        SQL &= "   FROM  Appointment "
        ' Outer joins keep appointments whose customer or vehicle row is missing. The selected
        ' Customer.CustomerID and Vehicle.VehicleID then come back null, and the parser attaches
        ' no object for them.
        SQL &= "   LEFT OUTER JOIN Customer ON Appointment.CustomerID = Customer.CustomerID "
        SQL &= "   LEFT OUTER JOIN Vehicle ON Appointment.VehicleID = Vehicle.VehicleID  "
        SQL &= "   WHERE Appointment.Deleted = 0 "
        SQL &= "     And AppointMent.CustomerID = {0} "
        ' The bound starts at midnight of StartDate, so appointments earlier that same day are
        ' still included.
        SQL &= "     and Appointment.AppointmentDate >= '{1} 00:00:00'  "

        ' {0} takes the id as given and {1} takes the date as yyyy-MM-dd. For example, CustomerID
        ' 15 makes the filter read CustomerID = 15.
        SQL = String.Format(SQL, Customer.CustomerID, StartDate.ToString("yyyy-MM-dd"))
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function



    ''' <summary>
    ''' Returns non-deleted appointments of all customers whose AppointmentDate falls on any day
    ''' from StartDate through EndDate. It uses the customer overload's column names so both share
    ''' ParseAppointmentsDataTable.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT AppointmentID,"
        SQL &= " 	Customer.CustomerID, Vehicle.VehicleID,"
        SQL &= " 	ISNULL(Customer.NameLast, '') AS LastName,"
        SQL &= " 	ISNULL(Customer.NameFirst, '') AS FirstName, "
        SQL &= " 	ISNULL(Customer.BusName,'') AS Company, "
        SQL &= " 	Appointment.JobName AS Note, "
        SQL &= "     Appointment.AppointmentDate, "
        SQL &= "    Appointment.StartTime, "
        SQL &= "    Appointment.EndTime, "
        SQL &= "    CAST(DateDiff(minute, Appointment.StartTime, Appointment.EndTime) AS decimal(9,2)) / 60 AS ScheduledHours, "
        SQL &= " 	Appointment.ServiceCategory AS Category,"
        SQL &= " 	ISNULL(Vehicle.Year, '') AS VehicleYear,"
        SQL &= " 	ISNULL(Vehicle.Make, '') AS VehicleMake,"
        SQL &= " 	ISNULL(Vehicle.Model, '') AS VehicleModel,"
        SQL &= " 	TimeOfDay"
        SQL &= "   FROM  Appointment "
        SQL &= "   LEFT OUTER JOIN Customer ON Appointment.CustomerID = Customer.CustomerID "
        SQL &= "   LEFT OUTER JOIN Vehicle ON Appointment.VehicleID = Vehicle.VehicleID  "
        SQL &= "   WHERE Appointment.Deleted = 0"
        ' BETWEEN is inclusive at both ends, so the range runs through 23:59:59 on EndDate.
        SQL &= "     And AppointmentDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"

        ' Both bounds keep only their date part. A StartDate later than EndDate makes BETWEEN
        ' match nothing, which gives an empty list.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    ''' <summary>
    ''' Returns one pair per ServiceCategory row, with the id first and the name second. No ORDER BY
    ''' is given, so the order is up to the server.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))

        Return _DatabaseConnection.FillKeyValuePairList( _
          "SELECT [ServiceCategoryId] ,[Name] FROM dbo.ServiceCategory")

    End Function

    ''' <summary>
    ''' The result stays Nothing unless the id is numeric and the query returns exactly one row. The
    ''' returned item copies the caller's CustomerID rather than reading it back from the table.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem

        'This Function can Return a Null !!!
        Dim OneCustomer As CustomerItem = Nothing

        If IsNumeric(Customer.CustomerID) Then

            Dim sSQL As String = String.Empty
            sSQL &= " SELECT isNull(c.NameFirst, '') AS FirstName,"
            sSQL &= " 		isNull(c.NameLast, '') AS LastName,"
            sSQL &= " 	    isNull(c.BusName, '') AS Company,"
            sSQL &= " 	    isNull(c.Address1, '') AS [Address],"
            sSQL &= " 	    isNull(c.City, '') AS City,"
            sSQL &= " 		isNull(c.State, '') AS [State],"
            ' A Zip equal to '00000-000' becomes empty, and any other value gets two leading
            ' spaces. For example, '12345' becomes '  12345', and a null Zip becomes just the two
            ' spaces.
            sSQL &= " 		case c.Zip WHEN '00000-000' THEN '' ELSE '  ' + isNull(c.Zip, '') end AS Zip,"
            sSQL &= " 		isNull(c.Email, '') AS Email"
            sSQL &= " 	FROM dbo.Customer c"
            sSQL &= " WHERE c.CustomerID = {0}"
            sSQL = String.Format(sSQL, Customer.CustomerID)

            Dim oResults As DataTable = _DatabaseConnection.FillDataTable(sSQL)

            If oResults.Rows.Count = 1 Then

                Dim row As DataRow = oResults.Rows(0)
                OneCustomer = New CustomerItem
                OneCustomer.CustomerID = Customer.CustomerID
                ' Every column is wrapped in isNull in the query, so these direct assignments
                ' never receive DBNull.
                OneCustomer.Company = row.Item("Company")
                OneCustomer.FirstName = row.Item("FirstName")
                OneCustomer.LastName = row.Item("LastName")
                OneCustomer.Address = row.Item("Address")
                OneCustomer.City = row.Item("City")
                OneCustomer.State = row.Item("State")
                OneCustomer.Zip = row.Item("Zip")
                OneCustomer.Email = row.Item("Email")

            End If

        End If

        Return OneCustomer

    End Function

    ''' <summary> Searches the database for any customers that have the phone number Phone
    ''' </summary>
    ''' <param name="Phone">The phone number as a string. Does not need formatting.</param>
    ''' <param name="LimitToFirstFound">Will limit the results to the first result.</param>
    ''' <returns>Returns a list of CustomerItems with matching phone numbers.</returns>
    '''<history>
    ''' 05/15/2017 created 
    '''</history>
    Public Overrides Function GetCustomersFromPhone(Phone As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)

        ' Only a ten-digit PhoneNumber is searched; any other length returns an empty list. The
        ' digits are laid out as (XXX) XXX-XXXX, and the query compares stored values with that
        ' exact text. For example, 5551234567 is searched as (555) 123-4567, and numbers stored in
        ' another layout do not match.
        If Phone.PhoneNumber.Length = 10 Then
            Dim Num As String
            Num = "(" & Phone.PhoneNumber.Substring(0, 3) & ") " & Phone.PhoneNumber.Substring(3, 3) & "-" & Phone.PhoneNumber.Substring(6, 4)
            Dim Sql As String = String.Empty
            Sql &= " SELECT  [CustomerID]"
            Sql &= "   FROM [dbo].[Customer]"
            Sql &= "   WHERE Phone = '{0}' OR  BusPhone = '{0}' OR Cell = '{0}'"


            ' The formatted number goes through Extensions.toParam before it fills all three
            ' quoted comparisons.
            Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Extensions.toParam(Num)))

            For Each Row As DataRow In ResultsTable.Rows
                ' Each matching id costs one more query through GetCustomer, and whatever
                ' GetCustomer returns, including Nothing, is added as is. A customer matching on
                ' several phone columns still appears once, since the query returns one row per
                ' customer.
                Results.Add(GetCustomer(New CustomerItem(Row.Item("CustomerID"))))

                ' With LimitToFirstFound the loop stops after the first row, so at most one
                ' customer is returned. No ORDER BY decides which one that is.
                If LimitToFirstFound Then
                    Exit For
                End If

            Next

        End If

        Return Results
    End Function

    ''' <summary>
    ''' Builds one PhoneNumberItem for each non-blank phone column of the customer, in the order
    ''' GetPhoneDescriptions lists the columns. A non-numeric id or an unknown customer gives an
    ''' empty list.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)

        Dim OutPhones As New List(Of PhoneNumberItem)

        If Not IsNumeric(Customer.CustomerID) Then
            Return OutPhones
        End If

        Dim SQL As String = String.Empty
        SQL &= " SELECT [Phone] ,[BusPhone] ,[Cell] ,[Pager]"
        SQL &= "   FROM dbo.Customer WHERE CustomerID = {0}"
        SQL = String.Format(SQL, Customer.CustomerID)

        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If ResultsDataTable.Rows.Count > 0 Then

            ' Each description is used as a column name on the first row, so every name
            ' GetPhoneDescriptions returns must be selected above.
            For Each PhoneDesc As String In GetPhoneDescriptions()
                ' DBNull and whitespace-only values are skipped, and AndAlso keeps
                ' IsNullOrWhiteSpace from being handed DBNull.
                If Not IsDBNull(ResultsDataTable.Rows(0).Item(PhoneDesc)) AndAlso Not String.IsNullOrWhiteSpace(ResultsDataTable.Rows(0).Item(PhoneDesc)) Then
                    Dim Ph As New PhoneNumberItem
                    ' The column name serves as both PhoneID and PhoneType, so a number from Cell
                    ' gets "Cell" for each.
                    Ph.PhoneID = PhoneDesc
                    Ph.PhoneType = PhoneDesc
                    Ph.PhoneNumber = RemoveNonNumeric(ResultsDataTable.Rows(0).Item(PhoneDesc))
                    ' The SMS flags depend on whether the column name equals either mobile-title
                    ' setting. The first comparison wins, so a name matching both settings is
                    ' marked primary only.
                    If Ph.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
                        Ph.IsPrimarySMS = True
                    ElseIf Ph.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
                        Ph.IsSecondarySMS = True
                    End If
                    OutPhones.Add(Ph)
                End If
            Next
        End If

        Return OutPhones

    End Function

    ''' <summary>
    ''' Finds customers whose "Last, First" name or business name starts with SearchText (after
    ''' Parameter), ordered by last name, first name, then business name. Unlike GetCustomer, these
    ''' items carry the CustomerID read from each row.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)

        Dim OutCustomers As New List(Of CustomerItem)

        Dim Sql As String = String.Empty
        Sql &= " DECLARE @SearchText nvarchar(255) "
        Sql &= " SET @SearchText = '{0}%' "
        Sql &= " SELECT c.CustomerID, "
        Sql &= "    isNull(c.NameFirst, '') AS FirstName, "
        Sql &= "  	isNull(c.NameLast, '') AS LastName, "
        Sql &= "  	isNull(c.BusName, '') AS Company, "
        Sql &= "  	isNull(c.Address1, '') AS [Address], "
        Sql &= "  	isNull(c.City, '') AS City, "
        Sql &= "  	isNull(c.State, '') AS [State], "
        Sql &= "  	case c.Zip WHEN '00000-000' THEN '' ELSE '  ' + isNull(c.Zip, '') end AS Zip, "
        Sql &= "  	isNull(c.Email, '') AS Email "
        Sql &= "  FROM dbo.Customer c "
        ' Under SQL Server's default null concatenation, a null NameLast or NameFirst makes the
        ' combined name null. Such customers can then match only through BusName.
        Sql &= "  WHERE (c.NameLast + ', ' + c.NameFirst LIKE @Searchtext OR c.BusName LIKE @Searchtext) "
        Sql &= "  ORDER BY C.NameLast, c.NameFirst, c.BusName "

        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Parameter(SearchText)))
        For Each Row As DataRow In ResultsDataTable.Rows
            Dim Customer As New CustomerItem
            Customer.CustomerID = Row.Item("CustomerID")
            Customer.Company = Row.Item("Company")
            Customer.FirstName = Row.Item("FirstName")
            Customer.LastName = Row.Item("LastName")
            Customer.Address = Row.Item("Address")
            Customer.City = Row.Item("City")
            Customer.State = Row.Item("State")
            Customer.Zip = Row.Item("Zip")
            Customer.Email = Row.Item("Email")

            OutCustomers.Add(Customer)
        Next

        Return OutCustomers

    End Function

    ''' <summary>
    ''' Lists employees with a positive EmployeeID and no DeletedBy value. The single Name column
    ''' fills both LastName and Name.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)

        Dim OutItems As New List(Of EmployeeItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT  [EmployeeID]"
        SQL &= "       ,[UserEmployeeID]"
        SQL &= "       ,[Name]"
        SQL &= "       ,[DeletedBy]"
        SQL &= "   FROM dbo.Employee WHERE EmployeeID > 0 AND DELETEDBy IS NULL"

        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In ResultsDataTable.Rows

            Dim item As New EmployeeItem
            item.LastName = Row.Item("Name")
            item.Name = item.LastName
            item.EmployeeID = Row.Item("EmployeeID")
            OutItems.Add(item)

        Next

        Return OutItems

    End Function

    ''' <summary>
    ''' Returns the newest non-deleted team chat row by DateTimeStamp, with the sender's name joined
    ''' from Employee. When no row exists, an empty TeamChatItem is returned rather than Nothing.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

        Dim Team As New TeamChatItem

        Dim SQL As String = String.Empty
        SQL &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, ISNULL(dbo.Employee.[Name], '') AS SentFromUserName"
        SQL &= "   FROM dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL &= "        dbo.Employee ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employee.EmployeeId"
        SQL &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SQL &= "   ORDER BY DateTimeStamp DESC"


        Dim ResultsDataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If ResultsDataTable.Rows.Count > 0 Then
            Team.TeamChatID = ResultsDataTable.Rows(0).Item("TeamChatID")

            ' The sender id is converted to text and compared with String.Empty after CheckDbNull,
            ' and an EmployeeItem is built only when they differ. An id with no Employee row still
            ' gets an item, with the empty name that ISNULL supplies.
            If CheckDbNull(ResultsDataTable.Rows(0).Item("SentFromUserID"), String.Empty).ToString <> String.Empty Then

                Team.SentFromUser = New EmployeeItem(ResultsDataTable.Rows(0).Item("SentFromUserID"))
                Team.SentFromUser.Name = CheckDbNull(ResultsDataTable.Rows(0).Item("SentFromUserName"), String.Empty)
            End If

            If CheckDbNull(ResultsDataTable.Rows(0).Item("SentToUserID"), String.Empty).ToString <> String.Empty Then
                Team.SentToUser = New EmployeeItem(ResultsDataTable.Rows(0).Item("SentToUserID"))
            End If

            Team.MessageText = CheckDbNull(ResultsDataTable.Rows(0).Item("MessageText"), String.Empty)
            ' Current time is passed as CheckDbNull's default for DateTimeStamp.
            Team.DateTimeStamp = CheckDbNull(ResultsDataTable.Rows(0).Item("DateTimeStamp"), Date.Now)
        End If


        Return Team

    End Function

    ''' <summary>
    ''' Returns the Customer column names that hold phone numbers. GetCustomerPhones reads columns
    ''' by exactly these names, so any name added here must also be selected there.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)

        Dim Results As New List(Of String)

        Dim phs() As String = {"Phone", "BusPhone", "Cell"}

        For Each ph As String In phs
            Results.Add(ph)
        Next

        Return Results

    End Function

    ''' <summary>
    ''' Maps rows from either GetRecommendations query into RecommendationItem objects, keeping the
    ''' query's date order. A customer or vehicle is attached only when its id, checked with a
    ''' CheckDbNull default of 0, is above zero.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)

        Dim OutItems As New List(Of RecommendationItem)
        For Each Row As DataRow In Results.Rows
            Dim Item As New RecommendationItem

            Item.RecommendationID = Row.Item("RecommendationID")
            Item.RecommendText = CheckDbNull(Row.Item("RecommendText"), String.Empty)
            ' RecommendDate has no null fallback, unlike the fields around it, so each row must
            ' carry a date.
            Item.RecommendDate = Row.Item("RecommendDate")
            Item.CategoryID = CheckDbNull(Row.Item("CategoryID"), String.Empty)
            Item.Category = CheckDbNull(Row.Item("Category"), String.Empty)

            If CheckDbNull(Row.Item("CustomerID"), 0) > 0 Then
                Dim cust As New CustomerItem
                cust.CustomerID = Row.Item("CustomerID")
                cust.Company = CheckDbNull(Row.Item("Company"), String.Empty)
                cust.FirstName = CheckDbNull(Row.Item("FirstName"), String.Empty)
                cust.LastName = CheckDbNull(Row.Item("LastName"), String.Empty)
                Item.Customer = cust
            End If

            If CheckDbNull(Row.Item("VehicleID"), 0) > 0 Then
                Dim veh As New VehicleItem
                veh.VehicleID = Row.Item("VehicleID")
                veh.Year = CheckDbNull(Row.Item("VehicleYear"), String.Empty)
                veh.Make = CheckDbNull(Row.Item("VehicleMake"), String.Empty)
                veh.Model = CheckDbNull(Row.Item("VehicleModel"), String.Empty)
                Item.Vehicle = veh
            End If

            OutItems.Add(Item)
        Next
        Return OutItems

    End Function

    ''' <summary>
    ''' Returns one vehicle's recommendations, oldest first. The inner joins drop any recommendation
    ''' whose vehicle or owning customer row is missing. The customer shown is the vehicle's owner.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)

        ' A non-numeric VehicleID returns an empty list without querying.
        If Not IsNumeric(Vehicle.VehicleID) Then
            Return New List(Of RecommendationItem)
        End If

        Dim sSql As String = String.Empty
        sSql &= " SELECT RecID AS RecommendationID "
        sSql &= " 		,RecommendedDate AS RecommendDate"
        sSql &= " 		,[Description] AS RecommendText"
        sSql &= " 		,R.Category AS CategoryID"
        sSql &= " 		,SC.[Name] AS Category"
        sSql &= " 		,C.CustomerID"
        sSql &= " 		,isNull(C.NameFirst, '') AS FirstName"
        sSql &= " 		,isNull(C.NameLast, '') AS LastName"
        sSql &= " 		,R.VehicleID"
        sSql &= " 		,isNull(c.BusName, '') AS Company"
        sSql &= " 		,R.VehicleID"
        sSql &= " 		,ISNULL(V.Year, '') AS VehicleYear"
        sSql &= " 		,ISNULL(V.Make, '') AS VehicleMake"
        sSql &= " 		,ISNULL(V.Model, '') AS VehicleModel"
        sSql &= " 	FROM dbo.Recommendation R"
        sSql &= " 	INNER JOIN dbo.Vehicle V on V.VehicleID = R.VehicleID"
        sSql &= " 	INNER JOIN dbo.Customer C on C.CustomerID = V.CustomerID"
        sSql &= " 	LEFT OUTER JOIN ServiceCategory SC ON SC.ServiceCategoryId = R.Category"
        sSql &= " 	WHERE R.VehicleID = {0}"
        sSql &= " 	Order By RecommendedDate"


        sSql = String.Format(sSql, Vehicle.VehicleID)

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(sSql))

    End Function


    ''' <summary>
    ''' Uses the same columns and joins as the vehicle overload but filters by RecommendedDate
    ''' across whole days. The range runs from midnight of StartDate up to 23:59:00 of EndDate.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)

        Dim sSql As String = String.Empty
        sSql &= " SELECT RecID AS RecommendationID "
        sSql &= " 		,RecommendedDate AS RecommendDate"
        sSql &= " 		,[Description] AS RecommendText"
        sSql &= " 		,R.Category AS CategoryID"
        sSql &= " 		,SC.[Name] AS Category"
        sSql &= " 		,C.CustomerID"
        sSql &= " 		,isNull(C.NameFirst, '') AS FirstName"
        sSql &= " 		,isNull(C.NameLast, '') AS LastName"
        sSql &= " 		,R.VehicleID"
        sSql &= " 		,isNull(c.BusName, '') AS Company"
        sSql &= " 		,R.VehicleID"
        sSql &= " 		,ISNULL(V.Year, '') AS VehicleYear"
        sSql &= " 		,ISNULL(V.Make, '') AS VehicleMake"
        sSql &= " 		,ISNULL(V.Model, '') AS VehicleModel"
        sSql &= " 	FROM dbo.Recommendation R"
        sSql &= " 	INNER JOIN dbo.Vehicle V on V.VehicleID = R.VehicleID"
        sSql &= " 	INNER JOIN dbo.Customer C on C.CustomerID = V.CustomerID"
        sSql &= " 	LEFT OUTER JOIN ServiceCategory SC ON SC.ServiceCategoryId = R.Category"
        sSql &= " 	WHERE RecommendedDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:00'  "
        sSql &= " 	Order By RecommendedDate"


        sSql = String.Format(sSql, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(sSql))

    End Function
    ''' <summary>
    ''' Fills only keys the caller already placed in SettingsDictionary. Each SharedSettings row
    ''' whose key starts with "BOT." replaces the value of a matching key, while unknown keys are
    ''' ignored and keys without a row keep their defaults. The same dictionary is changed in place
    ''' and returned. Row.Item("Key") finds the [key] column because DataRow column lookup falls
    ''' back to a case-insensitive match.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As System.Collections.Generic.Dictionary(Of String, Object)) As Dictionary(Of String, Object)

        Dim Rows As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM dbo.SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows

        For Each Row As DataRow In Rows
            If SettingsDictionary.ContainsKey(Row.Item("Key")) Then
                SettingsDictionary.Item(Row.Item("Key")) = Row.Item("Value")
            End If
        Next

        Return SettingsDictionary
    End Function

End Class
