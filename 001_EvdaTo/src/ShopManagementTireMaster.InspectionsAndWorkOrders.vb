Imports System.Linq
Imports System.Net
Imports EvdaTo.Constants.TasksPerformed
Imports EvdaTo.Constants
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Math
Imports EvdaTo.GeneralGlobals
Imports EvdaTo.ShopManagementTM1.TMWSDTireMaster
Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement


#Region "Enums"
#End Region

#Region "Functions"

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim ReturnValue As New List(Of InspectionItem)
        Dim SQLQuery As String = String.Empty
        SQLQuery &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQLQuery &= "                  				(SELECT COUNT(DISTINCT BOT_MPI_Group.MPIGroupID)"
        SQLQuery &= "                  				FROM BOT_MPI_Group"
        SQLQuery &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQLQuery &= "                  				) AS TotalGroups,"
        SQLQuery &= "                  				(SELECT COUNT(DISTINCT BOT_MPI_Point.MPIPointID)"
        SQLQuery &= "                  				FROM BOT_MPI_Group INNER JOIN"
        SQLQuery &= "                  						BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQLQuery &= "                                               BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID "
        SQLQuery &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQLQuery &= "                  				) AS TotalPoints"
        SQLQuery &= "                      FROM            BOT_MPI_Header t"
        SQLQuery &= "                      WHERE        (t.IsDeleted = 0) "
        SQLQuery &= "                      ORDER BY t.ReportTitle"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)
        For Each rowResult As DataRow In Results.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = rowResult("MPIHeaderID")
            Inspection.Title = rowResult("ReportTitle")
            Inspection.GroupCount = rowResult("TotalGroups")
            Inspection.PointCount = rowResult("TotalPoints")
            ReturnValue.Add(Inspection)
        Next
        Return ReturnValue
    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim DefaultIP As String = NetworkComputerHelper.GetLocalIPAddress()
        Dim ReturnValue As New MobileConfigItem With {
          .IPAddress = DefaultIP,
          .Port = "10199",
            .IsConnectRequired = True,
             .IsConfigOnDatabaseHostRequired = True
        }
        Return ReturnValue
    End Function
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ReturnValue As New ReportProFileNameItem With {
              .Data = "DATATM.BOT",
              .Est = "ESTTM.BOT",
              .Options = "OPTIONSTM.BOT",
              .Reports = "REPORTSTM.XML"
        }
        Return ReturnValue


    End Function


    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)

    End Function

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)

    End Function

    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim SearchQuery As String = String.Empty
        'Active Repair Orders
        SearchQuery &= "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID,   WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SearchQuery &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SearchQuery &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SearchQuery &= "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SearchQuery &= "       FROM WINVOICE LEFT OUTER JOIN"
        SearchQuery &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SearchQuery &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SearchQuery &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} AND WINVOICE.CUCD = {1}"

        SearchQuery &= " 	  UNION ALL"
        SearchQuery &= "       SELECT HINVOICE.Invoice AS OrderID, HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SearchQuery &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SearchQuery &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SearchQuery &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SearchQuery &= "       FROM HINVOICE LEFT OUTER JOIN"
        SearchQuery &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SearchQuery &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SearchQuery &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND HINVOICE.CUCD = {1}"
        SearchQuery = String.Format(SearchQuery, GetLocationID(), Customer.CustomerID)
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SearchQuery))

    End Function
    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim SearchQuery As String = String.Empty

        SearchQuery &= "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID,   WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SearchQuery &= "       		ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SearchQuery &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SearchQuery &= "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SearchQuery &= "       FROM WINVOICE LEFT OUTER JOIN"
        SearchQuery &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SearchQuery &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SearchQuery &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0}   AND (Customer.Name  LIKE '%{1}%'  OR  CAST(WINVOICE.Invoice AS nvarchar(50)) = '{1}'  )"
        SearchQuery &= " 	  UNION ALL"
        SearchQuery &= "       SELECT HINVOICE.Invoice AS OrderID,HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SearchQuery &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SearchQuery &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SearchQuery &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SearchQuery &= "       FROM HINVOICE LEFT OUTER JOIN"
        SearchQuery &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SearchQuery &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SearchQuery &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND (Customer.Name  LIKE '%{1}%'  OR  CAST(HINVOICE.Invoice AS nvarchar(50)) = '{1}'  )"

        SearchQuery = String.Format(SearchQuery, GetLocationID(), Parameter(SearchText))
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SearchQuery))

    End Function
    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        Dim SearchQuery As String = String.Empty

        SearchQuery &= "       SELECT HINVOICE.Invoice AS OrderID,HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SearchQuery &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SearchQuery &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SearchQuery &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SearchQuery &= "       FROM HINVOICE LEFT OUTER JOIN"
        SearchQuery &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SearchQuery &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SearchQuery &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND ( HINVOICE.INVDate >= '{1} 0:0' AND HINVOICE.INVDate < '{2} 0:0'   )"
        SearchQuery = String.Format(SearchQuery, GetLocationID(), StartDate.ToString("yyyy-MM-dd"), EndDate.Date.AddDays(1).ToString("yyyy-MM-dd"))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SearchQuery))

    End Function

    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim ReturnList As New List(Of WorkOrderItem)
        For Each rowWorkOrder As DataRow In Results.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = rowWorkOrder("OrderID")
            WorkOrder.LocationID = rowWorkOrder("OrderLocationID")
            WorkOrder.WorkOrderNumber = rowWorkOrder("OrderNumber")
            WorkOrder.OdometerIn = rowWorkOrder("OdometerIn")
            WorkOrder.OdometerOut = rowWorkOrder("OdometerOut")
            WorkOrder.OrderDate = rowWorkOrder("OrderDate")
            Select Case rowWorkOrder("OrderType")
                Case "Estimate"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If Not IsDBNull(rowWorkOrder("CustomerID")) AndAlso rowWorkOrder("CustomerID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = rowWorkOrder("CustomerID")
                Customer.LocationID = rowWorkOrder("CustomerLocationID")
                Customer.FullName = CheckDbNull(rowWorkOrder("CustomerName"), String.Empty)
                WorkOrder.Customer = Customer
            End If
            If Not IsDBNull(rowWorkOrder("VehicleID")) AndAlso rowWorkOrder("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = rowWorkOrder("VehicleID")
                Vehicle.LocationID = rowWorkOrder("VehicleLocationID")
                Vehicle.Year = CheckDbNull(rowWorkOrder("VehicleYear"), String.Empty)
                Vehicle.Make = CheckDbNull(rowWorkOrder("VehicleMake"), String.Empty)
                Vehicle.Model = CheckDbNull(rowWorkOrder("VehicleModel"), String.Empty)
                WorkOrder.Vehicle = Vehicle
            End If
            ReturnList.Add(WorkOrder)
        Next
        Return ReturnList
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim ReturnValue As New SignatureItem
        Dim SearchQuery As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID = {0} AND RepairOrderLocationID = {1}"
        SearchQuery = String.Format(SearchQuery, WorkOrder.WorkOrderID, WorkOrder.LocationID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SearchQuery)
        If dt.Rows.Count = 1 Then
            ReturnValue.Signature = dt.Rows(0)("SignatureImage")
            ReturnValue.DateTimeStamp = dt.Rows(0)("DateTimeStamp")
        End If
        Return ReturnValue
    End Function


    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL &= "   SELECT '{0}', '{1}', '{2}', '{3}'"
        SQL = String.Format(SQL, Parameter(Coupon.Title), Parameter(Coupon.Description), Parameter(Coupon.Disclaimer), Parameter(Coupon.CategoryID))
        _DatabaseConnection.Execute(SQL)
    End Sub


    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function


    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        SetAuthentication()
        Dim SQL As String = String.Empty
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        SQL = "INSERT INTO BOT_MPI_POINT " &
            " ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3}, {4} ) SELECT @@identity "
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        Return _DatabaseConnection.Scalar(SQL)
    End Function


    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer

        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())  SELECT @@identity  "
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), Math.Abs(CInt(CannedItem.IsDefaultRed)), Math.Abs(CInt(CannedItem.IsDefaultYellow)))
        Return _DatabaseConnection.Scalar(SQL)
    End Function


    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        SetAuthentication()
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Parameter(Convert.ToString(CannedJob.CannedJobID))))
    End Sub
    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        SetAuthentication()
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT @@identity as MPIHeaderID "
        Return _DatabaseConnection.Scalar(String.Format(SQL, Parameter(ReportTitle)))
    End Function


    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        SetAuthentication()
        Dim SQLQuery As String = String.Empty
        SQLQuery &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQLQuery &= " VALUES ({0}, '{1}', {2})  SELECT  @@identity "
        SQLQuery = String.Format(SQLQuery, Group.MPIHeaderID, Parameter(Group.GroupName), Group.Sequence)
        Return _DatabaseConnection.Scalar(SQLQuery)
    End Function


    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        SetAuthentication()
        Dim SQLQuery As String = String.Empty
        SQLQuery &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQLQuery &= " VALUES ({0}, {1}, {2} )"
        SQLQuery = String.Format(SQLQuery, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(SQLQuery)
    End Sub

    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        SetAuthentication()
        Dim SQLQuery As String = String.Empty
        SQLQuery &= "           UPDATE WINVOICE "
        SQLQuery &= "           SET COMMENTS = COALESCE(COMMENTS, '') + CHAR(13) + CHAR(10) + '{1}' "
        SQLQuery &= "           FROM WINVOICE INNER JOIN"
        SQLQuery &= "           			BOT_Mobile_MPI_Header ON WINVOICE.INVOICE = BOT_Mobile_MPI_Header.RepairOrderId  AND WINVOICE.SITENO = BOT_Mobile_MPI_Header.LocationID"
        SQLQuery &= "           WHERE TRIM(KEYMOD) IN ('', 'NA') AND BOT_Mobile_MPI_Header.MPIID = {0}"
        SQLQuery = String.Format(SQLQuery, MPIID, Parameter(URL))
        _DatabaseConnection.Execute(SQLQuery)
        Return True
    End Function


    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)

        ' Currently not supported for this DMS

    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        SetAuthentication()
        Dim SQLQuery As String = String.Empty
        SQLQuery &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQLQuery &= " VALUES ('{0}', '{1}', '{2}')"
        SQLQuery = String.Format(SQLQuery, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Convert.ToString(Upsell.Key)))
        _DatabaseConnection.Execute(SQLQuery)
    End Sub

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetTireMaster
    End Function


    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)

        If Not Customer Is Nothing Then
            If IsNumeric(Customer.CustomerID) Then

                SetAuthentication()
                Dim SQLUpdate As String = String.Empty

                SQLUpdate &= "         UPDATE Customer "
                SQLUpdate &= " 			SET  NAME = '{2}',  ADDRESS1 = '{3}', "
                SQLUpdate &= "                  City = '{4}', [State] = '{5}', Zip = '{6}'   "
                SQLUpdate &= " 		WHERE CUCD = {0} AND SITENO = {1} "
                SQLUpdate = String.Format(SQLUpdate, Customer.CustomerID, Customer.LocationID, Parameter(Customer.FullName), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
                _DatabaseConnection.Execute(SQLUpdate)

                SQLUpdate = String.Empty
                SQLUpdate &= " UPDATE CustContact"
                SQLUpdate &= " 	SET CNumber = '{2}'"
                SQLUpdate &= " WHERE CUCD = {0} AND CUCD_S = {1} AND EFlag = 1"
                SQLUpdate = String.Format(SQLUpdate, Customer.CustomerID, Customer.LocationID, Parameter(Customer.Email))
                _DatabaseConnection.Execute(SQLUpdate)
            End If
        End If

    End Sub


    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"
        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))
        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub


    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

        SetAuthentication()
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}",
                                                Inspection.MPIID,
                                                Parameter(Convert.ToString(Inspection.Status)),
                                                Inspection.RedTotal,
                                                Inspection.YellowTotal,
                                                Inspection.GreenTotal,
                                                Inspection.NoneTotal
                                                ))


    End Sub
    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        SetAuthentication()
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        SetAuthentication()
        _DatabaseConnection.Execute(String.Format("UPDATE  BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", Inspection.MPIHeaderID, Parameter(Inspection.Title)))
    End Sub


    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        SetAuthentication()
        Dim SQLQuery As String = String.Empty
        SQLQuery &= " UPDATE  BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        SQLQuery = String.Format(SQLQuery, Group.MPIGroupID, Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQLQuery)
    End Sub


    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        SetAuthentication()
        Dim SQLQuery As String = " UPDATE  BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"
        SQLQuery = String.Format(SQLQuery, Parameter(OldMPIGroupID), Point.MPIPointID, Point.MPIGroupID, Point.Sequence)
        _DatabaseConnection.Execute(SQLQuery)

    End Sub

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        SetAuthentication()
        _DatabaseConnection.Execute(GetStoreConnectionSQL() & String.Format(" UPDATE WINVOICE SET INMILES = {2}, OUTMILES = {3} WHERE INVOICE = {0} AND SITENO = {1} ", WorkOrder.WorkOrderID, WorkOrder.LocationID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))
        _DatabaseConnection.Execute(GetStoreConnectionSQL() & String.Format(" UPDATE HINVOICE SET INMILES = {2}, OUTMILES = {3} WHERE INVOICE = {0} AND SITENO = {1} ", WorkOrder.WorkOrderID, WorkOrder.LocationID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub

#End Region

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

End Class
