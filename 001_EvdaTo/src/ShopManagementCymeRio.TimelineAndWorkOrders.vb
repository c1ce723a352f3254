' Builds two read-only views over the shop database for the ShopManagement base API: a
' newest-first event timeline for one customer, and a filtered list of work orders with money
' totals and assigned staff. Each method writes a SQL string, runs it through
' _DatabaseConnection.FillDataTable and turns every returned row into a model object.
' GetWorkOrders also reads and writes a saved timestamp in Settings when used as a status tracker.
' Because of that saved timestamp, each tracker call returns only orders whose phase changed after
' the last one reported. The two methods share nothing besides the connection and Settings.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Returns an empty list when Customer is Nothing or its CustomerID is empty; no query is run
    ''' in that case.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim result As New List(Of TimeLineItem)

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim query = " 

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

            ' The {0} placeholder becomes the numeric customer id: "1042" gives SET @CustomerID =
            ' 1042. A non-numeric id makes CLng throw before any query runs. The SQL holds no
            ' other braces; any brace added to it must be doubled, or String.Format throws.
            query = String.Format(query, CLng(Customer.CustomerID))

            ' Rows arrive already sorted by DateTimeStamp descending, and the loop keeps that
            ' order, so the returned list is newest first.
            Dim dt = _DatabaseConnection.FillDataTable(query)
            For Each dr As DataRow In dt.Rows
                ' Each row is converted on its own. A row that fails any conversion below, such as
                ' a NULL DateTimeStamp reaching CDate, is left out, and the loop moves on to the
                ' next row.
                Try
                    Dim tli As New TimeLineItem

                    tli.TypeID = CType(dr.Item("TypeID"), TimeLineItem.TimeLineType)
                    ' ItemID is NULL for text message and phone call events (types 4 and 13),
                    ' which become an empty string here.
                    tli.ItemID = CheckDbNull(dr.Item("ItemID"), String.Empty)
                    tli.DateTimeStamp = CDate(dr.Item("DateTimeStamp"))
                    tli.Title = dr.Item("Title")
                    tli.Description = CheckDbNull(dr.Item("Description"), String.Empty)
                    ' Only types 2, 3, 9, 14 and 15 select an amount; every other type leaves
                    ' Dollars as Nothing.
                    tli.Dollars = CheckDbNull(dr.Item("Dollars"), Nothing)
                    If Not IsDBNull(dr.Item("ImageGuid")) Then tli.ImageGuid = dr.Item("ImageGuid").ToString
                    ' VehicleID is NULL for text and phone events, so those items get no vehicle
                    ' fields. The query's LEFT join can still return NULL year, make or model when
                    ' no Vehicle row matches; these become empty strings.
                    If Not IsDBNull(dr.Item("VehicleID")) Then
                        tli.Vehicle.VehicleID = dr.Item("VehicleID")
                        tli.Vehicle.Year = CheckDbNull(dr.Item("VehicleYear"), String.Empty)
                        tli.Vehicle.Make = CheckDbNull(dr.Item("VehicleMake"), String.Empty)
                        tli.Vehicle.Model = CheckDbNull(dr.Item("VehicleModel"), String.Empty)
                    End If
                    ' Only inspection events (types 1 to 3) select a technician. Other types
                    ' insert an empty string rather than NULL, so the name is usually "" and is
                    ' Nothing only when the column itself is NULL.
                    tli.Technician.Name = CheckDbNull(dr.Item("Technician"), Nothing)
                    result.Add(tli)
                Catch ex As Exception

                End Try
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Builds the query from whichever filters in Parameters are set. With no filter set, it runs
    ''' nothing and returns an empty list.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim result As New List(Of WorkOrderItem)
        ' Every column that is later assigned directly or compared with > 0 is defaulted with
        ' ISNULL or COALESCE, so those values can't arrive as DBNull. OrderType comes from the
        ' phase: 2 is Estimate, 3 is Repair Order, and anything else is Invoice. IsPosted is 1
        ' only for phases 6 and 7. OrderDate is the first non-null of several dates, falling back
        ' to the current time. Profit is pre-tax total times margin percent: total 500, tax 40,
        ' margin 25 gives 460 * 25 / 100 = 115. WHERE 1 = 1 lets every filter start with AND.
        Dim query As String = "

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

        ' Conditions accumulate with AND. SortClause is set only by the first filter that applies,
        ' in the order below, and later filters keep it. For example, a customer plus
        ' WorkInProgress search sorts by ro.RepairOrderID.
        Dim WhereClause As String = String.Empty
        Dim SortClause As String = String.Empty

        'Status Tracker
        If Parameters.IsStatusTracker Then
            Dim LastWorkOrderStatusDate As Date = Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate")
            ' Only orders in phase 3 whose current phase stamp is later than the saved time plus
            ' one second are returned. The saved time is written without fractional seconds:
            ' 10:15:30.4 becomes 10:15:30, and the filter then needs more than 10:15:31. As a
            ' result, the order already reported is not returned again.
            WhereClause &= String.Format(" AND ro.RepairOrderPhaseId = 3 And SM.BOT_RepairOrderPhase.DateTimeStamp > DateAdd(Second, 1, '{0}') ", LastWorkOrderStatusDate.ToString("yyyy-MM-dd HH:mm:ss"))
            If SortClause = String.Empty Then SortClause = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
        End If

        ' A Date compared with Nothing is compared with Date.MinValue, so an unset StartDate adds
        ' no filter.
        If Parameters.StartDate <> Nothing Then
            ' The start bound is midnight of StartDate. The end bound below stops before
            ' midnight after EndDate, so the whole of that day is included.
            WhereClause &= String.Format(" AND  ro.DatePosted >= '{0} 0:0' ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If SortClause = String.Empty Then SortClause = " ORDER BY ro.DatePosted "
        End If

        If Parameters.EndDate <> Nothing Then
            ' For an EndDate of day D, the bound is DatePosted before midnight starting D + 1, so
            ' every time on day D is kept.
            WhereClause &= String.Format(" AND  ro.DatePosted < DateAdd(Day, 1, '{0}') ", Parameters.EndDate.ToString("yyyy-MM-dd"))
            If SortClause = String.Empty Then SortClause = " ORDER BY ro.DatePosted "
        End If

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            ' CLng throws on a non-numeric CustomerID before the query is built; the vehicle and
            ' work order filters below behave the same way.
            WhereClause &= String.Format(" AND ro.CustId = {0} ", CLng(Parameters.Customer.CustomerID))
            If SortClause = String.Empty Then SortClause = " ORDER BY ro.RepairOrderID "
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            WhereClause &= String.Format(" AND ro.VehicleID = {0} ", CLng(Parameters.Vehicle.VehicleID))
            If SortClause = String.Empty Then SortClause = " ORDER BY ro.RepairOrderID "
        End If

        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            WhereClause &= String.Format(" AND ro.RepairOrderID = {0} ", CLng(Parameters.WorkOrder.WorkOrderID))
            If SortClause = String.Empty Then SortClause = " ORDER BY ro.RepairOrderID "
        End If

        If Parameters.WorkInProgress Then
            ' Limits results to phases 2, 3 and 4. By the OrderType CASE, phase 4 rows are
            ' labelled Invoice even though they count as work in progress.
            WhereClause &= " AND ro.RepairOrderPhaseID IN (2,3,4) "
            If SortClause = String.Empty Then SortClause = " ORDER BY OrderNumber DESC "
        End If

        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            ' The text is passed through toParam and used twice. It matches the shown order number
            ' exactly (the record number, or the order id when there is none), or appears anywhere
            ' in the customer's last name.
            WhereClause &= String.Format(" AND (CAST(ISNULL(SM.RecordNumber.RecordNumberId, ro.RepairOrderId) AS nvarchar(50)) = '{0}' OR ISNULL(Customers.LastName, '') LIKE '%{0}%') ", Parameters.SearchText.toParam)
            If SortClause = String.Empty Then SortClause = " ORDER BY OrderNumber DESC "
        End If

        ' When no filter applied, no query is sent and result stays empty.
        If WhereClause <> String.Empty Then
            query &= WhereClause & SortClause

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
            For Each dr As DataRow In dt.Rows
                Dim WorkOrder As New WorkOrderItem
                With WorkOrder
                    ' Values are copied straight from the row into the item.
                    .WorkOrderID = dr.Item("OrderID")
                    .WorkOrderNumber = dr.Item("OrderNumber")
                    .OdometerIn = dr.Item("OdometerIn")
                    .OdometerOut = dr.Item("OdometerOut")
                    .HatNumber = dr.Item("HatNumber")
                    .OrderDate = dr.Item("OrderDate")
                    .HoursTotal = dr.Item("HoursTotal")
                    .Profit = dr.Item("Profit")
                    .Status = dr.Item("Status")
                    .IsPosted = dr.Item("IsPosted")
                    .OrderTotal = dr.Item("OrderTotal")
                    .TaxTotal = dr.Item("TaxTotal")
                    .LaborTotal = dr.Item("LaborTotal")
                    .PartsTotal = dr.Item("PartsTotal")
                    .SubletTotal = dr.Item("SubletTotal")
                    .DiscountTotal = dr.Item("DiscountTotal")
                    .CollectedTotal = dr.Item("CollectedTotal")
                    .MiscTotal = dr.Item("MiscTotal")
                    ' Balance is worked out here rather than in SQL: total 460 with 200 collected
                    ' leaves 260. CollectedTotal is 0 when there are no payments, so the balance
                    ' is then the whole total.
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    ' These strings must match the CASE labels in the query exactly; an unmatched
                    ' label leaves WorkOrderType at its default.
                    Select Case dr.Item("OrderType")
                        Case "Estimate"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select

                    ' The query turns a missing customer into 0, so an order without one leaves
                    ' Customer unset. The vehicle, service writer and technician checks below
                    ' follow the same rule.
                    If dr.Item("CustomerID") > 0 Then
                        .Customer = New CustomerItem With {.CustomerID = dr.Item("CustomerID"), .Company = dr.Item("Company"), .FirstName = dr.Item("FirstName"), .LastName = dr.Item("LastName")}
                    End If

                    If dr.Item("VehicleID") > 0 Then
                        .Vehicle = New VehicleItem With {.VehicleID = dr.Item("VehicleID"), .Year = dr.Item("VehicleYear"), .Make = dr.Item("VehicleMake"), .Model = dr.Item("VehicleModel")}
                    End If

                    If dr.Item("ServiceWriterID") > 0 Then
                        .ServiceWriterEmployee = New EmployeeItem With {.EmployeeID = dr.Item("ServiceWriterID"), .FirstName = dr.Item("ServiceWriterFirstName"), .LastName = dr.Item("ServiceWriterLastName")}
                    End If

                    If dr.Item("TechnicianID") > 0 Then
                        .TechnicianEmployee = New EmployeeItem With {.EmployeeID = dr.Item("TechnicianID"), .FirstName = dr.Item("TechnicianFirstName"), .LastName = dr.Item("TechnicianLastName")}
                    End If
                End With

                result.Add(WorkOrder)

            Next
            ' After a tracker run, the first row's PhaseChangeDate is saved so the next call
            ' returns only later changes. The first row is the newest because of the tracker sort.
            ' The tracker filter needs that stamp to be non-null, so CDate always gets a value
            ' here. With no rows, the saved date is left unchanged.
            If Parameters.IsStatusTracker Then
                If result.Count > 0 Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(dt.Rows(0).Item("PhaseChangeDate")))
                End If
            End If


        End If


        Return result

    End Function
End Class
