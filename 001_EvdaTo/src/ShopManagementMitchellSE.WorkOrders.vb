Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports System.Net.HttpStatusCode
Imports System.Web
Imports System.Drawing
Imports ExtendedTextbox

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As System.Collections.Generic.List(Of WorkOrderItem)
        Dim Result As New List(Of WorkOrderItem)

        Dim SqlCmd As String = "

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
 
                    BOT_RepairOrderPhase.DateTimeStamp AS PhaseChangeDate,

					ISNULL(serviceWriterEmployee.EmployeeId, 0) As ServiceWriterID,
					ISNULL(serviceWriterEmployee.FirstName, '') As ServiceWriterFirstName,
					ISNULL(serviceWriterEmployee.LastName, '') As ServiceWriterLastName,
					ISNULL(technicianEmployee.EmployeeId, 0) As TechnicianId,
					ISNULL(technicianEmployee.FirstName, '') As TechnicianFirstName,
					ISNULL(technicianEmployee.LastName, '') As TechnicianLastName,
                    ro.PromiseDate AS PromiseDateTime ,
                    ISNULL(BOT_Report_Workflow.SequenceNumber, 9999) AS WorkflowSequence,
                    ISNULL(t.TotalHours, 0) AS HoursTotal
                FROM SM.RepairOrder ro LEFT OUTER JOIN 
						SM.Customers ON ro.CustId = SM.Customers.CustId LEFT OUTER JOIN 
						SM.RecordNumber ON ro.RepairOrderId = SM.RecordNumber.RepairOrderId LEFT OUTER JOIN 
						SM.BOT_RepairOrderPhase ON ro.RepairOrderID = BOT_RepairOrderPhase.RepairOrderID AND ro.RepairOrderPhaseID = [BOT_RepairOrderPhase].RepairOrderPhaseID  LEFT OUTER JOIN
						SM.RepairOrderTechs serviceWriter ON ro.RepairOrderId = serviceWriter.RepairOrderId AND serviceWriter.TechRoleId = 1 LEFT OUTER JOIN
						SM.Employee serviceWriterEmployee ON serviceWriter.TechnicianId = serviceWriterEmployee.EmployeeId LEFT OUTER JOIN
						SM.RepairOrderTechs technician ON ro.RepairOrderId = technician.RepairOrderId AND technician.TechRoleId = 2 LEFT OUTER JOIN
						SM.Employee technicianEmployee ON technician.TechnicianId = technicianEmployee.EmployeeId LEFT OUTER JOIN
                        SM.BOT_Report_Workflow ON ro.RepairOrderID = BOT_Report_Workflow.RepairOrderID LEFT OUTER JOIN
						(
							SELECT RepairOrderLineItemSequence.RepairOrderId, SUM(LaborItem.HoursCharged) AS TotalHours
							FROM SM.LaborItem INNER JOIN
								SM.LineItem ON  LineItem.LineItemId = LaborItem.LineItemId INNER JOIN
								SM.RepairOrderLineItemSequence ON SM.LineItem.LineItemId = SM.RepairOrderLineItemSequence.LineItemID
							GROUP BY RepairOrderLineItemSequence.RepairOrderId
						) t ON ro.RepairOrderId = t.RepairOrderId
               WHERE 1 = 1    
            "

        Dim SqlParams As String = String.Empty
        Dim SqlSort As String = String.Empty

        If Parameters.IsStatusTracker Then
            Dim LastStatusDate As Date = Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate")
            SqlParams &= String.Format(" AND ro.RepairOrderPhaseId = 3 And SM.BOT_RepairOrderPhase.DateTimeStamp >= DateAdd(Second, 1, '{0}') ", LastStatusDate.ToString("yyyy-MM-dd HH:mm:ss"))
            If SqlSort = String.Empty Then SqlSort = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
        End If

        If Parameters.StartDate <> Nothing Then
            SqlParams &= String.Format(" AND  ro.DatePosted >= '{0} 0:0' ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If SqlSort = String.Empty Then SqlSort = " ORDER BY ro.DatePosted "
        End If

        If Parameters.EndDate <> Nothing Then
            SqlParams &= String.Format(" AND  ro.DatePosted < '{0}' ", Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd"))
            If SqlSort = String.Empty Then SqlSort = " ORDER BY ro.DatePosted "
        End If

        If Parameters.Customer IsNot Nothing Then
            If Parameters.Customer.CustomerID <> String.Empty Then
                SqlParams &= String.Format(" AND ro.CustId = {0} ", CLng(Parameters.Customer.CustomerID))
                If SqlSort = String.Empty Then SqlSort = " ORDER BY ro.RepairOrderID "
            End If
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                SqlParams &= String.Format(" AND ro.VehicleID = {0} ", CLng(Parameters.Vehicle.VehicleID))
                If SqlSort = String.Empty Then SqlSort = " ORDER BY ro.RepairOrderID "
            End If
        End If

        If Parameters.WorkOrder IsNot Nothing Then
            If Parameters.WorkOrder.WorkOrderID <> String.Empty Then
                SqlParams &= String.Format(" AND ro.RepairOrderID = {0} ", CLng(Parameters.WorkOrder.WorkOrderID))
                If SqlSort = String.Empty Then SqlSort = " ORDER BY ro.RepairOrderID "
            End If
        End If

        If Parameters.WorkInProgress Then
            SqlParams &= " AND ro.RepairOrderPhaseID IN (2,3,4) "
            If SqlSort = String.Empty Then SqlSort = " ORDER BY OrderNumber DESC "
        End If

        If Parameters.SearchText IsNot Nothing Then
            If Parameters.SearchText <> String.Empty Then
                SqlParams &= String.Format(" AND (CAST(ISNULL(SM.RecordNumber.RecordNumberId, ro.RepairOrderId) AS nvarchar(50)) = '{0}' OR ISNULL(Customers.LastName, '') LIKE '%{0}%') ", Parameters.SearchText.toParam)
                If SqlSort = String.Empty Then SqlSort = " ORDER BY OrderNumber DESC "
            End If
        End If

        If SqlParams <> String.Empty Then

            SqlCmd &= SqlParams & SqlSort

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

            For Each Row As DataRow In DT.Rows

                Dim WorkOrder As New WorkOrderItem

                With WorkOrder
                    .WorkOrderID = Row("OrderID")
                    .WorkOrderNumber = Row("OrderNumber")
                    .OdometerIn = Row("OdometerIn")
                    .OdometerOut = Row("OdometerOut")
                    .HatNumber = Row("HatNumber")
                    .OrderDate = Row("OrderDate")
                    .HoursTotal = Row("HoursTotal")
                    .Profit = Row("Profit")
                    .Status = Row("Status")
                    .IsPosted = Row("IsPosted")
                    .OrderTotal = Row("OrderTotal")
                    .TaxTotal = Row("TaxTotal")
                    .LaborTotal = Row("LaborTotal")
                    .PartsTotal = Row("PartsTotal")
                    .SubletTotal = Row("SubletTotal")
                    .DiscountTotal = Row("DiscountTotal")
                    .CollectedTotal = Row("CollectedTotal")
                    .MiscTotal = Row("MiscTotal")
                    .BalanceDue = .OrderTotal - .CollectedTotal
                    If Not IsDBNull(Row("PromiseDateTime")) Then .PromisedDateTime = Row("PromiseDateTime")
                    .WorkflowSequence = Row("WorkflowSequence")
                    Select Case Row("OrderType")
                        Case "Estimate" : .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order" : .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice" : .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select
                    If Row("CustomerID") > 0 Then
                        .Customer = New CustomerItem With {
                            .CustomerID = Row("CustomerID"),
                            .Company = Row("Company"),
                            .FirstName = Row("FirstName"),
                            .LastName = Row("LastName")
                        }
                    End If
                    If Row("VehicleID") > 0 Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = Row("VehicleID"),
                            .Year = Row("VehicleYear"),
                            .Make = Row("VehicleMake"),
                            .Model = Row("VehicleModel")
                        }
                    End If
                    If Row("ServiceWriterID") > 0 Then
                        .ServiceWriterEmployee = New EmployeeItem With {
                            .EmployeeID = Row("ServiceWriterID"),
                            .FirstName = Row("ServiceWriterFirstName"),
                            .LastName = Row("ServiceWriterLastName")
                        }
                    End If
                    If Row("TechnicianID") > 0 Then
                        .TechnicianEmployee = New EmployeeItem With {
                            .EmployeeID = Row("TechnicianID"),
                            .FirstName = Row("TechnicianFirstName"),
                            .LastName = Row("TechnicianLastName")
                        }
                    End If
                End With

                Result.Add(WorkOrder)

            Next Row

            If Parameters.IsStatusTracker Then
                If Result.Count > 0 Then Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(DT.Rows(0)("PhaseChangeDate")))
            End If

        End If

        Return Result

    End Function

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As System.Collections.Generic.List(Of VehicleItem)
        Dim Result As New List(Of VehicleItem)

        Dim SqlCmd As String = "SELECT ISNULL(Vehicle.VehicleId, '') AS VehicleID, 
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

        Dim SqlParams As String = String.Empty
        Dim SqlSort As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing Then
            If Parameters.Customer.CustomerID <> String.Empty Then
                SqlParams &= String.Format(" AND Vehicle.Deleted <> 1 AND Vehicle.CustID = {0} ", CLng(Parameters.Customer.CustomerID))
            End If
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                SqlParams &= String.Format(" AND Vehicle.VehicleID = {0} ", CLng(Parameters.Vehicle.VehicleID))
            End If
            If Parameters.Vehicle.License <> String.Empty Then
                SqlParams &= String.Format(" AND Vehicle.Deleted <> 1 AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.toParam)
            End If
            If Parameters.Vehicle.VIN <> String.Empty Then
                SqlParams &= String.Format(" AND Vehicle.Deleted <> 1 AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.toParam)
            End If
        End If

        If SqlParams <> String.Empty Then

            SqlCmd &= SqlParams & SqlSort

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

            For Each Row As DataRow In DT.Rows

                Dim Vehicle As New VehicleItem

                With Vehicle
                    .VehicleID = Row("VehicleID")
                    .Year = Row("VehicleYear")
                    .Make = Row("VehicleMake")
                    .Model = Row("VehicleModel")
                    .License = Row("License")
                    .LicenseState = Row("LicenseState")
                    .ExteriorColor = Row("ExteriorColor")
                    .Transmission = Row("Transmission")
                    .Engine = Row("Engine")
                    .BodyStyle = Row("BodyStyle")
                    .VIN = Row("Vin")
                    .UnitNumber = Row("UnitNo")
                    .ImageUnique = Row("VehicleImage")
                End With

                Result.Add(Vehicle)

            Next Row

        End If

        Return Result

    End Function

    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As System.Collections.Generic.List(Of LineItemEmployeeItem)
        Dim Result As New List(Of LineItemEmployeeItem)

        Dim SqlCmd As String = "SELECT                         SM.LineItem.LineItemID,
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

        Dim SqlParams As String = String.Empty

        If Parameters.LineItem IsNot Nothing Then
            If Parameters.LineItem.LineItemID <> String.Empty Then
                SqlParams &= String.Format(" AND LineItem.LineItemID = {0} ", CLng(Parameters.LineItem.LineItemID))
            End If
        End If

        If Parameters.WorkOrder IsNot Nothing Then
            If Parameters.WorkOrder.WorkOrderID <> String.Empty Then
                SqlParams &= String.Format(" AND RepairOrder.RepairOrderID = {0} ", CLng(Parameters.WorkOrder.WorkOrderID))
            End If
        End If

        If SqlParams <> String.Empty Then

            SqlCmd &= SqlParams

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

            For Each Row As DataRow In DT.Rows

                Dim LineItemEmployee As New LineItemEmployeeItem

                With LineItemEmployee
                    .LineItemEmployeeID = Row("LineItemTechsID")
                    .Employee = New EmployeeItem With {
                        .EmployeeID = Row("EmployeeId"),
                        .FirstName = Row("FirstName"),
                        .LastName = Row("LastName")
                    }
                    .AssignedHours = CheckDbNull(Row("AssignedHours"), 0)
                    .ActualHours = CheckDbNull(Row("ActualHours"), 0)
                    .LaborCost = CheckDbNull(Row("LaborCost"), 0)
                End With

                Result.Add(LineItemEmployee)

            Next Row

        End If

        Return Result

    End Function

    Public Overrides Function GetDatabaseHostComputer() As String

        Dim Result As String = String.Empty

        Try
            Result = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception

        End Try

        Return Result

    End Function

End Class
