Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty

        SQL &= "          select Head.ERCID AS OrderID, "
        SQL &= "          		Head.EstimateNumber AS OrderNumber,"
        SQL &= "          		Head.RONumber, Head.EstimateNumber, "
        SQL &= "          		Head.CustomerID, "
        SQL &= "          		ISNULL(c.BusName,'') AS Company,"
        SQL &= "          		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "          		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "          		Head.VehicleID, "
        SQL &= "          		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "          		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "          		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "          	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "          	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "          		Head.ERCType as OrderType,"
        SQL &= " 				Head.CreateDate AS OrderDate"
        SQL &= "          FROM dbo.ERC Head"
        SQL &= "          LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "          LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= "          WHERE Head.CustomerID = {0}"
        SQL &= "          UNION ALL"

        SQL &= " 		          select Head.ERCID AS OrderID, "
        SQL &= "          		Head.EstimateNumber AS OrderNumber,"
        SQL &= "          		Head.RONumber, Head.EstimateNumber, "
        SQL &= "          		Head.CustomerID, "
        SQL &= "          		ISNULL(c.BusName,'') AS Company,"
        SQL &= "          		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "          		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "          		Head.VehicleID, "
        SQL &= "          		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "          		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "          		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "          	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "          	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "          		87 as OrderType,"
        SQL &= " 				Head.PostedDate AS OrderDate"
        SQL &= "          FROM dbo.ERCHistory Head"
        SQL &= "          LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "          LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= " 		 WHERE Head.CustomerID = {0} AND Head.ERCType = 'ROI'"
        SQL = String.Format(SQL, Customer.CustomerID)

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SQL))


    End Function

    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty

        SQL &= "                   select Head.ERCID AS OrderID, "
        SQL &= "                   		Head.EstimateNumber AS OrderNumber,"
        SQL &= "                   		Head.RONumber, Head.EstimateNumber, "
        SQL &= "                   		Head.CustomerID, "
        SQL &= "                   		ISNULL(c.BusName,'') AS Company,"
        SQL &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "                   		Head.VehicleID, "
        SQL &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "                   		Head.ERCType as OrderType,"
        SQL &= "          				Head.CreateDate AS OrderDate"
        SQL &= "                   FROM dbo.ERC Head"
        SQL &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= "                   WHERE CAST(Head.EstimateNumber AS nvarchar(50)) LIKE '%{0}%' OR"
        SQL &= " 						CAST(Head.RONumber AS nvarchar(50)) LIKE '%{0}%' OR"
        SQL &= " 						ISNULL(c.BusName,'')  LIKE '%{0}%' OR"
        SQL &= "                   		ISNULL(c.NameLast,'')  LIKE '%{0}%' "
        SQL &= "                   UNION ALL"
        SQL &= "          		          select Head.ERCID AS OrderID, "
        SQL &= "                   		Head.EstimateNumber AS OrderNumber,"
        SQL &= "                   		Head.RONumber, Head.EstimateNumber, "
        SQL &= "                   		Head.CustomerID, "
        SQL &= "                   		ISNULL(c.BusName,'') AS Company,"
        SQL &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "                   		Head.VehicleID, "
        SQL &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "                   		87 as OrderType,"
        SQL &= "          				Head.PostedDate AS OrderDate"
        SQL &= "                   FROM dbo.ERCHistory Head"
        SQL &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= "          		 WHERE   Head.ERCType = 'ROI' AND ("
        SQL &= " 						CAST(Head.EstimateNumber AS nvarchar(50)) LIKE '%{0}%' OR"
        SQL &= " 						CAST(Head.RONumber AS nvarchar(50)) LIKE '%{0}%' OR"
        SQL &= " 						ISNULL(c.BusName,'')  LIKE '%{0}%' OR"
        SQL &= "                   		ISNULL(c.NameLast,'')  LIKE '%{0}%' )"
        SQL = String.Format(SQL, Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SQL))


    End Function

    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty

        SQL &= "                   select Head.ERCID AS OrderID, "
        SQL &= "                   		Head.EstimateNumber AS OrderNumber,"
        SQL &= "                   		Head.RONumber, Head.EstimateNumber, "
        SQL &= "                   		Head.CustomerID, "
        SQL &= "                   		ISNULL(c.BusName,'') AS Company,"
        SQL &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "                   		Head.VehicleID, "
        SQL &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "                   		Head.ERCType as OrderType,"
        SQL &= "          				Head.CreateDate AS OrderDate"
        SQL &= "                   FROM dbo.ERC Head"
        SQL &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= "                   WHERE Head.CreateDate >= '{0} 0:0' AND Head.CreateDate < DATEADD(day, 1, '{1}') "
        SQL &= "                   UNION ALL"
        SQL &= "          		          select Head.ERCID AS OrderID, "
        SQL &= "                   		Head.EstimateNumber AS OrderNumber,"
        SQL &= "                   		Head.RONumber, Head.EstimateNumber, "
        SQL &= "                   		Head.CustomerID, "
        SQL &= "                   		ISNULL(c.BusName,'') AS Company,"
        SQL &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        SQL &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        SQL &= "                   		Head.VehicleID, "
        SQL &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        SQL &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        SQL &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        SQL &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        SQL &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        SQL &= "                   		87 as OrderType,"
        SQL &= "          				Head.PostedDate AS OrderDate"
        SQL &= "                   FROM dbo.ERCHistory Head"
        SQL &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        SQL &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        SQL &= "          		 WHERE   Head.ERCType = 'ROI'  AND "
        SQL &= " 						    Head.PostedDate >= '{0} 0:0' AND Head.PostedDate < DATEADD(day, 1, '{1}') "
        SQL = String.Format(SQL,
                            StartDate.ToString("yyyy-MM-dd"),
                            EndDate.ToString("yyyy-MM-dd"))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SQL))


    End Function

    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)
        For Each Row As DataRow In Results.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = Row("OrderID")
            WorkOrder.WorkOrderNumber = Row("OrderID")
            WorkOrder.OdometerIn = Row("OdometerIn")
            WorkOrder.OdometerOut = Row("OdometerOut")
            WorkOrder.OrderDate = Utilities.CheckDbNull(Row("OrderDate"), Nothing)
            Select Case Row("OrderType")
                Case "85"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    WorkOrder.WorkOrderNumber = Row("EstimateNumber")
                Case "86"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    WorkOrder.WorkOrderNumber = Row("RONumber")
                Case "87", "88"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
                    WorkOrder.WorkOrderNumber = Row("RONumber")
            End Select
            If Not IsDBNull(Row("CustomerID")) Then
                If Row("CustomerID") > 0 Then
                    Dim Customer As New CustomerItem
                    Customer.CustomerID = Row("CustomerID")
                    Customer.Company = Row("Company")
                    Customer.FirstName = Row("FirstName")
                    Customer.LastName = Row("LastName")
                    WorkOrder.Customer = Customer
                End If
            End If
            If Not IsDBNull(Row("VehicleID")) Then
                If Row("VehicleID") > 0 Then
                    Dim Vehicle As New VehicleItem
                    Vehicle.VehicleID = Row("VehicleID")
                    Vehicle.Year = Row("VehicleYear")
                    Vehicle.Make = Row("VehicleMake")
                    Vehicle.Model = Row("VehicleModel")
                    WorkOrder.Vehicle = Vehicle
                End If
            End If
            WorkOrders.Add(WorkOrder)
        Next
        Return WorkOrders
    End Function

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE ERC SET MileageIn = {1}, MileageOut = {2} WHERE ERCID = {0} ", WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))
        _DatabaseConnection.Execute(String.Format(" UPDATE ERCHistory SET MileageIn = {1}, MileageOut = {2} WHERE ERCID = {0} ", WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))



    End Sub

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim ListOfInspections As New List(Of InspectionItem)
        Dim SQL As String = String.Empty

        SQL &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL &= "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        SQL &= "                 				FROM dbo.BOT_MPI_Group"
        SQL &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL &= "                   				) AS TotalGroups,"
        SQL &= "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        SQL &= "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        SQL &= "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        SQL &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL &= "                   				) AS TotalPoints"
        SQL &= "                       FROM            dbo.BOT_MPI_Header t"
        SQL &= "                       WHERE        (t.IsDeleted = 0) "
        SQL &= "                       ORDER BY t.ReportTitle"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In Results.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = DR("MPIHeaderID")
            Inspection.Title = DR("ReportTitle")
            Inspection.GroupCount = DR("TotalGroups")
            Inspection.PointCount = DR("TotalPoints")
            ListOfInspections.Add(Inspection)
        Next DR
        Return ListOfInspections
    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

        Dim SQL As String = " DECLARE @ShopPhone NVARCHAR(20) SET @ShopPhone = '{0}' " &
            "SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, " &
            "                          ISNULL(dbo.Category.Description, '') AS Category, " &
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, " &
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, " &
            "                          ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed " &
            "FROM            dbo.BOT_MPI_Header INNER JOIN " &
            "                         dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN " &
            "                         dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN " &
            "                         dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN " &
            "                         dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN " &
            "                         dbo.Category ON dbo.BOT_MPI_Point.CategoryID = dbo.Category.CategoryId " &
            "WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(dbo.BOT_MPI_Point.IsDeleted, 0) = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = {1} " &
            "ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        Return _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(GetShop.Phone), IdValue(MPIHeaderID)))

    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", IdValue(MPIHeaderID)))
    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        Return _DatabaseConnection.Scalar(String.Format(SQL, Utilities.Parameter(ReportTitle)))
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim ListOfGroups As New List(Of InspectionGroupItem)
        Dim SQL As String = String.Empty

        SQL &= "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL &= "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL &= "                  FROM            BOT_MPI_Point INNER JOIN"
        SQL &= "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL &= "                                           BOT_MPI_Header INNER JOIN"
        SQL &= "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL &= "                  WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL &= "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim CurrentGroup As New InspectionGroupItem
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, IdValue(MPIHeaderID)))

        For Each DR As DataRow In DT.Rows
            If CurrentGroup.MPIGroupID <> DR("MPIGroupID").ToString Then
                CurrentGroup = New InspectionGroupItem(DR("MPIGroupID"), DR("GroupName"), DR("GroupSequence"))
                ListOfGroups.Add(CurrentGroup)
            End If
            If DR("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(DR("MPIPointID"), CurrentGroup.MPIGroupID, DR("Description"), DR("PointSequence")))
            End If
        Next DR
        Return ListOfGroups
    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        _DatabaseConnection.Execute(
                String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}",
                              IdValue(Group.MPIGroupID)))

    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        _DatabaseConnection.Execute(
                   String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}",
                                 IdValue(Point.MPIGroupID), Point.MPIPointID))
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL &= " VALUES ({0}, '{1}', {2})"
        SQL &= " SELECT SCOPE_IDENTITY()"

        SQL = String.Format(SQL, IdValue(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), Group.Sequence)
        Return _DatabaseConnection.Scalar(SQL)

    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty

        SQL &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL &= " VALUES ({0}, {1}, {2} )"

        SQL = String.Format(SQL, IdValue(Point.MPIGroupID), Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        SQL = String.Format(SQL, IdValue(Group.MPIGroupID), Utilities.Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        SQL = String.Format(SQL, IdValue(OldMPIGroupID), Point.MPIPointID, IdValue(Point.MPIGroupID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        _DatabaseConnection.Execute(
            String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}",
                          IdValue(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title)))
    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim ListOfItems As New List(Of InspectionPointItem)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each DR As DataRow In Results.Rows
            ListOfItems.Add(New InspectionPointItem(DR("MPIPointID"), DR("Description")))
        Next DR
        Return ListOfItems
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", CannedJob.CannedJobID, MPIPointID))

    End Sub

    Private Shared Function IdValue(Value As Object) As Long
        Return Long.Parse(Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture),
                          System.Globalization.NumberStyles.Integer,
                          System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
