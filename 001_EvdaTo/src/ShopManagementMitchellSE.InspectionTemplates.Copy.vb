' Reads and writes the data for inspection templates (headers, groups, points, canned items and
' canned jobs), customer records, welcome station job lists and upsells, and recorded inspection
' details. Each method builds one SQL batch with String.Format and runs it through
' _DatabaseConnection. Text values pass through Parameter and string IDs through ToSqlId before
' they are put into the SQL. Headers, groups, points and canned items are deleted by setting
' IsDeleted, while group–point links, point–canned job links, kiosk job entries and upsells are
' deleted outright. Inserts that return a key add SELECT SCOPE_IDENTITY() to the same batch and
' read it with Scalar.
Imports EvdaTo.Utilities
Partial Public Class ShopManagementMitchellSE
	Inherits ShopManagement

#Region " Inspection templates "

	''' <summary>
	''' Returns one row per canned item per point of the template, ordered by group and then by
	''' point sequence. Because both the canned item and the category joins are LEFT joins, a point
	''' with no canned item still gives one row, with CannedItemType -1 and empty Title and
	''' CannedItemDescription. A canned item marked deleted still gives a row, but its title and
	''' description are blanked. Only deleted groups are filtered out here. The shop phone is
	''' repeated on every row as a constant column.
	''' </summary>
	Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
		Dim SQL As String = String.Empty
		SQL &= "          DECLARE @ShopPhone NVARCHAR(20)"
		SQL &= "          SET @ShopPhone = '{0}'"
		SQL &= "          SELECT        @ShopPhone AS ShopPhone, SM.BOT_MPI_Header.ReportTitle, SM.BOT_MPI_Group.GroupName, SM.BOT_MPI_Point.Description, SM.BOT_MPI_Point.MonthInterval, SM.BOT_MPI_Point.MileInterval, "
		SQL &= "                                   ISNULL(SM.Category.Description, '') AS Category, "
		SQL &= "          						 ISNULL(SM.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, "
		SQL &= " 								CASE WHEN SM.BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE ISNULL(SM.BOT_MPI_PointCannedItem.Title, '') END AS Title, "
		SQL &= "          						 CASE WHEN SM.BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE ISNULL(SM.BOT_MPI_PointCannedItem.Description, '') END AS  CannedItemDescription, "
		SQL &= "                                   ISNULL(SM.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, "
		SQL &= " 								  ISNULL(SM.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
		SQL &= "          FROM            SM.BOT_MPI_Header INNER JOIN"
		SQL &= "                                   SM.BOT_MPI_Group ON SM.BOT_MPI_Header.MPIHeaderID = SM.BOT_MPI_Group.MPIHeaderID INNER JOIN"
		SQL &= "                                   SM.BOT_MPI_GroupPoint ON SM.BOT_MPI_Group.MPIGroupID = SM.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
		SQL &= "                                   SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
		SQL &= "                                   SM.BOT_MPI_PointCannedItem ON SM.BOT_MPI_Point.MPIPointID = SM.BOT_MPI_PointCannedItem.MPIPointID LEFT OUTER JOIN"
		SQL &= "                                   SM.Category ON SM.BOT_MPI_Point.CategoryID = SM.Category.CategoryId"
		SQL &= "          WHERE        (SM.BOT_MPI_Group.IsDeleted = 0) AND SM.BOT_MPI_Header.MPIHeaderID = {1}"
		SQL &= "          ORDER BY SM.BOT_MPI_Group.SequenceNo, SM.BOT_MPI_GroupPoint.SequenceNo"

		' {0} is the shop phone, quoted inside the SQL text. {1} is the header ID, rewritten by
		' ToSqlId, so a non-integer ID throws before any SQL runs.
		SQL = String.Format(SQL,
		Parameter(GetShop.Phone),
		ToSqlId(MPIHeaderID))

		Return _DatabaseConnection.FillDataTable(SQL)
	End Function

	Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
		' Soft delete. The groups and points of the header are left untouched.
		_DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", ToSqlId(MPIHeaderID)))
	End Sub

	Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
		' SCOPE_IDENTITY is read in the same batch, so it returns the key of this insert and not a
		' key created by a trigger or another session.
		Dim SQL = " INSERT INTO SM.BOT_MPI_Header (ReportTitle) VALUES ('{0}') " &
				  "SELECT scope_identity() as MPIHeaderID "
		Return _DatabaseConnection.Scalar(String.Format(SQL, Parameter(ReportTitle)))
	End Function

#Region " Inspection template group and group point "

	''' <summary>
	''' Builds the template's groups, each with its ordered points. The RIGHT OUTER JOIN keeps
	''' groups that have no points: such a group yields one row whose point columns are NULL and
	''' whose Description is '' through ISNULL. The loop starts a new group each time MPIGroupID
	''' changes from the previous row. This works only because the ORDER BY keeps all rows of one
	''' group together; sorting by SequenceNo alone could interleave two groups that share a
	''' sequence number. For example, the rows (G1,P1), (G1,P2), (G2,no point) give two groups: G1
	''' with two points and G2 with none.
	''' </summary>
	Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
		Dim Ret As New List(Of InspectionGroupItem)
		Dim SQL As String = String.Empty
		SQL &= "                  SELECT        SM.BOT_MPI_Group.MPIGroupID, SM.BOT_MPI_Group.GroupName, SM.BOT_MPI_Point.MPIPointID,ISNULL(SM.BOT_MPI_Point.Description, '') AS Description, SM.BOT_MPI_Point.MonthInterval, "
		SQL &= "                                           SM.BOT_MPI_Point.MileInterval,SM.BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
		SQL &= "                  FROM            SM.BOT_MPI_Point INNER JOIN"
		SQL &= "                                           SM.BOT_MPI_GroupPoint ON SM.BOT_MPI_Point.MPIPointID = SM.BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
		SQL &= "                                           SM.BOT_MPI_Header INNER JOIN"
		SQL &= "                                           SM.BOT_MPI_Group ON SM.BOT_MPI_Header.MPIHeaderID = SM.BOT_MPI_Group.MPIHeaderID ON SM.BOT_MPI_GroupPoint.MPIGroupID = SM.BOT_MPI_Group.MPIGroupID"
		SQL &= "                  WHERE        (SM.BOT_MPI_Header.MPIHeaderID = {0}) AND (SM.BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(SM.BOT_MPI_Point.IsDeleted, 0) = 0)"
		SQL &= "                  ORDER BY SM.BOT_MPI_Group.SequenceNo, SM.BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"
		' Placeholder so the first comparison has a group to test against. It is never added to
		' Ret; only groups built from rows are added.
		Dim CurrentGroup As New InspectionGroupItem
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, ToSqlId(MPIHeaderID)))
		For Each Row As DataRow In dt.Rows
			If CurrentGroup.MPIGroupID = Row("MPIGroupID").ToString Then
			Else
				CurrentGroup = New InspectionGroupItem(Row("MPIGroupID"), Row("GroupName"), Row("GroupSequence"))
				Ret.Add(CurrentGroup)
			End If
			' Skips the empty-description row that an empty group produces, so the group is
			' returned with no points rather than with a blank point.
			If Row("Description") <> String.Empty Then
				CurrentGroup.Points.Add(New InspectionPointItem(Row("MPIPointID"), CurrentGroup.MPIGroupID, Row("Description"), Row("PointSequence")))
			End If
		Next
		Return Ret
	End Function

	Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
		' Soft delete. The group's rows in BOT_MPI_GroupPoint remain, but the group and its points
		' drop out of the template reads, which filter on the group's IsDeleted.
		_DatabaseConnection.Execute(String.Format(" UPDATE SM.BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", ToSqlId(Group.MPIGroupID)))
	End Sub

	Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)

		' Removes only the link between the group and the point. The point itself stays in
		' BOT_MPI_Point and can still be used by other groups.
		_DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", ToSqlId(Point.MPIGroupID), ToSqlId(Point.MPIPointID)))

	End Sub

	Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
		Dim SQL As String = String.Empty
		SQL &= " INSERT INTO SM.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
		SQL &= " VALUES ({0}, '{1}', {2})"
		SQL &= " SELECT SCOPE_IDENTITY()"

		' Returns the new group ID as text. The caller must supply the header ID, and the sequence
		' number is written as given.
		SQL = String.Format(SQL, ToSqlId(Group.MPIHeaderID), Parameter(Group.GroupName), Group.Sequence)

		Return _DatabaseConnection.Scalar(SQL)
	End Function

	Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
		Dim SQL As String = String.Empty

		SQL &= " INSERT INTO SM.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
		SQL &= " VALUES ({0}, {1}, {2} )"
		' Both IDs go through ToSqlId. The sequence number is formatted in directly.
		SQL = String.Format(SQL, ToSqlId(Point.MPIGroupID), ToSqlId(Point.MPIPointID), Point.Sequence)

		_DatabaseConnection.Execute(SQL)
	End Sub

	Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
		Dim SQL As String = String.Empty

		' The placeholders are numbered by argument position, so {0} is the group ID even though
		' it comes last in the text.
		SQL &= " UPDATE SM.BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
		SQL = String.Format(SQL, ToSqlId(Group.MPIGroupID), Parameter(Group.GroupName), Group.Sequence)

		_DatabaseConnection.Execute(SQL)
	End Sub

	''' <summary>
	''' Moves a point link to another group and resequences it in one statement. Point.MPIGroupID
	''' already holds the target group, so OldMPIGroupID is needed to find the existing row. Passing
	''' the new group ID there would match nothing and change nothing.
	''' </summary>
	Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
		Dim SQL As String

		SQL = " UPDATE SM.BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
		SQL = String.Format(SQL, ToSqlId(OldMPIGroupID), ToSqlId(Point.MPIPointID), ToSqlId(Point.MPIGroupID), Point.Sequence)

		_DatabaseConnection.Execute(SQL)

	End Sub

	Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
		' Changes only the title. The deleted flag and the groups are not touched.
		_DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}",
									  ToSqlId(Inspection.MPIHeaderID),
									  Parameter(Inspection.Title)))
	End Sub

#End Region

#End Region

#Region " Inspection Points "

	Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
		Dim Ret As New List(Of InspectionPointItem)
		' Lists only points that are not deleted, sorted by description, with just the ID and the
		' description filled in.
		Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
		For Each dr As DataRow In dt.Rows
			Ret.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
		Next
		Return Ret
	End Function

	Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
		' Soft delete. Publish data still joins the row but blanks its title and description.
		_DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
	End Sub

	Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
		' Hard delete of the link between the canned job and the point. The canned job itself
		' remains.
		_DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", CannedJob.CannedJobID, MPIPointID))
	End Sub

	Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
		Dim Ret As New List(Of InspectionCannedItem)
		' Returns only the canned items of this point that are not marked deleted, in no
		' guaranteed order.
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM SM.BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
		For Each dr As DataRow In dt.Rows
			Dim itm As New InspectionCannedItem
			With itm
				.MPIPointCannedItemID = dr("MPIPointCannedItemID")
				.MPIPointID = dr("MPIPointID")
				.Title = dr("Title")
				.Description = dr("Description")
				.CannedItemtype = dr("CannedItemtype")
				.IsDefaultRed = dr("IsDefaultRed")
				.IsDefaultYellow = dr("IsDefaultYellow")
			End With
			Ret.Add(itm)
		Next
		Return Ret
	End Function

	''' <summary>
	''' The INNER JOIN on BOT_MPI_PointCannedJob limits the result to jobs linked to this point.
	''' Jobs whose description is NULL or empty are excluded even if they are linked.
	''' </summary>
	Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

		Dim SQL As String = String.Empty
		SQL &= "          SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
		SQL &= "          FROM            SM.CannedJob LEFT OUTER JOIN"
		SQL &= "                                   SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId INNER JOIN"
		SQL &= " 								  SM.BOT_MPI_PointCannedJob ON SM.CannedJob.CannedJobId = BOT_MPI_PointCannedJob.CannedJobId "
		SQL &= "          WHERE ISNULL(SM.CannedJob.Description, '') <> ''   AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
		SQL &= "          ORDER BY CannedJob.Name, CannedJob.Description "
		SQL = String.Format(SQL, MPIPointID)
		Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

	End Function

	''' <summary>
	''' Returns a new, empty InspectionPointItem when the ID matches no row or the point is deleted.
	''' Callers cannot tell that case apart except by its unset fields. Because MPIPointID is the
	''' key, the loop runs at most once.
	''' </summary>
	Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
		Dim Ret As New InspectionPointItem
		Dim SQL As String = String.Empty
		SQL &= " SELECT BOT_MPI_Point.*, ISNULL(Category.Description, '') AS Category"
		SQL &= " FROM SM.BOT_MPI_Point LEFT OUTER JOIN"
		SQL &= " 			SM.Category ON BOT_MPI_Point.CategoryID = Category.CategoryId"
		SQL &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
		For Each dr As DataRow In dt.Rows
			With Ret
				.MPIPointID = dr("MPIPointID")
				.Description = dr("Description")
				.MonthInterval = dr("MonthInterval")
				.MileInterval = dr("MileInterval")
				' The category is LEFT joined, so a point without one gets empty strings for both
				' Category and CategoryID rather than DBNull.
				.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
				.CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
			End With
		Next
		Return Ret
	End Function

	Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
		Dim SQL = String.Empty
		SQL &= " INSERT INTO SM.BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
		' New items always start with IsDeleted set to 0 and are stamped with the server's current
		' time. SCOPE_IDENTITY in the same batch returns the new item's ID.
		SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"

		SQL = String.Format(SQL,
					   CannedItem.MPIPointID,
					   CInt(CannedItem.CannedItemtype),
					   Parameter(CannedItem.Title),
					   Parameter(CannedItem.Description),
					   CInt(CannedItem.IsDefaultRed),
					   CInt(CannedItem.IsDefaultYellow))
		Return _DatabaseConnection.Scalar(SQL)
	End Function

	Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
		' Nothing prevents adding the same point and job pair twice.
		' DeleteInspectionPointCannedJob would remove every such row at once.
		_DatabaseConnection.Execute(String.Format("INSERT INTO SM.BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})",
												  MPIPointID,
												 CannedJob.CannedJobID))
	End Sub

	''' <summary>
	''' Soft-deletes a point only when no live group of a live template still uses it. It returns
	''' True when the point was deleted and False when the point was left in use. For example, a
	''' point linked only to a group whose template has IsDeleted = 1 counts 0 and is deleted, while
	''' a single link in an active group counts 1 and blocks the delete.
	''' </summary>
	Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
		Dim Ret As Boolean = False
		Dim SQL As String = String.Empty
		SQL = " SELECT        COUNT(SM.BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
		SQL &= " FROM            SM.BOT_MPI_GroupPoint INNER JOIN"
		SQL &= "                          SM.BOT_MPI_Group ON SM.BOT_MPI_GroupPoint.MPIGroupID = SM.BOT_MPI_Group.MPIGroupID INNER JOIN"
		SQL &= "                          SM.BOT_MPI_Header ON SM.BOT_MPI_Group.MPIHeaderID = SM.BOT_MPI_Header.MPIHeaderID"
		SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND SM.BOT_MPI_GroupPoint.MPIPointID = {0}"

		Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))
		If UseCount = 0 Then
			_DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
			Ret = True
		End If
		Return Ret
	End Function

	Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
		' An empty or Nothing CategoryID becomes an unquoted NULL, which clears the category. Any
		' other value must parse as an integer through ToSqlId.
		Dim SQL = "UPDATE SM.BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
		SQL = String.Format(SQL, ToSqlId(Point.MPIPointID),
				  Parameter(Point.Description),
				  Point.MileInterval,
				  Point.MonthInterval,
				 If(String.IsNullOrEmpty(Point.CategoryID), "NULL", ToSqlId(Point.CategoryID)))
		_DatabaseConnection.Execute(SQL)
	End Sub

	Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
		' The new point's ID comes from SCOPE_IDENTITY and not from Point.MPIPointID. The category
		' follows the same empty-to-NULL rule as UpdateInspectionPoint.
		Dim SQL = "INSERT INTO SM.BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
		SQL = String.Format(SQL, Point.MPIPointID,
							  Parameter(Point.Description),
							  Point.MileInterval,
							  Point.MonthInterval,
							  If(String.IsNullOrEmpty(Point.CategoryID), "NULL", ToSqlId(Point.CategoryID)))
		Return _DatabaseConnection.Scalar(SQL)
	End Function

#End Region

#Region " Customers "

	''' <summary>
	''' Does nothing for Nothing or a non-numeric CustomerID, so no error reaches the caller in
	''' those cases. Otherwise it updates the name and email. It then updates the customer's first
	''' address of AddressTypeID 1, or, when none exists, creates one through SM.AddressInsert
	''' labelled 'Primary'.
	''' </summary>
	Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
		If Customer Is Nothing Then
			Return
		End If
		If IsNumeric(Customer.CustomerID) Then
			Dim SQL As String = String.Empty
			SQL &= "         DECLARE @CustID int"
			SQL &= "         DECLARE @AddressID int"
			SQL &= "         SET @CustID = {0} "

			SQL &= "         UPDATE SM.Customers "
			SQL &= " 			SET FirstName = '{1}', LastName = '{2}', EmailAddress = '{3}'"
			SQL &= " 		WHERE CustID = @CustID "
			SQL &= "         SET @AddressID = ("
			SQL &= "         			SELECT TOP 1 CustomerAddresses.AddressID FROM SM.CustomerAddresses INNER JOIN"
			SQL &= " 				    SM.Addresses ON CustomerAddresses.AddressId = Addresses.AddressId"
			SQL &= " 					WHERE CustID = @CustID AND AddressTypeID = 1"
			SQL &= "         )"
			' @AddressID stays NULL when the subquery finds no row, so ISNULL sends that case to
			' the insert branch.
			SQL &= "         if ISNULL(@AddressID, 0) = 0"
			SQL &= "             begin"
			SQL &= "                 EXEC SM.[AddressInsert] @CustID, '{4}', '{5}', '{6}', '{7}', '{8}', 'Primary'"
			SQL &= "             end"
			SQL &= "         else"
			SQL &= "             begin"
			SQL &= "                 UPDATE SM.Addresses"
			SQL &= "                    SET Company = '{4}', Address = '{5}', City = '{6}', State = '{7}', ZipCode = '{8}'"
			SQL &= "                 Where AddressID = @AddressID"
			SQL &= "             end"

			' Placeholders {4} to {8} each appear in both branches, so String.Format fills the
			' same company and address values into whichever branch runs.
			SQL = String.Format(SQL, Customer.CustomerID,
								 Parameter(Customer.FirstName),
								 Parameter(Customer.LastName),
								 Parameter(Customer.Email),
								 Parameter(Customer.Company),
								 Parameter(Customer.Address),
								 Parameter(Customer.City),
								 Parameter(Customer.State),
								 Parameter(Customer.Zip))
			_DatabaseConnection.Execute(SQL)
		End If
	End Sub

#End Region

#Region " Welcome Stations "

	''' <summary>
	''' Lists the canned jobs placed on the kiosk job list, ordered by name. Jobs with NULL or empty
	''' descriptions are left out, as in GetInspectionPointCannedJobs.
	''' </summary>
	Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
		Dim SQL As String = String.Empty
		SQL &= "          SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
		SQL &= "          FROM            SM.BOT_Kiosk_Joblist INNER JOIN "
		SQL &= "                      SM.CannedJob  ON BOT_Kiosk_Joblist.CannedJobId = CannedJob.CannedJobId LEFT OUTER JOIN"
		SQL &= "                                   SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
		SQL &= "          WHERE ISNULL(SM.CannedJob.Description, '') <> ''"
		SQL &= "          ORDER BY CannedJob.Name, CannedJob.Description "
		Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

	End Function

	Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
		' Removes every kiosk list row for this canned job ID, including any duplicates.
		_DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_Kiosk_Joblist WHERE CannedJobID = {0}", CannedJob.CannedJobID))
	End Sub

	Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
		_DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
	End Sub

	Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
		Dim Ret As New List(Of UpsellItem)
		' Returns all upsells, sorted by title. The table has no deleted flag, so every row is
		' included.
		Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Kiosk_Upsell_Jobs ORDER BY Title")
		For Each dr As DataRow In dt.Rows
			Dim Upsell As New UpsellItem(dr("ID"), dr("Title"), dr("Description"), dr("Key"))
			Ret.Add(Upsell)
		Next
		Return Ret
	End Function

	Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
		_DatabaseConnection.Execute(String.Format("INSERT INTO SM.BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", CannedJob.CannedJobID))
	End Sub

	Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
		Dim SQL As String = String.Empty
		' The brackets on [key] match the column read back as dr("Key") in
		' GetWelcomeStationUpsells.
		SQL &= "INSERT INTO SM.BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
		SQL &= " VALUES ('{0}', '{1}', '{2}')"
		SQL = String.Format(SQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
		_DatabaseConnection.Execute(SQL)
	End Sub

#End Region

#Region " Inspection Details "

	''' <summary>
	''' Reads the detail rows recorded for one inspection, ordered by SequenceNo. Category, group
	''' name, intervals and description come from the detail row itself, not from the template
	''' point, so later template edits do not change them.
	''' </summary>
	Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
		Dim Ret As New List(Of InspectionPointItem)
		Dim SQL As String = String.Empty

		SQL &= " SELECT        SM.BOT_Mobile_MPI_Detail.MPIPointID, SM.BOT_Mobile_MPI_Detail.MPIDetailID, SM.BOT_Mobile_MPI_Detail.Category, SM.BOT_Mobile_MPI_Detail.GroupName, SM.BOT_Mobile_MPI_Detail.MonthInterval, SM.BOT_Mobile_MPI_Detail.MileInterval, "
		SQL &= "                          SM.BOT_Mobile_MPI_Detail.Description, SM.BOT_Mobile_MPI_Detail.RecommendText, SM.BOT_Mobile_MPI_Detail.Note, SM.BOT_Mobile_MPI_Detail.Decision, SM.BOT_Mobile_MPI_Detail.SequenceNo, "
		SQL &= "                          SM.Recommendations.RecommendationID, SM.Recommendations.RecommendText AS RecommendationText, SM.Recommendations.RecommendDate, SM.Recommendations.CategoryId "

		SQL &= " FROM            SM.BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
		SQL &= "                          SM.Recommendations ON SM.BOT_Mobile_MPI_Detail.RecommendationID = SM.Recommendations.RecommendationId"
		SQL &= " WHERE BOT_Mobile_MPI_Detail.MPIID = {0} ORDER BY SequenceNo"

		SQL = String.Format(SQL, MPIID)

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
		For Each dr As DataRow In dt.Rows
			Dim itm As New InspectionPointItem
			itm.MPIDetailID = dr("MPIDetailID")
			itm.Category = dr("Category")
			itm.GroupName = dr("GroupName")
			itm.MonthInterval = dr("MonthInterval")
			itm.MileInterval = dr("MileInterval")
			itm.Description = dr("Description")
			itm.RecommendText = dr("RecommendText")
			itm.Note = dr("Note")
			itm.Decision = dr("Decision")
			itm.Sequence = dr("SequenceNo")
			' A detail with no template point gets MPIPointID -1 instead of DBNull.
			itm.MPIPointID = Utilities.CheckDbNull(dr("MPIPointID"), -1)
			' Recommendation is created only when a recommendation is joined. Otherwise it keeps
			' whatever the InspectionPointItem constructor sets.
			If IsDBNull(dr("RecommendationID")) = False Then
				itm.Recommendation = New RecommendationItem
				itm.Recommendation.RecommendationID = dr("RecommendationID")
				itm.Recommendation.RecommendText = Utilities.CheckDbNull(dr("RecommendationText"), String.Empty)
				itm.Recommendation.RecommendDate = dr("RecommendDate")
				itm.Recommendation.CategoryID = Utilities.CheckDbNull(dr("CategoryId"), String.Empty)
			End If
			Ret.Add(itm)
		Next
		Return Ret

	End Function

#End Region

	''' <summary>
	''' Parses the ID with invariant culture and writes it back as a plain integer string, for
	''' example " 42 " becomes "42" and "+7" becomes "7". NumberStyles.Integer allows surrounding
	''' white space and a leading sign only. "4.5" or "abc" throws a FormatException, a value beyond
	''' the Long range throws an OverflowException, and Nothing throws an ArgumentNullException. In
	''' each case no SQL is sent.
	''' </summary>
	Private Shared Function ToSqlId(Value As String) As String
		Return Long.Parse(Value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
	End Function

End Class
