' Implements the shop-management data layer against a shop database: customer lookups by name, id,
' phone or vehicle; open appointments; vehicle recommendations; a text-message log; settings and a
' bot schema version; and the work order shown in a running program window. Each public method
' builds SQL text by concatenation and String.Format and runs it on the shared
' ShopManagement._DatabaseConnection. Any returned DataTable goes to a private parse helper that
' maps named columns onto item objects. The phone and vehicle lookups first fetch customer IDs and
' then call GetCustomer once per ID for the full record. TryGetId reduces caller IDs to a Long
' before they are placed in SQL.
Imports System.Data.SqlClient
Imports EvdaTo.Extensions

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement


    ''' <summary>
    ''' The UPDATE has no WHERE clause, so every row of BOT_DbVersion gets the new number. That
    ''' keeps GetBotDbVersion's TOP 1 read consistent. If the table is empty, nothing is written and
    ''' no row is created.
    ''' </summary>
    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        ShopManagement._DatabaseConnection.Execute("UPDATE  BOT_DbVersion SET VersionNumber = " + CStr(Version))
    End Sub

    ''' <summary>
    ''' The Scalar result is converted implicitly to Integer, so the stored VersionNumber must be
    ''' convertible.
    ''' </summary>
    Public Overrides Function GetBotDbVersion() As Integer
        Return ShopManagement._DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion")
    End Function

    ''' <summary>
    ''' Matches only active customers whose "LastName, FirstName" text or company name starts with
    ''' SearchText. For example, "Smi" and "Smith, J" both match a customer whose last name is Smith
    ''' and whose first name is John. In SQL Server, concatenating a NULL first or last name yields
    ''' NULL, so such customers can match only by company.
    ''' </summary>
    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)
        Dim SqlCommand As String = String.Empty
        SqlCommand &= " DECLARE @SearchText nvarchar(255)"
        ' The formatted search text is placed inside this literal, and the trailing % turns the
        ' comparison into a prefix match.
        SqlCommand &= " SET @SearchText = '{0}%'"
        SqlCommand &= " SELECT			Customers.ID AS CustomerID, "
        SqlCommand &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
        SqlCommand &= " 				ISNULL(Customers.LastName, '') AS LastName, "
        SqlCommand &= " 				ISNULL(Customers.Email, '') AS Email,"
        SqlCommand &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
        ' Address1 and Address2 are joined with a space, so an empty Address2 leaves a trailing
        ' space in Address.
        SqlCommand &= " 				ISNULL(Customers.Address1, '') + ' ' + ISNULL(Customers.Address2, '') AS Address,"
        SqlCommand &= " 				ISNULL(Customers.City, '') As City, "
        SqlCommand &= " 				ISNULL(Customers.State, '') AS State,"
        SqlCommand &= " 				ISNULL(Customers.Zip, '') AS Zip"
        SqlCommand &= " FROM            Customers"
        ' The same @SearchText value is tested against both the name text and CompanyName, joined
        ' by OR.
        SqlCommand &= " WHERE Customers.IsActive = 1 AND (Customers.LastName + ', ' + Customers.FirstName LIKE @Searchtext OR Customers.CompanyName LIKE @Searchtext)"
        ' SearchText goes through Utilities.Parameter before it is substituted into the {0} slot.
        Dim Results_DataTable As DataTable = ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, Utilities.Parameter(SearchText)))
        For Each Row As DataRow In Results_DataTable.Rows
            Dim Item As New CustomerItem
            ' Every text column is wrapped in ISNULL in the query, so these assignments never
            ' receive DBNull for those fields.
            Item.CustomerID = Row("CustomerID")
            Item.Company = Row("Company")
            Item.FirstName = Row("FirstName")
            Item.LastName = Row("LastName")
            Item.Address = Row("Address")
            Item.City = Row("City")
            Item.State = Row("State")
            Item.Zip = Row("Zip")
            Item.Email = Row("Email")
            Results.Add(Item)
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Returns Nothing when the ID is not numeric, or when the query does not return exactly one
    ''' row. Otherwise it returns a new CustomerItem and does not alter the argument.
    ''' </summary>
    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim Results As CustomerItem = Nothing
        ' The IsNumeric gate is the only check before the ID is substituted unquoted into the
        ' WHERE clause.
        If IsNumeric(Customer.CustomerID) Then
            Dim SqlCommand As String = String.Empty
            SqlCommand &= " SELECT			Customers.ID AS CustomerID, "
            SqlCommand &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
            SqlCommand &= " 				ISNULL(Customers.LastName, '') AS LastName, "
            SqlCommand &= " 				ISNULL(Customers.Email, '') AS Email,"
            SqlCommand &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
            SqlCommand &= " 				ISNULL(Customers.Address1, '') + ' ' + ISNULL(Customers.Address2, '') AS Address,"
            SqlCommand &= " 				ISNULL(Customers.City, '') As City, "
            SqlCommand &= " 				ISNULL(Customers.State, '') AS State,"
            SqlCommand &= " 				ISNULL(Customers.Zip, '') AS Zip"
            SqlCommand &= " FROM            Customers"
            SqlCommand &= " WHERE   Customers.ID = {0}"
            SqlCommand = String.Format(SqlCommand, Customer.CustomerID)
            Dim ResultsDatatable As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SqlCommand)
            ' Zero rows mean the customer does not exist. Since the filter is on Customers.ID,
            ' more than one row is treated the same way and also yields Nothing.
            If ResultsDatatable.Rows.Count = 1 Then
                With ResultsDatatable.Rows(0)
                    Results = New CustomerItem
                    ' The ID is taken from the caller's item, not from the row, so it keeps
                    ' whatever form the caller passed in.
                    Results.CustomerID = Customer.CustomerID
                    Results.Company = .Item("Company")
                    Results.FirstName = .Item("FirstName")
                    Results.LastName = .Item("LastName")
                    Results.Address = .Item("Address")
                    Results.City = .Item("City")
                    Results.State = .Item("State")
                    Results.Zip = .Item("Zip")
                    Results.Email = .Item("Email")
                End With
            End If
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Reads the work order or quote number from the main window title of the first process whose
    ''' name contains "mxtrxpro" and whose title carries either marker. It resolves that number to
    ''' an InvoiceHeader ID and loads the work order through ShopManagement.Instance. Processes
    ''' without a marker are skipped. It returns Nothing when no title matches or when process
    ''' enumeration throws, because that exception is swallowed.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim WorkOrder As WorkOrderItem = Nothing
        Dim QuoteText As String = "QUOTE# "
        Dim ROText As String = "RO# "
        Dim SearchText As String = String.Empty
        Dim ProcessTitle As String = String.Empty
        Dim Success = False
        Try
            Dim processes = Process.GetProcesses().ToList()
            For Each Proc As Process In processes
                ' ToLower makes the process-name match case-insensitive.
                If Proc.ProcessName.ToLower.Contains("mxtrxpro") Then
                    ProcessTitle = Proc.MainWindowTitle
                    DebugHelper.WriteLog(ProcessTitle)
                    ' "RO# " is checked before "QUOTE# ", so a title containing both markers is
                    ' read as a repair order.
                    If ProcessTitle.Contains(ROText) Then
                        SearchText = ROText
                        Success = True
                        Exit For
                    ElseIf ProcessTitle.Contains(QuoteText) Then
                        SearchText = QuoteText
                        Success = True
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        If Not Success Then
            Try
            Catch ex As Exception

            End Try
        End If

        ' Only the marker found in the title is used to cut it.
        If Success Then
            ' Everything after the first occurrence of the marker becomes the number. For example,
            ' the title "Repair Order RO# 4521" gives Index 13; 13 plus a marker length of 4 gives
            ' 17, and Substring(17) returns "4521". Any text after the number stays attached.
            Dim Index = ProcessTitle.IndexOf(SearchText)
            ProcessTitle = ProcessTitle.Substring(Index + SearchText.Length)
            ' Single quotes are doubled so the title text stays inside the SQL string literal. TOP
            ' 1 picks one ID if several invoices share the same InvNum.
            Dim WorkOrderNumber As String = ShopManagement._DatabaseConnection.Scalar($"SELECT TOP 1 ID FROM InvoiceHeader WHERE InvNum = '{Replace(ProcessTitle, "'", "''")}'  ")
            ' The InvoiceHeader ID, not the visible number, is what GetWorkOrder receives.
            WorkOrder = ShopManagement.Instance.GetWorkOrder(New WorkOrderItem(WorkOrderNumber))
        End If
        Return WorkOrder
    End Function

    ''' <summary>
    ''' Finds active customers owning a phone equal to the given number, with formatting stripped on
    ''' both sides. A number that does not have exactly ten digits after stripping returns an empty
    ''' list without querying.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)
        ' The caller's PhoneNumberItem is modified in place, so it holds the digits-only form
        ' after the call.
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
        ' For example, "(555) 123-4567" becomes "5551234567" and passes this check, while an
        ' eleven-digit number with a leading country digit does not.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim SqlCommand As String = String.Empty
            SqlCommand &= " SELECT			 Customers.ID"
            SqlCommand &= " FROM            Phones INNER JOIN"
            SqlCommand &= "                 Customers ON Phones.OwnerID = Customers.ID"
            SqlCommand &= " WHERE			Customers.IsActive = 1  AND Phones.OwnerType = 1 "
            ' Stored phones have dashes, parentheses, spaces and dots removed before comparison,
            ' so "555.123.4567" in the table matches the digits-only input. Other characters stay
            ' in and prevent a match.
            SqlCommand &= " 				AND (REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Phones.Phone, '-', ''), '(', ''), ')', ''), ' ', ''), '.', '') = '{0}')"
            Dim Results_DataTable As DataTable = ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, toParam(PhoneNumber.PhoneNumber)))
            For Each Row As DataRow In Results_DataTable.Rows
                ' Each ID costs one GetCustomer query, and a Nothing result from it is still added
                ' to the list. The SELECT has no DISTINCT, so a customer with two matching phone
                ' rows is added once per row.
                Results.Add(Me.GetCustomer(New CustomerItem(Row("ID"))))
                ' With LimitToFirstFound set, the list holds at most one entry.
                If LimitToFirstFound Then
                    Exit For
                End If
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Yields False for Nothing or for text that Long.TryParse rejects. For example, "42" sets Id
    ''' to 42, while "4.2" and "" return False. Callers place only the parsed Long into SQL.
    ''' </summary>
    Private Shared Function TryGetId(Value As Object, ByRef Id As Long) As Boolean
        Return Value IsNot Nothing AndAlso Long.TryParse(Value.ToString(), Id)
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing vehicle, for an unparsable VehicleID, or when no customer row
    ''' is linked to the vehicle through Vehicles.CuID.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Results As CustomerItem = Nothing
        Dim VehicleID As Long
        ' AndAlso keeps TryGetId from reading VehicleID when Vehicle is Nothing.
        If Vehicle IsNot Nothing AndAlso TryGetId(Vehicle.VehicleID, VehicleID) Then
            Dim SqlCommand As String = String.Empty
            SqlCommand &= " SELECT			TOP (1) Customers.ID AS CustomerID"
            SqlCommand &= " FROM            Customers INNER JOIN"
            SqlCommand &= "                 Vehicles ON Customers.ID = Vehicles.CuID"
            SqlCommand &= " WHERE Vehicles.ID = {0}"
            SqlCommand = String.Format(SqlCommand, VehicleID)
            ' TOP (1) limits the result to a single customer ID even if the join produces several
            ' rows.
            Dim CustomerID As String = CType(ShopManagement._DatabaseConnection.Scalar(SqlCommand), String)
            ' The Nothing and IsNumeric checks leave Results as Nothing when no usable ID comes
            ' back.
            If CustomerID IsNot Nothing AndAlso IsNumeric(CustomerID) Then
                Results = Me.GetCustomer(New CustomerItem(CustomerID))
            End If
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Maps BOT_Text_Transaction rows onto TextMessageItem objects. direction, phonenum,
    ''' textmessage and TimeSent are assigned without DBNull checks, so those columns must hold
    ''' values.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim List As New List(Of TextMessageItem)
        For Each row As DataRow In Results.Rows
            Dim Item = New TextMessageItem
            ' The raw direction text is converted by TextMessageItem.DirectionFromString.
            Item.Direction = TextMessageItem.DirectionFromString(row("direction"))
            Item.Phone = row("phonenum")
            Item.Message = row("textmessage")
            Item.TimeSent = row("TimeSent")
            ' CustID, msgGuid, CustName and MediaUrl fall back to "" when NULL. The customer
            ' carries only an ID, with no name or address loaded.
            Item.Customer = New CustomerItem(If(IsDBNull(row("CustID")), "", row("CustID").ToString()))
            Item.MessageGuid = If(IsDBNull(row("msgGuid")), "", row("msgGuid").ToString())
            Item.ContactName = If(IsDBNull(row("CustName")), "", row("CustName").ToString())
            Item.MediaUrl = If(IsDBNull(row("MediaUrl")), "", row("MediaUrl").ToString())
            List.Add(Item)
        Next
        Return List
    End Function

    ''' <summary>
    ''' Returns the newest NumberOfMessages rows. For example, 50 formats to "TOP 50", and 0 returns
    ''' an empty list.
    ''' </summary>
    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        ' DISTINCT over every column drops rows that are exact duplicates before TOP is applied.
        Dim SqlCommand As String = "SELECT DISTINCT TOP {0}  *  from dbo.BOT_Text_Transaction ORDER BY TimeSent DESC"
        SqlCommand = String.Format(SqlCommand, NumberOfMessages.ToString())
        Return ParseTextMessageDataTable(ShopManagement._DatabaseConnection.FillDataTable(SqlCommand))
    End Function

    ''' <summary>
    ''' Oldest first, so the messages read in conversation order. CustID is compared as quoted text,
    ''' with embedded quotes doubled.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim SqlCommand As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        SqlCommand = String.Format(SqlCommand, Replace(Customer.CustomerID, "'", "''"))
        Return ParseTextMessageDataTable(ShopManagement._DatabaseConnection.FillDataTable(SqlCommand))
    End Function

    ''' <summary>
    ''' The phone is compared exactly as passed, with no digit stripping here, unlike
    ''' GetCustomersFromPhone. It must therefore match the stored PhoneNum format.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim SqlCommand As String = "SELECT DISTINCT  *  from dbo.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        SqlCommand = String.Format(SqlCommand, Replace(PhoneNumber.PhoneNumber, "'", "''"))
        Return ParseTextMessageDataTable(ShopManagement._DatabaseConnection.FillDataTable(SqlCommand))
    End Function

    ''' <summary>
    ''' Shared by both appointment queries, which supply the same column aliases.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        For Each Row As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem
            Appointment.AppointmentID = Row("AppointmentID")
            Appointment.AppointmentDate = Row("AppointmentDate")
            Appointment.Hours = Row("ScheduledHours")
            Appointment.Note = Row("Note")
            Appointment.Category = Row("Category")
            ' A row gets a Customer or Vehicle object only when its ID is above zero. Otherwise
            ' that property keeps the item's default.
            If Row("CustomerID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = Row("CustomerID")
                Customer.Company = Row("Company")
                Customer.FirstName = Row("FirstName")
                Customer.LastName = Row("LastName")
                Appointment.Customer = Customer
            End If
            If Row("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = Row("VehicleID")
                ' Year, Make and Model are trimmed so that padded database values come back
                ' without surrounding spaces.
                Vehicle.Year = Row("VehicleYear").ToString().Trim()
                Vehicle.Make = Row("VehicleMake").ToString().Trim()
                Vehicle.Model = Row("VehicleModel").ToString().Trim()
                Appointment.Vehicle = Vehicle
            End If
            Appointments.Add(Appointment)
        Next
        Return Appointments
    End Function

    ''' <summary>
    ''' Returns appointments that are neither closed nor voided and fall within the given days, with
    ''' no ORDER BY. Both dates are reduced to yyyy-MM-dd, so any time of day on StartDate or
    ''' EndDate is ignored.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SqlCommand As String = String.Empty
        SqlCommand &= " SELECT			Schedule.ID AS AppointmentID, "
        SqlCommand &= " 				ISNULL(Schedule.CuID, '') AS CustomerID, "
        SqlCommand &= " 				ISNULL(Schedule.VehID, '') AS VehicleID,"
        SqlCommand &= " 				ISNULL(Customers.CompanyName, '') AS Company, "
        SqlCommand &= " 				ISNULL(Customers.FirstName, '') AS FirstName, "
        SqlCommand &= " 				ISNULL(Customers.LastName, '') AS LastName,"
        SqlCommand &= " 				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SqlCommand &= " 				ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SqlCommand &= " 				ISNULL(Vehicles.Model, '') AS VehicleModel, "
        SqlCommand &= " 				dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) AS AppointmentDate, "
        SqlCommand &= " 				ISNULL(Schedule.Hours, 0) AS ScheduledHours, "
        SqlCommand &= " 				ISNULL(Schedule.Notes, '') AS Note, "
        SqlCommand &= " 				'' AS Category"
        SqlCommand &= " FROM            Schedule LEFT OUTER JOIN"
        SqlCommand &= "                 Customers ON Schedule.CuID = Customers.ID LEFT OUTER JOIN"
        SqlCommand &= "                 Vehicles ON Schedule.VehID = Vehicles.ID"
        SqlCommand &= " WHERE			Schedule.IsClosed = 0"
        SqlCommand &= " 				AND Schedule.IsVoided = 0"
        ' The bounds run from midnight of the start day to 23:59:59 of the end day, so both end
        ' days count in full. A value in the final second after 23:59:59 falls outside.
        SqlCommand &= "                AND dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
        Return ParseAppointmentsDataTable(ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Delegates with a fixed early start, so only appointments before that start are excluded.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    ''' <summary>
    ''' Returns the customer's open, non-voided appointments at or after StartDate, including its
    ''' time of day, in ascending AppointmentDate order. A CustomerID that TryGetId rejects yields
    ''' an empty list without querying.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SqlCommand As String = String.Empty
        SqlCommand &= "  SELECT					Schedule.ID AS AppointmentID, "
        SqlCommand &= "          				ISNULL(Schedule.CuID, '') AS CustomerID, "
        SqlCommand &= "          				ISNULL(Schedule.VehID, '') AS VehicleID,"
        SqlCommand &= "          				ISNULL(Customers.CompanyName, '') AS Company, "
        SqlCommand &= "          				ISNULL(Customers.FirstName, '') AS FirstName, "
        SqlCommand &= "          				ISNULL(Customers.LastName, '') AS LastName,"
        SqlCommand &= "          				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SqlCommand &= "          				ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SqlCommand &= "          				ISNULL(Vehicles.Model, '') AS VehicleModel, "
        SqlCommand &= "          				dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) AS AppointmentDate, "
        SqlCommand &= "          				ISNULL(Schedule.Hours, 0) AS ScheduledHours, "
        SqlCommand &= "          				ISNULL(Schedule.Notes, '') AS Note, "
        SqlCommand &= "          				'' AS Category"
        SqlCommand &= "          FROM            Schedule LEFT OUTER JOIN"
        SqlCommand &= "                          Customers ON Schedule.CuID = Customers.ID LEFT OUTER JOIN"
        SqlCommand &= "                          Vehicles ON Schedule.VehID = Vehicles.ID"
        ' The {1} slot receives StartDate formatted as "yyyy-MM-dd HH:mm:ss", and {0} in the CuID
        ' filter receives the parsed Long.
        SqlCommand &= "          WHERE         dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) >= '{1}'  "
        SqlCommand &= " 						AND Schedule.IsClosed = 0 "
        SqlCommand &= " 						AND Schedule.IsVoided = 0"
        SqlCommand &= " 						AND Schedule.CuID = {0} "
        SqlCommand &= "          ORDER BY       AppointmentDate"
        Dim CustomerID As Long
        ' The SQL text is built before this check, but the query runs only after the ID parses.
        If Not TryGetId(Customer.CustomerID, CustomerID) Then
            Return New List(Of AppointmentItem)
        End If
        Return ParseAppointmentsDataTable(ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, CustomerID, StartDate.ToString("yyyy-MM-dd HH:mm:ss"))))
    End Function

    ''' <summary>
    ''' Shared by both recommendation queries. CategoryID and Category always arrive as '' from
    ''' those queries.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim Recommendations As New List(Of RecommendationItem)
        For Each Row As DataRow In Results.Rows
            Dim Recommendation As New RecommendationItem
            Recommendation.RecommendationID = Row("RecommendationID")
            Recommendation.RecommendText = Row("RecommendText")
            Recommendation.RecommendDate = Row("RecommendDate")
            Recommendation.CategoryID = Row("CategoryID")
            Recommendation.Category = Row("Category")
            ' As with appointments, the customer and vehicle are attached only for IDs above zero.
            If Row("CustID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = Row("CustID")
                Customer.Company = Row("Company")
                Customer.FirstName = Row("FirstName")
                Customer.LastName = Row("LastName")
                Recommendation.Customer = Customer
            End If
            If Row("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = Row("VehicleID")
                Vehicle.Year = Row("VehicleYear").ToString().Trim()
                Vehicle.Make = Row("VehicleMake").ToString().Trim()
                Vehicle.Model = Row("VehicleModel").ToString().Trim()
                Recommendation.Vehicle = Vehicle
            End If
            Recommendations.Add(Recommendation)
        Next
        Return Recommendations
    End Function

    ''' <summary>
    ''' Returns JobSolds rows flagged IsRecommend = 1 with ItemID = 0 for one vehicle, ordered by
    ''' the raw RecDueDate column. The inner joins drop any row whose vehicle or customer record is
    ''' missing. An unparsable VehicleID returns an empty list without querying.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SqlCommand As String = String.Empty
        SqlCommand &= "          SELECT			JobSolds.ID AS RecommendationID, "
        SqlCommand &= "          				Customers.ID AS CustID, "
        SqlCommand &= "          				JobSolds.VehID AS VehicleID,"
        SqlCommand &= "          				'' AS CategoryID ,"
        SqlCommand &= "          				'' AS Category, "
        SqlCommand &= "          				JobSolds.Description AS RecommendText, "
        ' RecommendDate is the first non-NULL of RecDueDate, CreateDate and DateRecommended, each
        ' passed to dbo.MaxxTraxxToSQLDateTime with a time argument of 0.
        SqlCommand &= "          				COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0))  AS RecommendDate, "
        SqlCommand &= "          				ISNULL(Customers.CompanyName, '') AS Company,"
        SqlCommand &= "          				ISNULL(Customers.FirstName, '') AS FirstName,"
        SqlCommand &= "          				ISNULL(Customers.LastName, '') AS LastName, "
        SqlCommand &= "          				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SqlCommand &= "                         ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SqlCommand &= "          				ISNULL(Vehicles.Model, '') AS VehicleModel"
        SqlCommand &= "          FROM           JobSolds INNER JOIN"
        SqlCommand &= "                         Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
        SqlCommand &= "                         Customers ON Vehicles.CuID = Customers.ID"
        SqlCommand &= "          WHERE			JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
        SqlCommand &= "          				AND JobSolds.VehID = {0}  ORDER BY RecDueDate"
        Dim VehicleID As Long
        If Not TryGetId(Vehicle.VehicleID, VehicleID) Then
            Return New List(Of RecommendationItem)
        End If
        Return ParseRecommendationsDataTable(ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, VehicleID)))
    End Function

    ''' <summary>
    ''' Same columns and joins as the vehicle overload, with the whole-day filter applied to the
    ''' COALESCEd recommendation date instead of a vehicle ID.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SqlCommand As String = String.Empty
        SqlCommand &= " SELECT			JobSolds.ID AS RecommendationID, "
        SqlCommand &= " 				Customers.ID AS CustID, "
        SqlCommand &= " 				JobSolds.VehID AS VehicleID,"
        SqlCommand &= " 				'' AS CategoryID ,"
        SqlCommand &= " 				'' AS Category, "
        SqlCommand &= " 				JobSolds.Description AS RecommendText, "
        SqlCommand &= " 				COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0))  AS RecommendDate, "
        SqlCommand &= " 				ISNULL(Customers.CompanyName, '') AS Company,"
        SqlCommand &= " 				ISNULL(Customers.FirstName, '') AS FirstName,"
        SqlCommand &= " 				ISNULL(Customers.LastName, '') AS LastName, "
        SqlCommand &= " 				ISNULL(Vehicles.Year, '') AS VehicleYear,"
        SqlCommand &= "                ISNULL(Vehicles.Make, '') AS VehicleMake, "
        SqlCommand &= " 				ISNULL(Vehicles.Model, '') AS VehicleModel"
        SqlCommand &= " FROM           JobSolds INNER JOIN"
        SqlCommand &= "                Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
        SqlCommand &= "                Customers ON Vehicles.CuID = Customers.ID"
        SqlCommand &= " WHERE           JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
        ' The filter repeats the SELECT's COALESCE expression, so the range test and the returned
        ' RecommendDate use the same fallback order.
        SqlCommand &= "                AND COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0)) BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
        SqlCommand &= "                ORDER BY RecDueDate"
        Return ParseRecommendationsDataTable(ShopManagement._DatabaseConnection.FillDataTable(String.Format(SqlCommand, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Overwrites only keys the caller already placed in SettingsDictionary. Database rows with
    ''' other keys are ignored, and keys without a row keep their preset values. The same dictionary
    ''' instance is returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Collections.Generic.Dictionary(Of String, Object)) As Collections.Generic.Dictionary(Of String, Object)
        ' Only keys starting with "BOT." are read. In LIKE, the dot is literal and only % is a
        ' wildcard.
        Dim Results = ShopManagement._DatabaseConnection.FillDataTable("SELECT [key], [VALUE] FROM dbo.SharedSettings WHERE [Key] LIKE 'BOT.%'").Rows
        For Each Row As DataRow In Results
            ' The query selects [key] and [VALUE], while the code reads "Key" and "Value". This
            ' works because DataRow column-name lookup is case-insensitive.
            If SettingsDictionary.ContainsKey(Row("Key")) Then
                SettingsDictionary(Row("Key")) = Row("Value")
            End If
        Next
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Upserts one SharedSettings row inside a single transaction. Value is stored as its ToString
    ''' text, and quotes in both the key and the value are doubled.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim SqlCommand As String = String.Empty
        SqlCommand = "begin tran "
        ' updlock with serializable keeps a range lock on the key from the existence check until
        ' commit. Two concurrent calls for the same missing key therefore cannot both take the
        ' insert branch.
        SqlCommand &= " if exists (select * from dbo.SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        SqlCommand &= " begin "
        SqlCommand &= "    update dbo.SharedSettings set [value] = '{1}'"
        SqlCommand &= "    where [key] = '{0}'"
        SqlCommand &= " end "
        SqlCommand &= " else "
        SqlCommand &= " begin "
        SqlCommand &= "    insert into dbo.SharedSettings ([key], [value]) "
        SqlCommand &= "    values ('{0}', '{1}') "
        SqlCommand &= " end "
        SqlCommand &= " commit tran "

        ' {0} receives the escaped key in all three places it appears, and {1} receives the
        ' escaped value text.
        ShopManagement._DatabaseConnection.Execute(String.Format(SqlCommand, Replace(Key, "'", "''"), Value.ToString().Replace("'", "''")))
    End Sub

    ''' <summary>
    ''' This implementation always reports a single location.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns the ID and Description of every active CatalogCategory row as a list of string
    ''' pairs.
    ''' </summary>
    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Return ShopManagement._DatabaseConnection.FillKeyValuePairList("SELECT ID AS CategoryID, Description FROM CatalogCategory WHERE IsActive = 1")
    End Function
End Class
