' Acts as the MaxxTraxx-backed data layer for shop management. It builds SQL Server statements
' with String.Format, runs them through _DatabaseConnection, and maps the rows onto item objects.
' Inspection templates form a chain: a header, its groups, group-point link rows, and shared
' points, with canned items and canned jobs attached to points. Headers, groups, points and canned
' items are retired by setting IsDeleted, while link rows are removed outright. Key values pass
' through FormatSqlId, and text values pass through Parameter before being spliced into the SQL.
' Inserts return SCOPE_IDENTITY from the same batch.
Imports Newtonsoft.Json
Imports System.Globalization

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Writes both odometer readings onto the InvoiceHeader row whose ID is the work order ID. Only
    ''' that ID is normalized; the two readings are formatted as they stand.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE InvoiceHeader Set [Mileage] = {1}, [MileageOut] = {2} WHERE ID = {0} ", FormatSqlId(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub

    ''' <summary>
    ''' Normalizes an identifier into plain invariant digits before it is spliced into SQL. For
    ''' example, " 42 " becomes "42", "+5" becomes "5" and "-7" stays "-7". Text such as "4.0",
    ''' "1,000" or "abc" throws FormatException. A value outside the Long range throws
    ''' OverflowException. Nothing and DBNull convert to an empty string, so they throw instead of
    ''' producing a key.
    ''' </summary>
    Private Shared Function FormatSqlId(Value As Object) As String
        Return Long.Parse(Convert.ToString(Value, CultureInfo.InvariantCulture).Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

#Region "Inspection Builder"

    ''' <summary>
    ''' Lists every non-deleted template with its active group count and point count, sorted by
    ''' title.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim retVal As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        ' Both counts are correlated subqueries on t.MPIHeaderID. A point linked into two groups
        ' of the same template is counted once because of COUNT(DISTINCT). Groups whose IsDeleted
        ' flag is set are excluded from both counts.
        SQL += "                  	Select     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL += "                  				(Select COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        SQL += "                 				FROM dbo.BOT_MPI_Group"
        SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID And BOT_MPI_Group.IsDeleted = 0"
        SQL += "                   				) As TotalGroups,"
        SQL += "                   				(Select COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        SQL += "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        SQL += "                   						dbo.BOT_MPI_GroupPoint On BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL += "                                                dbo.BOT_MPI_Point On dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID And BOT_MPI_Group.IsDeleted = 0 And BOT_MPI_Point.IsDeleted = 0"
        SQL += "                   				) As TotalPoints"
        SQL += "                       FROM            dbo.BOT_MPI_Header t"
        SQL += "                       WHERE        (t.IsDeleted = 0) "
        SQL += "                       ORDER BY t.ReportTitle"

        ' The columns are assigned straight onto the item, relying on Visual Basic's implicit
        ' conversion from the Object values.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim item As New InspectionItem
            item.MPIHeaderID = dr("MPIHeaderID")
            item.Title = dr("ReportTitle")
            item.GroupCount = dr("TotalGroups")
            item.PointCount = dr("TotalPoints")
            retVal.Add(item)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Returns one flat row per point and canned item, in the order groups and points are laid out
    ''' in the template. The shop's phone number is declared once as a SQL variable so every row
    ''' carries it.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        ' The LEFT OUTER JOINs keep points that have no canned item or no category. Those rows get
        ' CannedItemType -1 and empty title and description text. A point with several live canned
        ' items appears once per item.
        Dim SQL As String = " Declare @ShopPhone NVARCHAR(20) Set @ShopPhone = '{0}' " _
            & "SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, " _
            & "dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval,  " _
            & "                         ISNULL(dbo.CatalogCategory.Description, '') AS Category, " _
            & " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, " _
            & "ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, " _
            & " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription,  " _
            & "                         ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, " _
            & "ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed " _
            & "FROM            dbo.BOT_MPI_Header INNER JOIN " _
            & "                         dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN " _
            & "                         dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN " _
            & "                         dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN " _
            & "                         dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN " _
            & "                         dbo.CatalogCategory ON dbo.BOT_MPI_Point.CategoryID = dbo.CatalogCategory.ID " _
            & "WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = {1} " _
            & "ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "
        ' Parameter is applied to the shop phone and FormatSqlId to the header ID before both are
        ' placed into the two format slots.
        Return _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(GetShop.Phone), FormatSqlId(MPIHeaderID)))
    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        ' Only the header is flagged deleted. Its groups and links keep their own flags, and
        ' GetInspectionTemplates stops listing the header.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", FormatSqlId(MPIHeaderID)))
    End Sub

    ''' <summary>
    ''' The insert and SELECT scope_identity() run as one batch, so Scalar returns the new header's
    ''' identity. That value is converted implicitly to Integer.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        Return _DatabaseConnection.Scalar(String.Format(SQL, Parameter(ReportTitle)))
    End Function

    ''' <summary>
    ''' Builds the group-and-point tree of one template, with groups in sequence order and each
    ''' group's points in link sequence order.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim retVal As New List(Of InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL += "                  FROM            BOT_MPI_Point INNER JOIN"
        ' The RIGHT OUTER JOIN keeps groups that have no linked points. Such a row has NULL point
        ' columns, and ISNULL turns its description into an empty string. The ISNULL on IsDeleted
        ' lets that NULL-point row pass the filter.
        SQL += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL += "                                           BOT_MPI_Header INNER JOIN"
        SQL += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        ' Ordering by group sequence and then group ID keeps all rows of one group together. The
        ' loop below depends on this, since it only starts a new group when the ID changes.
        SQL += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        ' This placeholder is never added to the result; it only gives the first comparison
        ' something to test against.
        Dim CurrentGroup As New InspectionGroupItem
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, FormatSqlId(MPIHeaderID)))
        For Each dr As DataRow In dt.Rows
            ' Example: rows (G1,P1), (G1,P2), (G2,no point) yield G1 holding two points and G2
            ' holding none.
            If Not CurrentGroup.MPIGroupID = dr("MPIGroupID").ToString Then
                CurrentGroup = New InspectionGroupItem(dr("MPIGroupID"), dr("GroupName"), dr("GroupSequence"))
                retVal.Add(CurrentGroup)
            End If
            ' An empty description marks a group row that has no point, so only the group is kept.
            ' A real point whose description is empty is skipped the same way.
            If dr("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(dr("MPIPointID"), CurrentGroup.MPIGroupID, dr("Description"), dr("PointSequence")))
            End If
        Next


        Return retVal
    End Function

    ''' <summary>
    ''' Soft-deletes the group. Its link rows remain, but GetInspectionTemplateDetails and the
    ''' counts ignore deleted groups.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", FormatSqlId(Group.MPIGroupID)))
    End Sub

    ''' <summary>
    ''' Removes only the link between one group and one point. The point itself stays in
    ''' BOT_MPI_Point and can still be linked elsewhere.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", FormatSqlId(Point.MPIGroupID), FormatSqlId(Point.MPIPointID)))
    End Sub

    ''' <summary>
    ''' Returns the new group's identity, read from SCOPE_IDENTITY in the same batch, as a String.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL += " VALUES ({0}, '{1}', {2})"
        SQL += " SELECT SCOPE_IDENTITY()"
        SQL = String.Format(SQL, FormatSqlId(Group.MPIHeaderID), Parameter(Group.GroupName), Group.Sequence)
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    ''' <summary>
    ''' Links an existing point into a group at the given position. No identity is returned.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL += " VALUES ({0}, {1}, {2} )"
        SQL = String.Format(SQL, FormatSqlId(Point.MPIGroupID), FormatSqlId(Point.MPIPointID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Renames and re-sequences a group in place. MPIHeaderID is not touched, so a group never
    ''' moves to another template.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        SQL = String.Format(SQL, FormatSqlId(Group.MPIGroupID), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Moves or re-sequences a link. The row is found by OldMPIGroupID and the point ID, then
    ''' rewritten to Point.MPIGroupID and Point.Sequence. Callers must pass the group the point was
    ''' in before the edit; if the old and new groups are the same, only the sequence changes.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        SQL = String.Format(SQL, FormatSqlId(OldMPIGroupID), FormatSqlId(Point.MPIPointID), FormatSqlId(Point.MPIGroupID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        ' Renames a template header. Its groups and points are left unchanged.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", FormatSqlId(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub

    ''' <summary>
    ''' Returns the master list of non-deleted points, sorted by description, whether or not they
    ''' are linked to a template.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim retVal As New List(Of InspectionPointItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each dr As DataRow In dt.Rows
            retVal.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Soft-deletes one canned item by its own ID.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub

    ''' <summary>
    ''' Removes the link between a point and a canned job. The job row itself is not touched.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", CannedJob.CannedJobID, MPIPointID))
    End Sub

    ''' <summary>
    ''' Only rows whose IsDeleted is non-null and not 1 are returned, because a NULL compared with
    ''' &lt;&gt; 1 does not pass.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim retVal As New List(Of InspectionCannedItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each dr As DataRow In dt.Rows
            Dim ci As New InspectionCannedItem
            With ci
                .MPIPointCannedItemID = dr("MPIPointCannedItemID")
                .MPIPointID = dr("MPIPointID")
                .Title = dr("Title")
                .Description = dr("Description")
                .CannedItemtype = dr("CannedItemtype")
                .IsDefaultRed = dr("IsDefaultRed")
                .IsDefaultYellow = dr("IsDefaultYellow")
            End With
            retVal.Add(ci)
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns active canned jobs linked to one point that have a non-empty description, sorted by
    ''' short description. The aliases shape the table that is handed to ParseCannedJobsDataTable.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT			Jobs.ID AS ShopJobID, "
        SQL += " 				Jobs.ShortDescription AS Name, "
        SQL += " 				Jobs.Description AS Description, "
        SQL += " 				CatalogCategory.ID AS CategoryID, "
        SQL += " 				CatalogCategory.Description AS Category"
        ' The category join is outer, so jobs without a category still appear. The link join is
        ' inner, which limits the rows to jobs attached to this point.
        SQL += " FROM           Jobs LEFT OUTER JOIN"
        SQL += "                CatalogCategory ON Jobs.CacID = CatalogCategory.ID INNER JOIN"
        SQL += "                BOT_MPI_PointCannedJob ON Jobs.ID = BOT_MPI_PointCannedJob.CannedJobId "
        SQL += " WHERE			DATALENGTH(Jobs.Description) <> 0"
        SQL += " 				AND Jobs.IsActive = 1 AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL += " ORDER BY		Jobs.ShortDescription"
        SQL = String.Format(SQL, MPIPointID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(dt)
    End Function

    ''' <summary>
    ''' Returns an empty InspectionPointItem when no live point matches. If several rows came back,
    ''' the last one's values would win.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim retVal As New InspectionPointItem
        Dim SQL As String = String.Empty
        SQL += " SELECT BOT_MPI_Point.*, ISNULL(CatalogCategory.Description, '') AS Category"
        SQL += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL += " 			 CatalogCategory ON BOT_MPI_Point.CategoryID = CatalogCategory.ID"
        SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        For Each dr As DataRow In dt.Rows
            With retVal
                .MPIPointID = dr("MPIPointID")
                .Description = dr("Description")
                .MonthInterval = dr("MonthInterval")
                .MileInterval = dr("MileInterval")
                .Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
                ' A point without a category has a NULL CategoryID from the outer join, and that
                ' becomes an empty string here.
                .CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            End With
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Inserts a live canned item stamped with the server time and returns its new identity.
    ''' </summary>
    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        ' In Visual Basic, CInt of a True Boolean gives -1, so the default-colour flags are sent
        ' as -1 or 0.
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
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID))
    End Sub

    ''' <summary>
    ''' Soft-deletes a point only when no live template still uses it, and returns True in that
    ''' case. Otherwise it changes nothing and returns False.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim retVal = False
        Dim SQL As String = String.Empty
        'Check to make sure the Point is not on any active MPI Templates
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        ' A link counts only when both its group and its header are undeleted. For example, a
        ' point linked only into a soft-deleted group gets a UseCount of 0 and is deleted. The
        ' count and the update run as separate statements.
        SQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            retVal = True
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Rewrites a point's description, intervals and category.
    ''' </summary>
    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        ' When ReplaceIf yields the literal NULL the category column is cleared. Any other result
        ' must parse as a whole number in FormatSqlId.
        Dim CategoryID As String = Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL")
        If CategoryID <> "NULL" Then CategoryID = FormatSqlId(CategoryID)
        SQL = String.Format(SQL, FormatSqlId(Point.MPIPointID), Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Inserts a new point using the same category handling as UpdateInspectionPoint, and returns
    ''' the new identity from SCOPE_IDENTITY.
    ''' </summary>
    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        Dim CategoryID As String = Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL")
        If CategoryID <> "NULL" Then CategoryID = FormatSqlId(CategoryID)
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    ''' <summary>
    ''' Does nothing for a Nothing customer or a CustomerID that IsNumeric rejects. Otherwise it
    ''' overwrites the name, contact, address and sort-name columns.
    ''' </summary>
    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        If Customer Is Nothing Then Exit Sub
        If IsNumeric(Customer.CustomerID) Then
            Dim SortName As String = Customer.Company
            ' The sort name falls back to "Last, First" when no company is set, adding the comma
            ' only when both parts are present. For example, Company "Acme" gives "Acme"; Last
            ' "Smith" and First "Ann" give "Smith, Ann"; First "Ann" alone gives "Ann".
            If SortName = String.Empty Then
                SortName = Customer.LastName
                If SortName <> String.Empty AndAlso Customer.FirstName <> String.Empty Then SortName += ", "
                SortName += Customer.FirstName
            End If

            Dim SQL As String = String.Empty
            SQL += "         DECLARE @CustID int"
            SQL += "         SET @CustID = {0} "
            SQL += "         UPDATE Customers "
            SQL += " 			SET Firstname = '{1}', LastName = '{2}', Email = '{3}', CompanyName = '{4}', Address1 = '{5}', "
            SQL += "                  City = '{6}', State = '{7}', Zip = '{8}', SortName = '{9}'   "
            SQL += " 		WHERE ID = @CustID "
            SQL = String.Format(SQL,
                                Customer.CustomerID,
                                Parameter(Customer.FirstName),
                                Parameter(Customer.LastName),
                                Parameter(Customer.Email),
                                Parameter(Customer.Company),
                                Parameter(Customer.Address),
                                Parameter(Customer.City),
                                Parameter(Customer.State),
                                Parameter(Customer.Zip),
                                Parameter(SortName))
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub

#End Region

#Region "Welcome Station"

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Return Nothing
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Return Nothing
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

#End Region

#Region "Inspection Details"

    ''' <summary>
    ''' Reads the recorded lines of one performed inspection from the mobile detail table, in their
    ''' stored sequence.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim retVal As New List(Of InspectionPointItem)
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim Item As New InspectionPointItem
            With Item
                .MPIDetailID = dr("MPIDetailID")
                .Category = dr("Category")
                .GroupName = dr("GroupName")
                .MonthInterval = dr("MonthInterval")
                .MileInterval = dr("MileInterval")
                .Description = dr("Description")
                .RecommendText = dr("RecommendText")
                .Note = dr("Note")
                .Decision = dr("Decision")
                .Sequence = dr("SequenceNo")
                ' A detail row not tied to a template point has a NULL MPIPointID, and it is
                ' mapped to -1.
                .MPIPointID = Utilities.CheckDbNull(dr("MPIPointID"), -1)
            End With
            retVal.Add(Item)
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns a fully loaded header only when exactly one row matches. With zero or several
    ''' matches, the item comes back with none of these fields set.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim retVal As New InspectionItem
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            With retVal
                .MPIID = MPIID
                ' The work order and technician are optional and are looked up only when their IDs
                ' are present. The customer and vehicle are always fetched, each through its own
                ' lookup call.
                If Not IsDBNull(dr("RepairOrderID")) Then .WorkOrder = GetWorkOrder(New WorkOrderItem(dr("RepairOrderID")))
                .Customer = GetCustomer(New CustomerItem(dr("CustID")))
                .Vehicle = GetVehicle(New VehicleItem(dr("VehicleID")))
                If Not IsDBNull(dr("TechnicianID")) Then .Technician = GetEmployee(New EmployeeItem(dr("TechnicianID")))
                ' MPITypeID holds the template header ID that the inspection was performed
                ' against.
                .MPIHeaderID = dr("MPITypeID")
                .Odometer = dr("Odometer")
                .DateTimeStamp = dr("DateTimeStamp")
                .OrderTotalBeforeInspection = Utilities.CheckDbNull(dr("OrderTotalBeforeInspection"), 0)
                .Title = dr("ReportTitle")
                .Status = dr("InspectionStatus")
                ' Missing start and end times come back as Nothing, and a missing revision comes
                ' back as an empty string.
                .StartDateTime = Utilities.CheckDbNull(dr("StartDateTime"), Nothing)
                .EndDateTime = Utilities.CheckDbNull(dr("EndDateTime"), Nothing)
                .OrderRevisionID = Utilities.CheckDbNull(dr("OrderRevisionID"), String.Empty)
            End With
        End If
        Return retVal
    End Function

#End Region

End Class
