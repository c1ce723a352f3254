' Provides Firebird-backed storage for inspection templates (header, groups, points, canned items
' and canned jobs), the welcome station's popular jobs and upsells, customer edits and completed
' inspections. Every method builds an SQL string with String.Format, passes text values through
' Parameter, and runs it through _DatabaseConnection: FillDataTable for reads, Execute for writes,
' and Scalar where an INSERT ... RETURNING or a COUNT yields one value. New keys come from a NEXT
' VALUE FOR generator inside the INSERT, so callers never supply IDs. Templates, groups, points
' and canned items are removed by setting IsDeleted = 1, while group-point links, point-job links
' and kiosk rows are removed with DELETE.
Imports System.Data.Odbc
Imports System.Web

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

#Region "Publish"

    ''' <summary>
    ''' Builds the flat row set for publishing a template, ordered by group sequence and then point
    ''' sequence within each group. Because of the LEFT JOIN to canned items, a point appears once
    ''' per canned item it has. A point with none appears once, with CannedItemType -1, empty title
    ''' and description, and 0 for both default flags. A soft-deleted canned item still yields a
    ''' row, but with blank title and description.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(ByVal MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty
        SQL += "  SELECT  '{0}' AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description,  "
        SQL += "                  BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval, coalesce(Category.Category, '') AS Category,  "
        SQL += "                  coalesce(BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, "
        SQL += "                  CASE WHEN BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE COALESCE(BOT_MPI_PointCannedItem.Title, '') END AS Title,"
        SQL += "                  CASE WHEN BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE COALESCE(BOT_MPI_PointCannedItem.Description, '') END AS CannedItemDescription,"
        SQL += "                  coalesce(BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, coalesce(BOT_MPI_PointCannedItem.IsDefaultRed, 0) As IsDefaultRed  "
        SQL += "           FROM BOT_MPI_Header INNER JOIN  "
        SQL += "                BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN  "
        SQL += "                BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN  "
        SQL += "                BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID LEFT OUTER JOIN  "
        SQL += "                BOT_MPI_PointCannedItem ON BOT_MPI_Point.MPIPointID = BOT_MPI_PointCannedItem.MPIPointID LEFT OUTER JOIN  "
        SQL += "                Category ON BOT_MPI_Point.CategoryID = Category.Category  "
        SQL += "           WHERE        (BOT_MPI_Group.IsDeleted = 0) AND BOT_MPI_Header.MPIHeaderID = '{1}'"
        SQL += "           ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo; "
        ' The shop phone fills {0} as a constant column, so every returned row carries it; the
        ' template ID fills {1} in the WHERE clause.
        SQL = String.Format(SQL, Parameter(GetShop.Phone), Parameter(MPIHeaderID))
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

#End Region

#Region "MPI Settings"
    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        ' Soft delete: only the header row is flagged, while its groups and points are left as
        ' they are.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Parameter(MPIHeaderID)))
    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (MPIHeaderID, ReportTitle) VALUES (NEXT VALUE FOR BOT_MPI_Header_GEN, '{0}') RETURNING  MPIHeaderID ; "
        ' RETURNING makes the INSERT produce the generated MPIHeaderID, which Scalar hands back
        ' and CInt converts to the caller's new key.
        Return CInt(_DatabaseConnection.Scalar(String.Format(SQL, Parameter(ReportTitle))))
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim ReturnList As New List(Of InspectionGroupItem)
        Dim SQL As String = String.Empty
        ' The RIGHT OUTER JOIN keeps groups that have no points, which then come back with NULL
        ' point columns. COALESCE turns their description into '', and the IsDeleted filter lets
        ' those rows through via COALESCE(..., 0).
        SQL += "                           SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, COALESCE(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL += "                                                    BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL += "                           FROM            BOT_MPI_Point INNER JOIN"
        SQL += "                                                    BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL += "                                                    BOT_MPI_Header INNER JOIN"
        SQL += "                                                    BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL += "                           WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL += "                           ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        ' Starts as an empty item, so its MPIGroupID differs from the first row's ID and the first
        ' row always opens a new group.
        Dim ilg As New InspectionGroupItem
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(MPIHeaderID)))
        For Each dr As DataRow In dt.Rows
            ' Rows are folded into groups by comparing against the previous group's ID, so all
            ' rows of one group must arrive next to each other. The ORDER BY on the group sequence
            ' and then the group ID is what keeps them together.
            If ilg.MPIGroupID <> dr("MPIGroupID").ToString Then
                ilg = New InspectionGroupItem(CInt(dr("MPIGroupID")), CStr(dr("GroupName")), CInt(dr("GroupSequence")))
                ReturnList.Add(ilg)
            End If
            ' An empty description marks a group with no points: the group is still added, but no
            ' point is attached. For example, rows (G5,P1), (G5,P2) and (G7, no point) produce G5
            ' with two points and G7 with none.
            If dr("Description") <> String.Empty Then
                ilg.Points.Add(New InspectionPointItem(CInt(dr("MPIPointID")), ilg.MPIGroupID, CStr(dr("Description")), CInt(dr("PointSequence"))))
            End If

        Next
        Return ReturnList

    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        ' Soft delete of the group only; the group-point link rows for it remain in
        ' BOT_MPI_GroupPoint.
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = '{0}'", Parameter(Group.MPIGroupID)))
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        ' Removes only the link between the point and this group; the point itself and its links
        ' to other groups stay.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'", Parameter(Point.MPIGroupID), Parameter(Point.MPIPointID)))
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_Group (MPIGroupID, MPIHeaderID, GroupName, SequenceNo)"
        SQL += " VALUES (NEXT VALUE FOR BOT_MPI_Group_GEN, '{0}', '{1}', {2})"
        SQL += " RETURNING MPIGroupID;"
        ' Group.Sequence goes into the SQL unquoted as a number; the new group ID comes back
        ' through RETURNING and is returned as a string.
        SQL = String.Format(SQL, Parameter(Group.MPIHeaderID), Parameter(Group.GroupName), Group.Sequence)
        Return CStr(_DatabaseConnection.Scalar(SQL))
    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupPointID, MPIGroupID, MPIPointID, SequenceNo)"
        SQL += " VALUES (NEXT VALUE FOR BOT_MPI_GroupPoint_GEN,  '{0}', '{1}', {2} )"
        ' Adds the link that puts an existing point into a group at the given sequence; the point
        ' must already exist in BOT_MPI_Point.
        SQL = String.Format(SQL, Parameter(Point.MPIGroupID), Parameter(Point.MPIPointID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = '{0}'"
        SQL = String.Format(SQL, Parameter(Group.MPIGroupID), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Moves a point between groups and/or resequences it: OldMPIGroupID finds the existing link
    ''' row, and Point.MPIGroupID is the group it ends up in.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = '{2}', SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'"
        ' Argument order matters: {0} is the old group, {1} the point, {2} the new group and {3}
        ' the sequence.
        SQL = String.Format(SQL, Parameter(OldMPIGroupID), Parameter(Point.MPIPointID), Parameter(Point.MPIGroupID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Parameter(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim ReturnList As New List(Of InspectionPointItem)
        ' Returns the live point library sorted by description; each item is filled with only its
        ' ID and description.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY Description")
        For Each Dr As DataRow In dt.Rows
            ReturnList.Add(New InspectionPointItem(CInt(Dr("MPIPointID")), CStr(Dr("Description"))))
        Next
        Return ReturnList
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        ' Soft delete keyed by the numeric canned item ID, which goes into the SQL unquoted.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

        Dim ReturnList As New List(Of InspectionCannedItem)
        ' Rows with IsDeleted = 1 are skipped, so soft-deleted canned items never reach the
        ' editor.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each dr As DataRow In dt.Rows
            Dim CannedItem As New InspectionCannedItem
            With CannedItem
                .MPIPointCannedItemID = CInt(dr("MPIPointCannedItemID"))
                .MPIPointID = CInt(dr("MPIPointID"))
                .Title = CStr(dr("Title"))
                .Description = CStr(dr("Description"))
                ' The stored integer is cast straight to the ItemType enum, so the column has to
                ' hold a value that the enum defines.
                .CannedItemtype = CType(dr("CannedItemtype"), InspectionCannedItem.ItemType)
                .IsDefaultRed = CBool(dr("IsDefaultRed"))
                .IsDefaultYellow = CBool(dr("IsDefaultYellow"))
            End With
            ReturnList.Add(CannedItem)
        Next
        Return ReturnList


    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT ITEM.ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        SQL += " FROM ITEM INNER JOIN"
        SQL += "      BOT_MPI_PointCannedJob ON ITEM.ITEMID =  BOT_MPI_PointCannedJob.CannedJobID "
        ' Only Labor items with a non-empty description are returned, so a link to any other item
        ' is silently left out of the list.
        SQL += " WHERE ITEM.ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> '' AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL += " ORDER BY Item.Item, Item.Description"

        SQL = String.Format(SQL, MPIPointID)
        ' The result goes through the same ParseCannedJobsDataTable used for the welcome-station
        ' jobs, which is why the column aliases match those names.
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim Point As New InspectionPointItem
        Dim SQL As String = String.Empty
        SQL += " SELECT BOT_MPI_Point.* "
        SQL += " FROM  BOT_MPI_Point "
        SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        ' If no live row matches, the freshly constructed item is returned with its default values
        ' rather than Nothing.
        For Each dr As DataRow In dt.Rows
            With Point
                .MPIPointID = CInt(dr("MPIPointID"))
                .Description = CStr(dr("Description"))
                .MonthInterval = CInt(dr("MonthInterval"))
                .MileInterval = CInt(dr("MileInterval"))
                ' Category and CategoryID are both taken from the CategoryID column, and a NULL
                ' becomes an empty string.
                .Category = CStr(CheckDbNull(dr("CategoryID"), String.Empty))
                .CategoryID = CStr(CheckDbNull(dr("CategoryID"), String.Empty))
            End With
        Next
        Return Point

    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointCannedItemID, MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL += " VALUES (NEXT VALUE FOR BOT_MPI_PointCannedItem_GEN, {0}, {1}, '{2}', '{3}', {4}, {5}, 0, CURRENT_TIMESTAMP)   RETURNING MPIPointCannedItemID; "

        ' CInt on a VB Boolean gives -1 for True and 0 for False, so the flag columns receive -1
        ' or 0; on reading, CBool turns any nonzero value back into True.
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' The point ID goes in unquoted as a number, while the canned job ID is quoted text.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointCannedJobID, MPIPointID, CannedJobID) VALUES (NEXT VALUE FOR BOT_MPI_PointCannedJob_GEN, {0}, '{1}')", MPIPointID, Parameter(CannedJob.CannedJobID)))
    End Sub


    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        'returns true if the delete was performed, false otherwise
        Dim ReturnType As Boolean = False
        Dim SQL As String = String.Empty
        ' Counts only the links in groups and templates that are not deleted. For example, a point
        ' linked only inside a deleted template counts 0, so it can still be removed.
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        SQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = CInt(_DatabaseConnection.Scalar(String.Format(SQL, MPIPointID)))

        ' A point still used by a live template is left untouched and the method returns False.
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            ReturnType = True
        End If
        Return ReturnType
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET Description = '{1}', MileInterval = {2}, MonthInterval = {3}, CategoryID = {4}   WHERE MPIPointID = '{0}'"
        ' An empty CategoryID becomes an unquoted NULL, and any other value is quoted; the
        ' intervals are written as bare numbers.
        SQL = String.Format(SQL, Parameter(Point.MPIPointID), Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  (MPIPointID, Description, MileInterval, MonthInterval, CategoryID ) "
        SQL += "  VALUES (NEXT VALUE FOR BOT_MPI_Point_GEN, '{1}',{2}, {3},{4} ) RETURNING MPIPointID "
        ' The generator supplies the new point's key, and RETURNING passes it back through Scalar.
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))
        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

#End Region

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        ' CUSTID is placed unquoted in the WHERE clause, so the update runs only for a numeric
        ' customer ID; otherwise the call does nothing.
        If Customer IsNot Nothing AndAlso IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL += "         UPDATE Customer "
            SQL += " 			SET FirstName = '{1}', LastName = '{2}', Email = '{3}', Company = '{4}', Address1 = '{5}', "
            SQL += "                  City = '{6}', State = '{7}', Zip = '{8}'   "
            SQL += " 		WHERE CUSTID = {0} "
            SQL = String.Format(SQL, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)

        Dim SQL As String = String.Empty
        ' Unlike the point canned-job query, this one does not filter on item type; the only rule
        ' is a non-empty description. CATEGORY fills both category columns.
        SQL += "          SELECT        ITEM.ITEMID AS CannedJobID, ITEM.ITEM AS Name, ITEM.Description, ITEM.CATEGORY, ITEM.CATEGORY AS CategoryID"
        SQL += "          FROM            BOT_Kiosk_Joblist INNER JOIN "
        SQL += "          				ITEM  ON BOT_Kiosk_Joblist.CannedJobId = ITEM.ITEMID"
        SQL += "          WHERE COALESCE(ITEM.Description, '') <> ''"
        SQL += "          ORDER BY ITEM.ITEM, ITEM.Description "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Deletes every kiosk list row for this canned job, so duplicate entries are all removed
        ' together.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{0}'", Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = '{0}'", Parameter(Upsell.ID)))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim ReturnList As New List(Of UpsellItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each dr As DataRow In dt.Rows
            ' Each upsell item is built from the row's ID, title, description and KEYVALUE
            ' columns, in that order.
            Dim UpsellItem As New UpsellItem(CStr(dr("ID")), CStr(dr("Title")), CStr(dr("Description")), CStr(dr("KEYVALUE")))
            ReturnList.Add(UpsellItem)
        Next
        Return ReturnList
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (JobID, CannedJobID) VALUES (NEXT VALUE FOR BOT_Kiosk_Joblist_GEN, '{0}')", Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        SQL += "INSERT INTO  BOT_Kiosk_Upsell_Jobs (ID, Title, Description, KeyValue)"
        SQL += " VALUES (NEXT VALUE FOR BOT_KIOSK_UPSELL_JOBS_GEN, '{0}', '{1}', '{2}')"
        ' The upsell's Key is written to the KeyValue column, which GetWelcomeStationUpsells reads
        ' back as KEYVALUE.
        SQL = String.Format(SQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)

        Dim ReturnList As New List(Of InspectionPointItem)
        ' Reads the recorded results of one performed inspection, which are a separate table from
        ' the template points.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim Point As New InspectionPointItem
            Point.MPIDetailID = CInt(dr("MPIDetailID"))
            Point.Category = CStr(CheckDbNull(dr("Category"), String.Empty))
            Point.GroupName = CStr(CheckDbNull(dr("GroupName"), String.Empty))
            Point.MonthInterval = CInt(dr("MonthInterval"))
            Point.MileInterval = CInt(dr("MileInterval"))
            Point.Description = CStr(CheckDbNull(dr("Description"), String.Empty))
            Point.RecommendText = CStr(CheckDbNull(dr("RecommendText"), String.Empty))
            Point.Note = CStr(CheckDbNull(dr("Note"), String.Empty))
            ' The stored decision number is cast directly to the PointDecision enum.
            Point.Decision = CType(dr("Decision"), InspectionPointItem.PointDecision)
            ' A NULL sequence becomes 10000 and a NULL point link becomes -1, so the rows still
            ' convert to integers.
            Point.Sequence = CInt(CheckDbNull(dr("SequenceNo"), 10000))
            Point.MPIPointID = CInt(CheckDbNull(dr("MPIPointID"), -1))
            ReturnList.Add(Point)
        Next

        Return ReturnList
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim ReturnItem As New InspectionItem
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Anything other than exactly one header row leaves the returned item empty, without even
        ' MPIID set.
        If DT.Rows.Count = 1 Then
            Dim DR As DataRow = DT.Rows(0)
            ReturnItem.MPIID = MPIID
            ' Work order, customer and vehicle are each loaded by a separate lookup call that
            ' starts from an item holding only its ID, so one header read triggers several more
            ' queries.
            ReturnItem.WorkOrder = GetWorkOrder(New WorkOrderItem(CStr(DR("RepairOrderID"))))
            ReturnItem.Customer = GetCustomer(New CustomerItem(CStr(DR("CustID"))))
            ReturnItem.Vehicle = GetVehicle(New VehicleItem(CStr(DR("VehicleID"))))
            ' The technician lookup is skipped when no technician is recorded, and Technician is
            ' then left unset.
            If Not IsDBNull(DR("TechnicianID")) Then ReturnItem.Technician = GetEmployee(New EmployeeItem(CStr(DR("TechnicianID"))))
            ' MPITypeID links this performed inspection to the template header it was run from.
            ReturnItem.MPIHeaderID = CStr(DR("MPITypeID"))
            ReturnItem.Odometer = CInt(DR("Odometer"))
            ReturnItem.DateTimeStamp = CDate(DR("DateTimeStamp"))
            ReturnItem.OrderTotalBeforeInspection = CDec(CheckDbNull(DR("OrderTotalBeforeInspection"), 0))
            ReturnItem.Title = CStr(DR("ReportTitle"))

            ReturnItem.Status = CStr(DR("InspectionStatus"))
            ' A NULL start or end time becomes Nothing, which CDate turns into the default Date
            ' value.
            ReturnItem.StartDateTime = CDate(CheckDbNull(DR("StartDateTime"), Nothing))
            ReturnItem.EndDateTime = CDate(CheckDbNull(DR("EndDateTime"), Nothing))
            ReturnItem.OrderRevisionID = CStr(CheckDbNull(DR("OrderRevisionID"), String.Empty))

        End If

        Return ReturnItem

    End Function

End Class
