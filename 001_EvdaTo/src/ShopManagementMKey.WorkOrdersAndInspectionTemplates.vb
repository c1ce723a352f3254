Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Globalization
Partial Public Class ShopManagementMKey
    Inherits ShopManagement

#Region "WorkOrders"

    'MKEY
    Public Overrides Function GetWorkOrders(ByVal Customer As CustomerItem) As List(Of WorkOrderItem)
        ' Builds one SELECT that inner joins wo_main to Customer_Table and Vehicle, so a work
        ' order whose customer or vehicle row is missing is not returned at all.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= "SELECT	wo.PK_ID as OrderID, "
        ' OrderNumber and OrderType key on the same Status test: a row with Status '9999' shows
        ' InvoiceNum and the label 'Invoice', any other status shows EST_NUM and 'Estimate'.
        ' ParseWorkOrdersDataTable matches these exact labels.
        sqlQuery &= "		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sqlQuery &= "		cus.ID AS CustomerID, "
        sqlQuery &= "		veh.ID AS VehicleID, "
        ' Company is filled only when the stored Name differs from first name, space, last name.
        ' For example, first 'Ann', last 'Lee' and Name 'Ann Lee' give '', while Name 'Lee Motors'
        ' gives 'Lee Motors'. If either name part is NULL, the concatenation is NULL under SQL
        ' Server's default settings, the test is not true, and Company comes back as ''.
        sqlQuery &= "		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sqlQuery &= "		isNull(cus.Cust_FName, '') AS FirstName, "
        sqlQuery &= "		isNull(cus.Cust_LName, '') AS LastName, "
        ' The year is converted to text of at most four characters so that a missing year can be
        ' coalesced to an empty string.
        sqlQuery &= "		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sqlQuery &= "		isNull(veh.Make, '') AS VehicleMake, "
        sqlQuery &= "		isNull(veh.Model, '') AS VehicleModel, "
        ' This overload and the search overload report rec_date as OrderDate; the date-range
        ' overload reports close_date instead.
        sqlQuery &= "		wo.rec_date AS OrderDate, "
        ' Missing odometer readings come back as 0 rather than NULL, so the parser can assign them
        ' directly.
        sqlQuery &= " 	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sqlQuery &= " 	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sqlQuery &= "		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sqlQuery &= "		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sqlQuery &= "FROM wo_main wo "
        sqlQuery &= "		INNER JOIN Customer_Table cus "
        sqlQuery &= "		ON wo.CUST_ID = cus.Cust_ID "
        sqlQuery &= "		INNER JOIN Vehicle veh "
        sqlQuery &= "		ON wo.Vehicle_ID = veh.Vehicle_ID "
        sqlQuery &= "WHERE  "
        ' The filter uses the customer's ID column, while Cust_ID serves only for the join.
        sqlQuery &= "		  cus.ID = {0} "
        ' Newest work orders first, by wo.ID descending.
        sqlQuery &= "ORDER BY wo.ID DESC "

        ' IdValue parses CustomerID as a Long, so a non-numeric ID throws here before any SQL is
        ' sent.
        sqlQuery = String.Format(sqlQuery, IdValue(Customer.CustomerID))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sqlQuery))
    End Function

    'MKEY
    Public Overrides Function GetWorkOrders(ByVal SearchText As String) As List(Of WorkOrderItem)
        ' Uses the same column list as the customer overload, but filters by a substring match on
        ' either the displayed order number or the customer's last name.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= "         SELECT	wo.PK_ID as OrderID, "
        sqlQuery &= "         		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sqlQuery &= "         		cus.ID AS CustomerID, "
        sqlQuery &= "         		veh.ID AS VehicleID, "
        sqlQuery &= "         		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sqlQuery &= "         		isNull(cus.Cust_FName, '') AS FirstName, "
        sqlQuery &= "         		isNull(cus.Cust_LName, '') AS LastName, "
        sqlQuery &= "         		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sqlQuery &= "         		isNull(veh.Make, '') AS VehicleMake, "
        sqlQuery &= "         		isNull(veh.Model, '') AS VehicleModel, "
        sqlQuery &= "         		wo.rec_date AS OrderDate, "
        sqlQuery &= "          	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sqlQuery &= "          	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sqlQuery &= "         		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sqlQuery &= "         		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sqlQuery &= "         FROM wo_main wo "
        sqlQuery &= "         		INNER JOIN Customer_Table cus "
        sqlQuery &= "         		ON wo.CUST_ID = cus.Cust_ID "
        sqlQuery &= "         		INNER JOIN Vehicle veh "
        sqlQuery &= "         		ON wo.Vehicle_ID = veh.Vehicle_ID "
        sqlQuery &= "         WHERE  "
        ' The order number is cast to nvarchar so that LIKE can test it as text. For example,
        ' search text '12' matches order numbers 120 and 3124 as well as any last name containing
        ' '12'.
        sqlQuery &= "         		 CAST(CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END AS nvarchar(50)) LIKE '%{0}%' OR"
        sqlQuery &= " 				  isNull(cus.Cust_LName, '') LIKE '%{0}%' "
        sqlQuery &= "         ORDER BY wo.ID DESC "

        ' The one placeholder appears twice, so String.Format puts the search text into both LIKE
        ' patterns.
        sqlQuery = String.Format(sqlQuery, Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sqlQuery))
    End Function

    'MKEY
    Public Overrides Function GetWorkOrders(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of WorkOrderItem)
        ' Filters on close_date, so a work order with no close_date never matches a date range.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= "         SELECT	wo.PK_ID as OrderID, "
        sqlQuery &= "         		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sqlQuery &= "         		cus.ID AS CustomerID, "
        sqlQuery &= "         		veh.ID AS VehicleID, "
        sqlQuery &= "         		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sqlQuery &= "         		isNull(cus.Cust_FName, '') AS FirstName, "
        sqlQuery &= "         		isNull(cus.Cust_LName, '') AS LastName, "
        sqlQuery &= "         		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sqlQuery &= "         		isNull(veh.Make, '') AS VehicleMake, "
        sqlQuery &= "         		isNull(veh.Model, '') AS VehicleModel, "
        sqlQuery &= "         		wo.close_date AS OrderDate, "
        sqlQuery &= "          	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sqlQuery &= "          	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sqlQuery &= "         		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sqlQuery &= "         		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sqlQuery &= "         FROM wo_main wo "
        sqlQuery &= "         		INNER JOIN Customer_Table cus "
        sqlQuery &= "         		ON wo.CUST_ID = cus.Cust_ID "
        sqlQuery &= "         		INNER JOIN Vehicle veh "
        sqlQuery &= "         		ON wo.Vehicle_ID = veh.Vehicle_ID "
        ' Whole days are covered at both ends: the start is taken from midnight, and the end is
        ' exclusive at midnight of the day after EndDate. For example, StartDate and EndDate on
        ' the same day select close dates from that midnight up to, but not including, the next
        ' midnight.
        sqlQuery &= "         WHERE  wo.close_date >= '{0} 0:0' AND wo.close_date < DATEADD(day, 1, '{1}')      "
        sqlQuery &= "         ORDER BY wo.ID DESC "

        ' Only the date parts are formatted, as yyyy-MM-dd, so any time of day on StartDate or
        ' EndDate has no effect.
        sqlQuery = String.Format(sqlQuery, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sqlQuery))
    End Function

    'MKEY
    Private Function ParseWorkOrdersDataTable(ByVal Results As DataTable) As List(Of WorkOrderItem)
        ' Rows are converted in the order the query returned them, one WorkOrderItem per row, and
        ' no rows give an empty list.
        Dim WorkOrders As New List(Of WorkOrderItem)

        Dim WorkOrder As WorkOrderItem
        Dim Customer As CustomerItem
        Dim Vehicle As VehicleItem

        For Each R As DataRow In Results.Rows
            WorkOrder = New WorkOrderItem
            ' Column names read here must match the aliases used by every GetWorkOrders query; a
            ' missing alias makes the DataRow indexer throw.
            WorkOrder.WorkOrderID = R("OrderID")
            WorkOrder.WorkOrderNumber = R("OrderNumber")
            WorkOrder.OdometerIn = R("OdometerIn")
            WorkOrder.OdometerOut = R("OdometerOut")
            WorkOrder.OrderDate = R("OrderDate")

            ' OrderType is matched against exact labels; a label that matches no Case leaves
            ' WorkOrderType at its default.
            Select Case R("OrderType")
                Case "Estimate"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate

                Case "Repair Order"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder

                Case "Invoice"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice

            End Select

            ' A CustomerItem is built only when the row's CustomerID is neither empty nor "0";
            ' otherwise WorkOrder.Customer is left as WorkOrderItem sets it.
            If Not String.IsNullOrEmpty(R("CustomerID")) AndAlso R("CustomerID") <> "0" Then
                Customer = New CustomerItem
                Customer.CustomerID = R("CustomerID")
                Customer.Company = R("Company")
                Customer.FirstName = R("FirstName")
                Customer.LastName = R("LastName")
                WorkOrder.Customer = Customer
            End If

            ' The vehicle follows the same rule as the customer. VehicleYear is already text, and
            ' it is '' when the year is NULL.
            If Not String.IsNullOrEmpty(R("VehicleID")) AndAlso R("VehicleID") <> "0" Then
                Vehicle = New VehicleItem
                Vehicle.VehicleID = R("VehicleID")
                Vehicle.Year = R("VehicleYear")
                Vehicle.Make = R("VehicleMake")
                Vehicle.Model = R("VehicleModel")
                WorkOrder.Vehicle = Vehicle
            End If

            WorkOrders.Add(WorkOrder)
        Next

        Return WorkOrders
    End Function

    ''' <summary>
    ''' Normalizes an ID before it is written into SQL. NumberStyles.Integer allows surrounding
    ''' whitespace and a leading sign but no separators or decimals, so ' 42 ' becomes '42' and '-7'
    ''' stays '-7'. '4.2' or '' throws FormatException, a value beyond the Long range throws
    ''' OverflowException, and Nothing throws ArgumentNullException. Callers compute it as an
    ''' argument, so they fail before the database is touched.
    ''' </summary>
    Private Shared Function IdValue(ByVal Value As String) As String
        Return Long.Parse(Value, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Public Overrides Sub UpdateWorkOrderOdometer(ByVal WorkOrder As WorkOrderItem)
        ' OdometerIn goes to veh_MilesIn and OdometerOut goes to veh_miles, the same columns the
        ' queries read back under those names.
        _DatabaseConnection.Execute(String.Format(" UPDATE wo_main SET veh_MilesIn = {1}, veh_miles = {2} WHERE pk_id = {0} ", IdValue(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub

#End Region

#Region "MULTIPOINT INSPECTIONS"

#Region "TemplateHeader"

    'MKEY
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        ' Returns one InspectionItem per header not marked deleted, sorted by title.
        Dim Inspections As New List(Of InspectionItem)
        Dim Inspection As InspectionItem

        Dim sqlQuery As String = String.Empty
        sqlQuery &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        ' TotalGroups counts the header's groups not marked deleted. TotalPoints counts distinct
        ' live points across those groups, so a point linked into two groups of one template
        ' counts once. Both are correlated subqueries, so a header with no groups still appears,
        ' with both counts 0.
        sqlQuery &= "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        sqlQuery &= "                 				FROM dbo.BOT_MPI_Group"
        sqlQuery &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        sqlQuery &= "                   				) AS TotalGroups,"
        sqlQuery &= "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        sqlQuery &= "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        sqlQuery &= "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sqlQuery &= "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        sqlQuery &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        sqlQuery &= "                   				) AS TotalPoints"
        sqlQuery &= "                       FROM            dbo.BOT_MPI_Header t"
        sqlQuery &= "                       WHERE        (t.IsDeleted = 0) "
        sqlQuery &= "                       ORDER BY t.ReportTitle"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(sqlQuery)

        For Each R As DataRow In Results.Rows
            Inspection = New InspectionItem

            Inspection.MPIHeaderID = R("MPIHeaderID")
            Inspection.Title = R("ReportTitle")
            Inspection.GroupCount = R("TotalGroups")
            Inspection.PointCount = R("TotalPoints")

            Inspections.Add(Inspection)
        Next

        Return Inspections

    End Function

    'MKEY
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

        ' Returns the raw DataTable: one row per point, or per canned item where a point has
        ' several. Each row also carries the shop phone, which is declared as a variable at the
        ' top of the batch.
        Dim sqlQuery As String = " DECLARE @ShopPhone NVARCHAR(200) SET @ShopPhone = '{0}' SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, "
        sqlQuery &= "dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        ' Category comes from LineClass through a left join, so a point with no matching class
        ' gives '' rather than being dropped.
        sqlQuery &= "                          ISNULL(dbo.LineClass.LongDescr, '') AS Category,  "
        ' Columns from the outer-joined canned item are coalesced so that a point without canned
        ' items still gives values: CannedItemType -1, an empty title and description, and
        ' IsDefaultYellow 0.
        sqlQuery &= "						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, "
        sqlQuery &= "ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title,  "
        sqlQuery &= "						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        sqlQuery &= "                          ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, "
        sqlQuery &= "ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        sqlQuery &= " FROM            dbo.BOT_MPI_Header INNER JOIN"
        sqlQuery &= "                          dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        sqlQuery &= "                          dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sqlQuery &= "                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        sqlQuery &= "                          dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        sqlQuery &= "                          dbo.LineClass ON dbo.BOT_MPI_Point.CategoryID = dbo.LineClass.ID"
        ' Deleted canned items are left out in the join above, so a point whose canned items are
        ' all deleted still gives one row. Placeholder {0} is the shop phone and {1} is the header
        ' ID.
        sqlQuery &= " WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND (dbo.BOT_MPI_Point.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = {1}"
        ' Rows are ordered by group sequence and then by point sequence within the group. Rows for
        ' several canned items of one point have no further order among them.
        sqlQuery &= " ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        ' IdValue runs while the arguments are built, so a non-numeric MPIHeaderID throws before
        ' the query is sent.
        sqlQuery = String.Format(sqlQuery, Utilities.Parameter(GetShop().Phone), IdValue(MPIHeaderID))

        Return _DatabaseConnection.FillDataTable(sqlQuery)
    End Function

    'MKEY
    Public Overrides Sub DeleteInspectionTemplate(ByVal MPIHeaderID As String)
        ' The header row stays in place, and GetInspectionTemplates drops it through its IsDeleted
        ' filter; groups and points are not flagged.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", IdValue(MPIHeaderID)))
    End Sub

    'MKEY
    Public Overrides Function InsertInspectionTemplate(ByVal ReportTitle As String) As Integer
        ' The INSERT and the SELECT run as one batch, so SCOPE_IDENTITY returns the MPIHeaderID
        ' made by this insert. Scalar's result is converted to Integer by the function's return
        ' type.
        Dim sqlQuery As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        Return _DatabaseConnection.Scalar(String.Format(sqlQuery, Utilities.Parameter(ReportTitle)))
    End Function

#End Region

#Region "TemplateGroups"

    'MKEY
    Public Overrides Function GetInspectionTemplateDetails(ByVal MPIHeaderID As String) As List(Of InspectionGroupItem)
        ' Builds the template's groups, each holding its points, in display order.
        Dim Groups As New List(Of InspectionGroupItem)

        Dim sqlQuery As String = String.Empty
        ' The RIGHT OUTER JOIN keeps every group of the header even when it has no points. For
        ' such a group the point columns are NULL, and ISNULL turns the description into ''.
        sqlQuery &= "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sqlQuery &= "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sqlQuery &= "                  FROM            BOT_MPI_Point INNER JOIN"
        sqlQuery &= "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        sqlQuery &= "                                           BOT_MPI_Header INNER JOIN"
        sqlQuery &= "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        ' ISNULL on the point's IsDeleted lets the NULL row of an empty group pass the filter. A
        ' group whose points are all deleted loses every row and does not appear at all.
        sqlQuery &= "                  WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        sqlQuery &= "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        ' This starting item is never added to the list; the first row opens a real group whenever
        ' its MPIGroupID differs from this item's initial MPIGroupID.
        Dim Group As New InspectionGroupItem

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(sqlQuery, IdValue(MPIHeaderID)))

        ' Groups are built by watching for a change in MPIGroupID between rows. This relies on all
        ' rows of one group arriving together, which the ORDER BY on group SequenceNo and then
        ' MPIGroupID provides even when groups share a sequence number.
        For Each R As DataRow In Results.Rows
            If Group.MPIGroupID <> R("MPIGroupID").ToString() Then
                Group = New InspectionGroupItem(R("MPIGroupID"), R("GroupName"), R("GroupSequence"))
                Groups.Add(Group)
            End If

            ' A blank description marks the row of a group without points, or a point whose
            ' description is NULL or empty, so only the group is kept for that row.
            If R("Description") <> String.Empty Then
                ' Each point records the ID of the group it was built under;
                ' DeleteInspectionTemplateGroupPoint and UpdateInspectionTemplateGroupPoint use
                ' Point.MPIGroupID to find its link row.
                Group.Points.Add(New InspectionPointItem(R("MPIPointID"), Group.MPIGroupID, R("Description"), R("PointSequence")))
            End If
        Next

        Return Groups

    End Function

    'MKEY
    Public Overrides Sub DeleteInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        ' Flags the group only; its BOT_MPI_GroupPoint links stay, and the template reads skip
        ' them through the group's IsDeleted filter.
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", IdValue(CStr(Group.MPIGroupID))))
    End Sub

    'MKEY
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        ' Removes only the link between this group and this point; the BOT_MPI_Point row is
        ' untouched and still listed by GetInspectionPoints.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", IdValue(CStr(Point.MPIGroupID)), IdValue(CStr(Point.MPIPointID))))
    End Sub

#End Region

    'MKEY
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        ' Inserts a group under the header at the given sequence and returns the new MPIGroupID,
        ' read with SCOPE_IDENTITY from the same batch, as a String.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        sqlQuery &= " VALUES ({0}, '{1}', {2})"
        sqlQuery &= " SELECT SCOPE_IDENTITY()"

        ' Sequence passes through IdValue as well, so it must be a whole number within the Long
        ' range.
        sqlQuery = String.Format(sqlQuery, IdValue(CStr(Group.MPIHeaderID)), Utilities.Parameter(Group.GroupName), IdValue(CStr(Group.Sequence)))

        Return _DatabaseConnection.Scalar(sqlQuery)

    End Function

    'MKEY
    Public Overrides Sub InsertInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)

        ' Links an existing point to a group at a position. No ID is returned; the delete and
        ' update methods find a link by its MPIGroupID and MPIPointID pair.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        sqlQuery &= " VALUES ({0}, {1}, {2} )"

        sqlQuery = String.Format(sqlQuery, IdValue(CStr(Point.MPIGroupID)), IdValue(CStr(Point.MPIPointID)), IdValue(CStr(Point.Sequence)))
        _DatabaseConnection.Execute(sqlQuery)

    End Sub

    'MKEY
    Public Overrides Sub UpdateInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        Dim sqlQuery As String = String.Empty
        ' SequenceNo is written as a quoted literal of digits, and SQL Server converts it to the
        ' column's type.
        sqlQuery &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        sqlQuery = String.Format(sqlQuery, IdValue(CStr(Group.MPIGroupID)), Utilities.Parameter(Group.GroupName), IdValue(CStr(Group.Sequence)))

        _DatabaseConnection.Execute(sqlQuery)
    End Sub

    'MKEY
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem, ByVal OldMPIGroupID As String)
        ' Moves a point to another group or reorders it. The row is found by the old group ID and
        ' the point ID, then given Point.MPIGroupID and Point.Sequence. When the point stays in
        ' its group, OldMPIGroupID equals Point.MPIGroupID and only the sequence changes. An old
        ' ID that matches no link updates nothing.
        Dim sqlQuery As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"

        ' The arguments follow the placeholder numbers, not the SET clause: {0} is the old group,
        ' {1} the point, {2} the new group and {3} the sequence.
        sqlQuery = String.Format(sqlQuery, IdValue(OldMPIGroupID), IdValue(CStr(Point.MPIPointID)), IdValue(CStr(Point.MPIGroupID)), IdValue(CStr(Point.Sequence)))

        _DatabaseConnection.Execute(sqlQuery)
    End Sub

    'MKEY
    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        ' Changes only the title; IsDeleted is untouched, so a deleted template can be renamed but
        ' stays hidden.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", IdValue(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title)))
    End Sub

#Region "TemplatePointOptions"

    'MKEY
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        ' Lists every point not marked deleted, sorted by description, whether or not it is linked
        ' to a group. Each item carries only its ID and description.
        Dim Points As New List(Of InspectionPointItem)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each R As DataRow In Results.Rows
            Points.Add(New InspectionPointItem(R("MPIPointID"), R("Description")))
        Next

        Return Points

    End Function

    'MKEY
    Public Overrides Sub DeleteInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem)
        ' Flags the canned item; GetInspectionPointCannedItems and the publish query then leave it
        ' out.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", IdValue(CStr(CannedItem.MPIPointCannedItemID))))
    End Sub

    'MKEY
    Public Overrides Sub DeleteInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        ' Deletes only the link row; the SalesPackage row that the job refers to is untouched.
        ' MPIPointID is an Integer and is formatted directly.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", IdValue(CannedJob.CannedJobID), MPIPointID))
    End Sub

    'MKEY
    Public Overrides Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim CannedItems As New List(Of InspectionCannedItem)

        ' IsDeleted <> 1 also leaves out rows whose IsDeleted is NULL, since a comparison with
        ' NULL is not true.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))

        For Each R As DataRow In Results.Rows
            Dim CannedItem As New InspectionCannedItem

            With CannedItem
                ' Columns are read by name from SELECT *, so a renamed column in
                ' BOT_MPI_PointCannedItem throws here.
                .MPIPointCannedItemID = R("MPIPointCannedItemID")
                .MPIPointID = R("MPIPointID")
                .Title = R("Title")
                .Description = R("Description")
                .CannedItemtype = R("CannedItemtype")
                .IsDefaultRed = R("IsDefaultRed")
                .IsDefaultYellow = R("IsDefaultYellow")
            End With


            CannedItems.Add(CannedItem)
        Next

        Return CannedItems

    End Function

    'MKEY
    Public Overrides Function GetInspectionPointCannedJobs(ByVal MPIPointID As Integer) As List(Of CannedJobItem)
        ' Returns the sales packages linked to the point as canned jobs, each with at most one
        ' category taken from its package items.
        Dim sqlQuery As String = String.Empty

        sqlQuery &= " SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        sqlQuery &= "  FROM            BOT_MPI_PointCannedJob INNER JOIN"
        sqlQuery &= " 		SalesPackage sp ON BOT_MPI_PointCannedJob.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
        sqlQuery &= "  				(select  SalesPackageID, ID,  Descr"
        sqlQuery &= "  					from ("
        ' ROW_NUMBER per package, ordered by ListIndex and kept at roworder = 1, picks the
        ' LineClass of the first item that has one. For example, items at ListIndex 0 (no class),
        ' 1 (class A) and 2 (class B) give class A. A package with no classed items still appears
        ' through the left join, with a NULL category.
        sqlQuery &= "  						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        sqlQuery &= "  							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        sqlQuery &= "  						FROM LineClass INNER JOIN"
        sqlQuery &= "  								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        sqlQuery &= "  						WHERE SalesPackageItem.LineClass IS NOT NULL"
        sqlQuery &= "  					) temp"
        sqlQuery &= "  					where roworder = 1"
        sqlQuery &= "  					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        sqlQuery &= " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0} "
        sqlQuery &= " ORDER BY sp.SalesPackageName, sp.Description"

        sqlQuery = String.Format(sqlQuery, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sqlQuery))
    End Function

    'MKEY
    Public Overrides Function GetInspectionPointDetails(ByVal MPIPointID As Integer) As InspectionPointItem
        ' Starts from an empty item and fills it from the matching row; when no live point has
        ' this ID, the empty item is returned rather than Nothing.
        Dim Item As New InspectionPointItem
        Dim sqlQuery As String = String.Empty

        sqlQuery &= " SELECT BOT_MPI_Point.*, ISNULL(LineClass.Descr, '') AS Category"
        sqlQuery &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        sqlQuery &= " 			 LineClass ON BOT_MPI_Point.CategoryID = LineClass.ID"
        sqlQuery &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        ' Each returned row overwrites the same Item, so if several rows came back the last one
        ' would win.
        For Each R As DataRow In _DatabaseConnection.FillDataTable(String.Format(sqlQuery, MPIPointID)).Rows
            With Item
                .MPIPointID = R("MPIPointID")
                .Description = R("Description")
                .MonthInterval = R("MonthInterval")
                .MileInterval = R("MileInterval")
                ' Category is already coalesced in SQL, while CategoryID is read straight from the
                ' point row. Both pass through Utilities.CheckDbNull with String.Empty as the
                ' fallback argument.
                .Category = Utilities.CheckDbNull(R("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(R("CategoryID"), String.Empty)
            End With
        Next

        Return Item
    End Function

    'MKEY
    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        ' Creates a live canned item, with IsDeleted 0 and a timestamp from the server's
        ' getdate(), and returns its new ID from SCOPE_IDENTITY in the same batch.
        Dim sqlQuery As String = String.Empty
        sqlQuery &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        sqlQuery &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"

        ' CannedItemtype and the two flags go in unquoted through CInt, while Title and
        ' Description go inside quotes through Utilities.Parameter.
        sqlQuery = String.Format(sqlQuery,
                                 IdValue(CStr(CannedItem.MPIPointID)),
                                 CInt(CannedItem.CannedItemtype),
                                 Utilities.Parameter(CannedItem.Title),
                                 Utilities.Parameter(CannedItem.Description),
                                 CInt(CannedItem.IsDefaultRed),
                                 CInt(CannedItem.IsDefaultYellow))

        Return _DatabaseConnection.Scalar(sqlQuery)

    End Function

#End Region

#End Region


End Class
