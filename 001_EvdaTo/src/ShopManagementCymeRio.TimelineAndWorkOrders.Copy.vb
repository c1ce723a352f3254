' Builds two read views for the shop-management back end: a customer's event timeline and a
' filtered list of work orders. Both methods compose a SQL Server batch as a string, run it
' through _DatabaseConnection.FillDataTable and map each returned DataRow into item objects. The
' timeline gathers events from many tables into a table variable, tags each with a numeric TypeID,
' and returns them newest first with vehicle details joined on. The work-order search appends AND
' conditions and one ORDER BY chosen from the parameters, and runs no query when no filter
' applies. In status-tracker mode it reads a saved timestamp setting before querying and moves it
' forward afterwards, so the next call starts after the newest phase change already returned.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement


    ''' <summary>
    ''' Returns an empty list when Customer is Nothing or its CustomerID is empty; otherwise one
    ''' TimeLineItem per row of the batch, kept in the batch's descending DateTimeStamp order.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim List As New List(Of TimeLineItem)

        If Not Customer Is Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' Each INSERT adds one kind of event under a fixed TypeID, and the final SELECT adds
            ' vehicle year, make and model through a LEFT OUTER JOIN. Completed inspections,
            ' created work orders, completed line items and payments are read from both ERC and
            ' ERCHistory through UNION ALL, so an order yields events from either table. Posted
            ' work orders (9) come from ERCHistory only. Text messages (4) and phone calls (13)
            ' have no item or vehicle, so their vehicle columns come back NULL. The batch's only
            ' placeholder is {0}, which sets @CustomerID.
            Dim SQL As String = " 

              DECLARE @CustomerID int
              SET @CustomerID = {0}

              DECLARE @EventTimeLine table (
              	TypeID int,
              	ItemID int,
              	VehicleID int,
              	DateTimeStamp datetime,
              	Title nvarchar(255),
              	[Description]  nvarchar(4000),
              	Technician nvarchar(255),
              	Dollars money,
              	ImageGuid nvarchar(200)
              )

              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL
              FROM BOT_Mobile_MPI_Header
              WHERE CustID = @CustomerID
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection
              FROM BOT_Mobile_MPI_Header
              WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 3, MPIID, ERC.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  ERC.Total
              FROM BOT_Mobile_MPI_Header INNER JOIN
              		ERC ON BOT_Mobile_MPI_Header.RepairOrderId = ERC.ERCID
              WHERE ERC.CustomerID = @CustomerID AND EndDateTime IS NOT NULL       
 			 UNION ALL
 			 SELECT 3, MPIID, ERCHistory.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  ERCHistory.Total
              FROM BOT_Mobile_MPI_Header INNER JOIN
              		ERCHistory ON BOT_Mobile_MPI_Header.RepairOrderId = ERCHistory.ERCID
              WHERE ERCHistory.CustomerID = @CustomerID AND EndDateTime IS NOT NULL
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL
              FROM BOT_Text_Transaction
              WHERE CustID = @CustomerID  
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)
              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VehicleID, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique
              FROM BOT_Mobile_VehicleImage INNER JOIN
              		Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VehicleID
              WHERE Vehicle.CustomerID = @CustomerID 
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)
              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique
              FROM BOT_Mobile_MPIImage INNER JOIN
              		BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN
              		BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID
              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID 
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 7, Appointment.AppointmentID, Appointment.VehicleID, Appointment.AppointmentDate, 'Appointment Scheduled', Appointment.JobName, '', NULL
              FROM Appointment 
              WHERE Appointment.CustomerID = @CustomerID 
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 8, ERC.ERCID, ERC.VehicleID, CreateDate, 'Work Order Created', '', '', NULL
              FROM ERC 
              WHERE ERC.CustomerID = @CustomerID  AND CreateDate IS NOT NULL
 			 UNION ALL
              SELECT 8, ERCHistory.ERCID, ERCHistory.VehicleID, CreateDate, 'Work Order Created', '', '', NULL
              FROM ERCHistory 
              WHERE ERCHistory.CustomerID = @CustomerID  AND CreateDate IS NOT NULL
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 9, ERCHistory.ERCID, ERCHistory.VehicleID, ERCHistory.PostedDate, 'Work Order Posted', '', '', ERCHistory.Total
              FROM ERCHistory
              WHERE ERCHistory.CustomerID = @CustomerID  AND ERCHistory.PostedDate IS NOT NULL
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 10, Recommendation.RecID, Recommendation.VehicleID, Recommendation.TimeStamp, 'Recommendation Created', Recommendation.Description, '', NULL
              FROM Recommendation INNER JOIN
              		Vehicle ON Recommendation.VehicleId = Vehicle.VehicleId
              WHERE Vehicle.CustomerID = @CustomerID  AND Recommendation.TimeStamp IS NOT NULL
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL
              FROM BOT_CallerID_Log
              WHERE BOT_CallerID_Log.CustID = @CustomerID
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 14, ERCLineItem.LineItemID, ERC.VehicleID, BOT_Mobile_TechWorksheet.DateTimeStamp, 'Line Item Completed', ERCLineItem.Description, '', ERCLineItem.Retail
              FROM            BOT_Mobile_TechWorksheet INNER JOIN
                                       ERCLineItem ON BOT_Mobile_TechWorksheet.LineItemID = ERCLineItem.LineItemId AND ERCLineItem.Include = 1 INNER JOIN
                                       ERC ON ERCLineItem.ERCID = ERC.ERCID
              WHERE ERC.CustomerID = @CustomerID   AND BOT_Mobile_TechWorksheet.IsComplete = 1
              UNION ALL
              SELECT 14, ERCLineItemHistory.LineItemID, ERCHistory.VehicleID, ERCLineItemHistory.TimeStamp, 'Line Item Completed', ERCLineItemHistory.Description, '', ERCLineItemHistory.Retail
              FROM            ERCLineItemHistory  INNER JOIN
                                       ERCHistory ON ERCLineItemHistory.ERCID = ERCHistory.ERCID  AND ERCLineItemHistory.Include = 1
              WHERE ERCHistory.CustomerID = @CustomerID   
 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
              SELECT 15, ERC.ERCID, ERC.VehicleID, PaymentDate, 'Payment', '', '', Amount
              FROM Payment INNER JOIN
              		ERC ON Payment.ERCID = ERC.ERCID 
               WHERE ERC.CustomerID = @CustomerID  
 			  UNION ALL
              SELECT 15, ERCHistory.ERCID, ERCHistory.VehicleID, PaymentDate, 'Payment', '', '', Amount
              FROM Payment INNER JOIN
              		ERCHistory ON Payment.ERCID = ERCHistory.ERCID 
               WHERE ERCHistory.CustomerID = @CustomerID  
 			 SELECT t.*, Vehicle.Year AS VehicleYear,  Vehicle.Make AS VehicleMake,  Vehicle.Model  AS VehicleModel
              FROM @EventTimeLine t LEFT OUTER JOIN
              		Vehicle ON t.VehicleID = Vehicle.VehicleID
              ORDER BY DateTimeStamp DESC
"
            ' TryParse's result is not checked, so a non-numeric CustomerID leaves 0 and the batch
            ' runs with @CustomerID = 0; "123" gives SET @CustomerID = 123.
            Dim CustomerIDValue As Long = 0
            Long.TryParse(Customer.CustomerID, CustomerIDValue)
            SQL = String.Format(SQL, CustomerIDValue)
            Dim dt = _DatabaseConnection.FillDataTable(SQL)

            For Each dr As DataRow In dt.Rows
                ' Each row is mapped inside its own Try, so a row that throws while being
                ' converted is left out of the list and the loop goes on with the next row.
                Try
                    Dim TimeLine As New TimeLineItem
                    TimeLine.TypeID = dr("TypeID")
                    ' ItemID is NULL for the text-message and phone-call rows, hence the
                    ' empty-string fallback.
                    TimeLine.ItemID = Utilities.CheckDbNull(dr("ItemID"), String.Empty)
                    TimeLine.DateTimeStamp = dr("DateTimeStamp")
                    TimeLine.Title = dr("Title")
                    TimeLine.Description = Utilities.CheckDbNull(dr("Description"), String.Empty)
                    ' Only inspection starts and completions, posted work orders, completed line
                    ' items and payments (TypeIDs 2, 3, 9, 14 and 15) put an amount in Dollars;
                    ' every other kind inserts NULL.
                    TimeLine.Dollars = Utilities.CheckDbNull(dr("Dollars"), Nothing)
                    ' Only the image rows (TypeIDs 5 and 6) fill ImageGuid; for the others the
                    ' column is NULL and the property is left as the item was built.
                    If Not IsDBNull(dr("ImageGuid")) Then TimeLine.ImageGuid = dr("ImageGuid").ToString
                    ' The vehicle fields are read only when the row has a VehicleID; the same test
                    ' repeats on each of these four lines, since year, make and model exist only
                    ' when the LEFT OUTER JOIN found a vehicle.
                    If Not IsDBNull(dr("VehicleID")) Then TimeLine.Vehicle.VehicleID = dr("VehicleID")
                    If Not IsDBNull(dr("VehicleID")) Then TimeLine.Vehicle.Year = Utilities.CheckDbNull(dr("VehicleYear"), String.Empty)
                    If Not IsDBNull(dr("VehicleID")) Then TimeLine.Vehicle.Make = Utilities.CheckDbNull(dr("VehicleMake"), String.Empty)
                    If Not IsDBNull(dr("VehicleID")) Then TimeLine.Vehicle.Model = Utilities.CheckDbNull(dr("VehicleModel"), String.Empty)
                    ' Inspection rows (TypeIDs 1 to 3) carry the technician from the inspection
                    ' header; the other kinds insert an empty string.
                    TimeLine.Technician.Name = Utilities.CheckDbNull(dr("Technician"), Nothing)

                    List.Add(TimeLine)
                Catch ex As Exception

                End Try
            Next

        End If

        Return List
    End Function

    ''' <summary>
    ''' The base query flattens each repair order with its customer, record number, current-phase
    ''' timestamp, service writer and technician; its closing WHERE 1 = 1 lets every filter below
    ''' start with AND.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim OrderList As New List(Of WorkOrderItem)
        ' OrderNumber falls back to RepairOrderId when no RecordNumber row exists, and OrderDate
        ' takes the first non-null of DatePosted, ScheduleDate, PromiseDate, TimeIn, TimeOut and
        ' PrintedDate, else the current time. Phase 2 maps to Estimate, 3 to Repair Order and any
        ' other phase to Invoice, while IsPosted is 1 only for phases 6 and 7. Profit is
        ' (OrderTotal − tax) × MarginPct / 100: a total of 500 with 40 tax and MarginPct 30 gives
        ' 460 × 0.3 = 138.
        Dim SQL As String = "

                 SELECT ro.RepairOrderId AS OrderID, 
					ISNULL(RecordNumber.RecordNumberId, ro.RepairOrderId) AS OrderNumber,
					ISNULL(ro.CustId, 0) AS CustomerID,
					ISNULL(ro.VehicleId, 0) As VehicleID, 
					ISNULL(SM.fnGetCompanyNameByCustId(ro.CustId), '') AS Company,
					ISNULL(Customers.FirstName, '') As FirstName , 
					ISNULL(Customers.LastName, '') As LastName,
					ISNULL(SM.VehicleYear(ro.VehicleId), '')  AS VehicleYear,
					ISNULL(SM.VehicleMakeName(ro.VehicleId), '')  AS VehicleMake, 
					ISNULL(SM.VehicleModelName(ro.VehicleId), '')  AS VehicleModel, 
					CASE WHEN ro.RepairOrderPhaseID = 2 THEN 'Estimate' WHEN ro.RepairOrderPhaseId = 3 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType, 
					COALESCE(DatePosted, ScheduleDate, PromiseDate, TimeIn, TimeOut, PrintedDate, getdate()) AS OrderDate,
					ISNULL(OdometerIn, 0) AS OdometerIn,
					ISNULL(OdometerOut, 0) AS OdometerOut, 
					ro.Notes, 
					ro.OrderTotal, 
					ISNULL(ro.Hat, '') AS HatNumber,  
					ro.OrderTotal,  
					ro.TotalTaxAmt AS TaxTotal,  
					ro.OrderTotal - ro.TotalTaxAmt AS SubTotal,
					ISNULL(ro.StatusDescription, '') AS Status,
					CASE WHEN ro.RepairOrderPhaseId IN (6,7) THEN 1 ELSE 0 END AS IsPosted,
					ro.LaborSale as LaborTotal,
					ro.PartsSale as PartsTotal,
                    ro.DiscountAmt AS DiscountTotal,
                    ro.HazWasteAmt + ro.ShopSuppliesAmt AS MiscTotal,
					COALESCE((select sum(Amount) from SM.Payment where RepairOrderId = ro.RepairOrderId group by RepairOrderId),0) as CollectedTotal,
					COALESCE((SELECT SUM(ISNULL(LI.Cost,0)) FROM SM.RepairOrderLineItemSequence seq JOIN SM.LineItem LI ON LI.LineItemId = seq.LineItemId JOIN SM.SubletItem SI ON LI.LineItemId = SI.LineItemId 
						WHERE seq.RepairOrderId = ro.RepairOrderID GROUP BY seq.RepairOrderId), 0) AS SubletTotal,
					(ISNULL(OrderTotal,0) - ISNULL(ro.TotalTaxAmt,0)) * ISNULL(MarginPct,0) / 100.0 as Profit,
					COALESCE(ScheduledHours, 0) AS HoursTotal,
                    BOT_RepairOrderPhase.DateTimeStamp AS PhaseChangeDate,

					ISNULL(serviceWriterEmployee.EmployeeId, 0) As ServiceWriterID,
					ISNULL(serviceWriterEmployee.FirstName, '') As ServiceWriterFirstName,
					ISNULL(serviceWriterEmployee.LastName, '') As ServiceWriterLastName,
					ISNULL(technicianEmployee.EmployeeId, 0) As TechnicianId,
					ISNULL(technicianEmployee.FirstName, '') As TechnicianFirstName,
					ISNULL(technicianEmployee.LastName, '') As TechnicianLastName

                FROM SM.RepairOrder ro LEFT OUTER JOIN 
						SM.Customers ON ro.CustId = SM.Customers.CustId LEFT OUTER JOIN 
						SM.RecordNumber ON ro.RepairOrderId = SM.RecordNumber.RepairOrderId LEFT OUTER JOIN 
						SM.BOT_RepairOrderPhase ON ro.RepairOrderID = BOT_RepairOrderPhase.RepairOrderID AND ro.RepairOrderPhaseID = [BOT_RepairOrderPhase].RepairOrderPhaseID  LEFT OUTER JOIN
						SM.RepairOrderTechs serviceWriter ON ro.RepairOrderId = serviceWriter.RepairOrderId AND serviceWriter.TechRoleId = 1 LEFT OUTER JOIN
						SM.Employee serviceWriterEmployee ON serviceWriter.TechnicianId = serviceWriterEmployee.EmployeeId LEFT OUTER JOIN
						SM.RepairOrderTechs technician ON ro.RepairOrderId = technician.RepairOrderId AND technician.TechRoleId = 2 LEFT OUTER JOIN
						SM.Employee technicianEmployee ON technician.TechnicianId = technicianEmployee.EmployeeId
               WHERE 1 = 1    
            "

        ' Filters add to SQLWhereClause in this order, but SQLOrderBy is taken from the first
        ' filter that applies; with both status tracker and a customer set, rows are sorted by
        ' phase timestamp DESC, not by RepairOrderID.
        Dim SQLWhereClause As String = String.Empty
        Dim SQLOrderBy As String = String.Empty

        If Parameters.IsStatusTracker Then

            ' The stored setting is converted to Date here; it marks the newest phase change
            ' returned by the previous status-tracker call.
            Dim LastWorkOrderStatusDate As Date = Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate")

            ' Keeps only repair orders in phase 3 whose current-phase timestamp is more than one
            ' second after the saved value. That value is written to whole seconds, so a saved
            ' 10:15:30.700 becomes '10:15:30' and the cutoff is 10:15:31.
            SQLWhereClause &= String.Format(" AND ro.RepairOrderPhaseId = 3 And SM.BOT_RepairOrderPhase.DateTimeStamp > DateAdd(Second, 1, '{0}') ", LastWorkOrderStatusDate.ToString("yyyy-MM-dd HH:mm:ss"))
            ' This is the first filter checked, so in status-tracker mode the sort is always
            ' newest phase change first, which the setting update at the end depends on.
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
        End If


        ' An unset Date equals Nothing (its default value), so the date filters apply only when a
        ' real date was given.
        If Parameters.StartDate <> Nothing Then
            SQLWhereClause &= String.Format(" AND  ro.DatePosted >= '{0} 0:0' ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY ro.DatePosted "
        End If

        ' With StartDate and EndDate on the same day, only orders posted on that day match.
        If Parameters.EndDate <> Nothing Then
            ' The end date is included up to midnight after that day. The start date begins at midnight.
            SQLWhereClause &= String.Format(" AND  ro.DatePosted < DateAdd(Day, 1, '{0}') ", Parameters.EndDate.ToString("yyyy-MM-dd"))
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY ro.DatePosted "
        End If

        ' As in the timeline, an unparsable CustomerID becomes 0 and the filter becomes ro.CustId
        ' = 0.
        If Not Parameters.Customer Is Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            Dim CustomerIDValue As Long = 0
            Long.TryParse(Parameters.Customer.CustomerID, CustomerIDValue)
            SQLWhereClause &= String.Format(" AND ro.CustId = {0} ", CustomerIDValue)
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY ro.RepairOrderID "
        End If

        ' Same pattern for the vehicle: the parsed value, or 0 if parsing fails, is matched
        ' against ro.VehicleID.
        If Not Parameters.Vehicle Is Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            Dim VehicleIDValue As Long = 0
            Long.TryParse(Parameters.Vehicle.VehicleID, VehicleIDValue)
            SQLWhereClause &= String.Format(" AND ro.VehicleID = {0} ", VehicleIDValue)
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY ro.RepairOrderID "
        End If

        ' Same pattern for a single order, matched on RepairOrderID rather than on the displayed
        ' OrderNumber.
        If Not Parameters.WorkOrder Is Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            Dim WorkOrderIDValue As Long = 0
            Long.TryParse(Parameters.WorkOrder.WorkOrderID, WorkOrderIDValue)
            SQLWhereClause &= String.Format(" AND ro.RepairOrderID = {0} ", WorkOrderIDValue)
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY ro.RepairOrderID "
        End If

        ' Phases 2, 3 and 4 are the ones kept; by the OrderType CASE above these show as Estimate,
        ' Repair Order and, for phase 4, Invoice.
        If Parameters.WorkInProgress Then
            SQLWhereClause &= " AND ro.RepairOrderPhaseID IN (2,3,4) "
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY OrderNumber DESC "
        End If

        ' The text matches either the exact order number as text or any part of the customer's
        ' last name; "1042" finds order 1042 and also last names containing "1042". The text
        ' passes through toParam before being placed inside the quotes.
        If Not Parameters.SearchText Is Nothing AndAlso Parameters.SearchText <> String.Empty Then
            SQLWhereClause &= String.Format(" AND (CAST(ISNULL(SM.RecordNumber.RecordNumberId, ro.RepairOrderId) AS nvarchar(50)) = '{0}' OR ISNULL(Customers.LastName, '') LIKE '%{0}%') ", Parameters.SearchText.toParam())
            If SQLOrderBy = String.Empty Then SQLOrderBy = " ORDER BY OrderNumber DESC "
        End If


        ' With no filter the query is never run and an empty list is returned; status-tracker mode
        ' always adds a condition, so it always queries.
        If SQLWhereClause <> String.Empty Then
            SQL &= SQLWhereClause & SQLOrderBy

            Dim dt = _DatabaseConnection.FillDataTable(SQL)

            ' Most columns are wrapped in ISNULL or COALESCE in the SQL, which lets these direct
            ' assignments take the values without DBNull checks.
            For Each dr As DataRow In dt.Rows
                Dim Order As New WorkOrderItem
                With Order
                    .WorkOrderID = dr("OrderID")
                    .WorkOrderNumber = dr("OrderNumber")
                    .OdometerIn = dr("OdometerIn")
                    .OdometerOut = dr("OdometerOut")
                    .HatNumber = dr("HatNumber")
                    .OrderDate = dr("OrderDate")
                    .HoursTotal = dr("HoursTotal")
                    .Profit = dr("Profit")
                    .Status = dr("Status")
                    .IsPosted = dr("IsPosted")
                    .OrderTotal = dr("OrderTotal")
                    .TaxTotal = dr("TaxTotal")
                    .LaborTotal = dr("LaborTotal")
                    .PartsTotal = dr("PartsTotal")
                    .SubletTotal = dr("SubletTotal")
                    .DiscountTotal = dr("DiscountTotal")
                    .CollectedTotal = dr("CollectedTotal")
                    .MiscTotal = dr("MiscTotal")
                    ' CollectedTotal is COALESCEd to 0, so an order with no payments owes its full
                    ' total; 460 ordered with 200 collected gives a BalanceDue of 260.
                    .BalanceDue = .OrderTotal - .CollectedTotal
                    ' The CASE in the SQL yields only these three strings, so one branch always
                    ' sets WorkOrderType; the strings must stay identical on both sides.
                    Select Case dr("OrderType")
                        Case "Estimate" : .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order" : .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice" : .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select
                    ' Missing customers, vehicles and employees arrive as 0 through ISNULL, so
                    ' these related objects are created only for positive IDs and otherwise stay
                    ' unset.
                    If dr("CustomerID") > 0 Then .Customer = New CustomerItem() With {.CustomerID = dr("CustomerID"), .Company = dr("Company"), .FirstName = dr("FirstName"), .LastName = dr("LastName")}
                    If dr("VehicleID") > 0 Then .Vehicle = New VehicleItem() With {.VehicleID = dr("VehicleID"), .Year = dr("VehicleYear"), .Make = dr("VehicleMake"), .Model = dr("VehicleModel")}
                    If dr("ServiceWriterID") > 0 Then .ServiceWriterEmployee = New EmployeeItem() With {.EmployeeID = dr("ServiceWriterID"), .FirstName = dr("ServiceWriterFirstName"), .LastName = dr("ServiceWriterLastName")}
                    If dr("TechnicianID") > 0 Then .TechnicianEmployee = New EmployeeItem() With {.EmployeeID = dr("TechnicianID"), .FirstName = dr("TechnicianFirstName"), .LastName = dr("TechnicianLastName")}
                End With
                OrderList.Add(Order)
            Next

            ' Because status-tracker mode sorts by phase timestamp descending, row 0 holds the
            ' newest phase change; saving it moves the cutoff forward for the next call. With no
            ' rows the setting is left unchanged, so the next call checks the same window again.
            If Parameters.IsStatusTracker Then
                If OrderList.Count > 0 Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(dt.Rows(0)("PhaseChangeDate")))
                End If
            End If
        End If

        ' Returns an empty list when no filter applied or no rows matched.
        Return OrderList
    End Function

End Class
