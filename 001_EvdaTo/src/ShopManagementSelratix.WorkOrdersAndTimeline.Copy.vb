Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "Do Not Modify"

    Public Overrides Function GetCustomerTimeLine(ByVal Customer As CustomerItem) As List(Of TimeLineItem)

        Dim Items As New List(Of TimeLineItem)
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim SqlQuery As String = String.Empty
            SqlQuery += "              DECLARE @CustomerID uniqueidentifier"
            SqlQuery += "              SET @CustomerID = '{0}'"
            SqlQuery += "              DECLARE @EventTimeLine table ("
            SqlQuery += "                     TypeID int,"
            SqlQuery += "                     ItemID varchar(100), "
            SqlQuery += "                     VehicleID uniqueidentifier,"
            SqlQuery += "                     DateTimeStamp datetime,"
            SqlQuery += "                     Title nvarchar(255),"
            SqlQuery += "                     [Description]  nvarchar(4000),"
            SqlQuery += "                     Technician nvarchar(255),"
            SqlQuery += "                     Dollars money,"
            SqlQuery += "                     ImageGuid nvarchar(200)"
            SqlQuery += "              )"


            ' Inspection Events
            SqlQuery += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            SqlQuery += "              FROM BOT_Mobile_MPI_Header"
            SqlQuery += "              WHERE CustID = @CustomerID"

            SqlQuery += "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            SqlQuery += "              FROM BOT_Mobile_MPI_Header"
            SqlQuery += "              WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"


            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT 3, MPIID, BOT_Mobile_MPI_Header.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)"
            SqlQuery += "              FROM BOT_Mobile_MPI_Header INNER JOIN"
            SqlQuery += "                            srHeader ON BOT_Mobile_MPI_Header.RepairOrderId = srHeader.SrOrderId AND BOT_Mobile_MPI_Header.LocationId = srHeader.LocationID"
            SqlQuery += "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID AND EndDateTime IS NOT NULL"

            'Messages
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            SqlQuery += "              FROM BOT_Text_Transaction"
            SqlQuery += "              WHERE CustID = @CustomerID"


            'Vehicle Images
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            SqlQuery += "              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, CustomerVehicle.UniqueId, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            SqlQuery += "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            SqlQuery += "                            CustomerVehicle ON BOT_Mobile_VehicleImage.VehicleID = CustomerVehicle.UniqueId INNER JOIN"
            SqlQuery += " 						   Customer ON CustomerVehicle.CustomerId = Customer.CustomerId AND CustomerVehicle.CompanyId = Customer.CompanyId INNER JOIN"
            SqlQuery += " 						   CustomerMember ON Customer.CustomerId = CustomerMember.CustomerId AND Customer.CompanyId = CustomerMember.CompanyId"
            SqlQuery += "              WHERE CustomerMember.UniqueId = @CustomerID "


            'Inspection Images
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            SqlQuery += "              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            SqlQuery += "              FROM BOT_Mobile_MPIImage INNER JOIN"
            SqlQuery += "                            BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            SqlQuery += "                            BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            SqlQuery += "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "

            'Appointment
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += " 			SELECT    7, SrHeader.SrOrderId,  CustomerVehicle.UniqueId, SrHeader.AppointmentDate,  'Appointment Scheduled', srHeader.PublicComment , '', NULL"
            SqlQuery += " 			FROM            SrHeader INNER JOIN"
            SqlQuery += " 									Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            SqlQuery += " 									CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            SqlQuery += " 									SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
            SqlQuery += " 									AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId LEFT OUTER JOIN"
            SqlQuery += " 									CustomerVehicle ON CustomerVehicle.CustomerId = Customer.CustomerId AND CustomerVehicle.CompanyId = Customer.CompanyId"
            SqlQuery += " 			WHERE        (SrHeader.CompanyId = 1)   AND (SrHeader.SrOrderStateId = 7) AND CustomerMember.Uniqueid = @CustomerID"
            SqlQuery += " 							AND SrHeader.AppointmentDate > getdate()"


            ' Work Order Events
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT 8, srHeader.SrOrderId, CustomerVehicle.UniqueId, COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated), 'Work Order Created', '', '', dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)"
            SqlQuery += "              FROM srHeader INNER JOIN"
            SqlQuery += " 					Customer ON  Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            SqlQuery += " 					CustomerMember ON Customer.CustomerId = CustomerMember.CustomerId AND Customer.CompanyId = CustomerMember.CompanyId LEFT OUTER JOIN"
            SqlQuery += " 					CustomerVehicle ON CustomerVehicle.CustomerId = srHeader.CustomerId AND CustomerVehicle.CompanyId = srHeader.CompanyId AND CustomerVehicle.CustomerVehicleId = srHeader.CustomerVehicleId "
            SqlQuery += "              WHERE CustomerMember.UniqueId = @CustomerID  AND srHeader.SrOrderStateId NOT IN (95,98)"

            'Phone Calls
            SqlQuery += " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SqlQuery += "              SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            SqlQuery += "              FROM BOT_CallerID_Log"
            SqlQuery += "              WHERE BOT_CallerID_Log.CustID = @CustomerID"


            SqlQuery += "               SELECT t.*, " _
                                    & " ISNULL(CAST(WcYear AS NVARCHAR(10)), '') AS VehicleYear, ISNULL(WcMakeText, '') AS VehicleMake,"
            SqlQuery += "                           					 ISNULL(WcModelText, '') AS VehicleModel,"
            SqlQuery += " 					  ISNULL(CAST(WcYear AS NVARCHAR(10)), '')  + ' '+ ISNULL(WcMakeText, '') + ' ' +"
            SqlQuery += "                           							 ISNULL(WcModelText, '') AS YMM"


            SqlQuery += "              FROM @EventTimeLine t LEFT OUTER JOIN"
            SqlQuery += "                            CustomerVehicle ON t.VehicleID = CustomerVehicle.UniqueId"
            SqlQuery += "              ORDER BY DateTimeStamp DESC"

            SqlQuery = String.Format(SqlQuery, Customer.CustomerID.Replace("'", "''"))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)

            For Each Row As DataRow In dt.Rows
                Try
                    Dim Item As New TimeLineItem
                    Item.TypeID = CType(Row("TypeID"), TimeLineItem.TimeLineType)
                    Item.ItemID = CStr(CheckDbNull(Row("ItemID"), String.Empty))
                    Item.DateTimeStamp = CDate(Row("DateTimeStamp"))
                    Item.Title = CStr(Row("Title"))
                    Item.Description = CStr(CheckDbNull(Row("Description"), String.Empty))
                    Item.Dollars = CDec(CheckDbNull(Row("Dollars"), Nothing))
                    If Not IsDBNull(Row("ImageGuid")) Then
                        Item.ImageGuid = Row("ImageGuid").ToString
                    End If
                    If Not IsDBNull(Row("VehicleID")) Then
                        Item.Vehicle.VehicleID = Row("VehicleID").ToString
                        Item.Vehicle.Year = CStr(CheckDbNull(Row("VehicleYear"), String.Empty))
                        Item.Vehicle.Make = CStr(CheckDbNull(Row("VehicleMake"), String.Empty))
                        Item.Vehicle.Model = CStr(CheckDbNull(Row("VehicleModel"), String.Empty))
                    End If

                    Item.Technician.Name = CStr(CheckDbNull(Row("Technician"), Nothing))

                    Items.Add(Item)
                Catch ex As Exception
                    DebugHelper.WriteLog("GetCustomerTimeLine row skipped: " & ex.Message)
                End Try
            Next

        End If
        Return Items
    End Function

    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)

        Dim WorkOrders As New List(Of WorkOrderItem)
        Dim SqlQuery As String = "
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
                          dbo.fnCalOrderTotal(WO.CompanyId, WO.LocationId, WO.SrOrderId) AS OrderTotal, 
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

        Dim SqlParameters As String = String.Empty
        Dim SqlSort As String = String.Empty

        If Parameters.StartDate <> Date.MinValue Then
            SqlParameters += String.Format(" AND  wo.DateCompleted >= '{0} 0:0' AND wo.LocationID = {1} ", Parameters.StartDate.ToString("yyyy-MM-dd"), GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY wo.DateCompleted "
            End If
        End If

        If Parameters.EndDate <> Date.MinValue Then
            SqlParameters += String.Format(" AND  wo.DateCompleted < '{0} 0:0' AND wo.LocationID = {1} ", Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd"), GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY wo.DateCompleted "
            End If
        End If

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            SqlParameters += String.Format(" AND CM.UniqueId = '{0}'  AND wo.LocationID = {1} ", Parameters.Customer.CustomerID.Replace("'", "''"), GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY wo.srOrderID "
            End If
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            SqlParameters += String.Format(" AND V.UniqueId = '{0}' AND wo.LocationID = {1} ", Parameters.Vehicle.VehicleID.Replace("'", "''"), GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY wo.srOrderID "
            End If
        End If

        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            If Parameters.WorkOrder.LocationID = String.Empty Then
                Parameters.WorkOrder.LocationID = GetLocationID()
            End If
            Dim WoIDText As String = "srOrderID"
            Dim SqlDelimiter As String = "'"
            If Guid.TryParse(Parameters.WorkOrder.WorkOrderID, Nothing) Then
                WoIDText = "UniqueID"
            End If
            SqlParameters += String.Format(" AND wo.{1} = {0} AND wo.LocationID =  '{2}' ", SqlDelimiter & Parameters.WorkOrder.WorkOrderID.Replace("'", "''") & SqlDelimiter, WoIDText, Parameters.WorkOrder.LocationID.Replace("'", "''"))
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY wo.srOrderID "
            End If
        End If

        If Parameters.WorkInProgress Then
            SqlParameters += String.Format(" AND (WO.SrOrderStateId IN (10, 20, 30, 40, 50, 60, 70, 80)) AND wo.LocationID = {0} ", GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY  wo.srOrderID  DESC "
            End If
        End If


        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            SqlParameters += String.Format(" 
                            AND  (CAST(wo.SrOrderId AS nvarchar(50)) LIKE '%{0}%'  OR cm.NameLast LIKE '%{0}%' OR   c.CompanyName  LIKE '%{0}%')  AND wo.LocationID = {1}
                        ", CStr(Parameters.SearchText).toParam, GetLocationID)
            If SqlSort = String.Empty Then
                SqlSort = " ORDER BY  wo.srOrderID  DESC "
            End If
        End If

        If SqlParameters <> String.Empty Then
            SqlQuery += SqlParameters + SqlSort
            ' Construct Return Dataset
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SqlQuery)
            For Each Row As DataRow In dt.Rows
                Dim WorkOrder As New WorkOrderItem

                With WorkOrder
                    .WorkOrderID = CStr(Row("OrderID"))
                    .WorkOrderNumber = CStr(Row("OrderNumber"))
                    .OdometerIn = CInt(Row("OdometerIn"))
                    .OdometerOut = CInt(Row("OdometerOut"))
                    .OrderDate = CDate(Row("OrderDate"))
                    .HoursTotal = CDbl(Row("HoursTotal"))
                    .Profit = CDbl(Row("Profit"))
                    .IsPosted = CBool(Row("IsPosted"))
                    .OrderTotal = CDbl(Row("OrderTotal"))
                    .TaxTotal = CDbl(Row("TaxTotal"))
                    .LaborTotal = CDbl(Row("LaborTotal"))
                    .PartsTotal = CDbl(Row("PartsTotal"))
                    .SubletTotal = CDbl(Row("SubletTotal"))
                    .DiscountTotal = CDbl(Row("DiscountTotal"))
                    .CollectedTotal = CDbl(Row("CollectedTotal"))
                    .MiscTotal = CDbl(Row("MiscTotal"))
                    .BalanceDue = .OrderTotal - .CollectedTotal
                    Select Case Row("OrderType")
                        Case "Estimate"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select
                    If Row("CustomerID") <> String.Empty Then
                        .Customer = New CustomerItem() With {
                            .CustomerID = CStr(Row("CustomerID")),
                            .Company = CStr(Row("Company")),
                            .FirstName = CStr(Row("FirstName")),
                            .LastName = CStr(Row("LastName"))
                        }
                    End If

                    If Row("VehicleID") <> String.Empty Then
                        .Vehicle = New VehicleItem() With {
                            .VehicleID = CStr(Row("VehicleID")),
                            .Year = CStr(Row("VehicleYear")),
                            .Make = CStr(Row("VehicleMake")),
                            .Model = CStr(Row("VehicleModel"))
                        }
                    End If

                    If Row("ServiceWriterID") <> String.Empty Then
                        .ServiceWriterEmployee = New EmployeeItem() With {
                            .EmployeeID = CStr(Row("ServiceWriterID")),
                            .FirstName = CStr(Row("ServiceWriterFirstName")),
                            .LastName = CStr(Row("ServiceWriterLastName"))
                        }
                    End If

                    If Row("TechnicianID") <> String.Empty Then
                        .TechnicianEmployee = New EmployeeItem() With {
                            .EmployeeID = CStr(Row("TechnicianID")),
                            .FirstName = CStr(Row("TechnicianFirstName")),
                            .LastName = CStr(Row("TechnicianLastName"))
                        }
                    End If

                End With

                WorkOrders.Add(WorkOrder)
            Next
        End If

        Return WorkOrders

    End Function

#End Region

End Class
