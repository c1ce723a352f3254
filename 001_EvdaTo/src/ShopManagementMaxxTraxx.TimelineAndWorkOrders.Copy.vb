Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports ExtendedTextBox

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    Public Overrides Function GetCustomerTimeLine(ByVal Customer As CustomerItem) As List(Of TimeLineItem)
        Dim TimeLine As List(Of TimeLineItem) = New List(Of TimeLineItem)
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL += "              DECLARE @CustomerID int"
            SQL += "              SET @CustomerID = {0}"
            SQL += "              DECLARE @EventTimeLine table ("
            SQL += "              	TypeID int,"
            SQL += "              	ItemID int,"
            SQL += "              	VehicleID int,"
            SQL += "              	DateTimeStamp datetime,"
            SQL += "              	Title nvarchar(255),"
            SQL += "              	[Description]  nvarchar(4000),"
            SQL += "              	Technician nvarchar(255),"
            SQL += "              	Dollars money,"
            SQL += "              	ImageGuid nvarchar(200)"
            SQL += "              )"

            'Inspection Created
            SQL += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            SQL += "              FROM BOT_Mobile_MPI_Header"
            SQL += "              WHERE CustID = @CustomerID"

            'Inspection Started
            SQL += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            SQL += "              FROM BOT_Mobile_MPI_Header"
            SQL += "              WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"

            'Inspection Completed
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 3, MPIID, BOT_Mobile_MPI_Header.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  InvoiceHeader.GrandTotal"
            SQL += "              FROM BOT_Mobile_MPI_Header INNER JOIN"
            SQL += "              		InvoiceHeader ON BOT_Mobile_MPI_Header.RepairOrderId = InvoiceHeader.ID"
            SQL += "              WHERE InvoiceHeader.CuID = @CustomerID AND EndDateTime IS NOT NULL"

            'Text Messages
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            SQL += "              FROM BOT_Text_Transaction"
            SQL += "              WHERE CustID = @CustomerID  "
            'Vehicle Image Captured
            SQL += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            SQL += "              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, BOT_Mobile_VehicleImage.VehicleID, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            SQL += "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            SQL += "              		Vehicles ON BOT_Mobile_VehicleImage.VehicleID = Vehicles.ID"
            SQL += "              WHERE Vehicles.CuID = @CustomerID "

            'Inspection Image Captured
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            SQL += "              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            SQL += "              FROM BOT_Mobile_MPIImage INNER JOIN"
            SQL += "              		BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            SQL += "              		BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            SQL += "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "

            'Appointment Scheduled
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 7, Schedule.ID, Schedule.VehID, dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime), 'Appointment Scheduled', Schedule.Notes, '', NULL"
            SQL += "              FROM Schedule "
            SQL += "              WHERE Schedule.CuID = @CustomerID"

            'Work Order Created
            SQL += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 8, InvoiceHeader.ID, InvoiceHeader.VehID, dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.CreateDate, InvoiceHeader.CreateTime), 'Work Order Created', '', '', NULL"
            SQL += "              FROM InvoiceHeader "
            SQL += "              WHERE InvoiceHeader.CuID = @CustomerID   "

            'Work Order Posted
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT 9, InvoiceHeader.ID, InvoiceHeader.VehID, dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.InvoiceDate, InvoiceHeader.InvoiceTime), 'Work Order Posted', '', '', InvoiceHeader.GrandTotal"
            SQL += "              FROM InvoiceHeader "
            SQL += "              WHERE InvoiceHeader.CuID = @CustomerID  AND InvoiceHeader.InvoiceDate > 0"

            'Recommendation Created
            SQL += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " 			 SELECT 10, JobSolds.ID, Vehicles.ID, COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0)), "
            SQL += " 							'Recommendation Created', JobSolds.Description, '', NULL"
            SQL += "                   FROM           JobSolds INNER JOIN"
            SQL += "                                  Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
            SQL += "                                  Customers ON Vehicles.CuID = Customers.ID"
            SQL += "                   WHERE			JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
            SQL += "                   				AND Customers.ID  = @CustomerID"

            'Incoming Phone Call
            SQL += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += "              SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            SQL += "              FROM BOT_CallerID_Log"
            SQL += "              WHERE BOT_CallerID_Log.CustID = @CustomerID"

            SQL += "              SELECT t.*, Vehicles.Year AS VehicleYear,  Vehicles.Make AS VehicleMake,  Vehicles.Model  AS VehicleModel"
            SQL += "              FROM @EventTimeLine t LEFT OUTER JOIN"
            SQL += "              		Vehicles ON t.VehicleID = Vehicles.ID"
            SQL += "              ORDER BY DateTimeStamp DESC"

            SQL = String.Format(SQL, FormatSqlInteger(Customer.CustomerID))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each dr As DataRow In dt.Rows
                Try
                    Dim tItem As New TimeLineItem
                    tItem.TypeID = dr("TypeID")
                    tItem.ItemID = Utilities.CheckDbNull(dr("ItemID"), String.Empty)
                    tItem.DateTimeStamp = dr("DateTimeStamp")
                    tItem.Title = dr("Title")
                    tItem.Description = Utilities.CheckDbNull(dr("Description"), String.Empty)
                    tItem.Dollars = Utilities.CheckDbNull(dr("Dollars"), Nothing)
                    If IsDBNull(dr("ImageGuid")) = False Then tItem.ImageGuid = dr("ImageGuid").ToString
                    If IsDBNull(dr("VehicleID")) = False Then
                        tItem.Vehicle.VehicleID = dr("VehicleID")
                        tItem.Vehicle.Year = Utilities.CheckDbNull(dr("VehicleYear"), String.Empty)
                        tItem.Vehicle.Make = Utilities.CheckDbNull(dr("VehicleMake"), String.Empty)
                        tItem.Vehicle.Model = Utilities.CheckDbNull(dr("VehicleModel"), String.Empty)
                    End If
                    tItem.Technician.Name = Utilities.CheckDbNull(dr("Technician"), Nothing)
                    TimeLine.Add(tItem)
                Catch ex As Exception

                End Try
            Next
        End If
        Return TimeLine
    End Function

    Public Overrides Function GetWorkOrders(ByVal Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim list As New List(Of WorkOrderItem)
        Dim SQL As String = "

             SELECT  
				WO.ID AS OrderID, 
	            ISNULL(WO.InvNum, WO.ID) AS OrderNumber, 
	            ISNULL(Customers.ID, 0) AS CustomerID, 
	            ISNULL(Vehicles.ID, 0) AS VehicleID, 
	            ISNULL(Customers.CompanyName, '') AS Company, 
	            ISNULL(Customers.FirstName, '') AS FirstName,  
	            ISNULL(Customers.LastName, '') AS LastName,
	            ISNULL(Vehicles.Year, '') AS VehicleYear, 
	            ISNULL(Vehicles.Make, '') AS VehicleMake, 
	            ISNULL(Vehicles.Model, '') AS VehicleModel,
	            CASE WHEN WO.InvType = 'Q' THEN 'Estimate' WHEN WO.InvType = 'S' THEN 'Repair Order' ELSE 'Invoice' End AS OrderType,
	            CASE WHEN WO.InvoiceDate > 0 THEN dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) ELSE  dbo.MaxxTraxxToSQLDateTime(WO.CreateDate, 0) END AS OrderDate,
	            ISNULL(WO.Mileage, 0) AS OdometerIn, 
	            ISNULL(WO.MileageOut, 0) AS OdometerOut, 
	            ISNULL(WO.Notes, '') AS Notes,
                ISNULL(WO.HatNumber, '') AS HatNumber,
	            ISNULL(WO.ARPayment,0) + ISNULL(WO.CashPayment,0) + ISNULL(WO.CheckPayment,0) + ISNULL(WO.CreditCardPayment,0) + ISNULL(WO.CreditUsedPayment,0) as CollectedTotal,
	            ISNULL(WO.MiscLaborCharge, 0) as MiscTotal,
	            ISNULL(WO.GrandTotal, 0) AS OrderTotal,
                BOT_RepairOrderPhase.DateTimeStamp AS PhaseChangeDate,
                0 AS SubletTotal,   
                0 AS Profit,
                ISNULL(OriginalHoursEstimate, 0) AS [HoursTotal],
				--ISNULL(Labor.LaborTotal, 0) AS LaborTotal,
				--ISNULL(Parts.PartsTotal, 0) AS PartsTotal,
                0 AS LaborTotal,   
                0 AS PartsTotal,
                ISNULL(wo.TaxTotal, 0) AS TaxTotal,
                ISNULL(wo.PartsDiscountTotal, 0) + ISNULL(wo.LaborDiscountTotal, 0) AS DiscountTotal,
				ISNULL(wo.[Status], '') AS [Status],
                CASE WHEN wo.StaID = -2 THEN 1 ELSE 0 END AS IsPosted,
		        ISNULL(Employees.ID, 0) AS ServiceWriterID,
		        ISNULL(serviceWriter.FirstName, '') AS ServiceWriterFirstName,
		        ISNULL(serviceWriter.LastName, '') AS ServiceWriterLastName
            FROM InvoiceHeader AS WO LEFT OUTER JOIN
	             Customers ON WO.CuID = Customers.ID LEFT OUTER JOIN
	             Vehicles ON WO.VehID = Vehicles.ID LEFT OUTER JOIN
				 BOT_RepairOrderPhase ON WO.ID = BOT_RepairOrderPhase.RepairOrderID AND WO.InvType = [BOT_RepairOrderPhase].InvType   LEFT OUTER JOIN
		            Employees ON wo.WriterEmpID = Employees.ID   LEFT OUTER JOIN
		            Customers serviceWriter ON Employees.CusID = serviceWriter.ID
               WHERE WO.IsVoided = 0  
            "
        'Parameters
        Dim ParamString As String = String.Empty
        Dim OrderString As String = String.Empty
        Dim LastStatus As DateTime

        If Parameters.IsStatusTracker Then
            LastStatus = Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate")
            ParamString += String.Format(" AND WO.InvType = 'S' And BOT_RepairOrderPhase.DateTimeStamp > DateAdd(Second, 1, '{0}') ", LastStatus.ToString("yyyy-MM-dd HH:mm:ss"))
            If OrderString = String.Empty Then OrderString = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
        End If

        If Parameters.StartDate <> New Date Then
            ParamString += String.Format(" AND  dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) >=  '{0} 0:0'  ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If OrderString = String.Empty Then OrderString = " ORDER BY OrderDate "
        End If

        If Parameters.EndDate <> New Date Then
            ParamString += String.Format(" AND  dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) <= '{0} 23:59'  ", Parameters.EndDate.ToString("yyyy-MM-dd"))
            If OrderString = String.Empty Then OrderString = " ORDER BY OrderDate "
        End If

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            ParamString += String.Format(" AND wo.CuID = {0} ", FormatSqlInteger(Parameters.Customer.CustomerID))
            If OrderString = String.Empty Then OrderString = " ORDER BY WO.ID "
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            ParamString += String.Format(" AND wo.VehID = {0} ", FormatSqlInteger(Parameters.Vehicle.VehicleID))
            If OrderString = String.Empty Then OrderString = " ORDER BY WO.ID "
        End If

        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            ParamString += String.Format(" AND wo.ID = {0} ", FormatSqlInteger(Parameters.WorkOrder.WorkOrderID))
            If OrderString = String.Empty Then OrderString = " ORDER BY WO.ID "
        End If

        If Parameters.WorkInProgress Then
            ParamString += " AND WO.IsClosed = 0 AND   WO.InvoiceDate >= CASE WHEN  WO.InvType = 'Q' THEN dbo.BOT_SQLToMaxxTraxxDate(getdate()) - 1 ELSE dbo.BOT_SQLToMaxxTraxxDate('1900-01-01') END "
            If OrderString = String.Empty Then OrderString = " ORDER BY OrderNumber DESC "
        End If

        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            ParamString += String.Format(" AND (CAST(ISNULL(WO.InvNum, WO.ID) AS nvarchar(50)) = '{0}' OR ISNULL(Customers.SortName, '') LIKE '%{0}%'   ) ", Parameters.SearchText.toParam)
            If OrderString = String.Empty Then OrderString = " ORDER BY OrderNumber DESC "
        End If

        'Run Sql
        If ParamString <> String.Empty Then
            SQL += ParamString + OrderString
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each dr As DataRow In dt.Rows
                Dim item As New WorkOrderItem
                With item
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
                    .BalanceDue = .OrderTotal - .CollectedTotal
                    Select Case dr("OrderType")
                        Case "Estimate"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select
                    If dr("CustomerID") > 0 Then
                        .Customer = New CustomerItem With {
                            .CustomerID = dr("CustomerID"),
                            .Company = dr("Company"),
                            .FirstName = dr("FirstName"),
                            .LastName = dr("LastName")
                        }
                    End If
                    If dr("VehicleID") > 0 Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = dr("VehicleID"),
                            .Year = dr("VehicleYear"),
                            .Make = dr("VehicleMake"),
                            .Model = dr("VehicleModel")
                        }
                    End If
                    If dr("ServiceWriterID") > 0 Then
                        .ServiceWriterEmployee = New EmployeeItem With {
                                    .EmployeeID = dr("ServiceWriterID"),
                                    .FirstName = dr("ServiceWriterFirstName"),
                                    .LastName = dr("ServiceWriterLastName")
                                }
                    End If
                End With
                list.Add(item)
            Next


            If Parameters.IsStatusTracker Then
                If list.Count > 0 Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(dt.Rows(0)("PhaseChangeDate")))
                End If
            End If

        End If
        Return list
    End Function

    Private Shared Function FormatSqlInteger(ByVal Value As String) As String
        Return Long.Parse(Value.Trim(), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function


End Class
