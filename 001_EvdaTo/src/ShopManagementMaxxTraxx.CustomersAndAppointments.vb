' Reads and writes a shop database through the shared _DatabaseConnection. It covers customers,
' work orders, text messages, appointments, recommendations, settings and shop details, and
' overrides ShopManagement's data-access members for this schema. Each method builds SQL text with
' String.Format, runs it through FillDataTable, Scalar or Execute, and maps the rows into item
' objects. The overloads share private Parse helpers for the text message, appointment and
' recommendation row shapes. Phone and vehicle lookups first resolve a customer ID and then call
' GetCustomer, and the on-screen lookup turns a window title into an invoice ID before handing off
' to Instance.GetWorkOrder.
Imports System.Text.RegularExpressions
Imports EvdaTo.Utilities
Imports System.ServiceProcess
Imports System.Web
Imports AngleSharp
Imports System.Text.RegularExpressions.Regex

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so every row of BOT_DbVersion gets the new number.
    ''' GetBotDbVersion reads TOP 1 with no ORDER BY, so the pair only round-trips reliably while
    ''' the table holds a single row.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        ' CInt converts whatever object Scalar returns, so the stored VersionNumber must be
        ' convertible to an integer.
        Return CInt(_DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion"))
    End Function

    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        ' The query is a prefix search: @SearchText becomes the caller's text followed by %. A
        ' customer with LastName "Smith" and FirstName "Ann" forms "Smith, Ann", so "Smi" or
        ' "Smith, A" both match, and so does a CompanyName starting with "Smi". Only rows with
        ' IsActive = 1 are returned.
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @SearchText nvarchar(255)"
        SQL &= " SET @SearchText = '{0}%'"
        SQL &= " SELECT			Customers.ID AS CustomerID, "
        SQL &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
        SQL &= " 				ISNULL(Customers.LastName, '') AS LastName, "
        SQL &= " 				ISNULL(Customers.Email, '') AS Email,"
        SQL &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
        ' Address1 and Address2 are joined with a space, so an empty Address2 leaves a trailing
        ' space here, unlike GetShop, which trims its address.
        SQL &= " 				ISNULL(Customers.Address1, '') + ' ' + ISNULL(Customers.Address2, '') AS Address,"
        SQL &= " 				ISNULL(Customers.City, '') As City, "
        SQL &= " 				ISNULL(Customers.State, '') AS State,"
        SQL &= " 				ISNULL(Customers.Zip, '') AS Zip"
        SQL &= " FROM            Customers"
        ' The name concatenation is not ISNULL-wrapped, so under SQL Server's default null
        ' concatenation a customer missing either name can only be found through CompanyName.
        SQL &= " WHERE Customers.IsActive = 1 AND (Customers.LastName + ', ' + Customers.FirstName LIKE @Searchtext OR Customers.CompanyName LIKE @Searchtext)"

        ' The search text is passed through Parameter before it replaces {0} inside the quoted
        ' '{0}%' literal in the DECLARE block.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(SearchText)))
        For Each ResultRow As DataRow In Results.Rows
            Dim Customer As New CustomerItem
            ' Every text column was ISNULL-wrapped in the query, so these assignments receive
            ' strings rather than DBNull for missing values.
            Customer.CustomerID = ResultRow.Item("CustomerID")
            Customer.Company = ResultRow.Item("Company")
            Customer.FirstName = ResultRow.Item("FirstName")
            Customer.LastName = ResultRow.Item("LastName")
            Customer.Address = ResultRow.Item("Address")
            Customer.City = ResultRow.Item("City")
            Customer.State = ResultRow.Item("State")
            Customer.Zip = ResultRow.Item("Zip")
            Customer.Email = ResultRow.Item("Email")

            Customers.Add(Customer)
        Next

        Return Customers
    End Function

    ''' <summary>
    ''' Returns Nothing unless CustomerID passes IsNumeric and the query finds exactly one row. The
    ''' IsNumeric gate matters because {0} is placed unquoted in WHERE Customers.ID = {0}: "42"
    ''' yields ID = 42, while "abc" skips the query entirely. Unlike GetCustomers, there is no
    ''' IsActive filter, so inactive customers are still returned.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim MyCustomer As CustomerItem = Nothing

        If IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT			Customers.ID AS CustomerID, "
            SQL &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
            SQL &= " 				ISNULL(Customers.LastName, '') AS LastName, "

            SQL &= " 				ISNULL(Customers.Email, '') AS Email,"
            SQL &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
            SQL &= " 				ISNULL(Customers.Address1, '') + ' ' + ISNULL(Customers.Address2, '') AS Address,"
            SQL &= " 				ISNULL(Customers.City, '') As City, "
            SQL &= " 				ISNULL(Customers.State, '') AS State,"
            SQL &= " 				ISNULL(Customers.Zip, '') AS Zip"
            SQL &= " FROM            Customers"
            SQL &= " WHERE   Customers.ID = {0}"

            SQL = String.Format(SQL, Customer.CustomerID)

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Results.Rows.Count = 1 Then
                Dim Row As DataRow = Results.Rows(0)

                MyCustomer = New CustomerItem
                ' The ID is copied from the caller's item rather than the row, so the result keeps
                ' the caller's string form of the ID.
                MyCustomer.CustomerID = Customer.CustomerID
                MyCustomer.Company = Row.Item("Company")
                MyCustomer.FirstName = Row.Item("FirstName")
                MyCustomer.LastName = Row.Item("LastName")
                MyCustomer.Address = Row.Item("Address")
                MyCustomer.City = Row.Item("City")
                MyCustomer.State = Row.Item("State")
                MyCustomer.Zip = Row.Item("Zip")
                MyCustomer.Email = Row.Item("Email")
            End If
        End If

        Return MyCustomer
    End Function

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        'Try to find an Invoice number on the current screen
        Dim WorkOrder As WorkOrderItem = Nothing


        ' The trailing spaces are part of the markers, so the text cut out below starts directly
        ' at the number.
        Dim QuoteText As String = "QUOTE# "
        Dim ROText As String = "RO# "
        Dim searchString As String = String.Empty
        Dim TitleBarText As String = String.Empty
        Dim FoundMatch As Boolean = False
        'Iterate open windows to get the title of MM windows
        'Existing windws all seem to appear before new windows, so first get should be best match

        Dim WindowMatches = Win32Helper.GetOpenWindows

        ' Windows are visited in the order GetOpenWindows returns them, and the first title
        ' holding the product marker plus either number marker wins. Within one title, RO# is
        ' checked before QUOTE#. Titles with the product marker but neither number marker are
        ' skipped, and the search continues.
        For Each WindowTitle In WindowMatches
            If WindowTitle.Contains("MaxxTraxx Pro") Then
                TitleBarText = WindowTitle

                If TitleBarText.Contains(ROText) Then
                    searchString = ROText
                    FoundMatch = True
                    Exit For

                ElseIf TitleBarText.Contains(QuoteText) Then
                    searchString = QuoteText
                    FoundMatch = True
                    Exit For

                End If
            End If
        Next


        ' When no window matched, WorkOrder stays Nothing and no query runs.
        If FoundMatch Then

            Dim startPos As Integer = TitleBarText.IndexOf(searchString)

            ' Everything after the marker is kept. For a title ending "RO# 1234", startPos points
            ' at "R", and adding the four-character marker length leaves "1234". Any text
            ' following the number in the title would be kept as well and end up in the InvNum
            ' comparison.
            TitleBarText = TitleBarText.Substring(startPos + searchString.Length)


            ' The title text is compared to InvNum as a string, with single quotes doubled so an
            ' apostrophe in the title stays inside the literal. The ID found is then passed to
            ' Instance.GetWorkOrder to load the full work order.
            Dim WorkOrderID As String = _DatabaseConnection.Scalar(String.Format("SELECT TOP 1 ID FROM InvoiceHeader WHERE InvNum = '{0}'  ", TitleBarText.Replace("'", "''")))

            'Get full Customer Info
            WorkOrder = Instance.GetWorkOrder(New WorkOrderItem(WorkOrderID))
        End If

        Return WorkOrder
    End Function

    ''' <summary>
    ''' Returns an empty list unless the cleaned number has exactly 10 digits, so an 11-digit number
    ''' with a leading 1 finds nothing. The stripping step writes back into the caller's
    ''' PhoneNumberItem, so the caller sees the digits-only value afterwards.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)

        'Strip non-numerics
        PhoneNumber.PhoneNumber = RemoveNonNumeric(PhoneNumber.PhoneNumber)

        'Make sure it's 10 digits
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT			 Customers.ID"
            SQL &= " FROM            Phones INNER JOIN"
            SQL &= "                 Customers ON Phones.OwnerID = Customers.ID"
            SQL &= " WHERE			Customers.IsActive = 1  AND Phones.OwnerType = 1 "
            ' The stored Phones.Phone value has dashes, parentheses, spaces and dots removed
            ' before comparison. "(555) 123-4567" in the database therefore matches the input
            ' "5551234567". OwnerType = 1 limits the search to phone rows tied to the joined
            ' Customers rows.
            SQL &= " 				AND (REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Phones.Phone, '-', ''), '(', ''), ')', ''), ' ', ''), '.', '') = '{0}')"


            Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, toParam(PhoneNumber.PhoneNumber)))
            For Each Row As DataRow In Results.Rows
                ' Each matching ID is expanded to a full record through GetCustomer. With
                ' LimitToFirstFound set, the loop stops after the first row, and since the query
                ' has no ORDER BY, which row that is depends on the database.
                Customers.Add(GetCustomer(New CustomerItem(Row.Item("ID"))))

                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If

        Return Customers
    End Function

    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim MyCustomer As CustomerItem = Nothing

        ' A Nothing vehicle returns Nothing without touching the database. A Nothing VehicleID
        ' becomes an empty literal, which matches no vehicle.
        If Vehicle IsNot Nothing Then
            Dim sql As String = String.Empty

            sql &= " SELECT			TOP (1) Customers.ID AS CustomerID"
            sql &= " FROM            Customers INNER JOIN"
            sql &= "                 Vehicles ON Customers.ID = Vehicles.CuID"
            ' TOP (1) takes a single owner even if the join yields several rows.
            sql &= " WHERE Vehicles.ID = '{0}'"

            sql = String.Format(sql, If(Vehicle.VehicleID, "").Replace("'", "''"))

            Dim CustomerID As String = _DatabaseConnection.Scalar(sql)

            ' Both checks guard against a missing or non-numeric ID. GetCustomer repeats the
            ' numeric test before it builds its unquoted WHERE clause.
            If CustomerID IsNot Nothing AndAlso IsNumeric(CustomerID) Then
                MyCustomer = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If

        Return MyCustomer
    End Function

    ''' <summary>
    ''' The direction, phonenum, textmessage and TimeSent columns are read without DBNull checks, so
    ''' they must be non-null; CDate on DBNull throws. CustID, msgGuid, CustName and MediaUrl fall
    ''' back to empty strings. A CustomerItem is always attached, with an empty ID when the message
    ''' has no customer.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim TextMessages As New List(Of TextMessageItem)

        For Each Row As DataRow In Results.Rows
            Dim Msg As New TextMessageItem
            Msg.Direction = TextMessageItem.DirectionFromString(Row.Item("direction"))
            Msg.Phone = Row.Item("phonenum")
            Msg.Message = Row.Item("textmessage")
            Msg.TimeSent = CDate(Row.Item("TimeSent"))
            Msg.Customer = New CustomerItem(If(IsDBNull(Row.Item("CustID")), "", Row.Item("CustID").ToString))
            Msg.MessageGuid = If(IsDBNull(Row.Item("msgGuid")), "", Row.Item("msgGuid").ToString)
            Msg.ContactName = If(IsDBNull(Row.Item("CustName")), "", Row.Item("CustName").ToString)
            Msg.MediaUrl = If(IsDBNull(Row.Item("MediaUrl")), "", Row.Item("MediaUrl").ToString)
            TextMessages.Add(Msg)
        Next

        Return TextMessages
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        ' Returns the newest NumberOfMessages rows, newest first. TOP 0 yields an empty list.
        ' DISTINCT * only drops rows that are identical in every column.
        Dim SQL As String = "SELECT DISTINCT TOP {0}  *  from dbo.BOT_Text_Transaction ORDER BY TimeSent DESC"
        SQL = String.Format(SQL, NumberOfMessages.ToString)

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        ' Unlike GetTextMessages, the customer and phone variants return the whole conversation
        ' oldest first. A Nothing CustomerID becomes an empty literal.
        Dim SQL As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, If(Customer.CustomerID, "").Replace("'", "''"))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        ' The phone is compared exactly as stored, with no digit normalisation like
        ' GetCustomersFromPhone uses, so the caller's format must match PhoneNum.
        Dim SQL As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SQL = String.Format(SQL, If(PhoneNumber.PhoneNumber, "").Replace("'", "''"))

        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Each appointment's Customer holds only ID, company and names, with no address or email;
    ''' callers needing those must call GetCustomer. Customer and Vehicle are only assigned when
    ''' their ID column compares greater than zero, which filters out the ISNULL fallback the
    ''' queries use for unlinked appointments.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)

        For Each Row As DataRow In Results.Rows
            Dim Appt As New AppointmentItem
            Appt.AppointmentID = Row.Item("AppointmentID")
            ' ScheduledHours is ISNULL-defaulted to 0 in both queries, so CDec receives a number
            ' even when Hours is missing.
            Appt.AppointmentDate = CDate(Row.Item("AppointmentDate"))
            Appt.Hours = CDec(Row.Item("ScheduledHours"))
            Appt.Note = Row.Item("Note")
            Appt.Category = Row.Item("Category")

            If Row.Item("CustomerID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = Row.Item("CustomerID")
                Customer.Company = Row.Item("Company")
                Customer.FirstName = Row.Item("FirstName")
                Customer.LastName = Row.Item("LastName")

                Appt.Customer = Customer
            End If

            If Row.Item("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = Row.Item("VehicleID")
                ' Year, make and model are converted to strings and trimmed of surrounding spaces
                ' before storing.
                Vehicle.Year = Row.Item("VehicleYear").ToString.Trim
                Vehicle.Make = Row.Item("VehicleMake").ToString.Trim
                Vehicle.Model = Row.Item("VehicleModel").ToString.Trim

                Appt.Vehicle = Vehicle
            End If

            Appointments.Add(Appt)
        Next

        Return Appointments
    End Function

    ''' <summary>
    ''' Only appointments that are neither closed nor voided are returned, and the rows come back in
    ''' no specified order. The time parts of StartDate and EndDate are ignored. For StartDate D1
    ''' and EndDate D2, the filter is BETWEEN 'D1 0:0:0' AND 'D2 23:59:59', so both end days are
    ''' covered in full.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT			Schedule.ID AS AppointmentID, "
        SQL &= " 				ISNULL(Schedule.CuID, '') AS CustomerID, "
        SQL &= " 				ISNULL(Schedule.VehID, '') AS VehicleID,"
        SQL &= " 				ISNULL(Customers.CompanyName, '') AS Company, "
        SQL &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
        SQL &= " 				ISNULL(Customers.LastName, '') AS LastName,"
        SQL &= " 				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SQL &= " 				ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SQL &= " 				ISNULL(Vehicles.Model, '') AS VehicleModel, "
        ' MaxxTraxxToSQLDateTime combines the separate AppointmentDate and AppointmentTime columns
        ' into the single value that is both selected and filtered on.
        SQL &= " 				dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) AS AppointmentDate, "
        SQL &= " 				ISNULL(Schedule.Hours, 0) AS ScheduledHours, "
        SQL &= " 				ISNULL(Schedule.Notes, '') AS Note, "
        SQL &= " 				'' AS Category"
        SQL &= " FROM            Schedule LEFT OUTER JOIN"
        SQL &= "                 Customers ON Schedule.CuID = Customers.ID LEFT OUTER JOIN"
        SQL &= "                 Vehicles ON Schedule.VehID = Vehicles.ID"
        SQL &= " WHERE			Schedule.IsClosed = 0"
        SQL &= " 				AND Schedule.IsVoided = 0"
        SQL &= "                AND dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        ' Delegates to the overload below with a fixed early start date, returning every open,
        ' non-voided appointment for the customer from that date on.
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Here {0} is the customer ID and {1} is StartDate with its full time, so unlike the range
    ''' overload, the time of day of StartDate does count. Results are ordered by appointment date
    ''' ascending.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty
        SQL &= "  SELECT					Schedule.ID AS AppointmentID, "
        SQL &= "          				ISNULL(Schedule.CuID, '') AS CustomerID, "
        SQL &= "          				ISNULL(Schedule.VehID, '') AS VehicleID,"
        SQL &= "          				ISNULL(Customers.CompanyName, '') AS Company, "
        SQL &= "          				ISNULL(Customers.FirstName, '') AS FirstName, "
        SQL &= "          				ISNULL(Customers.LastName, '') AS LastName,"
        SQL &= "          				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SQL &= "          				ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SQL &= "          				ISNULL(Vehicles.Model, '') AS VehicleModel, "
        SQL &= "          				dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) AS AppointmentDate, "
        SQL &= "          				ISNULL(Schedule.Hours, 0) AS ScheduledHours, "
        SQL &= "          				ISNULL(Schedule.Notes, '') AS Note, "
        SQL &= "          				'' AS Category"
        SQL &= "          FROM            Schedule LEFT OUTER JOIN"
        SQL &= "                          Customers ON Schedule.CuID = Customers.ID LEFT OUTER JOIN"
        SQL &= "                          Vehicles ON Schedule.VehID = Vehicles.ID"
        SQL &= "          WHERE         dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) >= '{1}'  "
        SQL &= " 						AND Schedule.IsClosed = 0 "
        SQL &= " 						AND Schedule.IsVoided = 0"
        SQL &= " 						AND Schedule.CuID = '{0}' "
        SQL &= "          ORDER BY       AppointmentDate"


        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, If(Customer.CustomerID, "").Replace("'", "''"), StartDate.ToString("yyyy-MM-dd HH:mm:ss"))))
    End Function


    ''' <summary>
    ''' CategoryID and Category always arrive as empty strings because both recommendation queries
    ''' select them as '' literals. Customer and Vehicle are attached only when their IDs are
    ''' greater than zero, and as with appointments, the customer carries only ID, company and
    ''' names.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim RecommendationItems As New List(Of RecommendationItem)

        For Each Row As DataRow In Results.Rows
            Dim Recommend As New RecommendationItem
            Recommend.RecommendationID = Row.Item("RecommendationID")
            Recommend.RecommendText = Row.Item("RecommendText")
            ' RecommendDate is the first non-null of the three converted dates in the query, and
            ' CDate needs at least one of them to be present.
            Recommend.RecommendDate = CDate(Row.Item("RecommendDate"))
            Recommend.CategoryID = Row.Item("CategoryID")
            Recommend.Category = Row.Item("Category")

            If Row.Item("CustID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = Row.Item("CustID")
                Customer.Company = Row.Item("Company")
                Customer.FirstName = Row.Item("FirstName")
                Customer.LastName = Row.Item("LastName")

                Recommend.Customer = Customer
            End If

            If Row.Item("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = Row.Item("VehicleID")
                Vehicle.Year = Row.Item("VehicleYear").ToString.Trim
                Vehicle.Make = Row.Item("VehicleMake").ToString.Trim
                Vehicle.Model = Row.Item("VehicleModel").ToString.Trim

                Recommend.Vehicle = Vehicle
            End If

            RecommendationItems.Add(Recommend)
        Next

        Return RecommendationItems
    End Function

    ''' <summary>
    ''' Selects recommendation rows (IsRecommend = 1, ItemID = 0) for one vehicle. The inner joins
    ''' drop any recommendation whose vehicle or owning customer row is missing. Sorting uses the
    ''' raw RecDueDate column, not the coalesced RecommendDate.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT			JobSolds.ID AS RecommendationID, "
        SQL &= "          				Customers.ID AS CustID, "
        SQL &= "          				JobSolds.VehID AS VehicleID,"
        SQL &= "          				'' AS CategoryID ,"
        SQL &= "          				'' AS Category, "
        SQL &= "          				JobSolds.Description AS RecommendText, "
        ' Falls back from due date to create date to date recommended. Each date is converted with
        ' a time of 0, so every recommendation date lands on the start of its day.
        SQL &= "          				COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0))  AS RecommendDate, "
        SQL &= "          				ISNULL(Customers.CompanyName, '') AS Company,"
        SQL &= "          				ISNULL(Customers.FirstName, '') AS FirstName,"
        SQL &= "          				ISNULL(Customers.LastName, '') AS LastName, "
        SQL &= "          				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SQL &= "                         ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SQL &= "          				ISNULL(Vehicles.Model, '') AS VehicleModel"
        SQL &= "          FROM           JobSolds INNER JOIN"
        SQL &= "                         Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
        SQL &= "                         Customers ON Vehicles.CuID = Customers.ID"
        SQL &= "          WHERE			JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
        SQL &= "          				AND JobSolds.VehID = '{0}'  ORDER BY RecDueDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, If(Vehicle.VehicleID, "").Replace("'", "''"))))
    End Function

    ''' <summary>
    ''' Filters on the same coalesced date as the vehicle overload, with whole-day inclusive bounds
    ''' built from the date parts only, as in GetAppointments. Ordering still uses RecDueDate, so
    ''' rows that fell back to another date sort by their RecDueDate.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT			JobSolds.ID AS RecommendationID, "
        SQL &= " 				Customers.ID AS CustID, "
        SQL &= " 				JobSolds.VehID AS VehicleID,"
        SQL &= " 				'' AS CategoryID ,"
        SQL &= " 				'' AS Category, "
        SQL &= " 				JobSolds.Description AS RecommendText, "
        SQL &= " 				COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0))  AS RecommendDate, "
        SQL &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
        SQL &= " 				ISNULL(Customers.FirstName, '') AS FirstName,"
        SQL &= " 				ISNULL(Customers.LastName, '') AS LastName, "
        SQL &= " 				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SQL &= "                ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SQL &= " 				ISNULL(Vehicles.Model, '') AS VehicleModel"
        SQL &= " FROM           JobSolds INNER JOIN"
        SQL &= "                Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
        SQL &= "                Customers ON Vehicles.CuID = Customers.ID"
        SQL &= " WHERE           JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
        SQL &= "                AND COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0)) BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
        SQL &= "                ORDER BY RecDueDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Only keys already present in the caller's dictionary are overwritten, so unknown database
    ''' keys are ignored and missing ones keep the defaults the caller put in. Only keys beginning
    ''' with "BOT." are read. The same dictionary object is modified and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(ByVal SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection = _DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM dbo.SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each Row As DataRow In Results
            If SettingsDictionary.ContainsKey(Row.Item("Key")) Then
                SettingsDictionary.Item(Row.Item("Key")) = Row.Item("Value")
            End If
        Next

        Return SettingsDictionary
    End Function

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim Sql As String = String.Empty
        Sql = "begin tran "
        ' UPDLOCK with SERIALIZABLE holds a key-range lock from the existence check until commit.
        ' Two concurrent calls for a new key therefore cannot both take the insert branch.
        Sql &= " if exists (select * from dbo.SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        Sql &= " begin "
        Sql &= "    update dbo.SharedSettings set [value] = '{1}'"
        Sql &= "    where [key] = '{0}'"
        Sql &= " end "
        Sql &= " else "
        Sql &= " begin "
        Sql &= "    insert into dbo.SharedSettings ([key], [value]) "
        Sql &= "    values ('{0}', '{1}') "
        Sql &= " end "
        Sql &= " commit tran "

        ' Value.ToString is called directly, so Value must not be Nothing, while a Nothing Key
        ' becomes an empty string. Keys stored without the "BOT." prefix are written here but
        ' never read back by GetSettings.
        _DatabaseConnection.Execute(String.Format(Sql, If(Key, "").Replace("'", "''"), Value.ToString.Replace("'", "''")))
    End Sub

    Public Overrides Function IsMultiLocation() As Boolean
        ' Always single-location; GetShops relies on this and returns one shop.
        Return False
    End Function

    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        ' Returns active CatalogCategory rows as pairs built from the ID and Description columns.
        Return _DatabaseConnection.FillKeyValuePairList("SELECT ID AS CategoryID, Description FROM CatalogCategory WHERE IsActive = 1")
    End Function


    ''' <summary>
    ''' Populates the shop only when Setup has exactly one row. In every other case, an empty
    ''' ShopItem is returned rather than Nothing.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem

        Dim SQL As String = String.Empty
        SQL &= " SELECT			ISNULL(CompanyName, '') AS ShopName,"
        ' LTRIM/RTRIM removes the joining space when Address2 is empty.
        SQL &= " 				LTRIM(RTRIM(ISNULL(Address1, '') + ' ' + ISNULL(Address2, ''))) AS [Address], "
        SQL &= " 				ISNULL(City, '') AS City, "
        SQL &= " 				ISNULL(State, '') AS State, "
        SQL &= " 				ISNULL(Zip, '') AS ZipCode, "
        ' Phone2 is used only when Phone1 is NULL; an empty Phone1 string is kept as is.
        SQL &= " 				ISNULL(Phone1, ISNULL(Phone2,'')) AS Phone"
        SQL &= " FROM           Setup"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count = 1 Then
            Dim Row As DataRow = Results.Rows(0)
            Shop.Name = CheckDbNull(Row.Item("ShopName"), String.Empty)
            Shop.Address = CheckDbNull(Row.Item("Address"), String.Empty)
            Shop.City = CheckDbNull(Row.Item("City"), String.Empty)
            Shop.State = CheckDbNull(Row.Item("State"), String.Empty)
            Shop.Zip = CheckDbNull(Row.Item("ZipCode"), String.Empty)
            Shop.Phone = CheckDbNull(Row.Item("Phone"), String.Empty)
            ' The phone is reduced to digits only, the same form GetCustomersFromPhone works with.
            Shop.Phone = RemoveNonNumeric(CheckDbNull(Shop.Phone, String.Empty))
        End If

        Return Shop
    End Function

    ''' <summary>
    ''' Each call reruns the Setup query through GetShop and wraps the single result in a
    ''' one-element list.
    ''' </summary>
    Public Overrides Function GetShops() As List(Of ShopItem)
        'MM does not currently have multi-location support
        Dim Shops As New List(Of ShopItem)

        Shops.Add(GetShop)

        Return Shops
    End Function


End Class
