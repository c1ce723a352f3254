' Builds SQL Server queries against the SM schema from search-parameter objects and maps each
' result row into work order, vehicle, or line-item-employee items. Each Get method starts from a
' fixed SELECT ending in "WHERE 1 = 1" and appends one " AND ..." fragment per supplied filter. It
' queries through _DatabaseConnection only when at least one fragment was added; with no filters
' it returns an empty list. GetWorkOrders also takes its ORDER BY from the first filter that
' supplies one. In status-tracker mode it reads a saved timestamp from Settings and writes it back
' after the query, so each call in that mode picks up where the previous one stopped.
Imports System.Data.SqlClient

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "ROOP"

    ''' <summary>
    ''' Work orders matching every supplied filter are returned, with customer, vehicle, service
    ''' writer and technician attached only when the row carries a positive ID for them.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim Results As New List(Of WorkOrderItem)
        ' Each column is already shaped for mapping: ISNULL/COALESCE turn missing links into 0 or
        ' an empty string. The phase ID picks OrderType: 2 is Estimate, 3 is Repair Order, and any
        ' other phase is Invoice. IsPosted is 1 only for phases 6 and 7. Profit is the pre-tax
        ' total times MarginPct percent; for example (110 - 10) * 25 / 100.0 gives 25. An order
        ' with several RepairOrderTechs rows of the same role appears once per matching row.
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
					COALESCE((select sum(Amount) from SM.Payment where RepairOrderId = ro.RepairOrderId AND DeletionDate IS NULL group by RepairOrderId),0) as CollectedTotal,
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
        ' Fragments accumulate here. OrderBy keeps the first value set by any block below, so the
        ' order of these If blocks decides the sort when several filters apply.
        Dim WhereClause As String = String.Empty
        Dim OrderBy As String = String.Empty

        ' This block is checked first, so in status-tracker mode the sort is always newest phase
        ' change first. The save at the end of the method depends on that order.
        If Parameters.IsStatusTracker Then
            ' The setting holds the phase-change stamp of the newest order reported by the
            ' previous status-tracker call.
            Dim LastStatusDate As Date = Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate")
            ' The watermark is written as whole seconds, so the one-second shift stops the last
            ' reported change from matching again. For example, a saved 10:15:30 only admits
            ' stamps from 10:15:31 on.
            WhereClause &= $" AND ro.RepairOrderPhaseId = 3 And SM.BOT_RepairOrderPhase.DateTimeStamp >= DateAdd(Second, 1, '{LastStatusDate.ToString("yyyy-MM-dd HH:mm:ss")}') "
            ' Status-tracker mode also limits results to phase 3 and requires a non-null
            ' phase-change stamp, because the inner comparison is false for NULL.
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
            End If
        End If

        ' A Date that was never set equals Nothing, which is Date.MinValue, so an unset StartDate
        ' adds no filter.
        If Parameters.StartDate <> Nothing Then
            ' The start bound begins at midnight of StartDate; the end bound below covers the
            ' whole of EndDate.
            WhereClause &= $" AND  ro.DatePosted >= '{Parameters.StartDate.ToString("yyyy-MM-dd")} 0:0' "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY ro.DatePosted "
            End If
        End If

        If Parameters.EndDate <> Nothing Then
            ' Adding one day and using "<" includes every time of day on EndDate. For example, an
            ' EndDate of the 5th becomes "DatePosted < the 6th", so 23:59 on the 5th still
            ' matches.
            WhereClause &= $" AND  ro.DatePosted < '{Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd")}' "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY ro.DatePosted "
            End If
        End If

        ' IDs arrive as strings; an empty string means no filter, and CLng throws if the text is
        ' not numeric.
        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            WhereClause &= $" AND ro.CustId = {CLng(Parameters.Customer.CustomerID)} "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY ro.RepairOrderID "
            End If
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            WhereClause &= $" AND ro.VehicleID = {CLng(Parameters.Vehicle.VehicleID)} "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY ro.RepairOrderID "
            End If
        End If


        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            WhereClause &= $" AND ro.RepairOrderID = {CLng(Parameters.WorkOrder.WorkOrderID)} "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY ro.RepairOrderID "
            End If
        End If

        ' Work in progress means phases 2 through 4, which spans estimates, repair orders and
        ' phase 4.
        If Parameters.WorkInProgress Then
            WhereClause &= " AND ro.RepairOrderPhaseID IN (2,3,4) "
            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY OrderNumber DESC "
            End If
        End If

        ' Search text matches either the displayed order number exactly, using the RecordNumberId
        ' or else the RepairOrderId as text, or any part of the customer's last name.
        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            WhereClause &= $" AND (CAST(ISNULL(SM.RecordNumber.RecordNumberId, ro.RepairOrderId) AS nvarchar(50)) = '{Parameters.SearchText.toParam()}' OR ISNULL(Customers.LastName, '') LIKE '%{Parameters.SearchText.toParam()}%') "

            If OrderBy = String.Empty Then
                OrderBy = " ORDER BY OrderNumber DESC "
            End If
        End If

        ' Without any filter the query is never run, so an empty parameter set cannot return the
        ' whole RepairOrder table.
        If WhereClause <> String.Empty Then
            SQL &= WhereClause & OrderBy
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each row As DataRow In dt.Rows
                Dim item As New WorkOrderItem
                With item
                    ' Row values are assigned through late-bound conversion to each property's
                    ' type.
                    .WorkOrderID = row("OrderID")
                    .WorkOrderNumber = row("OrderNumber")
                    .OdometerIn = row("OdometerIn")
                    .OdometerOut = row("OdometerOut")
                    .HatNumber = row("HatNumber")
                    .OrderDate = row("OrderDate")
                    .HoursTotal = row("HoursTotal")
                    .Profit = row("Profit")
                    .Status = row("Status")
                    .IsPosted = row("IsPosted")
                    .OrderTotal = row("OrderTotal")
                    .TaxTotal = row("TaxTotal")
                    .LaborTotal = row("LaborTotal")
                    .PartsTotal = row("PartsTotal")
                    .SubletTotal = row("SubletTotal")
                    .DiscountTotal = row("DiscountTotal")
                    .CollectedTotal = row("CollectedTotal")
                    .MiscTotal = row("MiscTotal")
                    ' The balance is derived locally rather than read from the database. For
                    ' example, an OrderTotal of 500 with 200 in non-deleted payments gives a
                    ' BalanceDue of 300.
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    ' These literals must match the CASE labels in the SELECT exactly; a label
                    ' that matches no Case leaves WorkOrderType at its default.
                    Select Case row("OrderType")
                        Case "Estimate"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select

                    ' The SQL maps a missing customer to 0, so Customer stays Nothing for orders
                    ' with no customer. The same 0 convention drives the vehicle and employee
                    ' checks below.
                    If row("CustomerID") > 0 Then
                        .Customer = New CustomerItem
                        With .Customer
                            .CustomerID = row("CustomerID")
                            .Company = row("Company")
                            .FirstName = row("FirstName")
                            .LastName = row("LastName")
                        End With
                    End If

                    If row("VehicleID") > 0 Then
                        .Vehicle = New VehicleItem
                        With .Vehicle
                            .VehicleID = row("VehicleID")
                            .Year = row("VehicleYear")
                            .Make = row("VehicleMake")
                            .Model = row("VehicleModel")
                        End With
                    End If

                    If row("ServiceWriterID") > 0 Then
                        .ServiceWriterEmployee = New EmployeeItem
                        With .ServiceWriterEmployee
                            .EmployeeID = row("ServiceWriterID")
                            .FirstName = row("ServiceWriterFirstName")
                            .LastName = row("ServiceWriterLastName")
                        End With
                    End If

                    ' DataRow column lookup falls back to a case-insensitive match, so
                    ' "TechnicianID" finds the alias TechnicianId.
                    If row("TechnicianID") > 0 Then
                        .TechnicianEmployee = New EmployeeItem
                        With .TechnicianEmployee
                            .EmployeeID = row("TechnicianID")
                            .FirstName = row("TechnicianFirstName")
                            .LastName = row("TechnicianLastName")
                        End With
                    End If

                End With
                Results.Add(item)
            Next


            ' The watermark advances only when rows came back, so an empty poll leaves the saved
            ' stamp unchanged.
            If Parameters.IsStatusTracker Then
                If Results.Count > 0 Then
                    ' Row 0 holds the newest stamp because status-tracker mode sorts DESC by
                    ' DateTimeStamp. Saving it means the next call, after its one-second shift,
                    ' starts just past this change.
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(dt.Rows(0)("PhaseChangeDate")))
                End If
            End If
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Vehicles matching all supplied filters are returned, always sorted by year, make and model.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim Results As New List(Of VehicleItem)
        ' Each vehicle is left-joined to its mobile image record and body style; a vehicle with
        ' several image rows appears once per image.
        Dim SQL As String = "SELECT ISNULL(Vehicle.VehicleId, '') AS VehicleID, 
                    ISNULL(SM.VehicleYear(SM.Vehicle.VehicleId), '') AS VehicleYear, 
	                ISNULL(SM.VehicleMakeName(Vehicle.VehicleId), '') AS VehicleMake, 
	                ISNULL(SM.VehicleModelName(Vehicle.VehicleId), '') AS VehicleModel,
	                ISNULL(UnitNo, '') AS UnitNo, 
	                ISNULL(License, '') AS License, 
	                ISNULL(SM.Vehicle.LicenseState, '') AS LicenseState,
	                ISNULL(SM.Vehicle.Color, '') AS ExteriorColor,
	                ISNULL(SM.fnVehicleTransmissionString(SM.Vehicle.VehicleID), '') AS Transmission,
	                ISNULL(SM.fnVehicleEngineString(SM.Vehicle.VehicleID), '') AS Engine,
                    ISNULL(DMV.BodyStyle.Name, '') AS BodyStyle,
	                ISNULL(VIN, '') AS Vin,
	                ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage
                FROM SM.Vehicle 
                LEFT OUTER JOIN SM.BOT_Mobile_VehicleImage ON Vehicle.VehicleID = BOT_Mobile_VehicleImage.VehicleID
                LEFT OUTER JOIN DMV.BodyStyle on Vehicle.BodyId = BodyStyle.BodyStyleId
            WHERE 1 = 1
          "
        Dim WhereClause As String = String.Empty
        Dim OrderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            ' Lookups by customer, license and VIN add "Deleted <> 1". A lookup by VehicleID alone
            ' does not, so it can still return a vehicle flagged as deleted.
            WhereClause &= $" AND Vehicle.Deleted <> 1 AND Vehicle.CustID = {CLng(Parameters.Customer.CustomerID)} "
        End If

        ' Filters within Vehicle combine with AND. Supplying both a license and a VIN requires
        ' both to match the same vehicle.
        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                WhereClause &= $" AND Vehicle.VehicleID = {CLng(Parameters.Vehicle.VehicleID)} "
            End If

            ' VB treats a Nothing string as equal to String.Empty, so a license or VIN left as
            ' Nothing adds no filter.
            If Parameters.Vehicle.License <> String.Empty Then
                WhereClause &= $" AND Vehicle.Deleted <> 1 AND Vehicle.License = '{Parameters.Vehicle.License.toParam()}' "
            End If

            If Parameters.Vehicle.VIN <> String.Empty Then
                WhereClause &= $" AND Vehicle.Deleted <> 1 AND Vehicle.VIN = '{Parameters.Vehicle.VIN.toParam()}' "
            End If
        End If

        If WhereClause <> String.Empty Then
            SQL &= WhereClause & OrderBy
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each row As DataRow In dt.Rows
                Dim item As New VehicleItem
                With item
                    .VehicleID = row("VehicleID")
                    .Year = row("VehicleYear")
                    .Make = row("VehicleMake")
                    .Model = row("VehicleModel")
                    .License = row("License")
                    .LicenseState = row("LicenseState")
                    .ExteriorColor = row("ExteriorColor")
                    .Transmission = row("Transmission")
                    .Engine = row("Engine")
                    .BodyStyle = row("BodyStyle")
                    .VIN = row("Vin")
                    .UnitNumber = row("UnitNo")
                    .ImageUnique = row("VehicleImage")
                End With
                Results.Add(item)
            Next
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Get Line Item Employees
    ''' </summary>
    ''' <param name="Parameters"></param>
    ''' <returns></returns>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim Results As New List(Of LineItemEmployeeItem)

        ' LaborCost depends on the employee's pay type. For PayTypeId 1, WageAmount is multiplied
        ' by HoursPay. For PayTypeId 2, WageAmount is divided by 52 × PayPeriodHours, then
        ' multiplied by HoursPay; a zero PayPeriodHours falls to the ELSE branch and avoids
        ' division by zero. Any other pay type gives 0 before commission. For example, PayTypeId
        ' 2, WageAmount 52000, PayPeriodHours 40, HoursPay 2 and Commission 10 gives 52000 / 2080
        ' × 2 + 10 = 60. The inner joins keep only tech rows whose line item sits on a repair
        ' order and whose employee exists.
        Dim SQL As String = "SELECT                         SM.LineItem.LineItemID,
                                            SM.LineItemTechs.LineItemTechsID,
                                            ISNULL(SM.Employee.EmployeeID, '') AS EmployeeID,
				                            ISNULL(SM.Employee.FirstName, '') AS FirstName,
				                            ISNULL(SM.Employee.LastName, '') AS LastName,
				                            COALESCE (SM.LineItemTechs.HoursActual, 0) AS ActualHours,
				                            CASE 
				                            WHEN  Employee.PayTypeId = 1 THEN COALESCE (SM.Employee.WageAmount, 0) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				                            WHEN  Employee.PayTypeId = 2 AND COALESCE(PayPeriodHours, 0) > 0 THEN (COALESCE (SM.Employee.WageAmount, 0) /  (52 * PayPeriodHours)) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				                            ELSE 0 END + COALESCE(LineItemTechs.Commission, 0) AS LaborCost, 
				                            COALESCE (SM.LineItemTechs.HoursPay, 0) AS AssignedHours
                FROM            SM.LineItemTechs INNER JOIN
                                         SM.LineItem ON SM.LineItem.LineItemId = SM.LineItemTechs.LineItemId INNER JOIN
                                         SM.Employee ON SM.Employee.EmployeeId = SM.LineItemTechs.EmployeeId INNER JOIN
                                         SM.RepairOrderLineItemSequence ON SM.LineItem.LineItemId = SM.RepairOrderLineItemSequence.LineItemId INNER JOIN
                                         SM.RepairOrder ON SM.RepairOrderLineItemSequence.RepairOrderId = SM.RepairOrder.RepairOrderId
                WHERE 1 = 1
            "
        ' No ORDER BY is ever added here, so the row order is whatever SQL Server returns.
        Dim WhereClause As String = String.Empty

        If Parameters.LineItem IsNot Nothing AndAlso Parameters.LineItem.LineItemID <> String.Empty Then
            WhereClause &= $" AND LineItem.LineItemID = {CLng(Parameters.LineItem.LineItemID)} "
        End If

        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            WhereClause &= $" AND RepairOrder.RepairOrderID = {CLng(Parameters.WorkOrder.WorkOrderID)} "
        End If

        ' With neither a line item nor a work order supplied, no query runs and the list comes
        ' back empty.
        If WhereClause <> String.Empty Then
            SQL &= WhereClause
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each row As DataRow In dt.Rows
                Dim item As New LineItemEmployeeItem
                With item
                    .LineItemEmployeeID = row("LineItemTechsID")
                    .Employee = New EmployeeItem
                    With .Employee
                        ' The column is aliased EmployeeID; DataRow's case-insensitive fallback
                        ' lets "EmployeeId" resolve to it.
                        .EmployeeID = row("EmployeeId")
                        .FirstName = row("FirstName")
                        .LastName = row("LastName")
                    End With
                    ' The SELECT already COALESCEs these three values to 0 before they reach this
                    ' mapping.
                    .AssignedHours = CheckDbNull(row("AssignedHours"), 0)
                    .ActualHours = CheckDbNull(row("ActualHours"), 0)
                    .LaborCost = CheckDbNull(row("LaborCost"), 0)
                End With
                Results.Add(item)
            Next
        End If

        Return Results
    End Function
    ''' <summary>
    ''' Asks SQL Server for the name of the machine it runs on. Any exception is caught and an empty
    ''' string is returned.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim results As String = String.Empty
        Try
            results = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception

        End Try
        Return results
    End Function
#End Region

End Class
