Imports System.Management
Imports System.Web.Script.Serialization
Imports Microsoft.SqlServer.Management.Smo
Imports MessagingToolkit.Barcode
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Drawing.Printing
Partial Public Class ShopManagementMKey
    Inherits ShopManagement


#Region "Work Orders"


    ''' <summary>
    ''' Returns every work order for one customer, newest wo.ID first. The filter is on the customer
    ''' table's ID column, the same value returned as CustomerID, while the join to wo_main uses
    ''' Cust_ID.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)


        Dim sql As String = String.Empty
        sql += "SELECT	wo.PK_ID as OrderID, "
        ' A status of '9999' marks an invoice, so its invoice number is shown; every other status
        ' is treated as an estimate and shows EST_NUM. The OrderType column below uses the same
        ' test.
        sql += "		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sql += "		cus.ID AS CustomerID, "
        sql += "		veh.ID AS VehicleID, "
        ' Company is filled only when Name differs from first name, a space and last name. A
        ' customer whose Name is exactly that concatenation gets an empty Company. If either name
        ' part is NULL, the concatenation is NULL under SQL Server's default null handling, the
        ' WHEN fails, and Company is also empty.
        sql += "		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sql += "		isNull(cus.Cust_FName, '') AS FirstName, "
        sql += "		isNull(cus.Cust_LName, '') AS LastName, "
        ' The year is converted to text so that ISNULL can fall back to an empty string.
        sql += "		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sql += "		isNull(veh.Make, '') AS VehicleMake, "
        sql += "		isNull(veh.Model, '') AS VehicleModel, "
        sql += "		wo.rec_date AS OrderDate, "
        ' Missing odometer readings come back as 0, so the parser can assign them without a DBNull
        ' check.
        sql += " 	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sql += " 	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sql += "		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sql += "		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sql += "FROM wo_main wo "
        sql += "		INNER JOIN Customer_Table cus "
        sql += "		ON wo.CUST_ID = cus.Cust_ID "
        sql += "		INNER JOIN Vehicle veh "
        sql += "		ON wo.Vehicle_ID = veh.Vehicle_ID "
        sql += "WHERE  "
        sql += "		  cus.ID = '{0}' "

        sql += "ORDER BY wo.ID DESC "

        sql = String.Format(sql, Utilities.Parameter(Customer.CustomerID))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function

    ''' <summary>
    ''' Searches all work orders, newest first, by a substring of either the displayed order number
    ''' or the customer's last name.
    ''' </summary>
    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql += "         SELECT	wo.PK_ID as OrderID, "
        sql += "         		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sql += "         		cus.ID AS CustomerID, "
        sql += "         		veh.ID AS VehicleID, "
        sql += "         		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sql += "         		isNull(cus.Cust_FName, '') AS FirstName, "
        sql += "         		isNull(cus.Cust_LName, '') AS LastName, "
        sql += "         		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sql += "         		isNull(veh.Make, '') AS VehicleMake, "
        sql += "         		isNull(veh.Model, '') AS VehicleModel, "
        sql += "         		wo.rec_date AS OrderDate, "
        sql += "          	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sql += "          	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sql += "         		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sql += "         		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sql += "         FROM wo_main wo "
        sql += "         		INNER JOIN Customer_Table cus "
        sql += "         		ON wo.CUST_ID = cus.Cust_ID "
        sql += "         		INNER JOIN Vehicle veh "
        sql += "         		ON wo.Vehicle_ID = veh.Vehicle_ID "
        sql += "         WHERE  "
        ' The order number is cast to text so LIKE can match digits anywhere in it. For example,
        ' searching "12" matches order 4123 as well as a last name containing "12".
        sql += "         		 CAST(CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END AS nvarchar(50)) LIKE '%{0}%' OR"
        sql += " 				  isNull(cus.Cust_LName, '') LIKE '%{0}%' "

        sql += "         ORDER BY wo.ID DESC "

        sql = String.Format(sql, Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' Returns work orders closed within an inclusive date range, newest wo.ID first. Unlike the
    ''' other overloads, OrderDate here is close_date, so orders without a close date never match.
    ''' </summary>
    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql += "         SELECT	wo.PK_ID as OrderID, "
        sql += "         		CASE WHEN [Status] = '9999' THEN wo.InvoiceNum ELSE wo.EST_NUM END as OrderNumber, "
        sql += "         		cus.ID AS CustomerID, "
        sql += "         		veh.ID AS VehicleID, "
        sql += "         		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sql += "         		isNull(cus.Cust_FName, '') AS FirstName, "
        sql += "         		isNull(cus.Cust_LName, '') AS LastName, "
        sql += "         		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sql += "         		isNull(veh.Make, '') AS VehicleMake, "
        sql += "         		isNull(veh.Model, '') AS VehicleModel, "
        sql += "         		wo.close_date AS OrderDate, "
        sql += "          	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sql += "          	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sql += "         		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sql += "         		CASE WHEN [STATUS] = '9999' THEN 'Invoice'   ELSE 'Estimate'  END AS OrderType  "
        sql += "         FROM wo_main wo "
        sql += "         		INNER JOIN Customer_Table cus "
        sql += "         		ON wo.CUST_ID = cus.Cust_ID "
        sql += "         		INNER JOIN Vehicle veh "
        sql += "         		ON wo.Vehicle_ID = veh.Vehicle_ID "
        ' From midnight on StartDate up to, but not including, midnight after EndDate.
        sql += "         WHERE  wo.close_date >= '{0} 0:0' AND wo.close_date < DATEADD(day, 1, '{1}')      "
        sql += "         ORDER BY wo.ID DESC "

        ' Only the date part is formatted, with yyyy-MM-dd, so any time on StartDate or EndDate is
        ' ignored. The literal "0:0" pins the start to midnight.
        sql = String.Format(sql, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' Turns rows from any of the GetWorkOrders queries into WorkOrderItem objects, keeping the
    ''' query's order. It relies on the column aliases those queries share.
    ''' </summary>
    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)

        Dim WOList As New List(Of WorkOrderItem)
        For Each Row As DataRow In Results.Rows
            Dim WI As New WorkOrderItem()
            WI.WorkOrderID = Row("OrderID")
            WI.WorkOrderNumber = Row("OrderNumber")
            WI.OdometerIn = Row("OdometerIn")
            WI.OdometerOut = Row("OdometerOut")
            WI.OrderDate = Row("OrderDate")

            ' An OrderType text not listed here leaves WorkOrderType at whatever value
            ' WorkOrderItem starts with.
            Select Case Row("OrderType")
                Case "Estimate"
                    WI.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    WI.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    WI.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' A customer is attached only when the ID is non-empty and not "0". Otherwise
            ' WI.Customer keeps its initial value.
            If Not String.IsNullOrEmpty(Row("CustomerID")) AndAlso Row("CustomerID") <> "0" Then
                Dim CI As New CustomerItem
                CI.CustomerID = Row("CustomerID")
                CI.Company = Row("Company")
                CI.FirstName = Row("FirstName")
                CI.LastName = Row("LastName")
                WI.Customer = CI
            End If

            ' The same rule applies to the vehicle. Year, make and model arrive as strings,
            ' already defaulted to empty text by the query.
            If Not String.IsNullOrEmpty(Row("VehicleID")) AndAlso Row("VehicleID") <> "0" Then
                Dim VI As New VehicleItem
                VI.VehicleID = Row("VehicleID")
                VI.Year = Row("VehicleYear")
                VI.Make = Row("VehicleMake")
                VI.Model = Row("VehicleModel")
                WI.Vehicle = VI
            End If

            WOList.Add(WI)
        Next

        Return WOList
    End Function

    ''' <summary>
    ''' Writes both odometer readings in one statement. The readings are placed unquoted as numbers,
    ''' and only the work order ID is quoted.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE wo_main SET veh_MilesIn = {1}, veh_miles = {2} WHERE pk_id = '{0}' ", Utilities.Parameter(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub


#End Region


#Region "Inspections"

    ''' <summary>
    ''' Lists non-deleted templates by title, each with counts of its live groups and live points.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim List As New List(Of InspectionItem)
        Dim sql As String = String.Empty
        sql += "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        sql += "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        sql += "                 				FROM dbo.BOT_MPI_Group"
        sql += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        sql += "                   				) AS TotalGroups,"
        ' The count is DISTINCT over point IDs, so a point linked into two groups of the same
        ' template counts once.
        sql += "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        sql += "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        sql += "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sql += "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        sql += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        sql += "                   				) AS TotalPoints"
        sql += "                       FROM            dbo.BOT_MPI_Header t"
        sql += "                       WHERE        (t.IsDeleted = 0) "
        sql += "                       ORDER BY t.ReportTitle"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each Row As DataRow In Results.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = Row("MPIHeaderID")
            Inspection.Title = Row("ReportTitle")
            Inspection.GroupCount = Row("TotalGroups")
            Inspection.PointCount = Row("TotalPoints")

            List.Add(Inspection)
        Next

        Return List
    End Function


    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        ' Returns one row per group point per canned item, ordered by group and then point
        ' sequence. A point with three canned items appears three times. A point with none
        ' appears once, with CannedItemType -1 and an empty title and text. The deleted-item
        ' test sits in the join, so a point whose canned items are all deleted appears so too.
        ' The shop phone is repeated on every row.
        Dim sql As String = " DECLARE @ShopPhone NVARCHAR(200) SET @ShopPhone = '{0}' SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, " & _
            "                          ISNULL(dbo.LineClass.LongDescr, '') AS Category, " & _
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, " & _
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, " & _
            "                          ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed" & _
        " FROM            dbo.BOT_MPI_Header INNER JOIN" & _
                     "                          dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN" & _
                     "                          dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN" & _
                     "                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN" & _
                     "                          dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN" & _
                     "                          dbo.LineClass ON dbo.BOT_MPI_Point.CategoryID = dbo.LineClass.ID" & _
                     " WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(dbo.BOT_MPI_Point.IsDeleted, 0) = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'" & _
        " ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        ' The shop phone comes from GetShop and is set into the @ShopPhone variable, so the SELECT
        ' can repeat it as a column.
        sql = String.Format(sql, Utilities.Parameter(GetShop.Phone), Utilities.Parameter(MPIHeaderID))
        Return _DatabaseConnection.FillDataTable(sql)
    End Function


    ''' <summary>
    ''' Soft delete: the header row stays, but GetInspectionTemplates filters it out.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Utilities.Parameter(MPIHeaderID)))
    End Sub

    ''' <summary>
    ''' SCOPE_IDENTITY in the same batch returns the identity the insert just created. Scalar's
    ''' result is converted to Integer on return.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim sql As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "

        Return _DatabaseConnection.Scalar(String.Format(sql, Utilities.Parameter(ReportTitle)))

    End Function

    ''' <summary>
    ''' Builds the template's groups in display order, each with its points. A group that has no
    ''' points still appears, with an empty Points list.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim GroupsList As New List(Of InspectionGroupItem)
        Dim sql As String = String.Empty

        sql += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sql += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sql += "                  FROM            BOT_MPI_Point INNER JOIN"
        ' The RIGHT OUTER JOIN keeps every group of the header even when it has no group-point
        ' rows. Such rows carry NULL point columns, which is why the WHERE clause wraps
        ' Point.IsDeleted in ISNULL.
        sql += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        sql += "                                           BOT_MPI_Header INNER JOIN"
        sql += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        sql += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        ' The loop below starts a new group whenever MPIGroupID changes, so one group's rows
        ' must be adjacent. Sorting by group SequenceNo and then MPIGroupID gives that even
        ' when sibling groups share a sequence number.
        sql += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim CurrentGroup As New InspectionGroupItem
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, Utilities.Parameter(MPIHeaderID)))
        For Each Row As DataRow In Results.Rows
            ' Compares by text, so the first row always starts a group unless the initial item's
            ' MPIGroupID already equals that ID as text.
            If Not CurrentGroup.MPIGroupID = Row("MPIGroupID").ToString() Then
                CurrentGroup = New InspectionGroupItem(Row("MPIGroupID"), Row("GroupName"), Row("GroupSequence"))
                GroupsList.Add(CurrentGroup)
            End If

            ' Rows from a group without points have Description '' through the ISNULL, so they add
            ' the group but no point. A real point with an empty description is skipped the same
            ' way.
            If Row("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(Row("MPIPointID"), CurrentGroup.MPIGroupID, Row("Description"), Row("PointSequence")))
            End If
        Next

        Return GroupsList
    End Function

    ''' <summary>
    ''' Soft-deletes only the group row; its group-point links are left in place.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = '{0}'", Utilities.Parameter(Group.MPIGroupID)))
    End Sub

    ''' <summary>
    ''' Removes just the link between this group and point. The point itself stays available to
    ''' other groups and templates.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'", Utilities.Parameter(Point.MPIGroupID), Utilities.Parameter(Point.MPIPointID)))
    End Sub

    ''' <summary>
    ''' Inserts the group and returns its new identity from SCOPE_IDENTITY as a string.
    ''' Group.Sequence is written as a quoted value.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim sql As String = String.Empty
        sql += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        sql += " VALUES ('{0}', '{1}', '{2}')"
        sql += " SELECT SCOPE_IDENTITY()"

        sql = String.Format(sql, Utilities.Parameter(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), Utilities.Parameter(Group.Sequence))

        Return _DatabaseConnection.Scalar(sql)
    End Function


    ''' <summary>
    ''' Links an existing point into a group at the given sequence; the point row itself is not
    ''' created here.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim Sql As String = String.Empty
        Sql += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        Sql += " VALUES ('{0}', '{1}', '{2}' )"

        Sql = String.Format(Sql, Utilities.Parameter(Point.MPIGroupID), Utilities.Parameter(Point.MPIPointID), Utilities.Parameter(Point.Sequence))

        _DatabaseConnection.Execute(Sql)
    End Sub

    ''' <summary>
    ''' Renames and reorders one group in a single update, keyed by MPIGroupID.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim Sql As String = String.Empty
        Sql += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = '{0}'"

        Sql = String.Format(Sql, Utilities.Parameter(Group.MPIGroupID), Utilities.Parameter(Group.GroupName), Utilities.Parameter(Group.Sequence))

        _DatabaseConnection.Execute(Sql)
    End Sub

    ''' <summary>
    ''' Moves or reorders a point. The link row is found by OldMPIGroupID, because Point.MPIGroupID
    ''' already holds the destination group. Passing the same ID for both only changes the sequence.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim sql As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = '{2}', SequenceNo = '{3}' WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'"
        sql = String.Format(sql, Utilities.Parameter(OldMPIGroupID), Utilities.Parameter(Point.MPIPointID), Utilities.Parameter(Point.MPIGroupID), Utilities.Parameter(Point.Sequence))

        _DatabaseConnection.Execute(sql)
    End Sub


    ''' <summary>
    ''' Changes only the title; the groups and points of the template are untouched.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Utilities.Parameter(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title)))
    End Sub


    ''' <summary>
    ''' Lists every non-deleted point, ordered by description, carrying only ID and description.
    ''' Points whose IsDeleted is NULL fail the "= 0" test and are not listed.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each Row As DataRow In Results.Rows
            Points.Add(New InspectionPointItem(Row("MPIPointID"), Row("Description")))
        Next

        Return Points
    End Function

    ''' <summary>
    ''' Soft delete: GetInspectionPointCannedItems hides rows whose IsDeleted is 1.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute((String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = '{0}'   ", Utilities.Parameter(CannedItem.MPIPointCannedItemID))))
    End Sub

    ''' <summary>
    ''' Removes the link between a point and a canned job. The job's CannedJobID is quoted, while
    ''' the integer MPIPointID is not.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Utilities.Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub


    ''' <summary>
    ''' Returns the point's canned items in database order. Because NULL &lt;&gt; 1 is not true in
    ''' SQL, rows with a NULL IsDeleted are excluded here, unlike the ISNULL test used for
    ''' publishing.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim CannedItems As New List(Of InspectionCannedItem)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each Row As DataRow In Results.Rows
            Dim CannedItem As New InspectionCannedItem
            With CannedItem
                .MPIPointCannedItemID = Row("MPIPointCannedItemID")
                .MPIPointID = Row("MPIPointID")
                .Title = Row("Title")
                .Description = Row("Description")
                .CannedItemtype = Row("CannedItemtype")
                .IsDefaultRed = Row("IsDefaultRed")
                .IsDefaultYellow = Row("IsDefaultYellow")
            End With

            CannedItems.Add(CannedItem)
        Next

        Return CannedItems
    End Function

    ''' <returns>Returns the first category (by item order) associated with each canned job. If there is more than one, only displays one.</returns>
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim sql As String = String.Empty

        sql += " SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        sql += "  FROM            BOT_MPI_PointCannedJob INNER JOIN"
        ' The LEFT OUTER JOIN keeps canned jobs that have no categorized item; for those,
        ' CategoryID and Category come back NULL.
        sql += " 		SalesPackage sp ON BOT_MPI_PointCannedJob.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
        sql += "  				(select  SalesPackageID, ID,  Descr"
        sql += "  					from ("
        ' Items with no LineClass are dropped before numbering, so the first categorized item
        ' wins. For example, with items at ListIndex 0 (no class), 1 (class A) and 2 (class B),
        ' the job's category is A.
        sql += "  						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        sql += "  							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        sql += "  						FROM LineClass INNER JOIN"
        sql += "  								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        sql += "  						WHERE SalesPackageItem.LineClass IS NOT NULL"
        sql += "  					) temp"
        sql += "  					where roworder = 1"
        sql += "  					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        sql += " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0} "
        sql += " ORDER BY sp.SalesPackageName, sp.Description"

        sql = String.Format(sql, MPIPointID)

        ' The rows go to ParseCannedJobsDataTable, which relies on the column names selected
        ' above.
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function

    ''' <summary>
    ''' Loads one point with its category name. If no row matches, including a point whose IsDeleted
    ''' is NULL, a new empty InspectionPointItem is returned.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim Point As New InspectionPointItem
        Dim sql As String = String.Empty
        sql += " SELECT BOT_MPI_Point.*, ISNULL(LineClass.Descr, '') AS Category"
        sql += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        sql += " 			 LineClass ON BOT_MPI_Point.CategoryID = LineClass.ID"
        sql += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, MPIPointID))
        For Each Row As DataRow In Results.Rows
            With Point
                .MPIPointID = Row("MPIPointID")
                .Description = Row("Description")
                .MonthInterval = Row("MonthInterval")
                .MileInterval = Row("MileInterval")
                ' Both category columns can be NULL through the LEFT OUTER JOIN or an unset
                ' CategoryID, so they fall back to empty strings.
                .Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            End With
        Next

        Return Point
    End Function

    ''' <summary>
    ''' Inserts a live canned item stamped with the server time and returns its new identity.
    ''' </summary>
    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim Sql As String = String.Empty
        Sql += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        Sql += " VALUES ('{0}', {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"

        ' CInt turns True into -1 and False into 0. The type and both flags are placed unquoted,
        ' while the point ID, title and description are quoted after Utilities.Parameter.
        Sql = String.Format(Sql, Utilities.Parameter(CannedItem.MPIPointID), CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        Return CInt(_DatabaseConnection.Scalar(Sql))
    End Function


#End Region

End Class
