Imports System.ServiceProcess
Imports System.Web.Script.Serialization

Imports System.Web

Imports MessagingToolkit.Barcode


Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "Timeline"

    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim oReturn As New List(Of TimeLineItem)

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then

            Dim sSQL As String = String.Empty

            sSQL = sSQL & "              DECLARE @CustomerID uniqueidentifier"
            sSQL = sSQL & "              SET @CustomerID = '{0}'"

            sSQL = sSQL & "              DECLARE @EventTimeLine table ("
            sSQL = sSQL & "                     TypeID int,"
            sSQL = sSQL & "                     ItemID varchar(100), "
            sSQL = sSQL & "                     VehicleID uniqueidentifier,"
            sSQL = sSQL & "                     DateTimeStamp datetime,"
            sSQL = sSQL & "                     Title nvarchar(255),"
            sSQL = sSQL & "                     [Description]  nvarchar(4000),"
            sSQL = sSQL & "                     Technician nvarchar(255),"
            sSQL = sSQL & "                     Dollars money,"
            sSQL = sSQL & "                     ImageGuid nvarchar(200)"
            sSQL = sSQL & "              )"

            sSQL = sSQL & "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            sSQL = sSQL & "              FROM BOT_Mobile_MPI_Header"
            sSQL = sSQL & "              WHERE CustID = @CustomerID"

            sSQL = sSQL & "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            sSQL = sSQL & "              FROM BOT_Mobile_MPI_Header"
            sSQL = sSQL & "              WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT 3, MPIID, BOT_Mobile_MPI_Header.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)"
            sSQL = sSQL & "              FROM BOT_Mobile_MPI_Header INNER JOIN"
            sSQL = sSQL & "                            srHeader ON BOT_Mobile_MPI_Header.RepairOrderId = srHeader.SrOrderId AND BOT_Mobile_MPI_Header.LocationId = srHeader.LocationID"
            sSQL = sSQL & "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID AND EndDateTime IS NOT NULL"

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            sSQL = sSQL & "              FROM BOT_Text_Transaction"
            sSQL = sSQL & "              WHERE CustID = @CustomerID"

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            sSQL = sSQL & "              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, CustomerVehicle.UniqueId, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            sSQL = sSQL & "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            sSQL = sSQL & "                            CustomerVehicle ON BOT_Mobile_VehicleImage.VehicleID = CustomerVehicle.UniqueId INNER JOIN"
            sSQL = sSQL & " 						   Customer ON CustomerVehicle.CustomerId = Customer.CustomerId AND CustomerVehicle.CompanyId = Customer.CompanyId INNER JOIN"
            sSQL = sSQL & " 						   CustomerMember ON Customer.CustomerId = CustomerMember.CustomerId AND Customer.CompanyId = CustomerMember.CompanyId"
            sSQL = sSQL & "              WHERE CustomerMember.UniqueId = @CustomerID "

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            sSQL = sSQL & "              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            sSQL = sSQL & "              FROM BOT_Mobile_MPIImage INNER JOIN"
            sSQL = sSQL & "                            BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            sSQL = sSQL & "                            BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            sSQL = sSQL & "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & " 			SELECT    7, SrHeader.SrOrderId,  CustomerVehicle.UniqueId, SrHeader.AppointmentDate,  'Appointment Scheduled', srHeader.PublicComment , '', NULL"
            sSQL = sSQL & " 			FROM            SrHeader INNER JOIN"
            sSQL = sSQL & " 									Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            sSQL = sSQL & " 									CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            sSQL = sSQL & " 									SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
            sSQL = sSQL & " 									AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId LEFT OUTER JOIN"
            sSQL = sSQL & " 									CustomerVehicle ON CustomerVehicle.CustomerId = Customer.CustomerId AND CustomerVehicle.CompanyId = Customer.CompanyId"
            sSQL = sSQL & " 			WHERE        (SrHeader.CompanyId = 1)   AND (SrHeader.SrOrderStateId = 7) AND CustomerMember.Uniqueid = @CustomerID"
            sSQL = sSQL & " 							AND SrHeader.AppointmentDate > getdate()"

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT 8, srHeader.SrOrderId, CustomerVehicle.UniqueId, COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated), 'Work Order Created', '', '', dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)"
            sSQL = sSQL & "              FROM srHeader INNER JOIN"
            sSQL = sSQL & " 					Customer ON  Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            sSQL = sSQL & " 					CustomerMember ON Customer.CustomerId = CustomerMember.CustomerId AND Customer.CompanyId = CustomerMember.CompanyId LEFT OUTER JOIN"
            sSQL = sSQL & " 					CustomerVehicle ON CustomerVehicle.CustomerId = srHeader.CustomerId AND CustomerVehicle.CompanyId = srHeader.CompanyId AND CustomerVehicle.CustomerVehicleId = srHeader.CustomerVehicleId "
            sSQL = sSQL & "              WHERE CustomerMember.UniqueId = @CustomerID  AND srHeader.SrOrderStateId NOT IN (95,98)"

            sSQL = sSQL & " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL = sSQL & "              SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            sSQL = sSQL & "              FROM BOT_CallerID_Log"
            sSQL = sSQL & "              WHERE BOT_CallerID_Log.CustID = @CustomerID"

            sSQL = sSQL & "               SELECT t.*,  ISNULL(CAST(WcYear AS NVARCHAR(10)), '') AS VehicleYear, ISNULL(WcMakeText, '') AS VehicleMake,"
            sSQL = sSQL & "                           					 ISNULL(WcModelText, '') AS VehicleModel,"
            sSQL = sSQL & " 					  ISNULL(CAST(WcYear AS NVARCHAR(10)), '')  + ' '+ ISNULL(WcMakeText, '') + ' ' +"
            sSQL = sSQL & "                           							 ISNULL(WcModelText, '') AS YMM"
            sSQL = sSQL & "              FROM @EventTimeLine t LEFT OUTER JOIN"
            sSQL = sSQL & "                            CustomerVehicle ON t.VehicleID = CustomerVehicle.UniqueId"
            sSQL = sSQL & "              ORDER BY DateTimeStamp DESC"

            sSQL = String.Format(sSQL, Customer.CustomerID.Replace("'", "''"))
            Dim oData As DataTable = _DatabaseConnection.FillDataTable(sSQL)

            For Each oRow As DataRow In oData.Rows
                Try

                    Dim oItem As New TimeLineItem

                    oItem.TypeID = CType(oRow("TypeID"), TimeLineItem.TimeLineType)
                    oItem.ItemID = Utilities.CheckDbNull(oRow("ItemID"), String.Empty)
                    oItem.DateTimeStamp = oRow("DateTimeStamp")
                    oItem.Title = oRow("Title")
                    oItem.Description = Utilities.CheckDbNull(oRow("Description"), String.Empty)
                    oItem.Dollars = Utilities.CheckDbNull(oRow("Dollars"), Nothing)

                    If Not IsDBNull(oRow("ImageGuid")) Then
                        oItem.ImageGuid = oRow("ImageGuid").ToString
                    End If

                    If Not IsDBNull(oRow("VehicleID")) Then
                        oItem.Vehicle.VehicleID = oRow("VehicleID").ToString
                        oItem.Vehicle.Year = Utilities.CheckDbNull(oRow("VehicleYear"), String.Empty)
                        oItem.Vehicle.Make = Utilities.CheckDbNull(oRow("VehicleMake"), String.Empty)
                        oItem.Vehicle.Model = Utilities.CheckDbNull(oRow("VehicleModel"), String.Empty)
                    End If
                    oItem.Technician.Name = Utilities.CheckDbNull(oRow("Technician"), Nothing)

                    oReturn.Add(oItem)
                Catch ex As Exception
                    DebugHelper.WriteLog("GetCustomerTimeLine row skipped: " & ex.Message)
                End Try
            Next

        End If

        Return oReturn
    End Function

#End Region

#Region "WorkOrders for end of shift processing"

    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim oReturn As New List(Of WorkOrderItem)
        Dim sSQL As String = "
             SELECT   WO.srOrderID AS OrderID, 
                          ISNULL(CAST(WO.SrOrderId AS nvarchar(50)), '') AS OrderNumber, 
                          ISNULL(CAST(WO.LocationID AS nvarchar(50)), '') AS LocationID, 
                          ISNULL(CAST(CM.UniqueId AS nvarchar(50)), '') AS CustomerID, 
                          ISNULL(CAST(V.UniqueId AS nvarchar(50)), '') AS VehicleID, 
                          ISNULL(C.CompanyName, '') AS Company, 
                          ISNULL(CM.NameFirst, '') AS FirstName, 
                          ISNULL(CM.NameLast, '') AS LastName, 
                          ISNULL(CAST(V.WcYear AS NVARCHAR(10)), '') AS VehicleYear, 
                          ISNULL(V.WcMakeText, '') AS VehicleMake, 
                          ISNULL(V.WcModelText, '') AS VehicleModel, 
                          CASE WHEN wo.srOrderStateId IN (5, 20) THEN 'Estimate' WHEN wo.srOrderStateId IN (10, 30, 40, 50, 60, 70, 80) THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,
                          ISNULL(WO.MileageIn, 0) AS OdometerIn, 
                          ISNULL(WO.MileageOut, 0) AS OdometerOut, 
                          COALESCE(WO.DateCompleted, WO.DateCreated) AS OrderDate, 
                          ISNULL(WO.FinalTaxableAmount, 0) + ISNULL(WO.FinalNonTaxableAmount, 0) + ISNULL(WO.TotalTax, 0) AS OrderTotal,  
                          ISNULL(WO.TotalTax, 0) AS TaxTotal,
                          COALESCE((Select SUM(LI.Quantity * (LI.Price + LI.Fet)) from SrLineItem LI where LI.CompanyID = WO.CompanyId and LI.LocationId = WO.LocationId and LI.SrOrderId = WO.SrOrderId and LI.SrLineItemStateId <= 80 AND LI.SrLineItemTypeId IN (1)),0) AS LaborTotal,
                          COALESCE((Select SUM(LI.Quantity * (LI.Price + LI.Fet)) from SrLineItem LI where LI.CompanyID = WO.CompanyId and LI.LocationId = WO.LocationId and LI.SrOrderId = WO.SrOrderId and LI.SrLineItemStateId <= 80 AND LI.SrLineItemTypeId IN (2,3,6)),0) AS PartsTotal,
                          0 AS CollectedTotal,
                          0 AS SubletTotal,
                          0 AS Profit,
                          0 AS HoursTotal,
                          0 AS DiscountTotal,
                          0 AS MiscTotal,
                          CASE WHEN wo.srOrderStateId = 90 THEN 1 ELSE 0 END AS IsPosted,
						  
						  ISNULL(CAST(servicewriter.UniqueId AS nvarchar(50)), '') AS ServiceWriterID,
						  ISNULL(servicewriter.NameFirst, '') AS ServiceWriterFirstName,
						  ISNULL(servicewriter.NameLast, '') AS ServiceWriterLastName,

						  ISNULL(CAST(tech.UniqueId AS nvarchar(50)), '') AS TechnicianID,
						  ISNULL(tech.NameFirst, '') AS TechnicianFirstName,
						  ISNULL(tech.NameLast, '') AS TechnicianLastName
                          
                    FROM            SrHeader AS WO LEFT OUTER JOIN
                                     Customer AS C ON C.CompanyId = WO.CompanyId AND C.CustomerId = WO.CustomerId LEFT OUTER JOIN
                                     CustomerMember AS CM ON WO.CompanyId = CM.CompanyId AND WO.CustomerId = CM.CustomerId AND WO.CustomerMemberId = CM.CustomerMemberId LEFT OUTER JOIN
                                     CustomerVehicle AS V ON V.CompanyId = WO.CompanyId AND V.CustomerId = WO.CustomerId AND V.CustomerVehicleId = WO.CustomerVehicleId  LEFT OUTER JOIN
									 Technician servicewriter ON wo.UserId = servicewriter.UserId LEFT OUTER JOIN
									 Technician tech ON wo.TechnicianId1 = tech.TechnicianId
                    WHERE WO.SrOrderStateId NOT IN (7, 91, 95, 98)  
            "

        Dim sWhere As String = String.Empty
        Dim sOrder As String = String.Empty

        If Parameters.StartDate <> Nothing Then
            sWhere = sWhere & String.Format(" AND  wo.DateCompleted >= '{0} 0:0' AND wo.LocationID = {1} ", Parameters.StartDate.ToString("yyyy-MM-dd"), GetLocationID)
            If sOrder = String.Empty Then sOrder = " ORDER BY wo.DateCompleted "
        End If

        If Parameters.EndDate <> Nothing Then
            sWhere = sWhere & String.Format(" AND  wo.DateCompleted < '{0} 0:0' AND wo.LocationID = {1} ", Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd"), GetLocationID)
            If sOrder = String.Empty Then sOrder = " ORDER BY wo.DateCompleted "
        End If


        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            sWhere = sWhere & String.Format(" AND CM.UniqueId = '{0}'  AND wo.LocationID = {1} ", Parameters.Customer.CustomerID.Replace("'", "''"), GetLocationID)

            If sOrder = String.Empty Then sOrder = " ORDER BY wo.srOrderID "
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            sWhere = sWhere & String.Format(" AND V.UniqueId = '{0}' AND wo.LocationID = {1} ", Parameters.Vehicle.VehicleID.Replace("'", "''"), GetLocationID)
            If sOrder = String.Empty Then sOrder = " ORDER BY wo.srOrderID "
        End If

        'WorkOrderID
        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then

            If Parameters.WorkOrder.LocationID = String.Empty Then Parameters.WorkOrder.LocationID = GetLocationID()

            Dim Field As String = "srOrderID"
            Dim Param As String = String.Empty

            Dim oGuid As Guid
            Dim oNumber As Long

            If Guid.TryParse(Parameters.WorkOrder.WorkOrderID, oGuid) Then
                Field = "UniqueID"
                Param = "'"
            ElseIf Not Long.TryParse(Parameters.WorkOrder.WorkOrderID, oNumber) Then
                Param = "'"
            End If

            sWhere = sWhere & String.Format(" AND wo.{1} = {0} AND wo.LocationID =  '{2}' ", Param & Parameters.WorkOrder.WorkOrderID.Replace("'", "''") & Param, Field, Parameters.WorkOrder.LocationID.Replace("'", "''"))
            If sOrder = String.Empty Then sOrder = " ORDER BY wo.srOrderID "
        End If

        If Parameters.WorkInProgress Then
            sWhere = sWhere & String.Format(" AND (WO.SrOrderStateId IN (10, 20, 30, 40, 50, 60, 70, 80)) AND wo.LocationID = {0} ", GetLocationID)
            If sOrder = String.Empty Then sOrder = " ORDER BY  wo.srOrderID  DESC "
        End If

        'SearchText
        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            sWhere = sWhere & String.Format((" 
                            AND  " & _
                            "(CAST(wo.SrOrderId AS nvarchar(50)) LIKE '%{0}%' " & _
                            " OR cm.NameLast LIKE '%{0}%'" & _
                            " OR   c.CompanyName  LIKE '%{0}%') " & _
                            " AND wo.LocationID = {1}" & _
                            "
                        "), Parameters.SearchText.toParam(), GetLocationID)

            If sOrder = String.Empty Then sOrder = " ORDER BY  wo.srOrderID  DESC "

        End If

        If sWhere <> String.Empty Then
            sSQL = sSQL & sWhere & sOrder

            Dim oData As DataTable = _DatabaseConnection.FillDataTable(sSQL)

            For Each oRow As DataRow In oData.Rows
                Dim Item As New WorkOrderItem
                With Item
                    .WorkOrderID = oRow("OrderID")
                    .WorkOrderNumber = oRow("OrderNumber")
                    .OdometerIn = oRow("OdometerIn")
                    .OdometerOut = oRow("OdometerOut")

                    .OrderDate = oRow("OrderDate")

                    .HoursTotal = oRow("HoursTotal")
                    .Profit = oRow("Profit")
                    .IsPosted = oRow("IsPosted")

                    .OrderTotal = oRow("OrderTotal")
                    .TaxTotal = oRow("TaxTotal")
                    .LaborTotal = oRow("LaborTotal")
                    .PartsTotal = oRow("PartsTotal")

                    .SubletTotal = oRow("SubletTotal")
                    .DiscountTotal = oRow("DiscountTotal")

                    .CollectedTotal = oRow("CollectedTotal")
                    .MiscTotal = oRow("MiscTotal")
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    Select Case oRow("OrderType")
                        Case "Estimate" : .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order" : .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice" : .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select


                    If oRow("CustomerID") <> String.Empty Then
                        .Customer = New CustomerItem With {
                            .CustomerID = oRow("CustomerID"),
                            .Company = oRow("Company"),
                            .FirstName = oRow("FirstName"),
                            .LastName = oRow("LastName")
                        }
                    End If

                    If oRow("VehicleID") <> String.Empty Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = oRow("VehicleID"),
                            .Year = oRow("VehicleYear"),
                            .Make = oRow("VehicleMake"),
                            .Model = oRow("VehicleModel")
                        }
                    End If

                    If oRow("ServiceWriterID") <> String.Empty Then
                        .ServiceWriterEmployee = New EmployeeItem With {
                            .EmployeeID = oRow("ServiceWriterID"),
                            .FirstName = oRow("ServiceWriterFirstName"),
                            .LastName = oRow("ServiceWriterLastName")
                        }
                    End If

                    If oRow("TechnicianID") <> String.Empty Then
                        .TechnicianEmployee = New EmployeeItem With {
                            .EmployeeID = oRow("TechnicianID"),
                            .FirstName = oRow("TechnicianFirstName"),
                            .LastName = oRow("TechnicianLastName")
                        }
                    End If

                End With
                oReturn.Add(Item)
            Next
        End If

        Return oReturn

    End Function

#End Region


End Class
