' Implements the Firebird-backed operations for multipoint inspection templates, the shared
' library of inspection points with their canned items and jobs, welcome-station popular jobs and
' upsells, and loading of completed inspections. Each method builds SQL text with String.Format
' and passes it to _DatabaseConnection. Numeric IDs go through SqlIdLiteral, and text values go
' through Parameter before being placed inside single quotes. New rows take their keys from NEXT
' VALUE FOR generators, and inserts that return an ID read it back through RETURNING with Scalar.
' Most deletes only set IsDeleted = 1, so reads filter on that flag. Group-point and job links are
' deleted outright.
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Web
Imports System.Data.SqlClient
Imports EvdaTo.DatabaseConnection
Imports Microsoft.SqlServer.Management.Smo

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement


#Region "MPI Templates"

    ''' <summary>
    ''' Turns an ID of any type into invariant decimal text by parsing it as a Long, so only an
    ''' integer literal ever reaches the SQL. NumberStyles.Integer allows surrounding whitespace and
    ''' a leading sign: " 42 " becomes "42" and "-7" stays "-7". Text such as "4.0" or "12a", or
    ''' Nothing, throws FormatException. A value outside the Long range throws OverflowException, so
    ''' the statement is never built.
    ''' </summary>
    Private Shared Function SqlIdLiteral(ByVal id As Object) As String
        Return Long.Parse(Convert.ToString(id, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns one flat row for every point and canned-item pair in a template. The shop phone is
    ''' repeated as a constant column {0} on each row. Because of the LEFT JOIN, a point with three
    ''' canned items gives three rows, and a point with none gives one row with CannedItemType -1
    ''' and an empty Title.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(ByVal MPIHeaderID As String) As DataTable
        Dim sql As String = String.Empty
        sql &= "  SELECT  '{0}' AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description,  "
        sql &= "                  BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval, coalesce(Category.Category, '') AS Category,  "
        sql &= "                  coalesce(BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, "
        ' Rows for canned items marked deleted are still returned, but their Title and description
        ' are blanked. The IsDefaultYellow and IsDefaultRed flags are not blanked.
        sql &= "                  CASE WHEN BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE COALESCE(BOT_MPI_PointCannedItem.Title, '') END AS Title,"
        sql &= "                  CASE WHEN BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE COALESCE(BOT_MPI_PointCannedItem.Description, '') END AS CannedItemDescription,"
        sql &= "                  coalesce(BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, coalesce(BOT_MPI_PointCannedItem.IsDefaultRed, 0) As IsDefaultRed  "
        sql &= "           FROM BOT_MPI_Header INNER JOIN  "
        sql &= "                BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN  "
        sql &= "                BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN  "
        sql &= "                BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID LEFT OUTER JOIN  "
        sql &= "                BOT_MPI_PointCannedItem ON BOT_MPI_Point.MPIPointID = BOT_MPI_PointCannedItem.MPIPointID LEFT OUTER JOIN  "
        sql &= "                Category ON BOT_MPI_Point.CategoryID = Category.Category  "
        ' Only the group's IsDeleted flag is filtered here, so rows come back whatever the header
        ' and point flags are.
        sql &= "           WHERE        (BOT_MPI_Group.IsDeleted = 0) AND BOT_MPI_Header.MPIHeaderID = {1}"
        sql &= "           ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo; "

        sql = String.Format(sql, Parameter(GetShop.Phone), SqlIdLiteral(MPIHeaderID))
        Return _DatabaseConnection.FillDataTable(sql)
    End Function

    Public Overrides Sub DeleteInspectionTemplate(ByVal MPIHeaderID As String)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", SqlIdLiteral(MPIHeaderID)))
    End Sub


    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim sql As String = " INSERT INTO BOT_MPI_Header (MPIHeaderID, ReportTitle) VALUES (NEXT VALUE FOR BOT_MPI_Header_GEN, '{0}') RETURNING  MPIHeaderID ; "
        Return _DatabaseConnection.Scalar(String.Format(sql, Parameter(ReportTitle)))
    End Function

    ''' <summary>
    ''' Builds the template's groups, each holding its ordered points, from one joined query. The
    ''' RIGHT OUTER JOIN keeps groups that have no points. Such a group comes back as a single row
    ''' with null point columns.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(ByVal MPIHeaderID As String) As System.Collections.Generic.List(Of InspectionGroupItem)
        Dim list As New List(Of InspectionGroupItem)

        Dim sql As String = String.Empty
        sql &= "                           SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, COALESCE(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sql &= "                                                    BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sql &= "                           FROM            BOT_MPI_Point INNER JOIN"
        sql &= "                                                    BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        sql &= "                                                    BOT_MPI_Header INNER JOIN"
        sql &= "                                                    BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        ' COALESCE on the point's IsDeleted keeps the empty-group rows, whose point columns are
        ' null. Without it, groups with no points would be filtered out.
        sql &= "                           WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0)"
        sql &= "                           ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim group As New InspectionGroupItem

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, SqlIdLiteral(MPIHeaderID)))

        For Each dr As DataRow In dt.Rows
            ' This grouping assumes all rows of one group are adjacent. The ORDER BY
            ' guarantees that by sorting on the group ID after the group sequence number.
            If group.MPIGroupID <> dr("MPIGroupID").ToString Then
                group = New InspectionGroupItem(dr("MPIGroupID"), dr("GroupName"), dr("GroupSequence"))
                list.Add(group)
            End If

            ' An empty Description marks either an empty-group row (the COALESCE turns its null
            ' into '') or a point with no text, so no point is added. Example: rows (5,A), (5,B),
            ' (6,null) give group 5 with points A and B and group 6 with no points.
            If dr("Description") <> String.Empty Then
                group.Points.Add(New InspectionPointItem(dr("MPIPointID"), group.MPIGroupID, dr("Description"), dr("PointSequence")))
            End If
        Next

        Return list
    End Function

    ''' <summary>
    ''' Soft-deletes the group only. Its BOT_MPI_GroupPoint links stay, and
    ''' GetInspectionTemplateDetails hides the group through its IsDeleted filter.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", SqlIdLiteral(Group.MPIGroupID)))
    End Sub

    ''' <summary>
    ''' Removes only the link between the group and the point. The point itself stays in the shared
    ''' BOT_MPI_Point library.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", SqlIdLiteral(Point.MPIGroupID), SqlIdLiteral(Point.MPIPointID)))
    End Sub

    ''' <summary>
    ''' Creates a group under Group.MPIHeaderID and returns the generated MPIGroupID that RETURNING
    ''' reads back through Scalar.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_MPI_Group (MPIGroupID, MPIHeaderID, GroupName, SequenceNo)"
        sql &= " VALUES (NEXT VALUE FOR BOT_MPI_Group_GEN, {0}, '{1}', {2})"
        sql &= " RETURNING MPIGroupID;"

        sql = String.Format(sql, SqlIdLiteral(Group.MPIHeaderID), Parameter(Group.GroupName), Group.Sequence)

        Return _DatabaseConnection.Scalar(sql)
    End Function

    ''' <summary>
    ''' Links an existing library point to a group at the given sequence. The link key comes from
    ''' its own generator.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupPointID, MPIGroupID, MPIPointID, SequenceNo)"
        sql &= " VALUES (NEXT VALUE FOR BOT_MPI_GroupPoint_GEN,  {0}, {1}, {2} )"

        sql = String.Format(sql, SqlIdLiteral(Point.MPIGroupID), SqlIdLiteral(Point.MPIPointID), Point.Sequence)

        _DatabaseConnection.Execute(sql)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim sql As String = String.Empty

        sql &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        sql = String.Format(sql, SqlIdLiteral(Group.MPIGroupID), Parameter(Group.GroupName), Group.Sequence)

        _DatabaseConnection.Execute(sql)
    End Sub

    ''' <summary>
    ''' Moves a point between groups and resequences it in one statement. The row is found by the
    ''' old group ID and the point ID. Example: OldMPIGroupID 5, point 9, new group 6, sequence 3
    ''' relinks point 9 from group 5 to group 6 at position 3.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, ByVal OldMPIGroupID As String)
        Dim sql As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        sql = String.Format(sql, SqlIdLiteral(OldMPIGroupID), SqlIdLiteral(Point.MPIPointID), SqlIdLiteral(Point.MPIGroupID), Point.Sequence)

        _DatabaseConnection.Execute(sql)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", SqlIdLiteral(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub

    ''' <summary>
    ''' Lists the non-deleted points of the library alphabetically. Only the ID and the Description
    ''' are filled in.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As System.Collections.Generic.List(Of InspectionPointItem)
        Dim list As New List(Of InspectionPointItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY Description")

        For Each dr As DataRow In dt.Rows
            list.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
        Next

        Return list
    End Function

    ''' <summary>
    ''' Soft-deletes a canned item. GetInspectionPointCannedItems skips rows whose IsDeleted is 1.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", SqlIdLiteral(CannedItem.MPIPointCannedItemID)))
    End Sub

    ''' <summary>
    ''' MPIPointID is already an Integer, so it is formatted directly. The canned job ID goes
    ''' through SqlIdLiteral.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", SqlIdLiteral(CannedJob.CannedJobID), MPIPointID))
    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As System.Collections.Generic.List(Of InspectionCannedItem)
        Dim list As New List(Of InspectionCannedItem)
        ' Under SQL comparison rules, a NULL IsDeleted does not satisfy <> 1. Only rows with a
        ' non-null flag other than 1 are returned.
        Dim sql As String = String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows

            Dim item As New InspectionCannedItem
            With item
                .MPIPointCannedItemID = dr("MPIPointCannedItemID")
                .MPIPointID = dr("MPIPointID")
                .Title = dr("Title")
                .Description = dr("Description")
                ' CannedItemtype is converted with CInt. The other fields are assigned from the
                ' row objects as they are.
                .CannedItemtype = CInt(dr("CannedItemtype"))
                .IsDefaultRed = dr("IsDefaultRed")
                .IsDefaultYellow = dr("IsDefaultYellow")
            End With

            list.Add(item)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Returns the labor items linked to a point, with ITEM.CATEGORY copied into both the category
    ''' and the category-ID columns. Items that are not Labor or have a blank description are left
    ''' out even when linked. ParseCannedJobsDataTable turns the rows into CannedJobItem objects.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As System.Collections.Generic.List(Of CannedJobItem)
        Dim sql As String = String.Empty
        sql &= " SELECT ITEM.ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        sql &= " FROM ITEM INNER JOIN"
        sql &= "      BOT_MPI_PointCannedJob ON ITEM.ITEMID =  BOT_MPI_PointCannedJob.CannedJobID "
        sql &= " WHERE ITEM.ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> '' AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        sql &= " ORDER BY Item.Item, Item.Description"

        sql = String.Format(sql, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' When no row matches, or the point is deleted, the freshly constructed InspectionPointItem is
    ''' returned unchanged. The loop assigns every row it gets, so the last row's values are the
    ''' ones kept.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim point As New InspectionPointItem

        Dim sql As String = String.Empty
        sql &= " SELECT BOT_MPI_Point.* "
        sql &= " FROM  BOT_MPI_Point "
        sql &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, MPIPointID))

        For Each dr As DataRow In dt.Rows
            With point
                .MPIPointID = dr("MPIPointID")
                .Description = dr("Description")
                .MonthInterval = dr("MonthInterval")
                .MileInterval = dr("MileInterval")
                ' Category and CategoryID are both read from the CategoryID column. A null value
                ' becomes an empty string.
                .Category = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            End With
        Next

        Return point
    End Function

    ''' <summary>
    ''' Inserts a canned item that is never deleted and stamped with the current time, and returns
    ''' its generated ID. The type and the two default flags are written as CInt numbers, without
    ''' quotes.
    ''' </summary>
    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointCannedItemID, MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        sql &= " VALUES (NEXT VALUE FOR BOT_MPI_PointCannedItem_GEN, {0}, {1}, '{2}', '{3}', {4}, {5}, 0, CURRENT_TIMESTAMP)   RETURNING MPIPointCannedItemID; "

        sql = String.Format(sql, SqlIdLiteral(CannedItem.MPIPointID), CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return _DatabaseConnection.Scalar(sql)
    End Function

    ''' <summary>
    ''' Adds a link between a point and a canned job. Each call inserts a new row with a new
    ''' generator key.
    ''' </summary>
    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointCannedJobID, MPIPointID, CannedJobID) VALUES (NEXT VALUE FOR BOT_MPI_PointCannedJob_GEN, {0}, {1})", MPIPointID, SqlIdLiteral(CannedJob.CannedJobID)))
    End Sub

    ''' <summary>
    ''' Refuses to delete a point that is still in use. It counts the links to the point from groups
    ''' that are not deleted and whose templates are not deleted. It soft-deletes the point only
    ''' when that count is zero and returns True; otherwise it returns False and changes nothing.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim ret As Boolean = False
        Dim sql As String = String.Empty

        sql = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        sql &= " FROM            BOT_MPI_GroupPoint INNER JOIN"
        sql &= "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        sql &= "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        ' Links from deleted groups or templates are not counted. A point used only by a deleted
        ' template can therefore be deleted.
        sql &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

        Dim Count As Integer = _DatabaseConnection.Scalar(String.Format(sql, MPIPointID))

        If Count = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            ret = True
        End If

        Return ret
    End Function

    Public Overrides Sub UpdateInspectionPoint(ByVal Point As InspectionPointItem)
        ' An empty or missing CategoryID is written as an SQL NULL, and any other value as a
        ' quoted literal. Intervals are formatted unquoted.
        Dim sql As String = "UPDATE BOT_MPI_POINT SET Description = '{1}', MileInterval = {2}, MonthInterval = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        sql = String.Format(sql, SqlIdLiteral(Point.MPIPointID),
                            Parameter(Point.Description),
                            Point.MileInterval,
                            Point.MonthInterval,
                            If(String.IsNullOrEmpty(Point.CategoryID), "NULL", "'" & Parameter(Point.CategoryID) & "'"))

        _DatabaseConnection.Execute(sql)
    End Sub

    ''' <summary>
    ''' The new MPIPointID comes from BOT_MPI_Point_GEN and is returned through RETURNING.
    ''' Placeholder {0} does not appear in the SQL text.
    ''' </summary>
    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim sql As String = "INSERT INTO BOT_MPI_POINT  (MPIPointID, Description, MileInterval, MonthInterval, CategoryID ) "
        sql &= "  VALUES (NEXT VALUE FOR BOT_MPI_Point_GEN, '{1}',{2}, {3},{4} ) RETURNING MPIPointID "
        sql = String.Format(sql, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(String.IsNullOrEmpty(Point.CategoryID), "NULL", "'" & Parameter(Point.CategoryID) & "'"))

        Return _DatabaseConnection.Scalar(sql)
    End Function

    ''' <summary>
    ''' Does nothing when Customer is Nothing or its CustomerID is not numeric. The IsNumeric check
    ''' is what allows CUSTID to be placed in the WHERE clause without quotes. Customer.Address is
    ''' written to the Address1 column.
    ''' </summary>
    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        If Customer IsNot Nothing Then
            If IsNumeric(Customer.CustomerID) Then

                Dim sql As String = String.Empty
                sql &= "         UPDATE Customer "
                sql &= " 			SET FirstName = '{1}', LastName = '{2}', Email = '{3}', Company = '{4}', Address1 = '{5}', "
                sql &= "                  City = '{6}', State = '{7}', Zip = '{8}'   "
                sql &= " 		WHERE CUSTID = {0} "

                sql = String.Format(sql, Customer.CustomerID,
                                    Parameter(Customer.FirstName),
                                    Parameter(Customer.LastName),
                                    Parameter(Customer.Email),
                                    Parameter(Customer.Company),
                                    Parameter(Customer.Address),
                                    Parameter(Customer.City),
                                    Parameter(Customer.State),
                                    Parameter(Customer.Zip)
                                    )
                _DatabaseConnection.Execute(sql)

            End If
        End If
    End Sub

#End Region

#Region "Welcome Station"

    ''' <summary>
    ''' Lists the canned jobs chosen for the welcome station by joining the job list to ITEM. Jobs
    ''' with a blank description are left out.
    ''' </summary>
    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim sql As String = String.Empty
        sql &= "          SELECT        ITEM.ITEMID AS CannedJobID, ITEM.ITEM AS Name, ITEM.Description, ITEM.CATEGORY, ITEM.CATEGORY AS CategoryID"
        sql &= "          FROM            BOT_Kiosk_Joblist INNER JOIN "
        sql &= "          				ITEM  ON BOT_Kiosk_Joblist.CannedJobId = ITEM.ITEMID"
        sql &= "          WHERE COALESCE(ITEM.Description, '') <> ''"
        sql &= "          ORDER BY ITEM.ITEM, ITEM.Description "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function

    ''' <summary>
    ''' Removes every list row that points to this canned job, so a job added twice is removed
    ''' entirely.
    ''' </summary>
    Public Overrides Sub DeleteWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = {0}", SqlIdLiteral(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", SqlIdLiteral(Upsell.ID)))
    End Sub

    ''' <summary>
    ''' Returns all upsells sorted by title. The KEYVALUE column becomes the item's key.
    ''' </summary>
    Public Overrides Function GetWelcomeStationUpsells() As System.Collections.Generic.List(Of UpsellItem)
        Dim list As New List(Of UpsellItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")

        For Each dr As DataRow In dt.Rows
            Dim upsell As New UpsellItem(dr("ID"), dr("Title"), dr("Description"), dr("KEYVALUE"))
            list.Add(upsell)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Each call adds a list row, including when the job is already listed.
    ''' </summary>
    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (JobID, CannedJobID) VALUES (NEXT VALUE FOR BOT_Kiosk_Joblist_GEN, {0})", SqlIdLiteral(CannedJob.CannedJobID)))
    End Sub

    ''' <summary>
    ''' Title, Description and Key are all stored as quoted text. The ID comes from
    ''' BOT_KIOSK_UPSELL_JOBS_GEN.
    ''' </summary>
    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        Dim sql As String = String.Empty
        sql &= "INSERT INTO  BOT_Kiosk_Upsell_Jobs (ID, Title, Description, KeyValue)"
        sql &= " VALUES (NEXT VALUE FOR BOT_KIOSK_UPSELL_JOBS_GEN, '{0}', '{1}', '{2}')"
        sql = String.Format(sql, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))

        _DatabaseConnection.Execute(sql)
    End Sub

#End Region

#Region "Complete Inspection Dialog support"

    ''' <summary>
    ''' Loads the recorded results of a completed inspection, one item per detail row in SequenceNo
    ''' order. Text columns default to empty strings. A missing SequenceNo becomes 10000 and a
    ''' missing MPIPointID becomes -1. MonthInterval, MileInterval and Decision are converted with
    ''' CInt and have no null default.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim points As New List(Of InspectionPointItem)
        Dim sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim point As New InspectionPointItem
            point.MPIDetailID = CInt(dr("MPIDetailID"))
            point.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
            point.GroupName = Utilities.CheckDbNull(dr("GroupName"), String.Empty)
            point.MonthInterval = CInt(dr("MonthInterval"))
            point.MileInterval = CInt(dr("MileInterval"))
            point.Description = Utilities.CheckDbNull(dr("Description"), String.Empty)
            point.RecommendText = Utilities.CheckDbNull(dr("RecommendText"), String.Empty)
            point.Note = Utilities.CheckDbNull(dr("Note"), String.Empty)
            point.Decision = CInt(dr("Decision"))
            point.Sequence = CInt(Utilities.CheckDbNull(dr("SequenceNo"), 10000))
            point.MPIPointID = CInt(Utilities.CheckDbNull(dr("MPIPointID"), -1))
            points.Add(point)
        Next

        Return points
    End Function

    ''' <summary>
    ''' Fills the inspection only when exactly one header row matches. Otherwise the empty
    ''' InspectionItem is returned. The work order, customer, vehicle and technician are each loaded
    ''' through their own Get call, so one header causes up to four more lookups.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim inspection As New InspectionItem

        Dim sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            inspection.MPIID = MPIID
            inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(dr("RepairOrderID")))
            inspection.Customer = GetCustomer(New CustomerItem(dr("CustID")))
            inspection.Vehicle = GetVehicle(New VehicleItem(dr("VehicleID")))
            ' A header with no technician leaves Technician unset instead of calling GetEmployee.
            If Not IsDBNull(dr("TechnicianID")) Then
                inspection.Technician = GetEmployee(New EmployeeItem(dr("TechnicianID")))
            End If
            ' MPITypeID holds the ID of the template the inspection was made from, which is the
            ' MPIHeaderID used by the template methods.
            inspection.MPIHeaderID = dr("MPITypeID")
            inspection.Odometer = dr("Odometer")
            inspection.DateTimeStamp = dr("DateTimeStamp")
            inspection.OrderTotalBeforeInspection = Utilities.CheckDbNull(dr("OrderTotalBeforeInspection"), 0)
            inspection.Title = dr("ReportTitle")
            inspection.Status = dr("InspectionStatus")
            ' Start and end times stay Nothing when the columns are null, and a missing
            ' pre-inspection total becomes 0.
            inspection.StartDateTime = Utilities.CheckDbNull(dr("StartDateTime"), Nothing)
            inspection.EndDateTime = Utilities.CheckDbNull(dr("EndDateTime"), Nothing)
            inspection.OrderRevisionID = Utilities.CheckDbNull(dr("OrderRevisionID"), String.Empty)
        End If

        Return inspection
    End Function

#End Region

End Class
