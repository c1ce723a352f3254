' Implements the shop-management overrides for this backend by building SQL text and running it
' through the shared _DatabaseConnection, then turning the returned DataTables into item objects.
' Values are put into each statement with String.Format: text goes through Parameter, and numeric
' ids go through CInt first, so a non-numeric id throws before any SQL runs. Inspection templates
' form a tree stored in BOT_MPI_Header, BOT_MPI_Group, the BOT_MPI_GroupPoint link table and
' BOT_MPI_Point, with canned items and canned jobs attached to points. Headers, groups, points and
' canned items are hidden by setting IsDeleted = 1, while group-point links and canned-job links
' are removed with DELETE. Insert methods that return an id run the insert and then read back the
' largest id in that table, so those two calls must stay in that order.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports EvdaTo.AutomationWebReference

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

#Region "Appointments"

    'Counts the appointments present in the shop management system for each date from the start date on
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        ' One pair is added for each distinct date that has appointments. Dates with no
        ' appointments are left out of the list rather than given a count of zero.
        Dim AppointsList As New List(Of KeyValuePair(Of Date, Integer))

        Dim AppointsSql As String = String.Empty

        ' COUNT(Date) counts the rows in each date group. Because the grouping is on that same
        ' column, the result is the number of appointments on that date.
        AppointsSql &= " SELECT Appoints.DATE AS AppointmentDate, COUNT(Date) As AppointmentCount"
        AppointsSql &= " FROM Appoints"
        AppointsSql &= " WHERE Appoints.Date >= #{0}#"
        AppointsSql &= " GROUP BY Appoints.date"
        AppointsSql &= " ORDER BY Appoints.DATE ASC"
        ' Formatting with the invariant culture as yyyy-MM-dd keeps the literal between the #
        ' signs the same whatever the machine's locale is.
        AppointsSql = String.Format(AppointsSql, StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
        Dim AppointsTable As DataTable = _DatabaseConnection.FillDataTable(AppointsSql)
        For Each Row As DataRow In AppointsTable.Rows
            ' The rows arrive in ascending date order, so the list is already sorted by date.
            AppointsList.Add(New KeyValuePair(Of Date, Integer)(CDate(Row("AppointmentDate")), CInt(Row("AppointmentCount"))))
        Next
        Return AppointsList
    End Function

#End Region

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        ' No calendars are returned here, so callers always get an empty list.
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    'Updates the appointment to confirmed status
    Public Overrides Sub UpdateAppointmentToConfirmed(ByVal Appointment As AppointmentItem)
        ' The appointment id is wrapped in braces before being compared with row_GUID. Only
        ' appointments whose GUID text matches get Status 'C'.
        Dim Query As String = "UPDATE Appoints SET [Status] = 'C' WHERE row_GUID = '" & "{" & Parameter(Appointment.AppointmentID) & "}" & "'"
        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        ' The four file names are fixed values for this writer and do not depend on any database
        ' content.
        Dim Result As New ReportProFileNameItem
        With Result
            .Data = "DATAROW.BOT"
            .Est = "ESTROW.BOT"
            .Options = "OPTIONSROW.BOT"
            .Reports = "REPORTSROW.XML"
        End With
        Return Result
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        ' Both settings are empty strings, so nothing is read from the shop's configuration here.
        Return New DatabaseConnectionSettings(String.Empty, String.Empty)
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Result As New SignatureItem
        ' An empty WorkOrderID skips the query, and the caller gets a SignatureItem with its
        ' default values.
        If WorkOrder.WorkOrderID <> String.Empty Then
            Dim ImagesDT As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Parameter(WorkOrder.WorkOrderID) & "'")
            ' TOP 1 returns at most one row, so this test only fails when no signature is stored.
            ' In that case the result keeps its default values.
            If ImagesDT.Rows.Count = 1 Then
                Result.Signature = CStr(ImagesDT.Rows(0)("SignatureImage"))
                Result.DateTimeStamp = CDate(ImagesDT.Rows(0)("DateTimeStamp"))
            End If

        End If

        Return Result
    End Function

#Region "Coupons"

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Results As New List(Of CouponItem)
        Dim SQL As String = String.Empty

        ' DISTINCT collapses duplicate coupons that arise when several Due rows for the same
        ' customer and vehicle resolve to the same category.
        SQL &= " SELECT DISTINCT BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, Catagory.Descript AS CategoryDescription"
        ' The comma cross-joins the coupon and category pair with the RO and Due pair. The only
        ' link between the two pairs is the category match in the WHERE clause.
        SQL &= " FROM BOT_Report_Coupons INNER JOIN Catagory ON BOT_Report_Coupons.CategoryID = Catagory.CATAGORY, RO INNER JOIN Due ON (RO.CUST_NO = Due.CUST) AND (RO.VEH_NO = Due.VEH)"
        ' The last three characters of Due.Operation are dropped and the rest is compared with the
        ' category code, so an operation of ABC123 matches category ABC. A NULL or empty operation
        ' becomes 'n/a', which matches only a category whose code is literally that text.
        SQL &= " WHERE  IIF( Due.Operation IS NOT NULL AND Due.Operation <> '',   LEFT(Due.Operation, LEN(Due.Operation) - 3) , 'n/a' ) = Catagory.Catagory AND  RO.RO_NO = '{0}'"

        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            ' Every selected column is read with CStr, so a NULL in any of them raises an
            ' exception instead of producing an empty value.
            Results.Add(New CouponItem(CStr(R("CouponID")), CStr(R("CouponTitle")), CStr(R("CouponDescription")), CStr(R("CouponDisclaimer")), CStr(R("CategoryID")), CStr(R("CategoryDescription"))))
        Next
        Return Results
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Results As New List(Of CouponItem)
        Dim SQL As String = String.Empty

        ' The inner join drops any coupon whose CategoryID has no matching row in CATAGORY.
        SQL &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                          CATAGORY.Descript AS CategoryDescription"
        SQL &= " FROM            BOT_Report_Coupons INNER JOIN"
        SQL &= "                          CATAGORY ON BOT_Report_Coupons.CategoryId = CATAGORY.CATAGORY"

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            Results.Add(New CouponItem(CStr(R("CouponID")), CStr(R("CouponTitle")), CStr(R("CouponDescription")), CStr(R("CouponDisclaimer")), CStr(R("CategoryID")), CStr(R("CategoryDescription"))))
        Next
        Return Results
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        ' CInt runs before the statement is built, so a non-numeric CouponID throws without
        ' touching the table.
        Dim SQL As String = "DELETE FROM BOT_Report_Coupons WHERE CouponID = " & CInt(Coupon.CouponID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        ' INSERT ... SELECT with constant values adds exactly one row. CouponID is not supplied,
        ' so it is left for the table to assign.
        SQL &= "   SELECT '{0}', '{1}', '{2}', '{3}'"

        SQL = String.Format(SQL, Parameter(Coupon.Title), Parameter(Coupon.Description), Parameter(Coupon.Disclaimer), Parameter(Coupon.CategoryID))
        _DatabaseConnection.Execute(SQL)

    End Sub

#End Region

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = String.Empty

        ' The order type chooses the table: Estimate writes to ERO, RepairOrder to RO and Invoice
        ' to HRO. All three share the same column names.
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                SQL = "UPDATE ERO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.RepairOrder
                SQL = "UPDATE RO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.Invoice
                SQL = "UPDATE HRO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
        End Select

        ' Any other order type leaves SQL empty, so the method returns without running anything.
        If SQL <> String.Empty Then
            ' Placeholder 0 is the order id, 1 is OdometerIn written to MileageIn, and 2 is
            ' OdometerOut written to MILAGE.
            SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut)
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub

#Region "MultiPointInspections"

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Results As New List(Of InspectionItem)
        ' Soft-deleted templates are skipped, and the rest are sorted by title.
        Dim SQL As String = " SELECT MPIHeaderID, ReportTitle FROM BOT_MPI_Header WHERE IsDeleted = 0 ORDER BY ReportTitle"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            Dim Item As New InspectionItem
            Item.MPIHeaderID = CStr(R("MPIHeaderID"))
            Item.Title = CStr(R("ReportTitle"))
            Results.Add(Item)
        Next
        Return Results
    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty

        ' The shop phone is placed in the statement as a constant column, so every returned row
        ' carries the same value.
        SQL &= " SELECT        '{0}' AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description, BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval,  "
        SQL &= " 					IIF(CATAGORY.DESCRIPT IS NULL, '', CATAGORY.DESCRIPT) AS Category,"
        ' The IIF defaults fill the canned-item columns for points with no canned item: -1 for the
        ' type, empty strings for the text columns and False for both default flags. This lets
        ' consumers read the columns without NULL checks.
        SQL &= " 					IIF(BOT_MPI_PointCannedItem.CannedItemType IS NULL, -1, BOT_MPI_PointCannedItem.CannedItemType) AS CannedItemType,  						   "
        SQL &= " 					IIF(BOT_MPI_PointCannedItem.Title IS NULL, '', BOT_MPI_PointCannedItem.Title) AS Title, 						"
        SQL &= " 					IIF(BOT_MPI_PointCannedItem.Description IS NULL, '', BOT_MPI_PointCannedItem.Description) AS CannedItemDescription, "
        SQL &= " 					IIF(BOT_MPI_PointCannedItem.IsDefaultYellow IS NULL, False, BOT_MPI_PointCannedItem.IsDefaultYellow) AS IsDefaultYellow, "
        SQL &= " 					IIF(BOT_MPI_PointCannedItem.IsDefaultRed IS NULL, False, BOT_MPI_PointCannedItem.IsDefaultRed) AS IsDefaultRed	"
        ' Points are inner-joined through their group links, while canned items and categories
        ' come in through RIGHT JOINs. As a result, a point with three live canned items yields
        ' three rows, and a point with none or with no category still yields one row.
        SQL &= " FROM Catagory RIGHT JOIN (BOT_MPI_PointCannedItem RIGHT JOIN (BOT_MPI_Point INNER JOIN (BOT_MPI_GroupPoint INNER JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID) ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID) ON (BOT_MPI_PointCannedItem.MPIPointID = BOT_MPI_Point.MPIPointID AND BOT_MPI_PointCannedItem.IsDeleted = 0)) ON Catagory.CATAGORY = BOT_MPI_Point.CategoryID"
        ' Deleted canned items are left out in the join above, so a point whose canned items are
        ' all deleted still comes through, as a point with none does.
        SQL &= " WHERE        (BOT_MPI_Group.IsDeleted = 0) AND BOT_MPI_Header.MPIHeaderID = {1} "
        ' Rows come out in group order and then in point order within each group, which is the
        ' order the template is laid out in.
        SQL &= " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo "

        ' CInt turns the header id into a bare number in the WHERE clause. A non-numeric
        ' MPIHeaderID throws before any query is run.
        SQL = String.Format(SQL, Parameter(GetShop.Phone), CInt(MPIHeaderID))
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        ' The header is only flagged, so its groups and links stay in place.
        ' GetInspectionTemplates stops listing it, and DeleteInspectionPoint stops counting uses
        ' through it.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", CInt(MPIHeaderID)))
    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        _DatabaseConnection.Execute(String.Format(" INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') ", Parameter(ReportTitle)))
        ' The new template's id is taken as the largest MPIHeaderID present right after the
        ' insert.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIHeaderID) FROM BOT_MPI_Header")
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim Results As New List(Of InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, IIF(BOT_MPI_Point.Description IS NULL, '', BOT_MPI_Point.Description) AS Description, BOT_MPI_Point.MonthInterval, "
        SQL &= "                 BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        ' The RIGHT JOINs keep a group that has no point links, giving a row whose point columns
        ' are NULL.
        SQL &= " FROM BOT_MPI_Point RIGHT JOIN (BOT_MPI_GroupPoint RIGHT JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID) ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID"
        ' Missing point columns are treated as not deleted, so empty groups survive this filter
        ' instead of being dropped by the IsDeleted test.
        SQL &= " WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (IIF(BOT_MPI_Point.IsDeleted IS NULL, 0, BOT_MPI_Point.IsDeleted) = 0)"
        ' Ordering by MPIGroupID after SequenceNo keeps the rows of each group together even when
        ' two groups share a sequence number. The grouping loop below depends on this.
        SQL &= " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim Group As New InspectionGroupItem
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, CInt(MPIHeaderID)))
        For Each R As DataRow In DT.Rows
            'create the groups and load them with the point items
            If Group.MPIGroupID <> R("MPIGroupID").ToString Then
                Group = New InspectionGroupItem(CInt(R("MPIGroupID")), CStr(R("GroupName")), CInt(R("GroupSequence")))
                Results.Add(Group)
            End If
            ' An empty description marks the placeholder row of a group with no points. The IIF in
            ' the query turns its NULL into '', so the group is kept but no point is added.
            If R("Description") <> String.Empty Then
                Group.Points.Add(New InspectionPointItem(CInt(R("MPIPointID")), Group.MPIGroupID, CStr(R("Description")), CInt(R("PointSequence"))))
            End If
        Next
        Return Results
    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        ' This is a soft delete. The group's point links stay in BOT_MPI_GroupPoint but are no
        ' longer returned, because the readers filter on Group.IsDeleted.
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", CInt(Group.MPIGroupID)))
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        ' Only the link between this group and the point is removed. The point itself stays in
        ' BOT_MPI_Point and in any other groups that use it.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", CInt(Point.MPIGroupID), Point.MPIPointID))
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL &= " VALUES ({0}, '{1}', {2})"
        SQL = String.Format(SQL, CInt(Group.MPIHeaderID), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)
        ' The new group's id is read back as the largest MPIGroupID, and the Integer from Scalar
        ' is returned as a String.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIGroupID) FROM BOT_MPI_Group")
    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL &= " VALUES ({0}, {1}, {2} )"
        ' Linking a point to a group only adds a BOT_MPI_GroupPoint row. The point must already
        ' exist in BOT_MPI_Point.
        SQL = String.Format(SQL, CInt(Point.MPIGroupID), Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        ' Placeholder 0 is the group id used in the WHERE clause. Name and sequence are
        ' placeholders 1 and 2.
        SQL = String.Format(SQL, CInt(Group.MPIGroupID), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        ' The old group id finds the existing link, and the new group and sequence are written
        ' onto it, which is how a point is moved. For example, moving point 12 from group 3 to
        ' group 4 at sequence 2 updates the row where MPIGroupID = 3 and MPIPointID = 12 to 4 and
        ' 2.
        SQL = String.Format(SQL, CInt(OldMPIGroupID), Point.MPIPointID, CInt(Point.MPIGroupID), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        ' Only the title changes. The header id is converted with CInt and used only to select the
        ' row.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", CInt(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Results As New List(Of InspectionPointItem)
        ' Only live points are returned, sorted by description. Each item carries just its id and
        ' description.
        Dim DT As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each R As DataRow In DT.Rows
            Results.Add(New InspectionPointItem(CInt(R("MPIPointID")), CStr(R("Description"))))
        Next
        Return Results
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        ' The canned item is flagged rather than removed, so existing rows that refer to it keep
        ' their target.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub


    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' CannedJobID is converted to text and compared with the job id wrapped in braces. Only
        ' this point's link to that job is removed, and the labor operation itself is untouched.
        _DatabaseConnection.Execute("DELETE FROM BOT_MPI_PointCannedJob WHERE CSTR(CannedJobID) = '{" & Parameter(CannedJob.CannedJobID) & "}' AND MPIPointID =  " & MPIPointID)
    End Sub

    'Returns all inspection point canned items
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim Results As New List(Of InspectionCannedItem)
        ' The IsDeleted <> 1 filter hides canned items flagged by DeleteInspectionPointCannedItem.
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each R As DataRow In DT.Rows
            Dim Item As New InspectionCannedItem
            With Item
                .MPIPointCannedItemID = CInt(R("MPIPointCannedItemID"))
                .MPIPointID = CInt(R("MPIPointID"))
                .Title = CStr(R("Title"))
                .Description = CStr(R("Description"))
                ' Each column is cast directly, so a NULL in Title, Description or the flags
                ' raises an exception while the list is being built.
                .CannedItemtype = CInt(R("CannedItemtype"))
                .IsDefaultRed = CBool(R("IsDefaultRed"))
                .IsDefaultYellow = CBool(R("IsDefaultYellow"))
            End With
            Results.Add(Item)
        Next
        Return Results
    End Function

    'Returns the canned jobs related to a specific point
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim SQL As String = String.Empty

        SQL &= " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        ' The inner joins drop any linked job whose labor operation or category no longer exists.
        SQL &= " FROM BOT_MPI_PointCannedJob INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON BOT_MPI_PointCannedJob.CannedJobId = Labor_Op.row_GUID"
        ' Labor operations with an empty DESC_LINES are also excluded from the result.
        SQL &= " WHERE (((Labor_Op.DESC_LINES)<>'')) AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL &= " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"

        SQL = String.Format(SQL, MPIPointID)
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    'Returns the details of a specific checklist point
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        ' If no live point matches the id, the loop does not run and a default InspectionPointItem
        ' is returned.
        Dim Results As New InspectionPointItem
        Dim SQL As String = String.Empty
        ' The LEFT OUTER JOIN keeps points with no category, and IIF turns their missing category
        ' name into an empty string.
        SQL &= " SELECT BOT_MPI_Point.*, IIF(CATAGORY.Descript IS NULL, '', CATAGORY.Descript) AS Category"
        SQL &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL &= " 			 CATAGORY ON BOT_MPI_Point.CategoryID = CATAGORY.CATAGORY"
        SQL &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        For Each R As DataRow In DT.Rows
            With Results
                .MPIPointID = CInt(R("MPIPointID"))
                .Description = CStr(R("Description"))
                .MonthInterval = CInt(R("MonthInterval"))
                .MileInterval = CInt(R("MileInterval"))
                .Category = Utilities.CheckDbNull(R("Category"), String.Empty)
                ' CategoryID can be NULL because UpdateInspectionPoint and InsertInspectionPoint
                ' store NULL for an empty id. CheckDbNull maps it back to an empty string so the
                ' value survives a round trip.
                .CategoryID = Utilities.CheckDbNull(R("CategoryID"), String.Empty)
            End With
        Next
        Return Results
    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, NOW())  "

        ' CInt of a Boolean gives -1 for True and 0 for False, so those are the numbers written
        ' into the two flag columns. IsDeleted starts at 0 and the timestamp comes from NOW().
        SQL = String.Format(SQL,
                            CannedItem.MPIPointID,
                            CInt(CannedItem.CannedItemtype),
                            Parameter(CannedItem.Title),
                            Parameter(CannedItem.Description),
                            CInt(CannedItem.IsDefaultRed),
                            CInt(CannedItem.IsDefaultYellow))
        _DatabaseConnection.Execute(SQL)
        ' The new canned item's id is read back as the largest MPIPointCannedItemID after the
        ' insert.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIPointCannedItemID) FROM BOT_MPI_PointCannedItem")
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' The canned job id is stored as quoted text, linking the job to this point.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Parameter(CannedJob.CannedJobID)))
    End Sub

    'Checks for usage and then deletes
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Result As Boolean = False
        Dim SQL As String = String.Empty
        SQL &= " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL &= " FROM BOT_MPI_GroupPoint INNER JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        ' Only links in live groups of live templates are counted. A point that is used only by
        ' deleted groups or templates counts as unused.
        SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"


        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))

        ' A point still in use is left alone and the method returns False. Otherwise the point is
        ' soft-deleted and True is returned.
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If

        Return Result
    End Function


    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)

        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"

        ' An empty CategoryID is written as an unquoted NULL. Any other value is quoted, which
        ' clears or sets the point's category.
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3}, {4} ) "
        ' The point id is passed at index 0 but does not appear in the statement, so the table
        ' assigns the new point's id itself.
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'"))
        _DatabaseConnection.Execute(SQL)
        ' The id returned is the largest MPIPointID in the table right after the insert.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIPointID) FROM BOT_MPI_POINT")
    End Function

#End Region

End Class
