' Reads and writes shop work orders and multi-point inspection templates in a SQL Server database
' through the shared _DatabaseConnection, building SQL text with String.Format and running it with
' FillDataTable, Execute or Scalar. Each of the three GetWorkOrders overloads unions rows from ERC
' with the ROI rows of ERCHistory and passes the table to ParseWorkOrdersDataTable, which derives
' the order type and the visible order number. A template is a BOT_MPI_Header with groups, and
' groups are tied to points through BOT_MPI_GroupPoint link rows; points also carry canned items
' and canned jobs. Headers, groups and canned items are hidden by setting IsDeleted, while
' group-point links and canned-job links are deleted outright. Template, group and point ids taken
' as strings pass through IdValue, and free text passes through Utilities.Parameter, before either
' reaches the SQL text.
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement


#Region "Workorders"

    ''' <summary>
    ''' Collects one customer's orders: every ERC row for that customer whatever its type, plus only
    ''' the ROI rows of ERCHistory. UNION ALL keeps both halves without removing duplicates, and
    ''' both column lists must stay identical in count and order or the union fails.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= "          select Head.ERCID AS OrderID, "
        sql &= "          		Head.EstimateNumber AS OrderNumber,"
        sql &= "          		Head.RONumber, Head.EstimateNumber, "
        sql &= "          		Head.CustomerID, "
        sql &= "          		ISNULL(c.BusName,'') AS Company,"
        sql &= "          		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "          		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "          		Head.VehicleID, "
        sql &= "          		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "          		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "          		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "          	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "          	  ISNULL(MileageOut, 0) AS OdometerOut, "
        sql &= "          		Head.ERCType as OrderType,"
        ' Open orders are dated by CreateDate while the history half uses PostedDate, both under
        ' the alias OrderDate.
        sql &= " 				Head.CreateDate AS OrderDate"
        sql &= "          FROM dbo.ERC Head"
        sql &= "          LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "          LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        sql &= "          WHERE Head.CustomerID = {0}"
        sql &= "          UNION ALL"
        sql &= " 		          select Head.ERCID AS OrderID, "
        sql &= "          		Head.EstimateNumber AS OrderNumber,"
        sql &= "          		Head.RONumber, Head.EstimateNumber, "
        sql &= "          		Head.CustomerID, "
        sql &= "          		ISNULL(c.BusName,'') AS Company,"
        sql &= "          		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "          		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "          		Head.VehicleID, "
        sql &= "          		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "          		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "          		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "          	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "          	  ISNULL(MileageOut, 0) AS OdometerOut, "
        ' History rows get the literal 87 instead of their stored ERCType, so
        ' ParseWorkOrdersDataTable always treats them as invoices numbered by RONumber.
        sql &= "          		87 as OrderType,"
        sql &= " 				Head.PostedDate AS OrderDate"
        sql &= "          FROM dbo.ERCHistory Head"
        sql &= "          LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "          LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        sql &= " 		 WHERE Head.CustomerID = {0} AND Head.ERCType = 'ROI'"
        ' Both halves use {0}, so the one argument fills both customer filters.
        sql = String.Format(sql, Customer.CustomerID)

        ' ParseWorkOrdersDataTable reads the aliases defined above by name, so renaming an alias
        ' here needs the same change there.
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function
    ''' <summary>
    ''' Searches by substring: a row matches when SearchText appears anywhere in the estimate
    ''' number, RO number, company name or last name, with the numbers cast to nvarchar so LIKE can
    ''' compare them. The ERC half has no type filter; the history half wraps the OR list in
    ''' parentheses so the ROI condition applies to every alternative.
    ''' </summary>
    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= "                   select Head.ERCID AS OrderID, "
        sql &= "                   		Head.EstimateNumber AS OrderNumber,"
        sql &= "                   		Head.RONumber, Head.EstimateNumber, "
        sql &= "                   		Head.CustomerID, "
        sql &= "                   		ISNULL(c.BusName,'') AS Company,"
        sql &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "                   		Head.VehicleID, "
        sql &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        sql &= "                   		Head.ERCType as OrderType,"
        sql &= "          				Head.CreateDate AS OrderDate"
        sql &= "                   FROM dbo.ERC Head"
        sql &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        sql &= "                   WHERE CAST(Head.EstimateNumber AS nvarchar(50)) LIKE '%{0}%' OR"
        sql &= " 						CAST(Head.RONumber AS nvarchar(50)) LIKE '%{0}%' OR"
        sql &= " 						ISNULL(c.BusName,'')  LIKE '%{0}%' OR"
        sql &= "                   		ISNULL(c.NameLast,'')  LIKE '%{0}%' "
        sql &= "                   UNION ALL"
        sql &= "          		          select Head.ERCID AS OrderID, "
        sql &= "                   		Head.EstimateNumber AS OrderNumber,"
        sql &= "                   		Head.RONumber, Head.EstimateNumber, "
        sql &= "                   		Head.CustomerID, "
        sql &= "                   		ISNULL(c.BusName,'') AS Company,"
        sql &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "                   		Head.VehicleID, "
        sql &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        sql &= "                   		87 as OrderType,"
        sql &= "          				Head.PostedDate AS OrderDate"
        sql &= "                   FROM dbo.ERCHistory Head"
        sql &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        sql &= "          		 WHERE   Head.ERCType = 'ROI' AND ("
        sql &= " 						CAST(Head.EstimateNumber AS nvarchar(50)) LIKE '%{0}%' OR"
        sql &= " 						CAST(Head.RONumber AS nvarchar(50)) LIKE '%{0}%' OR"
        sql &= " 						ISNULL(c.BusName,'')  LIKE '%{0}%' OR"
        sql &= "                   		ISNULL(c.NameLast,'')  LIKE '%{0}%' )"
        ' The same processed SearchText fills every {0}, and each LIKE pattern wraps it in % on
        ' both sides.
        sql = String.Format(sql, Utilities.Parameter(SearchText))
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function
    ''' <summary>
    ''' Returns orders whose date falls in the day range, tested on CreateDate for ERC rows and on
    ''' PostedDate for ROI history rows.
    ''' </summary>
    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= "                   select Head.ERCID AS OrderID, "
        sql &= "                   		Head.EstimateNumber AS OrderNumber,"
        sql &= "                   		Head.RONumber, Head.EstimateNumber, "
        sql &= "                   		Head.CustomerID, "
        sql &= "                   		ISNULL(c.BusName,'') AS Company,"
        sql &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "                   		Head.VehicleID, "
        sql &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        sql &= "                   		Head.ERCType as OrderType,"
        sql &= "          				Head.CreateDate AS OrderDate"
        sql &= "                   FROM dbo.ERC Head"
        sql &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        ' Both halves share {0} and {1}, so the ERC and history ranges are always the same pair of
        ' bounds.
        sql &= "                   WHERE Head.CreateDate >= '{0} 0:0' AND Head.CreateDate < '{1} 0:0' "
        sql &= "                   UNION ALL"
        sql &= "          		          select Head.ERCID AS OrderID, "
        sql &= "                   		Head.EstimateNumber AS OrderNumber,"
        sql &= "                   		Head.RONumber, Head.EstimateNumber, "
        sql &= "                   		Head.CustomerID, "
        sql &= "                   		ISNULL(c.BusName,'') AS Company,"
        sql &= "                   		ISNULL(c.NameFirst,'') AS FirstName,"
        sql &= "                   		ISNULL(c.NameLast,'') AS LastName,"
        sql &= "                   		Head.VehicleID, "
        sql &= "                   		ISNULL(CONVERT(nvarchar,v.[Year]),'') AS VehicleYear,"
        sql &= "                   		ISNULL(v.Make,'') AS VehicleMake,"
        sql &= "                   		ISNULL(v.Model,'') AS VehicleModel,"
        sql &= "                   	  ISNULL(MileageIn, 0) AS OdometerIn, "
        sql &= "                   	  ISNULL(MileageOut, 0) AS OdometerOut, "
        sql &= "                   		87 as OrderType,"
        sql &= "          				Head.PostedDate AS OrderDate"
        sql &= "                   FROM dbo.ERCHistory Head"
        sql &= "                   LEFT OUTER JOIN dbo.Customer c ON c.CustomerID = Head.CustomerID"
        sql &= "                   LEFT OUTER JOIN dbo.Vehicle v ON v.VehicleID = head.VehicleID"
        sql &= "          		 WHERE   Head.ERCType = 'ROI'  AND "
        ' The bounds run from midnight of StartDate up to, but not including, midnight after
        ' EndDate. A single-day search passes the same date for both.
        sql &= " 						    Head.PostedDate >= '{0} 0:0' AND Head.PostedDate < '{1} 0:0' "
        ' Each date is written as year-month-day, to which the SQL appends 0:0 so the comparison
        ' starts at midnight of that day.
        sql = String.Format(sql, StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' Maps each result row to a WorkOrderItem in row order; columns are read by name, so the table
    ''' must carry every alias the GetWorkOrders queries produce or the row lookup throws.
    ''' </summary>
    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim _WorkOrders As New List(Of WorkOrderItem)
        For Each Row As DataRow In Results.Rows

            Dim Item As New WorkOrderItem
            Item.WorkOrderID = Row.Item("OrderID")
            ' OrderID is only a fallback number; it stays when OrderType matches none of the cases
            ' below, which also leaves WorkOrderType at its default.
            Item.WorkOrderNumber = Row.Item("OrderID")
            Item.OdometerIn = Row.Item("OdometerIn")
            Item.OdometerOut = Row.Item("OdometerOut")
            ' OrderDate goes through Utilities.CheckDbNull with Nothing as the fallback, while the
            ' odometer columns need no check because the query already turns null into 0.
            Item.OrderDate = Utilities.CheckDbNull(Row.Item("OrderDate"), Nothing)

            ' An ERC row of type 85 becomes an Estimate numbered by EstimateNumber, 86 a
            ' RepairOrder numbered by RONumber, and a history row, always given 87 by the query,
            ' an Invoice numbered by RONumber.
            Select Case Row.Item("OrderType")
                Case "85"
                    Item.WorkOrderType = WorkOrderItem.OrderType.Estimate
                    Item.WorkOrderNumber = Row.Item("EstimateNumber")


                Case "86"
                    Item.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                    Item.WorkOrderNumber = Row.Item("RONumber")

                Case "87"
                    Item.WorkOrderType = WorkOrderItem.OrderType.Invoice
                    Item.WorkOrderNumber = Row.Item("RONumber")

            End Select

            ' AndAlso stops before the numeric comparison when the column is DBNull; a null, zero
            ' or negative CustomerID leaves Item.Customer unset even though the LEFT JOIN still
            ' returned blank name columns.
            If Not IsDBNull(Row.Item("CustomerID")) AndAlso Row.Item("CustomerID") > 0 Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = Row.Item("CustomerID")
                Customer.Company = Row.Item("Company")
                Customer.FirstName = Row.Item("FirstName")
                Customer.LastName = Row.Item("LastName")
                Item.Customer = Customer

            End If

            ' Same rule for the vehicle: only a positive VehicleID attaches a VehicleItem, whose
            ' year arrives as text because the query converts it and maps null to an empty string.
            If Not IsDBNull(Row.Item("VehicleID")) AndAlso Row.Item("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = Row.Item("VehicleID")
                Vehicle.Year = Row.Item("VehicleYear")
                Vehicle.Make = Row.Item("VehicleMake")
                Vehicle.Model = Row.Item("VehicleModel")
                Item.Vehicle = Vehicle

            End If

            _WorkOrders.Add(Item)

        Next


        Return _WorkOrders
    End Function

    ''' <summary>
    ''' Writes the same odometer pair to ERC and to ERCHistory for the same ERCID; the statement
    ''' whose table has no such row updates nothing, so the caller need not know whether the order
    ''' is open or posted.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE ERC SET MileageIn = {1}, MileageOut = {2} WHERE ERCID = {0} ",
                                                  WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))
        _DatabaseConnection.Execute(String.Format(" UPDATE ERCHistory SET MileageIn = {1}, MileageOut = {2} WHERE ERCID = {0} ",
                                                 WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub

#End Region

#Region "Inspections"


    ''' <summary>
    ''' Lists non-deleted templates sorted by title with two counts from correlated subqueries: live
    ''' groups, and distinct live points linked to those groups. COUNT(DISTINCT) means a point
    ''' linked into two groups of one template counts once, so TotalPoints can be lower than the sum
    ''' of the group sizes.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)

        Dim _Inspections As New List(Of InspectionItem)

        Dim sql As String = String.Empty
        sql &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        sql &= "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        sql &= "                 				FROM dbo.BOT_MPI_Group"
        sql &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        sql &= "                   				) AS TotalGroups,"
        sql &= "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        sql &= "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        sql &= "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sql &= "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        sql &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        sql &= "                   				) AS TotalPoints"
        sql &= "                       FROM            dbo.BOT_MPI_Header t"
        sql &= "                       WHERE        (t.IsDeleted = 0) "
        sql &= "                       ORDER BY t.ReportTitle"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each Row As DataRow In Data.Rows

            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = Row.Item("MPIHeaderID")
            Inspection.Title = Row.Item("ReportTitle")
            ' COUNT never yields null, so both counts map straight onto GroupCount and PointCount,
            ' giving zero for a template with no groups.
            Inspection.GroupCount = Row.Item("TotalGroups")
            Inspection.PointCount = Row.Item("TotalPoints")

            _Inspections.Add(Inspection)

        Next

        Return _Inspections

    End Function
    Public Overrides Function GetInspectionTemplatePublishData(ByVal MPIHeaderID As String) As DataTable

        Dim sql As String = " DECLARE @ShopPhone NVARCHAR(20) SET @ShopPhone = '{0}' SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval,                           ISNULL(dbo.Category.Description, '') AS Category,  						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title,  						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription,                           ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed FROM            dbo.BOT_MPI_Header INNER JOIN                          dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN                          dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN                          dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN                          dbo.Category ON dbo.BOT_MPI_Point.CategoryID = dbo.Category.CategoryId WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(dbo.BOT_MPI_Point.IsDeleted, 0) = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = {1} ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "
        ' The shop phone is fetched through GetShop on every call; the header id goes through
        ' IdValue, so a value that is not a whole number throws before any SQL runs.
        Return _DatabaseConnection.FillDataTable(String.Format(sql, Utilities.Parameter(GetShop().Phone), IdValue(MPIHeaderID)))

    End Function
    ''' <summary>
    ''' Only the header is flagged; its groups and links stay, GetInspectionTemplates stops listing
    ''' it, and the detail and publish queries do not test the header flag.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplate(ByVal MPIHeaderID As String)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", IdValue(MPIHeaderID)))

    End Sub

    ''' <summary>
    ''' Normalizes an id by parsing it as a 64-bit integer under the invariant culture and printing
    ''' it back, so only a plain whole number reaches the statement. NumberStyles.Integer allows
    ''' surrounding spaces and a leading sign: " 42 " becomes "42" and "-7" stays "-7", while "4.2"
    ''' or "abc" throw FormatException, a value beyond Long's range throws OverflowException and
    ''' Nothing throws ArgumentNullException.
    ''' </summary>
    Private Shared Function IdValue(ByVal Value As String) As String
        Return Long.Parse(Value, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' The insert and SCOPE_IDENTITY run in one batch, so the returned id is that of the header
    ''' just inserted in this scope; the Scalar result is converted to Integer on return.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplate(ByVal ReportTitle As String) As Integer

        Dim sql As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        Return _DatabaseConnection.Scalar(String.Format(sql, Utilities.Parameter(ReportTitle)))

    End Function
    ''' <summary>
    ''' Loads a template as groups holding their points, in group then point sequence. The join
    ''' reads as (Header INNER JOIN Group) RIGHT JOIN (Point INNER JOIN GroupPoint), so every live
    ''' group of the header appears even with no linked points; such a row has null point columns,
    ''' which pass the ISNULL(IsDeleted, 0) test.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(ByVal MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim _Groups As New List(Of InspectionGroupItem)
        Dim sql As String = String.Empty
        sql &= "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sql &= "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sql &= "                  FROM            BOT_MPI_Point INNER JOIN"
        sql &= "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        sql &= "                                           BOT_MPI_Header INNER JOIN"
        sql &= "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        sql &= "                  WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        sql &= "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"


        ' This starting item exists only for the first comparison below and is never added to the
        ' list; only groups created in the loop are returned.
        Dim CurrentGroup As New InspectionGroupItem
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, IdValue(MPIHeaderID)))
        For Each Row As DataRow In Results.Rows

            ' A new group is started whenever the group id changes, so this assumes each group's
            ' rows arrive together. The ORDER BY sorts by group SequenceNo and then group id, so
            ' two groups with equal SequenceNo do not interleave.
            If CurrentGroup.MPIGroupID <> Row.Item("MPIGroupID").ToString Then

                ' Id, name and sequence come from the group's first row; its later rows only add
                ' points.
                CurrentGroup = New InspectionGroupItem(Row.Item("MPIGroupID"), Row.Item("GroupName"), Row.Item("GroupSequence"))
                _Groups.Add(CurrentGroup)

            End If

            ' An empty group's single row has Description turned into an empty string by ISNULL,
            ' so this test keeps the group but gives it no points; a linked point whose own
            ' description is null or empty is skipped the same way.
            If Row.Item("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(Row.Item("MPIPointID"), CurrentGroup.MPIGroupID, Row.Item("Description"), Row.Item("PointSequence")))
            End If


        Next

        Return _Groups

    End Function
#Region "Group"

    ''' <summary>
    ''' Flags the group and leaves its BOT_MPI_GroupPoint links in place; the count, detail and
    ''' publish queries all test BOT_MPI_Group.IsDeleted, so the group and its points drop out of
    ''' each of them.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroup(ByVal Group As InspectionGroupItem)

        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", IdValue(Group.MPIGroupID)))

    End Sub
    ''' <summary>
    ''' Removes only the link row for this group and point pair; the point stays in BOT_MPI_Point
    ''' and in any other group it is linked to.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)

        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", IdValue(Point.MPIGroupID), IdValue(Point.MPIPointID)))

    End Sub


    ''' <summary>
    ''' Returns the new group id from SCOPE_IDENTITY in the same batch, as text; Sequence is written
    ''' unquoted, so it must format as a number.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(ByVal Group As InspectionGroupItem) As String
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        sql &= " VALUES ({0}, '{1}', {2})"
        sql &= " SELECT SCOPE_IDENTITY()"

        sql = String.Format(sql, IdValue(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), Group.Sequence)

        Return _DatabaseConnection.Scalar(sql)
    End Function
    ''' <summary>
    ''' Writes only the link row between a group and a point at the item's Sequence; no point row is
    ''' created here.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        sql &= " VALUES ({0}, {1}, {2} )"

        sql = String.Format(sql, IdValue(Point.MPIGroupID), IdValue(Point.MPIPointID), Point.Sequence)
        _DatabaseConnection.Execute(sql)
    End Sub
    ''' <summary>
    ''' Rewrites one group's name and sequence by group id; the header it belongs to is not changed.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroup(ByVal Group As InspectionGroupItem)

        Dim sql As String = String.Empty
        sql &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        sql = String.Format(sql, IdValue(Group.MPIGroupID), Utilities.Parameter(Group.GroupName), Group.Sequence)

        _DatabaseConnection.Execute(sql)

    End Sub
    ''' <summary>
    ''' Moves a point's link and sets its position in one statement: the row is found by
    ''' OldMPIGroupID and the point id, then given Point.MPIGroupID and Point.Sequence. Moving point
    ''' 12 from group 3 to group 5 at position 2 matches MPIGroupID = 3 AND MPIPointID = 12 and sets
    ''' MPIGroupID = 5, SequenceNo = 2; to reorder within one group, pass that group's id in both
    ''' places.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem, ByVal OldMPIGroupID As String)

        Dim sql As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"

        sql = String.Format(sql, IdValue(OldMPIGroupID), IdValue(Point.MPIPointID), IdValue(Point.MPIGroupID), Point.Sequence)

        _DatabaseConnection.Execute(sql)

    End Sub
    ''' <summary>
    ''' Renames only the header row; its groups and points are untouched.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplate(ByVal Inspection As InspectionItem)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", IdValue(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title)))

    End Sub

#End Region


#Region "Point"

    ''' <summary>
    ''' Returns every non-deleted point sorted by description, filling only id and description, so
    ''' the items carry no group or sequence.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

        Dim _Points As New List(Of InspectionPointItem)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each Row As DataRow In Data.Rows

            _Points.Add(New InspectionPointItem(Row.Item("MPIPointID"), Row.Item("Description")))

        Next

        Return _Points

    End Function

    ''' <summary>
    ''' Flags one canned item; GetInspectionTemplatePublishData then skips it through the IsDeleted
    ''' test in its join.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ",
                                                  CannedItem.MPIPointCannedItemID))


    End Sub


    ''' <summary>
    ''' Deletes one point's link to a canned job, matched on both ids, so the same job stays
    ''' attached to any other point.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)

        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}",
                                                  CannedJob.CannedJobID, MPIPointID))


    End Sub


#End Region

#End Region


End Class
