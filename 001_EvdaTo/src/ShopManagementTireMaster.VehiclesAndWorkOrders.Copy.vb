' Reads and writes shop data for the base ShopManagement contract: it reads text messages, text
' templates, vehicles and work orders, and it inserts appointments, blackout dates and auto-print
' records. Each method builds SQL text or an ODBC command, runs it through the shared
' _DatabaseConnection, and maps the rows onto the program's item types. The current site comes
' from GetLocationID. GetWorkOrderFromScreen is the one path that reads another application's
' window: it reads text boxes off the point-of-sale screen, finds a matching open invoice, and
' then loads it in full through GetWorkOrder.
Imports EvdaTo.Utilities

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

#Region "Select"

    ''' <summary>
    ''' Maps each row of a text-message query onto a TextMessageItem, keeping the table's row order.
    ''' An empty table gives an empty list, never Nothing.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim messages As New List(Of TextMessageItem)

        ' parse table 
        For Each row As DataRow In Results.Rows

            Dim message As New TextMessageItem

            ' DirectionFromString turns the stored text into the item's direction value. The
            ' phone, message and TimeSent columns are assigned without a DBNull check, so the
            ' query that feeds this method has to fill them.
            message.Direction = TextMessageItem.DirectionFromString(row("direction"))
            message.Phone = row("phonenum")
            message.Message = row("textmessage")
            message.TimeSent = row("TimeSent")

            ' set customer defaults
            message.Customer = New CustomerItem
            If Not IsDBNull(row("CustID")) Then
                message.Customer.CustomerID = row("CustID")
                message.Customer.LocationID = row("CustLocationID")
            End If
            ' A DBNull GUID, contact name or media URL becomes an empty string rather than
            ' Nothing.
            message.MessageGuid = If(IsDBNull(row("msgGuid")), "", row("msgGuid").ToString)
            message.ContactName = If(IsDBNull(row("CustName")), "", row("CustName").ToString)
            message.MediaUrl = If(IsDBNull(row("MediaUrl")), "", row("MediaUrl").ToString)
            messages.Add(message)

        Next

        Return messages
    End Function

    ''' <summary>
    ''' Returns Nothing when TemplateID is not numeric or when no row matches. The IsNumeric check
    ''' runs before TemplateID is concatenated into the WHERE clause, so only a number reaches the
    ''' SQL text.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim template As TitleDescriptionItem = Nothing
        Dim SQL As String

        If Not IsNumeric(TemplateID) Then Return template

        SQL = "select * from BOT_Text_Template where templateid = " & TemplateID
        Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' Only the first row is used if several share the same template ID.
        If data.Rows.Count > 0 Then
            template = New TitleDescriptionItem(data.Rows(0)("TemplateID"), data.Rows(0)("TemplateName"), data.Rows(0)("TemplateMessage"))
        End If

        Return template
    End Function
    ''' <summary>
    ''' Loads every template row with no filter or ordering. The ID is converted to a string here,
    ''' while GetTextMessageTempate passes the raw column value to the constructor.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim templates As New List(Of TitleDescriptionItem)
        Dim template As TitleDescriptionItem


        Dim SQL As String = String.Empty

        SQL = "SELECT * FROM  BOT_Text_Template  "

        Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In data.Rows

            template = New TitleDescriptionItem(row("TemplateID").ToString, row("TemplateName"), row("TemplateMessage"))


            templates.Add(template)
        Next

        Return templates
    End Function
#Region "Get Vehicle"


    ''' <summary>
    ''' Looks up one vehicle by its number and site. The result is Nothing unless both IDs are
    ''' numeric and the query returns exactly one row.
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim vehicleItem As VehicleItem = Nothing

        If IsNumeric(Vehicle.VehicleID) AndAlso IsNumeric(Vehicle.LocationID) Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT "
            SQL &= " 		VEHICLE.VHNO AS VehicleID,"
            ' ISNULL turns missing text columns into empty strings, so the row-to-property
            ' assignments below never receive DBNull.
            SQL &= " 		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
            SQL &= " 		ISNULL(VEHICLE.MAKE, '') AS VehicleMake,"
            SQL &= " 		ISNULL(VEHICLE.MODEL, '') AS VehicleModel,"
            SQL &= " 		ISNULL(VEHICLE.VEHICLENO, '') AS UnitNo,"
            SQL &= " 		ISNULL(VEHICLE.LICNO, '') AS License,"
            SQL &= " 		ISNULL(VEHICLE.VIN, '') AS Vin,"
            SQL &= " 		ISNULL(UUIDTOSTR(BOT_Mobile_VehicleImage.ImageUnique), '') AS VehicleImage"
            ' The LEFT JOIN keeps vehicles that have no image row. If a vehicle has two or more
            ' image rows, the query returns more than one row, the Count = 1 check below fails,
            ' and Nothing is returned.
            SQL &= " FROM VEHICLE LEFT OUTER JOIN"
            SQL &= " 		BOT_Mobile_VehicleImage ON Vehicle.VHNO = BOT_Mobile_VehicleImage.VehicleID AND Vehicle.SITENO = BOT_Mobile_VehicleImage.VehicleLocationID"
            SQL &= " WHERE VEHICLE.VHNO = {0} AND Vehicle.SITENO = {1}"

            SQL = String.Format(SQL, Vehicle.VehicleID, Vehicle.LocationID)

            Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)

            If data.Rows.Count = 1 Then
                Dim row As DataRow = data.Rows(0)
                vehicleItem = New VehicleItem
                ' The IDs are copied from the argument rather than read from the row. The WHERE
                ' clause guarantees the two match.
                vehicleItem.VehicleID = Vehicle.VehicleID
                vehicleItem.LocationID = Vehicle.LocationID
                vehicleItem.Year = row("VehicleYear")
                vehicleItem.Make = row("VehicleMake")
                vehicleItem.Model = row("VehicleModel")
                vehicleItem.License = row("License")
                vehicleItem.VIN = row("Vin")
                vehicleItem.UnitNumber = row("UnitNo")
                ' The image GUID text is upper-cased. When there is no image, ISNULL makes it an
                ' empty string, which stays empty.
                vehicleItem.ImageUnique = row("VehicleImage").ToString.ToUpper
            End If
        End If

        Return vehicleItem
    End Function
    ''' <summary>
    ''' Always returns 0, because no odometer reading is taken from the screen in this class.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function
    ''' <summary>
    ''' Estimates miles driven per day from one past invoice reading up to today. It returns 0 when
    ''' the vehicle or its IDs are unusable, when no dated invoice has a nonzero reading, when the
    ''' reading is dated today or later, or when the result would be negative.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim OdometerPerDay As Integer = 0
        If Vehicle Is Nothing OrElse Not IsNumeric(Vehicle.VehicleID) OrElse Not IsNumeric(Vehicle.LocationID) Then Return OdometerPerDay
        Dim SQL As String = String.Empty
        ' Odom is the larger of the in and out mileage, with NULL treated as 0. Rows where both
        ' readings are zero, or where the date is missing, are excluded.
        SQL &= "            SELECT TOP 1 Odom = CASE WHEN ISNULL(InMiles, 0) > ISNULL(OUTMiles, 0) THEN ISNULL(InMiles, 0) ELSE ISNULL(OUTMiles, 0) END, InvDate"
        SQL &= "            FROM HINVOICE WHERE (ISNULL(InMiles, 0) <> 0 OR ISNULL(OUTMiles, 0) <> 0) AND InvDate IS NOT NULL "
        SQL &= "            		AND VHNO = {0} AND VHNO_S = {1}"
        ' The ORDER BY is ascending, so TOP 1 takes the invoice with the smallest nonzero odometer
        ' value as the baseline, not the most recent one.
        SQL &= "            ORDER BY CASE WHEN ISNULL(InMiles, 0) > ISNULL(OUTMiles, 0) THEN ISNULL(InMiles, 0) ELSE ISNULL(OUTMiles, 0) END"
        SQL = String.Format(SQL, Vehicle.VehicleID, Vehicle.LocationID)
        Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If data.Rows.Count > 0 Then
            Dim OldMiles As Integer = data.Rows(0)("Odom")
            Dim OldDateTime As Date = data.Rows(0)("InvDate")
            Dim CurrentMiles As Integer = CurrentOdometer
            Dim NewDateTime As Date = Date.Today
            ' DateDiff counts calendar-day boundaries between the invoice date and today, so the
            ' time of day on InvDate does not matter.
            Dim DateDiff As Integer = DateAndTime.DateDiff(DateInterval.Day, OldDateTime, NewDateTime)
            Dim MileDiff As Integer = CurrentMiles - OldMiles

            ' The check guards the division against zero days. Worked example: 45,000 now against
            ' 40,000 recorded 100 days ago gives 5,000 / 100 = 50. With 1,001 miles over 2 days,
            ' the / operator gives 500.5, and assigning it to an Integer rounds to the even value,
            ' 500.
            If DateDiff > 0 Then
                OdometerPerDay = MileDiff / DateDiff
                If OdometerPerDay < 0 Then OdometerPerDay = 0
            End If
        End If

        Return OdometerPerDay
    End Function
#End Region
#Region "Get Workorder "

    ''' <summary>
    ''' Lists every open WINVOICE row for the current site that is not deleted and whose KEYMOD,
    ''' once trimmed, is blank or 'NA'. Each row becomes a WorkOrderItem, with a customer and a
    ''' vehicle attached only when their IDs are present and positive.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim repairOrders As New List(Of WorkOrderItem)
        Dim SQL = String.Empty
        SQL &= "          SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID, WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        ' OrderType is the fixed literal 'Repair Order' in this query, so every item from this
        ' method gets the RepairOrder type.
        SQL &= "          		Vehicle.Year AS VehicleYear, Vehicle.Make AS VehicleMake, Vehicle.Model AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL &= "          		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        ' The order total is the sum of the tax, taxable and non-taxable columns, for both the
        ' parts set and the L-prefixed set. GetWorkOrderFromScreen repeats the same sum when it
        ' matches the on-screen amount.
        SQL &= "          		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "          FROM WINVOICE LEFT OUTER JOIN"
        SQL &= "  	        CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "  	        VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "          WHERE Deleted = 0 AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} "

        SQL = String.Format(SQL, GetLocationID)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In data.Rows
            ' set work order values
            Dim repairOrder As New WorkOrderItem

            repairOrder.WorkOrderID = row("OrderID")
            repairOrder.LocationID = row("OrderLocationID")
            repairOrder.WorkOrderNumber = row("OrderNumber")
            repairOrder.OdometerIn = row("OdometerIn")
            repairOrder.OdometerOut = row("OdometerOut")
            repairOrder.OrderDate = row("OrderDate")

            ' order type
            Select Case row("OrderType")
                Case "Estimate"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' customer
            If Not IsDBNull(row("CustomerID")) AndAlso row("CustomerID") > 0 Then
                Dim customer As New CustomerItem
                customer.CustomerID = row("CustomerID")
                customer.LocationID = row("CustomerLocationID")
                customer.FullName = Utilities.CheckDbNull(row("CustomerName"), String.Empty)
                repairOrder.Customer = customer
            End If
            ' vehicle
            If Not IsDBNull(row("VehicleID")) AndAlso row("VehicleID") > 0 Then
                Dim vehicle As New VehicleItem

                vehicle.VehicleID = row("VehicleID")
                vehicle.LocationID = row("VehicleLocationID")
                ' The year, make and model are not wrapped in ISNULL in this query, so CheckDbNull
                ' supplies the empty-string default here.
                vehicle.Year = Utilities.CheckDbNull(row("VehicleYear"), String.Empty)
                vehicle.Make = Utilities.CheckDbNull(row("VehicleMake"), String.Empty)
                vehicle.Model = Utilities.CheckDbNull(row("VehicleModel"), String.Empty)

                repairOrder.Vehicle = vehicle
            End If

            repairOrders.Add(repairOrder)
        Next

        Return repairOrders
    End Function
    ''' <summary>
    ''' Loads one order by invoice number at the current site. It returns Nothing when the argument
    ''' is missing, the ID is not numeric, or the query does not return exactly one row.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim repairOrder As WorkOrderItem = Nothing
        ' The LocationID on the argument is ignored, because the query always uses
        ' GetLocationID().
        If WorkOrder Is Nothing OrElse Not IsNumeric(WorkOrder.WorkOrderID) Then Return repairOrder
        Dim SQL = String.Empty

        SQL &= "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID, WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM WINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} AND WINVOICE.INVOICE = {1}"
        ' UNION ALL combines the open invoices (WINVOICE, typed as 'Repair Order') with the
        ' history invoices (HINVOICE, typed as 'Invoice'). The history branch has no Deleted
        ' filter. If the same invoice number exists in both tables, two rows come back and the
        ' method returns Nothing.
        SQL &= " 	  UNION ALL"
        SQL &= "       SELECT HINVOICE.Invoice AS OrderID, HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM HINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND HINVOICE.INVOICE = {1}"

        ' {0} and {1} each appear twice, once in each branch of the UNION, so a single Format call
        ' fills both.
        SQL = String.Format(SQL, GetLocationID(), WorkOrder.WorkOrderID)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If data.Rows.Count = 1 Then
            ' set work order values
            Dim row As DataRow = data.Rows(0)
            repairOrder = New WorkOrderItem

            repairOrder.WorkOrderID = row("OrderID")
            repairOrder.LocationID = row("OrderLocationID")
            repairOrder.WorkOrderNumber = row("OrderNumber")
            repairOrder.OdometerIn = row("OdometerIn")
            repairOrder.OdometerOut = row("OdometerOut")
            repairOrder.OrderDate = row("OrderDate")

            ' order type
            Select Case row("OrderType")
                Case "Estimate"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    repairOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' customer
            If Not IsDBNull(row("CustomerID")) AndAlso row("CustomerID") > 0 Then
                Dim customer As New CustomerItem
                customer.CustomerID = row("CustomerID")
                customer.LocationID = row("CustomerLocationID")
                customer.FullName = Utilities.CheckDbNull(row("CustomerName"), String.Empty)
                repairOrder.Customer = customer
            End If
            ' vehicle
            If Not IsDBNull(row("VehicleID")) AndAlso row("VehicleID") > 0 Then
                Dim vehicle As New VehicleItem

                vehicle.VehicleID = row("VehicleID")
                vehicle.LocationID = row("VehicleLocationID")
                vehicle.Year = Utilities.CheckDbNull(row("VehicleYear"), String.Empty)
                vehicle.Make = Utilities.CheckDbNull(row("VehicleMake"), String.Empty)
                vehicle.Model = Utilities.CheckDbNull(row("VehicleModel"), String.Empty)

                repairOrder.Vehicle = vehicle
            End If
        End If

        Return repairOrder
    End Function
    ''' <summary>
    ''' returns repair order if one exists on screen
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem

        ' Returns Nothing unless the point-of-sale window is open, its cost and customer fields
        ' can be read, and exactly those values match an open invoice.
        Dim WorkOrder As WorkOrderItem = Nothing

        Dim hwIn As IntPtr

        Dim hwDetail As IntPtr
        Dim hwDetails As IntPtr

        Dim Customer As String = String.Empty
        Dim Vehicle As String = String.Empty

        Dim Cost As String = String.Empty



        ' FindWindow locates the top-level window by its class name. Each following FindWindowEx
        ' call passes the previous handle, so the search moves on to the next sibling of that
        ' class. The position in the control order therefore picks the field.
        hwIn = Win32Helper.FindWindow("TfrmMainpos", vbNullString)
        If hwIn <> IntPtr.Zero Then
            ' customer info
            hwDetail = Win32Helper.FindWindowEx(hwIn, IntPtr.Zero, "TEditEx", vbNullString)
            ' The second TEditEx child of the main window holds the amount, which is used as Cost.
            hwDetail = Win32Helper.FindWindowEx(hwIn, hwDetail, "TEditEx", vbNullString)
            Cost = Win32Helper.GetTextFromHandle(hwDetail)
            hwDetails = Win32Helper.FindWindowEx(hwIn, IntPtr.Zero, "TGroupBox", vbNullString)
            hwDetails = Win32Helper.FindWindowEx(hwIn, hwDetails, "TGroupBox", vbNullString)
            ' The third TGroupBox is reached by continuing from the previous group box. Its second
            ' TEdit holds the vehicle text, which is read but not used in the lookup below.
            hwDetails = Win32Helper.FindWindowEx(hwIn, hwDetails, "TGroupBox", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, IntPtr.Zero, "TEdit", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, hwDetail, "TEdit", vbNullString)
            Vehicle = Win32Helper.GetTextFromHandle(hwDetail)

            ' This continues from the third group box to the fourth. Its fourth TEdit holds the
            ' customer name.
            hwDetails = Win32Helper.FindWindowEx(hwIn, hwDetails, "TGroupBox", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, IntPtr.Zero, "TEdit", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, hwDetail, "TEdit", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, hwDetail, "TEdit", vbNullString)
            hwDetail = Win32Helper.FindWindowEx(hwDetails, hwDetail, "TEdit", vbNullString)

            Customer = Win32Helper.GetTextFromHandle(hwDetail)

            ' A lookup runs only with a non-empty customer name and a numeric cost. Cost is placed
            ' into the SQL text unquoted, so the IsNumeric check keeps it a number.
            If Customer <> String.Empty And Cost <> String.Empty AndAlso IsNumeric(Cost) Then
                ' find work order that matches results

                Dim sSQL As String = String.Empty
                sSQL &= "       SELECT WINVOICE.Invoice AS OrderID "
                sSQL &= "       FROM WINVOICE LEFT OUTER JOIN"
                sSQL &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
                sSQL &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
                ' The match uses the same total expression as GetWorkInProgress, plus an exact
                ' customer-name match. If several open invoices match, which one comes back
                ' depends on what Scalar does with several rows.
                sSQL &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0}  AND WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE = {1} AND Customer.Name = '{2}'"

                ' Parameter(Customer) processes the name before it is placed inside the quoted
                ' literal.
                sSQL = String.Format(sSQL, GetLocationID, Cost, Parameter(Customer))

                Dim WorkOrderId As String = _DatabaseConnection.Scalar(sSQL)

                If Not WorkOrderId Is Nothing AndAlso IsNumeric(WorkOrderId) Then
                    WorkOrder = New WorkOrderItem
                    WorkOrder.LocationID = GetLocationID()
                    WorkOrder.WorkOrderID = WorkOrderId
                    ' Only the invoice number comes from the screen match. GetWorkOrder then
                    ' reloads the full record, and it can still return Nothing if that lookup does
                    ' not find exactly one row.
                    WorkOrder = GetWorkOrder(WorkOrder)
                End If
            End If
        End If

        Return WorkOrder
    End Function
#End Region

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        'Tire Master doesn't do advanced schedule items at this time
    End Sub
    ''' <summary>
    ''' Inserts a schedule row, copies it into WINVOICE as an 'SA' record whose invoice number is
    ''' the new schedule ID, and stores that ID on the appointment. When the customer, the vehicle
    ''' or any of their IDs are missing or not numeric, the appointment is returned unchanged and
    ''' nothing is written.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Not Appointment.Customer Is Nothing AndAlso Not Appointment.Vehicle Is Nothing _
            AndAlso IsNumeric(Appointment.Customer.CustomerID) AndAlso IsNumeric(Appointment.Customer.LocationID) _
            AndAlso IsNumeric(Appointment.Vehicle.VehicleID) AndAlso IsNumeric(Appointment.Vehicle.LocationID) Then
            ' SetAuthentication is called before the batch is sent, ahead of the single Scalar
            ' call.
            SetAuthentication()
            Dim sSQL As String = String.Empty
            sSQL &= "    	 	DECLARE @LocationID INT"
            sSQL &= "    	 	DECLARE @CustomerID INT"
            sSQL &= "    	 	DECLARE @CustomerLocationID INT"
            sSQL &= "    	 	DECLARE @VehicleID INT"
            sSQL &= "    	 	DECLARE @VehicleLocationID INT"
            sSQL &= "    	 	DECLARE @StartDate DATETIME"
            sSQL &= "    	 	DECLARE @EndDate DATETIME"
            sSQL &= "    	 	DECLARE @Note varchar(512)"
            sSQL &= "    	 	SET @LocationID = {0}"
            sSQL &= "    	 	SET @CustomerID = {1}"
            sSQL &= "    	 	SET @CustomerLocationID = {2}"
            sSQL &= "    	 	SET @VehicleID = {3}"
            sSQL &= "    	 	SET @VehicleLocationID = {4}"
            sSQL &= "    	 	SET @StartDate = '{5}'"
            sSQL &= "    	 	SET @EndDate = '{6}'"
            sSQL &= "    	 	SET @Note = '{7}'"
            ' {0} is used twice: once for @LocationID and once for the stored-procedure argument.
            sSQL &= "    	 	EXECUTE tmsp_TrackStoreConnections({0})"
            sSQL &= "    	 	INSERT INTO SCHEDULE (KEYMOD, SITENO, SCHEDDATE, SCHEDENDDATE, CUCD, CUCD_S, INVOICE_S, VHNO, VHNO_S, NOTES, ECUCD, ECUCD_S, ESCHEDDATE) "
            sSQL &= "    	 	VALUES ('SA', @LocationID, @StartDate, @EndDate, @CustomerID, @CustomerLocationID, NULL, @VehicleID, @VehicleLocationID, @Note, 2, 1, NULL)"
            sSQL &= "    	 	DECLARE @AppointmentID INT "
            ' @@identity must be read straight after the SCHEDULE insert, before the WINVOICE
            ' insert, so it holds the new schedule ID that is reused as the invoice number.
            sSQL &= "    	 	SET @AppointmentID = (SELECT @@identity)"
            sSQL &= " 		insert into winvoice( invoice,keymod,siteno,effsiteno,cucd,cucd_s,invdate,vhno_s,vhno,"
            sSQL &= " 			taxlevel,indate,apar,bsales,bsales_s,esales,esales_s,comments,reccode,ltaxlevel,"
            sSQL &= " 			custtype,wodate,ponoref,inmiles,outmiles,ref,numpaymnts,counter) on existing update defaults off"
            ' The INSERT ... SELECT copies the site, customer, vehicle and staff keys from the new
            ' schedule row. It takes the tax level, account type and record code from the joined
            ' customer, so no WINVOICE row is made if the customer row is absent.
            sSQL &= " 		select @AppointmentID,'SA', @LocationID,sch.siteno,sch.cucd,sch.cucd_s,GETDATE(*),"
            sSQL &= " 			sch.vhno_s,sch.vhno,c.taxlevel,GETDATE(*),c.apar,sch.ecucd,sch.ecucd_s,sch.mech_ecucd,sch.mech_ecucd_s,'Scheduled Appointment',"
            sSQL &= " 			c.reccode,c.ltaxlevel,c.custtype,GETDATE(*),'',0,0,'',1,1"
            sSQL &= " 			from schedule as sch,customer as c"
            sSQL &= " 			where sch.cucd = c.cucd and sch.cucd_s = c.siteno and sch.scheduleid = @AppointmentID and sch.siteno = @LocationID"
            ' The closing SELECT is what Scalar returns, and that value becomes
            ' Appointment.AppointmentID.
            sSQL &= "   SELECT @AppointmentID AS AppointmentID "
            Dim AppointmentEndDate As Date = Appointment.AppointmentEndDate
            ' The start and end times are each rounded to the nearest half hour and then written
            ' as 'yyyy-MM-dd HH:mm:ss' literals. The note goes through toParam before it is placed
            ' inside its quotes.
            sSQL = String.Format(sSQL, GetLocationID, Appointment.Customer.CustomerID, Appointment.Customer.LocationID, Appointment.Vehicle.VehicleID, Appointment.Vehicle.LocationID, DateTimeHelper.RoundTimeToNearestHalfHour(Appointment.AppointmentDate).ToString("yyyy-MM-dd HH:mm:ss"), DateTimeHelper.RoundTimeToNearestHalfHour(AppointmentEndDate).ToString("yyyy-MM-dd HH:mm:ss"), Appointment.Note.toParam)
            Appointment.AppointmentID = _DatabaseConnection.Scalar(sSQL)
        End If

        Return Appointment
    End Function

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        ' Only the date part is stored, written as 'yyyy-MM-dd', and it is tied to the current
        ' site. Nothing prevents a duplicate date from being inserted.
        _DatabaseConnection.Execute(String.Format("INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate, LocationID) VALUES ('{0}', {1})", BlackOutDate.Date.ToString("yyyy-MM-dd"), Me.GetLocationID))
    End Sub

    ''' <summary>
    ''' Writes one auto-print record using a parameterised ODBC command instead of formatted SQL
    ''' text. The timestamp comes from the database's getdate(), not from the client clock.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim str = String.Empty

        str &= " INSERT INTO BOT_LSP_AutoPrint (LocationID, PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        str &= " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())"

        ' ODBC binds the ? markers by position, so the AddWithValue calls must stay in the same
        ' order as the column list. The @ names only serve as labels.
        Dim cmd As New Odbc.OdbcCommand(str)

        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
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
