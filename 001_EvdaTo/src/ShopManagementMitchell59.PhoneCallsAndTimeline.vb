Imports System.Data.Odbc

''' <summary>
''' The members of the back end that no other piece holds. They read the same shop tables as
''' ShopManagementMitchell59.vb (Status, History, Customers, Vehicle, PhoneNum, Schedule,
''' Recommendations) and the add-on BOT_ tables, in Access SQL through ODBC.
''' </summary>
Partial Class ShopManagementMitchell59

    ''' <summary>
    ''' The database lives in the HostDirectory named by the shop program's ini file (the same ini
    ''' files LastUsedHelper reads). A UNC path \\HOST\share gives HOST; any other path means this
    ''' computer.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostDirectory As String = String.Empty
        Dim SystemRootPath As String = Utilities.FormatPath(System.Environment.GetEnvironmentVariable("SystemRoot"))
        For Each IniFileName In New String() {"sksm20.ini", "sksm10.ini", "series20.ini", "series10.ini"}
            If IO.File.Exists(SystemRootPath & IniFileName) Then
                HostDirectory = INIHelper.Read(SystemRootPath & IniFileName, "Paths", "HostDirectory")
                Exit For
            End If
        Next
        If HostDirectory.StartsWith("\\") Then
            Return HostDirectory.Substring(2).Split("\"c)(0)
        End If
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' Open orders come from Status (dated by sched), posted ones from History (dated by
    ''' dateposted), as in GetWorkOrders(Customer). Work in progress and search text go to their
    ''' own overrides. With no criterion set the list is empty.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        If Not String.IsNullOrEmpty(Parameters.SearchText) Then Return GetWorkOrders(Parameters.SearchText)
        If Parameters.WorkInProgress Then Return GetWorkInProgress()

        ' Each condition is written once per table; {0} is the table and {1} its date column.
        Dim Conditions As New List(Of KeyValuePair(Of String, Object))
        If Parameters.WorkOrder IsNot Nothing AndAlso IsNumeric(Parameters.WorkOrder.WorkOrderID) Then
            Conditions.Add(New KeyValuePair(Of String, Object)(" AND {0}.lineno = ?", CLng(Parameters.WorkOrder.WorkOrderID)))
        End If
        If Parameters.Customer IsNot Nothing AndAlso IsNumeric(Parameters.Customer.CustomerID) Then
            Conditions.Add(New KeyValuePair(Of String, Object)(" AND {0}.cust_ID = ?", CLng(Parameters.Customer.CustomerID)))
        End If
        If Parameters.Vehicle IsNot Nothing AndAlso IsNumeric(Parameters.Vehicle.VehicleID) Then
            Conditions.Add(New KeyValuePair(Of String, Object)(" AND {0}.vehicle_ID = ?", CLng(Parameters.Vehicle.VehicleID)))
        End If
        If Parameters.StartDate <> Nothing AndAlso Parameters.EndDate <> Nothing Then
            Conditions.Add(New KeyValuePair(Of String, Object)(" AND {1} >= ?", Parameters.StartDate))
            ' A date without a time takes in the whole end day.
            Conditions.Add(New KeyValuePair(Of String, Object)(" AND {1} < ?", If(Parameters.EndDate.TimeOfDay = TimeSpan.Zero, Parameters.EndDate.AddDays(1), Parameters.EndDate)))
        End If
        If Conditions.Count = 0 Then Return New List(Of WorkOrderItem)

        Dim SQL As String = String.Empty
        SQL &= "          SELECT Status.lineno AS OrderID, Status.Recno AS OrderNumber, Status.type AS OrderType, "
        SQL &= "                      Status.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      Status.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, sched as OrderDate  "
        SQL &= "          FROM (Status LEFT JOIN Customers ON Status.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON Status.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE 1 = 1 "
        SQL &= String.Format(String.Concat(Conditions.Select(Function(C) C.Key)), "Status", "sched")
        SQL &= " UNION ALL"
        SQL &= "          SELECT History.lineno AS OrderID, History.Recno AS OrderNumber, History.type AS OrderType, "
        SQL &= "                      History.cust_ID AS CustomerID,  Customers.firstname, Customers.lastname, Customers.company, "
        SQL &= "                      History.vehicle_ID AS VehicleID, Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel,  odom_in As OdometerIn, odom_out as OdometerOut, dateposted as OrderDate"
        SQL &= "          FROM (History LEFT JOIN Customers ON History.cust_ID = Customers.cust_ID) LEFT JOIN Vehicle ON History.vehicle_ID = Vehicle.Vehicle_ID "
        SQL &= "          WHERE 1 = 1 "
        SQL &= String.Format(String.Concat(Conditions.Select(Function(C) C.Key)), "History", "dateposted")

        ' ODBC binds by position: the values go in once for the Status half and once for History.
        Dim Command As New OdbcCommand(SQL)
        For Each Half In {"Status", "History"}
            For Each C In Conditions
                Command.Parameters.AddWithValue("@" & Half & Command.Parameters.Count, C.Value)
            Next
        Next
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    ''' <summary>
    ''' Finds the vehicles by owner, ID, license or VIN and loads each through GetVehicle. With no
    ''' criterion set the list is empty.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim Results As New List(Of VehicleItem)
        Dim Command As New OdbcCommand()
        Dim Conditions As String = String.Empty
        If Parameters.Customer IsNot Nothing AndAlso IsNumeric(Parameters.Customer.CustomerID) Then
            Conditions &= " AND Vehicle.Cust_ID = ?"
            Command.Parameters.AddWithValue("@CustomerID", CLng(Parameters.Customer.CustomerID))
        End If
        If Parameters.Vehicle IsNot Nothing Then
            If IsNumeric(Parameters.Vehicle.VehicleID) Then
                Conditions &= " AND Vehicle.Vehicle_ID = ?"
                Command.Parameters.AddWithValue("@VehicleID", CLng(Parameters.Vehicle.VehicleID))
            End If
            If Not String.IsNullOrEmpty(Parameters.Vehicle.License) Then
                Conditions &= " AND Vehicle.License = ?"
                Command.Parameters.AddWithValue("@License", Parameters.Vehicle.License)
            End If
            If Not String.IsNullOrEmpty(Parameters.Vehicle.VIN) Then
                Conditions &= " AND Vehicle.Vin = ?"
                Command.Parameters.AddWithValue("@VIN", Parameters.Vehicle.VIN)
            End If
        End If
        If Conditions <> String.Empty Then
            Command.CommandText = " SELECT Vehicle.Vehicle_ID FROM Vehicle WHERE 1 = 1 " & Conditions & " ORDER BY Vehicle.[Year], Vehicle.Make, Vehicle.Model"
            For Each R As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Dim Vehicle As VehicleItem = GetVehicle(New VehicleItem(CStr(R("Vehicle_ID"))))
                If Vehicle IsNot Nothing Then Results.Add(Vehicle)
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' Every filled field narrows the search; names, company and e-mail are prefix matches, and the
    ''' phone is looked up in the dashed form of GetCustomersFromPhone. Each match is loaded
    ''' through GetCustomer. With no field filled the list is empty.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Results As New List(Of CustomerItem)
        Dim Command As New OdbcCommand()
        Dim Conditions As String = String.Empty
        If IsNumeric(Parameters.CustomerId) Then
            Conditions &= " AND Customers.cust_ID = ?"
            Command.Parameters.AddWithValue("@CustomerID", CLng(Parameters.CustomerId))
        End If
        If Not String.IsNullOrEmpty(Parameters.FirstName) Then
            Conditions &= " AND Customers.firstname LIKE ?"
            Command.Parameters.AddWithValue("@FirstName", Parameters.FirstName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.LastName) Then
            Conditions &= " AND Customers.lastname LIKE ?"
            Command.Parameters.AddWithValue("@LastName", Parameters.LastName & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Company) Then
            Conditions &= " AND Customers.company LIKE ?"
            Command.Parameters.AddWithValue("@Company", Parameters.Company & "%")
        End If
        If Not String.IsNullOrEmpty(Parameters.Email) Then
            Conditions &= " AND Customers.EmailAddress LIKE ?"
            Command.Parameters.AddWithValue("@Email", Parameters.Email & "%")
        End If
        Dim Phone As String = Utilities.RemoveNonNumeric(Parameters.PhoneNumber)
        If Phone.Length = 10 Then
            Conditions &= " AND Customers.cust_ID IN (SELECT PhoneNum.Cust_ID FROM PhoneNum WHERE PhoneNum.Phone_No = ?)"
            Command.Parameters.AddWithValue("@Phone", Phone.Substring(0, 3) & "-" & Phone.Substring(3, 3) & "-" & Phone.Substring(6, 4))
        End If
        If Conditions <> String.Empty Then
            Command.CommandText = " SELECT Customers.cust_ID FROM Customers WHERE 1 = 1 " & Conditions & " ORDER BY Customers.lastname, Customers.firstname"
            For Each R As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Results.Add(GetCustomer(New CustomerItem(CStr(R("cust_ID")))))
            Next
        End If
        Return Results
    End Function

    ''' <summary>
    ''' This back end reads no line items (see GetLineItems), so no line has employees.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Return New List(Of LineItemEmployeeItem)
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        'Does not apply here: GetWorkOrderSignature reads no signature in this back end
    End Sub

    Public Overrides Sub UpdateImage(Image As ImageItem)
        'Does not apply here: GetInspectionImages reads no images in this back end
    End Sub

    Public Overrides Sub DeleteImage(Image As ImageItem)
        'Does not apply here: GetInspectionImages reads no images in this back end
    End Sub

    ''' <summary>
    ''' Line items are not read in this back end, as with canned jobs and inspections (the feature
    ''' set offers none of the tools that use them).
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Return New List(Of LineItemItem)
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        'Does not apply here
    End Sub

    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Return New List(Of PaymentTypeItem)
    End Function

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        'Does not apply here: there are no payment types to take a payment with
        Return Payment
    End Function

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function

    ''' <summary>
    ''' Calls logged in BOT_CallerID_Log, newest first. Zero or a negative MaxCount means no
    ''' practical limit. The date filter applies only when both dates are set and takes in the
    ''' whole of both days.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999

        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim Command As New OdbcCommand()
        Dim SQL As String = String.Format(" SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber FROM BOT_CallerID_Log WHERE 1 = 1 ", MaxCount)
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            SQL &= " AND CallDate >= ? AND CallDate < ?"
            Command.Parameters.AddWithValue("@StartDate", StartDate.Date)
            Command.Parameters.AddWithValue("@EndDate", EndDate.Date.AddDays(1))
        End If
        If Customer IsNot Nothing AndAlso IsNumeric(Customer.CustomerID) Then
            SQL &= " AND CustID = ?"
            Command.Parameters.AddWithValue("@CustID", CLng(Customer.CustomerID))
        End If
        Command.CommandText = SQL & " ORDER BY CallDate DESC"

        For Each R As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Dim PhoneCall As New PhoneCallItem()
            PhoneCall.CallDate = CDate(R("CallDate"))
            PhoneCall.CallName = CStr(Utilities.CheckDbNull(R("CallName"), String.Empty))
            PhoneCall.PhoneNum = CStr(Utilities.CheckDbNull(R("PhoneNum"), String.Empty))
            If Utilities.CheckDbNull(R("CustID"), 0) <> 0 Then
                PhoneCall.Customer = New CustomerItem(CStr(R("CustID")))
            End If
            PhoneCall.SetDirection(CStr(Utilities.CheckDbNull(R("CallType"), String.Empty)))
            PhoneCall.CallDuration = CInt(Utilities.CheckDbNull(R("CallDuration"), 0))
            PhoneCall.Rings = CInt(Utilities.CheckDbNull(R("Rings"), 0))
            PhoneCall.LineNumber = CInt(Utilities.CheckDbNull(R("LineNumber"), 0))
            PhoneCalls.Add(PhoneCall)
        Next
        Return PhoneCalls
    End Function

    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim SQL As String = " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) VALUES(?, ?, ?, ?, ?, ?, ?, ?)"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' CustID is a number column: a missing or non-numeric customer is stored as NULL.
        If PhoneCall.Customer IsNot Nothing AndAlso IsNumeric(PhoneCall.Customer.CustomerID) Then
            Command.Parameters.AddWithValue("@CustID", CLng(PhoneCall.Customer.CustomerID))
        Else
            Command.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        Command.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(Command)
        Return PhoneCall
    End Function

    ''' <summary>
    ''' The row is found by CallDate, LineNumber and PhoneNum, which are never changed. The customer
    ''' is written only for a customer update with a numeric customer ID.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim SetCustomer As Boolean = IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso IsNumeric(PhoneCall.Customer.CustomerID)
        Dim SQL As String = " UPDATE BOT_CallerID_Log SET CallDuration = ?, CallName = ?, Rings = ?"
        If SetCustomer Then SQL &= ", CustID = ?"
        SQL &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If SetCustomer Then Command.Parameters.AddWithValue("@CustID", CLng(PhoneCall.Customer.CustomerID))
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Visits are the customer's posted orders in History, first and last by dateposted; the next
    ''' appointment is the earliest future Schedule entry. The shop tables read here hold no
    ''' amounts, so balance and spending stay 0.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Stats As New CustomerExtendedStatsItem()
        If Customer IsNot Nothing AndAlso IsNumeric(Customer.CustomerID) Then
            Dim Command As New OdbcCommand(" SELECT COUNT(History.lineno) AS TotalVisits, MIN(History.dateposted) AS FirstVisited, MAX(History.dateposted) AS LastVisited FROM History WHERE History.cust_ID = ?")
            Command.Parameters.AddWithValue("@CustID", CLng(Customer.CustomerID))
            Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
            If DT.Rows.Count = 1 Then
                Stats.TotalVisits = CInt(Utilities.CheckDbNull(DT.Rows(0)("TotalVisits"), 0))
                Stats.FirstVisit = CDate(Utilities.CheckDbNull(DT.Rows(0)("FirstVisited"), Nothing))
                Stats.LastVisit = CDate(Utilities.CheckDbNull(DT.Rows(0)("LastVisited"), Nothing))
            End If

            Command = New OdbcCommand(" SELECT MIN(Schedule.sched) FROM Schedule WHERE Schedule.nCustNo = ? AND Schedule.sched > Now()")
            Command.Parameters.AddWithValue("@CustID", CLng(Customer.CustomerID))
            Stats.NextAppointment = CDate(Utilities.CheckDbNull(_DatabaseConnection.Scalar(Command), Nothing))
        End If
        Return Stats
    End Function

    ''' <summary>
    ''' The customer's events newest first, with the type numbers of the other back ends: 4 text
    ''' messages, 7 appointments, 8 open orders (sched), 9 posted orders (dateposted), 10
    ''' recommendations and 13 phone calls. An empty or non-numeric customer gives an empty list.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim Items As New List(Of TimeLineItem)
        If Customer Is Nothing OrElse Not IsNumeric(Customer.CustomerID) Then Return Items

        Dim SQL As String = String.Empty
        SQL &= " SELECT * FROM ("
        SQL &= "   SELECT 4 AS TypeID, '' AS ItemID, 0 AS VehicleID, TimeSent AS DateTimeStamp, IIF(Direction = 'IN', 'Text Message Receieved', 'Text Message Sent') AS Title, TextMessage AS Description"
        SQL &= "   FROM BOT_Text_Transaction WHERE CustID = ?"
        SQL &= "   UNION ALL"
        SQL &= "   SELECT 7, CSTR(Schedule.keyUnique), Status.vehicle_ID, Schedule.sched, 'Appointment Scheduled', Schedule.notes"
        SQL &= "   FROM Schedule LEFT JOIN Status ON Schedule.lineno = Status.lineno WHERE Schedule.nCustNo = ?"
        SQL &= "   UNION ALL"
        SQL &= "   SELECT 8, CSTR(Status.lineno), Status.vehicle_ID, Status.sched, 'Work Order Created', '' FROM Status WHERE Status.cust_ID = ? AND Status.sched IS NOT NULL"
        SQL &= "   UNION ALL"
        SQL &= "   SELECT 9, CSTR(History.lineno), History.vehicle_ID, History.dateposted, 'Work Order Posted', '' FROM History WHERE History.cust_ID = ? AND History.dateposted IS NOT NULL"
        SQL &= "   UNION ALL"
        SQL &= "   SELECT 10, '', Recommendations.Vehicle_ID, Recommendations.RecommendDate, 'Recommendation Created', Recommendations.RecommendText"
        SQL &= "   FROM Recommendations INNER JOIN Vehicle ON Recommendations.Vehicle_ID = Vehicle.Vehicle_ID WHERE Vehicle.Cust_ID = ?"
        SQL &= "   UNION ALL"
        SQL &= "   SELECT 13, '', 0, CallDate, 'Phone Call ' & CallType, '' FROM BOT_CallerID_Log WHERE CustID = ?"
        SQL &= " ) AS Events LEFT JOIN Vehicle ON Events.VehicleID = Vehicle.Vehicle_ID"
        SQL &= " ORDER BY DateTimeStamp DESC"

        Dim Command As New OdbcCommand(SQL)
        For Each Source In {"Text", "Schedule", "Status", "History", "Recommendations", "CallerID"}
            Command.Parameters.AddWithValue("@" & Source, CLng(Customer.CustomerID))
        Next

        For Each R As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            ' A row whose values do not convert is left out and the rest are still read.
            Try
                Dim Item As New TimeLineItem
                Item.TypeID = CInt(R("TypeID"))
                Item.ItemID = CStr(Utilities.CheckDbNull(R("ItemID"), String.Empty))
                Item.DateTimeStamp = CDate(R("DateTimeStamp"))
                Item.Title = CStr(R("Title"))
                Item.Description = CStr(Utilities.CheckDbNull(R("Description"), String.Empty))
                If Utilities.CheckDbNull(R("Vehicle_ID"), 0) <> 0 Then
                    Item.Vehicle.VehicleID = CStr(R("Vehicle_ID"))
                    Item.Vehicle.Year = Utilities.CheckDbNull(R("Year"), String.Empty)
                    Item.Vehicle.Make = Utilities.CheckDbNull(R("Make"), String.Empty)
                    Item.Vehicle.Model = Utilities.CheckDbNull(R("Model"), String.Empty)
                End If
                Items.Add(Item)
            Catch ex As Exception

            End Try
        Next
        Return Items
    End Function

End Class
