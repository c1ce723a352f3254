' Reads and writes shop-management data for one database schema by building T-SQL text with
' String.Format and running it through _DatabaseConnection's FillDataTable, Execute and Scalar.
' Work orders are read from posted history headers, and their odometer readings are written back.
' Inspection templates are stored as headers that own groups, and groups link to shared points
' through a sequenced link table; points own canned items and links to canned jobs. Keys held as
' strings pass through SqlNumber before they enter the SQL, keys typed Integer are formatted
' directly, and text goes through Parameter. Most removals set an IsDeleted flag instead of
' deleting rows, so each reader filters on that flag, while the group-point and canned-job links
' are removed outright.
Imports RalroVex.Framework

Partial Public Class ShopManagementVast
	Inherits ShopManagement

	''' <summary>
	''' Returns posted invoices for the current location whose DatePosted falls on any day from
	''' StartDate through EndDate, both inclusive. Only the date part of each argument is used: the
	''' lower bound is midnight at the start of StartDate and the upper bound is midnight after
	''' EndDate. With both set to the same day, exactly that day's postings come back.
	''' ParseWorkOrdersDataTable turns the rows into items.
	''' </summary>
	Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
		Dim SqlString As String = String.Empty
		' The ISNULL defaults give missing customer and vehicle numbers the value 0, which
		' ParseWorkOrdersDataTable reads as no customer or no vehicle. They give missing text
		' columns an empty string, so the assignments there do not receive DBNull.
		SqlString &= <![CDATA[                            SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, ]]>.Value
		SqlString &= <![CDATA[                            				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, ]]>.Value
		' Because the WHERE clause keeps only rows with INVOICE_NUMBER above 0, this CASE yields
		' 'Invoice' for every row this query returns.
		SqlString &= <![CDATA[                            					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,]]>.Value
		SqlString &= <![CDATA[                            					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,]]>.Value
		SqlString &= <![CDATA[                            					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,]]>.Value
		SqlString &= <![CDATA[                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut]]>.Value
		SqlString &= <![CDATA[                            FROM            HISTHDR  ]]>.Value
		' {0} is the location ID and {1} and {2} are the dates as yyyy-MM-dd, all filled in by the
		' String.Format call below.
		SqlString &= <![CDATA[                            WHERE Company = '{0}' AND HISTHDR.INVOICE_NUMBER > 0   AND (]]>.Value
		SqlString &= <![CDATA[                                    HISTHDR.DatePosted >= '{1} 0:0' AND HISTHDR.DatePosted < DATEADD(day, 1, '{2}') ]]>.Value
		SqlString &= <![CDATA[ 						   )]]>.Value
		SqlString = String.Format(SqlString, Parameter(GetLocationID()), StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))
		Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(SqlString))
	End Function

	''' <summary>
	''' Maps each result row to a WorkOrderItem and attaches a CustomerItem or VehicleItem only when
	''' the row carries a nonzero ID for it. Each row must supply every column GetWorkOrders
	''' selects, under the same aliases.
	''' </summary>
	Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
		Dim Orders As List(Of WorkOrderItem) = New List(Of WorkOrderItem)

		For Each dr As DataRow In Results.Rows
			Dim wrkOrder As New WorkOrderItem
			wrkOrder.WorkOrderID = CStr(dr("OrderID"))
			wrkOrder.WorkOrderNumber = CStr(dr("OrderNumber"))
			wrkOrder.OdometerIn = CInt(dr("OdometerIn"))
			wrkOrder.OdometerOut = CInt(dr("OdometerOut"))
			wrkOrder.OrderDate = CDate(dr("OrderDate"))
			' The match is on the exact text produced by the query's CASE; any other text leaves
			' WorkOrderType unassigned.
			Select Case dr("OrderType")
				Case "Estimate"
					wrkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
				Case "Repair Order"
					wrkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
				Case "Invoice"
					wrkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
			End Select
			' An ID of 0, which the query substitutes for a NULL customer number, leaves Customer
			' unset; the vehicle check below applies the same rule.
			If Not String.IsNullOrEmpty(CStr(dr("CustomerID"))) AndAlso dr("CustomerID") <> "0" Then
				Dim cust As New CustomerItem
				cust.CustomerID = dr("CustomerID")
				cust.Company = dr("Company")
				cust.FirstName = dr("FirstName")
				cust.LastName = dr("LastName")
				wrkOrder.Customer = cust
			End If

			If Not String.IsNullOrEmpty(CStr(dr("VehicleID"))) AndAlso dr("VehicleID") <> "0" Then
				Dim veh As New VehicleItem
				veh.VehicleID = dr("VehicleID")
				veh.Year = dr("VehicleYear")
				veh.Make = dr("VehicleMake")
				veh.Model = dr("VehicleModel")
				wrkOrder.Vehicle = veh
			End If
			Orders.Add(wrkOrder)
		Next

		Return Orders
	End Function

	''' <summary>
	''' Writes both odometer readings to the header row whose ESTIMATE_NUMBER equals the work order
	''' ID. It looks in the history table first and in the estimate table only when the history
	''' table has no such row; when neither table has it, the batch changes nothing and raises no
	''' error. A WorkOrderID that is not a whole number makes SqlNumber throw before any SQL runs.
	''' </summary>
	Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[ DECLARE @EstimateNumber int]]>.Value
		SqlString &= <![CDATA[ SET @EstimateNumber = {0}]]>.Value
		SqlString &= <![CDATA[  IF EXISTS (SELECT TOP 1 ESTIMATE_NUMBER FROM HISTHDR WHERE ESTIMATE_NUMBER = @EstimateNumber)]]>.Value
		SqlString &= <![CDATA[ 	BEGIN]]>.Value
		SqlString &= <![CDATA[ 	  UPDATE HISTHDR SET MILEAGE_IN = {1}, MILEAGE_OUT = {2} WHERE ESTIMATE_NUMBER = @EstimateNumber]]>.Value
		SqlString &= <![CDATA[ 	END]]>.Value
		SqlString &= <![CDATA[  ELSE IF EXISTS (SELECT TOP 1 ESTIMATE_NUMBER FROM ESTMTEHDR WHERE ESTIMATE_NUMBER = @EstimateNumber)]]>.Value
		SqlString &= <![CDATA[ 	BEGIN]]>.Value
		SqlString &= <![CDATA[ 		UPDATE ESTMTEHDR SET MILEAGE_IN = {1}, MILEAGE_OUT = {2} WHERE ESTIMATE_NUMBER = @EstimateNumber]]>.Value
		SqlString &= <![CDATA[ 	END]]>.Value
		_DatabaseConnection.Execute(String.Format(SqlString, SqlNumber(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
	End Sub

	''' <summary>
	''' Turns a key into the digits of a 64-bit integer for use inside SQL text. Surrounding spaces
	''' are trimmed and a leading sign is allowed; separators, decimals or letters raise
	''' FormatException, and values beyond Long's range raise OverflowException. For example, " 42 "
	''' gives "42", "+7" gives "7" and "1,000" throws. Invariant culture keeps locale-specific signs
	''' out of both parsing and output.
	''' </summary>
	Private Shared Function SqlNumber(Value As Object) As String
		Return Long.Parse(CStr(Value).Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
	End Function

	''' <summary>
	''' The exact text "NULL" passes through unchanged so the column receives SQL NULL; every other
	''' value must satisfy SqlNumber.
	''' </summary>
	Private Shared Function SqlNullableNumber(Value As String) As String
		If Value = "NULL" Then Return Value
		Return SqlNumber(Value)
	End Function

	''' <summary>
	''' Lists live templates in title order, with the number of live groups each has and the number
	''' of distinct live points those groups link. A template with no groups reports 0 for both
	''' counts, and a point linked from two of its groups counts once.
	''' </summary>
	Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
		Dim Items As List(Of InspectionItem) = New List(Of InspectionItem)
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,]]>.Value
		SqlString &= <![CDATA[                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)]]>.Value
		SqlString &= <![CDATA[                 				FROM dbo.BOT_MPI_Group]]>.Value
		SqlString &= <![CDATA[                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0]]>.Value
		SqlString &= <![CDATA[                   				) AS TotalGroups,]]>.Value
		SqlString &= <![CDATA[                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)]]>.Value
		SqlString &= <![CDATA[                   				FROM dbo.BOT_MPI_Group INNER JOIN]]>.Value
		SqlString &= <![CDATA[                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID ]]>.Value
		SqlString &= <![CDATA[                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0]]>.Value
		SqlString &= <![CDATA[                   				) AS TotalPoints]]>.Value
		SqlString &= <![CDATA[                       FROM            dbo.BOT_MPI_Header t]]>.Value
		SqlString &= <![CDATA[                       WHERE        (t.IsDeleted = 0) ]]>.Value
		SqlString &= <![CDATA[                       ORDER BY t.ReportTitle]]>.Value

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(SqlString)
		For Each dr As DataRow In dt.Rows
			Dim insp As New InspectionItem
			insp.MPIHeaderID = dr("MPIHeaderID")
			insp.Title = dr("ReportTitle")
			insp.GroupCount = dr("TotalGroups")
			insp.PointCount = dr("TotalPoints")
			Items.Add(insp)
		Next
		Return Items
	End Function

	''' <summary>
	''' Returns one flat row per point and live canned item for the template's live groups, ordered
	''' by group and then by point within the group. The shop phone is repeated on every row. A
	''' point without canned items still yields one row, with CannedItemType -1 and empty texts.
	''' </summary>
	Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[  DECLARE @ShopPhone NVARCHAR(200)]]>.Value
		SqlString &= <![CDATA[               SET @ShopPhone = '{0}']]>.Value
		SqlString &= <![CDATA[               SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, ]]>.Value
		SqlString &= <![CDATA[                                        ISNULL(dbo.Class.DESCRIPTION, '') AS Category, ]]>.Value
		SqlString &= <![CDATA[               						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, ]]>.Value
		SqlString &= <![CDATA[               						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, ]]>.Value
		SqlString &= <![CDATA[                                        ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed]]>.Value
		SqlString &= <![CDATA[               FROM            dbo.BOT_MPI_Header INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                        dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                        dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                        dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN]]>.Value
		SqlString &= <![CDATA[                                        dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN]]>.Value
		SqlString &= <![CDATA[                                        dbo.Class ON dbo.BOT_MPI_Point.CategoryID = Class.Class]]>.Value
		' Deleted canned items are left out in the join above, so a point whose canned items are
		' all deleted still gives its single row, as a point with none does.
		SqlString &= <![CDATA[               WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = {1}]]>.Value
		SqlString &= <![CDATA[               ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo ]]>.Value

		Return _DatabaseConnection.FillDataTable(String.Format(SqlString, Parameter(GetShop.Phone), SqlNumber(MPIHeaderID)))
	End Function

	''' <summary>
	''' Marks the template deleted instead of removing it, so its groups and links stay in the
	''' tables. GetInspectionTemplates then leaves it out, and DeleteInspectionPoint no longer
	''' counts its points as in use.
	''' </summary>
	Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
		_DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", SqlNumber(MPIHeaderID)))
	End Sub

	''' <summary>
	''' Runs the insert and reads scope_identity in one batch, so the returned value is the identity
	''' created by this insert, converted to Integer.
	''' </summary>
	Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
		Dim SqlString As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
		Return _DatabaseConnection.Scalar(String.Format(SqlString, Parameter(ReportTitle)))
	End Function

	''' <summary>
	''' Builds the template's group tree from one ordered result. A new InspectionGroupItem starts
	''' whenever MPIGroupID changes, so all rows of a group must be consecutive. The right outer
	''' join keeps live groups that have no points, whose rows carry NULL point columns.
	''' </summary>
	Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
		Dim Groups As New List(Of InspectionGroupItem)
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, ]]>.Value
		SqlString &= <![CDATA[                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence]]>.Value
		SqlString &= <![CDATA[                  FROM            BOT_MPI_Point INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN]]>.Value
		SqlString &= <![CDATA[                                           BOT_MPI_Header INNER JOIN]]>.Value
		SqlString &= <![CDATA[                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID]]>.Value
		' ISNULL on the point's IsDeleted lets through the NULL rows of groups without points,
		' which a plain IsDeleted = 0 test would drop.
		SqlString &= <![CDATA[                  WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)]]>.Value
		' Sorting on MPIGroupID after SequenceNo keeps two groups with equal sequence numbers from
		' interleaving, which would split them into several group items.
		SqlString &= <![CDATA[                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo]]>.Value

		' This placeholder is never added to Groups; a group enters the list only when a row's ID
		' differs from the group being filled.
		Dim CurrentGroup As New InspectionGroupItem

		Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SqlString, SqlNumber(MPIHeaderID)))
		For Each dr As DataRow In Results.Rows
			If CurrentGroup.MPIGroupID <> dr("MPIGroupID").ToString Then
				CurrentGroup = New InspectionGroupItem(dr("MPIGroupID"), dr("GroupName"), dr("GroupSequence"))
				Groups.Add(CurrentGroup)
			End If

			' A group without points has an empty Description through ISNULL, so it is kept with
			' an empty point list. For rows (G1, P1), (G1, P2), (G2, none), the result is G1 with
			' two points and G2 with none. Points whose description is empty are skipped in the
			' same way.
			If dr("Description") <> String.Empty Then
				CurrentGroup.Points.Add(New InspectionPointItem(dr("MPIPointID"), CurrentGroup.MPIGroupID, dr("Description"), dr("PointSequence")))
			End If
		Next
		Return Groups
	End Function

	''' <summary>
	''' Soft delete: the group and its point links remain, and readers filter on the group's
	''' IsDeleted.
	''' </summary>
	Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
		_DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", SqlNumber(Group.MPIGroupID)))
	End Sub

	''' <summary>
	''' Removes only the link row, so the point itself stays available to other groups and to
	''' GetInspectionPoints.
	''' </summary>
	Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
		_DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", SqlNumber(Point.MPIGroupID), SqlNumber(Point.MPIPointID)))
	End Sub

	''' <summary>
	''' Returns the new group's identity, read back with SCOPE_IDENTITY in the same batch.
	''' </summary>
	Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[ INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)]]>.Value
		SqlString &= <![CDATA[ VALUES ({0}, '{1}', {2})]]>.Value
		SqlString &= <![CDATA[ SELECT SCOPE_IDENTITY()]]>.Value

		SqlString = String.Format(SqlString, SqlNumber(Group.MPIHeaderID), Parameter(Group.GroupName), SqlNumber(Group.Sequence))
		Return _DatabaseConnection.Scalar(SqlString)
	End Function

	Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[ INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)]]>.Value
		SqlString &= <![CDATA[ VALUES ({0}, {1}, {2} )]]>.Value

		SqlString = String.Format(SqlString, SqlNumber(Point.MPIGroupID), SqlNumber(Point.MPIPointID), SqlNumber(Point.Sequence))
		_DatabaseConnection.Execute(SqlString)
	End Sub

	Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
		Dim SqlString As String = String.Empty
		SqlString &= <![CDATA[ UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}]]>.Value
		SqlString = String.Format(SqlString, SqlNumber(Group.MPIGroupID), Parameter(Group.GroupName), SqlNumber(Group.Sequence))
		_DatabaseConnection.Execute(SqlString)
	End Sub

	''' <summary>
	''' Point.MPIGroupID already holds the target group, so the existing link row is found by
	''' OldMPIGroupID. Passing the same ID for both changes only the sequence. If no link matches
	''' the old group and the point, nothing is updated.
	''' </summary>
	Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
		Dim SqlString As String = <![CDATA[ UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}]]>.Value
		SqlString = String.Format(SqlString, SqlNumber(OldMPIGroupID), SqlNumber(Point.MPIPointID), SqlNumber(Point.MPIGroupID), SqlNumber(Point.Sequence))
		_DatabaseConnection.Execute(SqlString)
	End Sub

	Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
		_DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", SqlNumber(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
	End Sub

	Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
		Dim Points As New List(Of InspectionPointItem)
		Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
		For Each dr As DataRow In dt.Rows
			Points.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
		Next
		Return Points
	End Function

	Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
		_DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", SqlNumber(CannedItem.MPIPointCannedItemID)))
	End Sub

	''' <summary>
	''' The job ID is text in this table, so it is quoted and goes through Parameter, while the
	''' point ID is an Integer formatted directly.
	''' </summary>
	Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID))
	End Sub

	''' <summary>
	''' InsertInspectionPointCannedItem writes IsDeleted 0 explicitly, so new rows match this filter
	''' until DeleteInspectionPointCannedItem sets the flag to 1.
	''' </summary>
	Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
		Dim CannedItems As New List(Of InspectionCannedItem)
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
		For Each dr As DataRow In dt.Rows
			Dim NewItem As New InspectionCannedItem
			With NewItem
				.MPIPointCannedItemID = dr("MPIPointCannedItemID")
				.MPIPointID = dr("MPIPointID")
				.Title = dr("Title")
				.Description = dr("Description")
				.CannedItemtype = dr("CannedItemtype")
				.IsDefaultRed = dr("IsDefaultRed")
				.IsDefaultYellow = dr("IsDefaultYellow")
			End With
			CannedItems.Add(NewItem)
		Next
		Return CannedItems
	End Function

	''' <summary>
	''' The inner join to the package header drops links whose package is marked deleted. The left
	''' join to the class table keeps jobs without a class, with NULL category columns passed on to
	''' ParseCannedJobsDataTable.
	''' </summary>
	Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
		Dim SqlString As String = String.Empty
		SqlString &= "          	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
		SqlString &= "          			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
		SqlString &= "          	FROM	BOT_MPI_PointCannedJob INNER JOIN"
		SqlString &= " 					CATPACKHD ON BOT_MPI_PointCannedJob.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
		SqlString &= "          			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
		SqlString &= "          	WHERE CATPACKHD.DELETED = 0  AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
		SqlString &= " 			ORDER BY PACK_DESC, PACK_NOTES"
		SqlString = String.Format(SqlString, MPIPointID)
		Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SqlString))
	End Function

	''' <summary>
	''' Returns a blank InspectionPointItem when the point does not exist or is deleted, because the
	''' loop then never runs. The left join keeps points that have no category. If more than one row
	''' came back, the last row's values would stand.
	''' </summary>
	Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
		Dim Point As New InspectionPointItem
		Dim SqlString As String = String.Empty
		SqlString &= " SELECT BOT_MPI_Point.*, ISNULL(Class.DESCRIPTION, '') AS Category"
		SqlString &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
		SqlString &= " 			 Class ON BOT_MPI_Point.CategoryID = Class.Class"

		SqlString &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SqlString, MPIPointID))
		For Each dr As DataRow In dt.Rows
			With Point
				.MPIPointID = dr("MPIPointID")
				.Description = dr("Description")
				.MonthInterval = dr("MonthInterval")
				.MileInterval = dr("MileInterval")
				.Category = CheckDbNull(dr("Category"), String.Empty)
				.CategoryID = CheckDbNull(dr("CategoryID"), String.Empty)
			End With
		Next
		Return Point
	End Function

	''' <summary>
	''' Stores a new canned item as not deleted, stamps it with the server's current time and
	''' returns its identity. The type and the two default flags are written as their CInt values.
	''' </summary>
	Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
		Dim SqlString As String = String.Empty
		SqlString &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
		SqlString &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
		SqlString = String.Format(SqlString, SqlNumber(CannedItem.MPIPointID), CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
		Return CInt(_DatabaseConnection.Scalar(SqlString))
	End Function

	Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Parameter(CannedJob.CannedJobID)))
	End Sub

	''' <summary>
	''' Soft-deletes the point only when no link to it remains in a live group of a live template,
	''' and reports whether it did so. For example, a point linked once from a live group and once
	''' from a deleted group counts 1, so it is kept and the result is False. Links inside deleted
	''' groups or templates do not block the delete.
	''' </summary>
	Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
		Dim IsDeleted As Boolean = False
		Dim SqlString As String = String.Empty
		SqlString = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
		SqlString &= " FROM            BOT_MPI_GroupPoint INNER JOIN"
		SqlString &= "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
		SqlString &= "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
		SqlString &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

		Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SqlString, MPIPointID))
		If UseCount = 0 Then
			_DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
			IsDeleted = True
		End If
		Return IsDeleted
	End Function

	''' <summary>
	''' ReplaceIf is given the empty string and "NULL", and SqlNullableNumber passes "NULL" through
	''' so the column receives SQL NULL. Any other category text must be a whole number.
	''' </summary>
	Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
		Dim SqlString As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
		SqlString = String.Format(SqlString, SqlNumber(Point.MPIPointID), Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, SqlNullableNumber(ReplaceIf(Point.CategoryID, String.Empty, "NULL")))
		_DatabaseConnection.Execute(SqlString)
	End Sub

	''' <summary>
	''' Returns the new point's identity from SCOPE_IDENTITY in the same batch; the category is
	''' handled as in UpdateInspectionPoint.
	''' </summary>
	Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
		Dim SqlString As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
		SqlString = String.Format(SqlString, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, SqlNullableNumber(ReplaceIf(Point.CategoryID, String.Empty, "NULL")))
		Return CInt(_DatabaseConnection.Scalar(SqlString))
	End Function

	''' <summary>
	''' A Nothing customer is ignored. SORT receives the first six characters of the last name, so
	''' "Anderson" is stored as "Anders" and a shorter name is stored whole. The customer number is
	''' matched as quoted text.
	''' </summary>
	Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
		If Customer Is Nothing Then Return
		Dim SqlString As String = String.Empty
		SqlString &= " UPDATE Customer "
		SqlString &= " SET FIRST_NAME = '{1}', LAST_NAME = '{2}', EMAILADDRESS = '{3}', SORT = LEFT('{2}', 6), [ADDRESS] = '{4}', "
		SqlString &= " 		City = '{5}', State = '{6}', ZipCode = '{7}'   "
		SqlString &= " WHERE CUSTOMER_NUMBER = '{0}' "
		SqlString = String.Format(SqlString, Parameter(Customer.CustomerID), Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
		_DatabaseConnection.Execute(SqlString)
	End Sub

End Class
