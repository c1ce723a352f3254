' Reads and writes the TireMaster-backed shop data of the ShopManagement base: text message
' templates, vehicles, odometer history, work orders, appointments, blackout dates and auto-print
' requests. Most methods build SQL text, run it through _DatabaseConnection and map the result
' columns onto item objects. FillDataTable is used for row sets, Scalar for single values and
' Execute for writes. Work-order and insert queries are scoped to the shop returned by
' GetLocationID rather than to any location carried on the argument. GetWorkOrderFromScreen reads
' fields off a running point-of-sale window, finds the matching WINVOICE row and then loads the
' full order through GetWorkOrder.
Imports System.Data.Odbc
Imports AngleSharp.Parser.Css
Imports Newtonsoft.Json

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

#Region "Private Methods"

    ''' <summary>
    ''' Turns each row of a text-message result table into a TextMessageItem, so an empty table
    ''' gives an empty list. The direction, phonenum, textmessage and TimeSent columns are assigned
    ''' with no null check, so callers must supply non-null values there.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim MessageItems As New List(Of TextMessageItem)
        For Each MessageItemRow As DataRow In Results.Rows
            Dim MessageItem As New TextMessageItem
            MessageItem.Direction = TextMessageItem.DirectionFromString(MessageItemRow("direction"))
            MessageItem.Phone = MessageItemRow("phonenum")
            MessageItem.Message = MessageItemRow("textmessage")
            MessageItem.TimeSent = MessageItemRow("TimeSent")
            ' Customer is always a new CustomerItem, never Nothing. When CustID is null it keeps
            ' its default IDs, so callers can read Customer without a null test.
            MessageItem.Customer = New CustomerItem
            If Not IsDBNull(MessageItemRow("CustID")) Then
                MessageItem.Customer.CustomerID = MessageItemRow("CustID")
                MessageItem.Customer.LocationID = MessageItemRow("CustLocationID")
            End If
            ' The optional columns msgGuid, CustName and MediaUrl become an empty string when
            ' null, so the item never holds DBNull.
            MessageItem.MessageGuid = If(IsDBNull((MessageItemRow("msgGuid"))), "", MessageItemRow("msgGuid").ToString)
            MessageItem.ContactName = If(IsDBNull((MessageItemRow("CustName"))), "", MessageItemRow("CustName").ToString)
            MessageItem.MediaUrl = If(IsDBNull((MessageItemRow("MediaUrl"))), "", MessageItemRow("MediaUrl").ToString)
            MessageItems.Add(MessageItem)
        Next
        Return MessageItems
    End Function
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns Nothing when TemplateID is not numeric or when no row matches. The numeric check is
    ''' what keeps the concatenated value a plain number in the WHERE clause. If several rows come
    ''' back, only the first is used.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim Template As TitleDescriptionItem = Nothing
        If Not IsNumeric(TemplateID) Then Return Template
        Dim SQL = "select * from BOT_Text_Template where templateid = " & TemplateID
        Dim Results = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count > 0 Then Template = New TitleDescriptionItem(Results.Rows(0)("TemplateID"), Results.Rows(0)("TemplateName"), Results.Rows(0)("TemplateMessage"))
        Return Template
    End Function

    ''' <summary>
    ''' Loads every template row with no filter or ordering. TemplateID is converted to a string
    ''' here, while GetTextMessageTempate passes the raw column value.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim TextMessages As List(Of TitleDescriptionItem) = New List(Of TitleDescriptionItem)
        Dim SQL As String
        SQL = "SELECT * FROM  BOT_Text_Template  "

        Dim results = _DatabaseConnection.FillDataTable(SQL)
        For Each returnedRow As DataRow In results.Rows
            Dim Template = New TitleDescriptionItem(returnedRow("TemplateID").ToString, returnedRow("TemplateName"), returnedRow("TemplateMessage"))
            TextMessages.Add(Template)
        Next
        Return TextMessages
    End Function

    ''' <summary>
    ''' Returns Nothing unless both VehicleID and LocationID are numeric and the query yields
    ''' exactly one row. The left join to BOT_Mobile_VehicleImage can multiply rows for one vehicle,
    ''' and in that case Nothing is returned as well.
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim Results As DataTable
        Dim SQL As String
        Dim VehicleReturned As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) AndAlso IsNumeric(Vehicle.LocationID) Then
            SQL = String.Empty
            SQL += " SELECT "
            SQL += " 		VEHICLE.VHNO AS VehicleID,"
            ' Each text column is wrapped in ISNULL so the mapping below can assign the values
            ' directly without DBNull checks.
            SQL += " 		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
            SQL += " 		ISNULL(VEHICLE.MAKE, '') AS VehicleMake,"
            SQL += " 		ISNULL(VEHICLE.MODEL, '') AS VehicleModel,"
            SQL += " 		ISNULL(VEHICLE.VEHICLENO, '') AS UnitNo,"
            SQL += " 		ISNULL(VEHICLE.LICNO, '') AS License,"
            SQL += " 		ISNULL(VEHICLE.VIN, '') AS Vin,"
            ' UUIDTOSTR turns the image GUID into text. Vehicles with no image row give an empty
            ' string through ISNULL.
            SQL += " 		ISNULL(UUIDTOSTR(BOT_Mobile_VehicleImage.ImageUnique), '') AS VehicleImage"
            SQL += " FROM VEHICLE LEFT OUTER JOIN"
            SQL += " 		BOT_Mobile_VehicleImage ON Vehicle.VHNO = BOT_Mobile_VehicleImage.VehicleID AND Vehicle.SITENO = BOT_Mobile_VehicleImage.VehicleLocationID"
            SQL += " WHERE VEHICLE.VHNO = {0} AND Vehicle.SITENO = {1}"
            SQL = String.Format(SQL, Vehicle.VehicleID, Vehicle.LocationID)
            Results = _DatabaseConnection.FillDataTable(SQL)
            If Results.Rows.Count = 1 Then
                With Results.Rows(0)
                    VehicleReturned = New VehicleItem
                    ' The IDs are copied from the argument rather than read from the row, which
                    ' match them anyway through the WHERE clause.
                    VehicleReturned.VehicleID = Vehicle.VehicleID
                    VehicleReturned.LocationID = Vehicle.LocationID
                    VehicleReturned.Year = .Item("VehicleYear")
                    VehicleReturned.Make = .Item("VehicleMake")
                    VehicleReturned.Model = .Item("VehicleModel")
                    VehicleReturned.License = .Item("License")
                    VehicleReturned.VIN = .Item("Vin")
                    VehicleReturned.UnitNumber = .Item("UnitNo")
                    ' Upper-cased so image identifiers compare the same way whatever case the
                    ' database returns.
                    VehicleReturned.ImageUnique = .Item("VehicleImage").ToString.ToUpper
                End With
            End If
        End If
        Return VehicleReturned
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Estimates miles driven per day from one stored HINVOICE odometer reading and the caller's
    ''' current reading. It returns 0 when the IDs are not numeric, when no reading exists, when the
    ''' reading is dated today or later, or when the result is negative.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim TireMiles As Integer = 0
        If Not IsNumeric(Vehicle.VehicleID) OrElse Not IsNumeric(Vehicle.LocationID) Then Return TireMiles
        Dim SQL As String = String.Empty
        ' Odom takes the larger of InMiles and OUTMiles for each invoice. Rows where both are
        ' zero, or where the invoice date is null, are filtered out.
        SQL += "            SELECT TOP 1 Odom = CASE WHEN ISNULL(InMiles, 0) > ISNULL(OUTMiles, 0) THEN ISNULL(InMiles, 0) ELSE ISNULL(OUTMiles, 0) END, InvDate"
        SQL += "            FROM HINVOICE WHERE (ISNULL(InMiles, 0) <> 0 OR ISNULL(OUTMiles, 0) <> 0) AND InvDate IS NOT NULL "
        SQL += "            		AND VHNO = {0} AND VHNO_S = {1}"
        ' The sort is ascending on the same expression, so TOP 1 picks the invoice with the
        ' smallest non-zero odometer value for this vehicle.
        SQL += "            ORDER BY CASE WHEN ISNULL(InMiles, 0) > ISNULL(OUTMiles, 0) THEN ISNULL(InMiles, 0) ELSE ISNULL(OUTMiles, 0) END"
        SQL = String.Format(SQL, Vehicle.VehicleID, Vehicle.LocationID)
        Dim Results = _DatabaseConnection.FillDataTable(SQL)

        If Results.Rows.Count > 0 Then
            Dim LastOdometerReading = CType(Results.Rows(0)("Odom"), Integer)
            Dim LastOdometerDate = CType(Results.Rows(0)("InvDate"), Date)
            Dim CurrentOdometerReading = CurrentOdometer
            Dim CurrentOdometerDate = DateTime.Today

            ' Whole calendar days from the invoice date to today. For example, a reading of 30000
            ' on an invoice 100 days ago with a current reading of 33000 gives Miles 3000 and Days
            ' 100.
            Dim Days As Integer = DateDiff(DateInterval.Day, LastOdometerDate, CurrentOdometerDate)
            Dim Miles As Integer = CurrentOdometerReading - LastOdometerReading
            If Days > 0 Then
                ' Miles / Days is floating division, and CInt then rounds to the nearest integer,
                ' with halves going to the even number. So 3000/100 gives 30, and 250/100 (2.5)
                ' gives 2.
                TireMiles = CInt(Miles / Days)
                If TireMiles < 0 Then TireMiles = 0
            End If
        End If
        Return TireMiles
    End Function

    ''' <summary>
    ''' Lists the open WINVOICE orders for the current location. These are rows that are not deleted
    ''' and whose KEYMOD is blank or NA.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim WorkOrders As List(Of WorkOrderItem) = New List(Of WorkOrderItem)
        Dim SQL As String
        Dim Orders As DataTable

        SQL = String.Empty
        SQL += "          SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID, WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        ' OrderType is the literal 'Repair Order' for every row, so the Select Case below always
        ' picks RepairOrder in this method.
        SQL += "          		Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL += "          		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        ' The order total is the sum of the tax and the taxable and non-taxable part and labour
        ' amounts. GetWorkOrderFromScreen matches on the same expression.
        SQL += "          		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL += "          FROM WINVOICE LEFT OUTER JOIN"
        SQL += "  	        CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL += "  	        VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL += "          WHERE Deleted = 0 AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} "
        ' Only {0} appears in the query, filled from GetLocationID.
        SQL = String.Format(SQL, GetLocationID)
        Orders = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Orders.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = Row("OrderID")
            WorkOrder.LocationID = Row("OrderLocationID")
            WorkOrder.WorkOrderNumber = Row("OrderNumber")
            WorkOrder.OdometerIn = Row("OdometerIn")
            WorkOrder.OdometerOut = Row("OdometerOut")
            WorkOrder.OrderDate = Row("OrderDate")
            Select Case Row("OrderType")
                Case "Estimate" : WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order" : WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice" : WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' A customer is attached only when CustomerID is non-null and greater than zero, so
            ' orders without one keep WorkOrder.Customer unset. The comparison relies on late
            ' binding against the column value.
            If Not IsDBNull(Row("CustomerID")) AndAlso Row("CustomerID") > 0 Then
                Dim Customer As New CustomerItem

                Customer.CustomerID = Row("CustomerID")
                Customer.LocationID = Row("CustomerLocationID")
                Customer.FullName = Utilities.CheckDbNull(Row("CustomerName"), String.Empty)
                WorkOrder.Customer = Customer
            End If

            If Not IsDBNull(Row("VehicleID")) AndAlso Row("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem

                Vehicle.VehicleID = Row("VehicleID")
                Vehicle.LocationID = Row("VehicleLocationID")
                ' These vehicle columns are not ISNULL-wrapped in this query, unlike in
                ' GetWorkOrder, so CheckDbNull supplies the empty-string default.
                Vehicle.Year = Utilities.CheckDbNull(Row("VehicleYear"), String.Empty)
                Vehicle.Make = Utilities.CheckDbNull(Row("VehicleMake"), String.Empty)
                Vehicle.Model = Utilities.CheckDbNull(Row("VehicleModel"), String.Empty)
                WorkOrder.Vehicle = Vehicle
            End If
            WorkOrders.Add(WorkOrder)
        Next
        Return WorkOrders
    End Function

    ''' <summary>
    ''' Looks up one order number in both the open WINVOICE table and the posted HINVOICE table at
    ''' the current location. Only WorkOrderID is taken from the argument, and the location comes
    ''' from GetLocationID.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim SQL As String
        Dim Orders As DataTable
        Dim WorkOrderRetuned As WorkOrderItem = Nothing

        If Not IsNumeric(WorkOrder.WorkOrderID) Then Return WorkOrderRetuned

        SQL = String.Empty
        SQL += "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID, WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        ' The open-order half labels its rows 'Repair Order' and the HINVOICE half labels them
        ' 'Invoice'. This label is how the caller can tell which table answered.
        SQL += "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL += "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL += "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL += "       FROM WINVOICE LEFT OUTER JOIN"
        SQL += "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL += "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL += "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} AND WINVOICE.INVOICE = {1}"
        SQL += " 	  UNION ALL"
        SQL += "       SELECT HINVOICE.Invoice AS OrderID, HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL += "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SQL += "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL += "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SQL += "       FROM HINVOICE LEFT OUTER JOIN"
        SQL += "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL += "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        ' The HINVOICE half has no Deleted filter and checks only KEYMOD and the location.
        SQL += "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND HINVOICE.INVOICE = {1}"

        SQL = String.Format(SQL, GetLocationID, WorkOrder.WorkOrderID)
        Orders = _DatabaseConnection.FillDataTable(SQL)
        ' The result is built only when exactly one row comes back. If the number exists in both
        ' tables, two rows are returned and the method gives Nothing.
        If Orders.Rows.Count = 1 Then
            With Orders.Rows(0)
                WorkOrderRetuned = New WorkOrderItem
                WorkOrderRetuned.WorkOrderID = .Item("OrderID")
                WorkOrderRetuned.LocationID = .Item("OrderLocationID")
                WorkOrderRetuned.WorkOrderNumber = .Item("OrderNumber")
                WorkOrderRetuned.OdometerIn = .Item("OdometerIn")
                WorkOrderRetuned.OdometerOut = .Item("OdometerOut")
                WorkOrderRetuned.OrderDate = .Item("OrderDate")
                Select Case .Item("OrderType")
                    Case "Estimate" : WorkOrderRetuned.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    Case "Repair Order" : WorkOrderRetuned.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    Case "Invoice" : WorkOrderRetuned.WorkOrderType = WorkOrderItem.OrderType.Invoice
                End Select

                If Not IsDBNull(.Item("CustomerID")) AndAlso .Item("CustomerID") > 0 Then
                    Dim Customer As New CustomerItem

                    Customer.CustomerID = .Item("CustomerID")
                    Customer.LocationID = .Item("CustomerLocationID")
                    Customer.FullName = Utilities.CheckDbNull(.Item("CustomerName"), String.Empty)
                    WorkOrderRetuned.Customer = Customer
                End If

                If Not IsDBNull(.Item("VehicleID")) AndAlso .Item("VehicleID") > 0 Then
                    Dim Vehicle As New VehicleItem

                    Vehicle.VehicleID = .Item("VehicleID")
                    Vehicle.LocationID = .Item("VehicleLocationID")
                    Vehicle.Year = Utilities.CheckDbNull(.Item("VehicleYear"), String.Empty)
                    Vehicle.Make = Utilities.CheckDbNull(.Item("VehicleMake"), String.Empty)
                    Vehicle.Model = Utilities.CheckDbNull(.Item("VehicleModel"), String.Empty)
                    WorkOrderRetuned.Vehicle = Vehicle
                End If
            End With
        End If
        Return WorkOrderRetuned
    End Function

    ''' <summary>
    ''' Reads the total, customer name and order number from the main window of the running
    ''' point-of-sale program. It then looks up a matching open order, and returns Nothing when the
    ''' window, the fields or the match are missing.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim window As IntPtr
        Dim handle As IntPtr
        Dim OrderNumberControl As IntPtr
        Dim CustomerNameControl As IntPtr
        Dim OrderNumber As String = String.Empty
        Dim CustomerName As String = String.Empty
        Dim Total As String = String.Empty

        Dim WorkOrder As WorkOrderItem = Nothing

        window = Win32Helper.FindWindow("TfrmMainpos", Nothing)
        If window <> IntPtr.Zero Then
            ' FindWindowEx with a previous child handle returns the next sibling of that class.
            ' Two calls therefore land on the second TEditEx, which is read as the order total.
            handle = Win32Helper.FindWindowEx(window, 0, "TEditEx", Nothing)
            handle = Win32Helper.FindWindowEx(window, handle, "TEditEx", Nothing)
            Total = Win32Helper.GetTextFromHandle(handle)

            ' Three chained calls reach the third TGroupBox, whose second TEdit holds the customer
            ' name.
            CustomerNameControl = Win32Helper.FindWindowEx(window, 0, "TGroupBox", Nothing)
            CustomerNameControl = Win32Helper.FindWindowEx(window, CustomerNameControl, "TGroupBox", Nothing)
            CustomerNameControl = Win32Helper.FindWindowEx(window, CustomerNameControl, "TGroupBox", Nothing)

            handle = Win32Helper.FindWindowEx(CustomerNameControl, 0, "TEdit", Nothing)
            handle = Win32Helper.FindWindowEx(CustomerNameControl, handle, "TEdit", Nothing)
            CustomerName = Win32Helper.GetTextFromHandle(handle)

            ' Starting after the customer group box gives the next TGroupBox. Its fourth TEdit is
            ' read as the order number.
            OrderNumberControl = Win32Helper.FindWindowEx(window, CustomerNameControl, "TGroupBox", Nothing)
            handle = Win32Helper.FindWindowEx(OrderNumberControl, 0, "TEdit", Nothing)
            handle = Win32Helper.FindWindowEx(OrderNumberControl, handle, "TEdit", Nothing)
            handle = Win32Helper.FindWindowEx(OrderNumberControl, handle, "TEdit", Nothing)
            handle = Win32Helper.FindWindowEx(OrderNumberControl, handle, "TEdit", Nothing)
            OrderNumber = Win32Helper.GetTextFromHandle(handle)

            ' The order number is only checked for being non-empty. The lookup itself matches on
            ' location, the numeric total and the exact customer name.
            If OrderNumber <> String.Empty And Total <> String.Empty AndAlso IsNumeric(Total) Then
                Dim SQL As String = String.Empty
                SQL += "       SELECT WINVOICE.Invoice AS OrderID "
                SQL += "       FROM WINVOICE LEFT OUTER JOIN"
                SQL += "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
                SQL += "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
                SQL += "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} " _
                    + " AND WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE = {1}" _
                    + " AND Customer.Name = '{2}'"
                ' The customer name passes through Utilities.Parameter before it is placed inside
                ' the quoted literal. The total is inserted as the numeric text read from the
                ' screen.
                SQL = String.Format(SQL, GetLocationID, Total, Utilities.Parameter(CustomerName))
                Dim ID As String = _DatabaseConnection.Scalar(SQL)
                If Not ID Is Nothing AndAlso IsNumeric(ID) Then
                    WorkOrder = New WorkOrderItem
                    WorkOrder.LocationID = GetLocationID()
                    WorkOrder.WorkOrderID = ID
                    ' The found ID is reloaded through GetWorkOrder, so the returned item holds
                    ' database values, not screen text, and may still be Nothing.
                    WorkOrder = GetWorkOrder(WorkOrder)
                End If
            End If
        End If
        Return WorkOrder
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

    End Sub

    ''' <summary>
    ''' Creates a schedule entry and a matching WINVOICE row in one SQL batch, then stores the new
    ''' ID on the passed appointment. When the customer or vehicle is missing or any ID is not
    ''' numeric, the appointment is returned unchanged with no ID set.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Not Appointment.Customer Is Nothing AndAlso Not Appointment.Vehicle Is Nothing _
            AndAlso IsNumeric(Appointment.Customer.CustomerID) AndAlso IsNumeric(Appointment.Customer.LocationID) _
            AndAlso IsNumeric(Appointment.Vehicle.VehicleID) AndAlso IsNumeric(Appointment.Vehicle.LocationID) Then
            ' SetAuthentication is called before the batch is built and run.
            SetAuthentication()
            Dim SQL As String = String.Empty
            SQL += "    	 	DECLARE @LocationID INT"
            SQL += "    	 	DECLARE @CustomerID INT"
            SQL += "    	 	DECLARE @CustomerLocationID INT"
            SQL += "    	 	DECLARE @VehicleID INT"
            SQL += "    	 	DECLARE @VehicleLocationID INT"
            SQL += "    	 	DECLARE @StartDate DATETIME"
            SQL += "    	 	DECLARE @EndDate DATETIME"
            SQL += "    	 	DECLARE @Note varchar(512)"
            SQL += "    	 	SET @LocationID = {0}"
            SQL += "    	 	SET @CustomerID = {1}"
            SQL += "    	 	SET @CustomerLocationID = {2}"
            SQL += "    	 	SET @VehicleID = {3}"
            SQL += "    	 	SET @VehicleLocationID = {4}"
            SQL += "    	 	SET @StartDate = '{5}'"
            SQL += "    	 	SET @EndDate = '{6}'"
            SQL += "    	 	SET @Note = '{7}'"
            ' {0} is used twice, once for @LocationID and once as the argument to
            ' tmsp_TrackStoreConnections, and both come from GetLocationID.
            SQL += "    	 	EXECUTE tmsp_TrackStoreConnections({0})"
            SQL += "    	 	INSERT INTO SCHEDULE (KEYMOD, SITENO, SCHEDDATE, SCHEDENDDATE, CUCD, CUCD_S, INVOICE_S, VHNO, VHNO_S, NOTES, ECUCD, ECUCD_S, ESCHEDDATE) "
            SQL += "    	 	VALUES ('SA', @LocationID, @StartDate, @EndDate, @CustomerID, @CustomerLocationID, NULL, @VehicleID, @VehicleLocationID, @Note, 2, 1, NULL)"
            SQL += "    	 	DECLARE @AppointmentID INT "
            ' @@identity takes the ID generated by the SCHEDULE insert just above, so this
            ' statement must stay directly after it.
            SQL += "    	 	SET @AppointmentID = (SELECT @@identity)"
            ' The work order reuses the schedule ID as its invoice number and copies tax level,
            ' AR, record code and customer type from the CUSTOMER row joined to the new schedule
            ' entry. The ON EXISTING UPDATE clause makes the insert update an existing row with
            ' that invoice key instead of failing.
            SQL += " 		insert into winvoice( invoice,keymod,siteno,effsiteno,cucd,cucd_s,invdate,vhno_s,vhno,"
            SQL += " 			taxlevel,indate,apar,bsales,bsales_s,esales,esales_s,comments,reccode,ltaxlevel,"
            SQL += " 			custtype,wodate,ponoref,inmiles,outmiles,ref,numpaymnts,counter) on existing update defaults off"
            SQL += " 		select @AppointmentID,'SA', @LocationID,sch.siteno,sch.cucd,sch.cucd_s,GETDATE(*),"
            SQL += " 			sch.vhno_s,sch.vhno,c.taxlevel,GETDATE(*),c.apar,sch.ecucd,sch.ecucd_s,sch.mech_ecucd,sch.mech_ecucd_s,'Scheduled Appointment',"
            SQL += " 			c.reccode,c.ltaxlevel,c.custtype,GETDATE(*),'',0,0,'',1,1"
            SQL += " 			from schedule as sch,customer as c"
            SQL += " 			where sch.cucd = c.cucd and sch.cucd_s = c.siteno and sch.scheduleid = @AppointmentID and sch.siteno = @LocationID"
            ' The batch ends by selecting the ID, which is the value Scalar returns into
            ' AppointmentID.
            SQL += "   SELECT @AppointmentID AS AppointmentID "

            Dim AppointmentEndDate As DateTime = Appointment.AppointmentEndDate
            ' Both times are passed through DateTimeHelper.RoundTimeToNearestHalfHour and written
            ' as yyyy-MM-dd HH:mm:ss literals. The note goes through Extensions.toParam because it
            ' lands inside quotes.
            SQL = String.Format(SQL, _
                                GetLocationID, _
                                Appointment.Customer.CustomerID, _
                                Appointment.Customer.LocationID, _
                                Appointment.Vehicle.VehicleID, _
                                Appointment.Vehicle.LocationID, _
                                DateTimeHelper.RoundTimeToNearestHalfHour(Appointment.AppointmentDate).ToString("yyyy-MM-dd HH:mm:ss"), _
                                DateTimeHelper.RoundTimeToNearestHalfHour(AppointmentEndDate).ToString("yyyy-MM-dd HH:mm:ss"), _
                                Extensions.toParam(Appointment.Note))
            Appointment.AppointmentID = _DatabaseConnection.Scalar(SQL)
        End If
        Return Appointment
    End Function

    ''' <summary>
    ''' Only the date part is stored, so any time of day on BlackOutDate is dropped before it is
    ''' formatted as yyyy-MM-dd. The row is tied to the current location.
    ''' </summary>
    Public Overrides Sub InsertBlackOutDate(BlackOutDate As DateTime)
        Dim SQL = String.Format("INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate, LocationID) VALUES ('{0}', {1})", BlackOutDate.Date.ToString("yyyy-MM-dd"), GetLocationID())
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Queues a print request row with the sticker data and the computer name. The timestamp is
    ''' taken from the server's getdate(), not from the client clock.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim SQL As String
        SQL = String.Empty
        SQL += " INSERT INTO BOT_LSP_AutoPrint (LocationID, PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL += " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())"

        ' ODBC binds ? placeholders by position and ignores parameter names. The AddWithValue
        ' calls below must therefore stay in the same order as the column list.
        Dim cmd As New Odbc.OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        cmd.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        cmd.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        cmd.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        cmd.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        cmd.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(cmd)
    End Sub

#End Region

End Class
