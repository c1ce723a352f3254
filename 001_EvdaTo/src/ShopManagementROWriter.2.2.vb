Imports System.Data.Common
Imports System.Data.Odbc


Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

    Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Result As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                ' VehicleID is checked numeric before being formatted into the query. The newest
                ' selection by DatePerformed wins.
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
                ' With no stored selection, Nothing is returned, and callers must handle that.
                If Data.Rows.Count = 1 Then
                    Result = New LubeStickerItem
                    ' AddDays and AddOdom are read without a DBNull check, so a NULL in either
                    ' throws. Viscosity and type fall back to defaults.
                    Result.Interval.AddDays = Data.Rows(0).Item("AddDays")
                    Result.Interval.AddOdometer = Data.Rows(0).Item("AddOdom")
                    Result.Viscosity = Utilities.CheckDbNull(Data.Rows(0).Item("OilViscosity"), "")
                    Result.Interval.Description = Utilities.CheckDbNull(Data.Rows(0).Item("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return Result
    End Function
    Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        ' Without a work order, a vehicle or a numeric vehicle ID, nothing is stored and no error
        ' is raised.
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    ' ODBC binds ? markers by position and ignores the parameter names. The Add
                    ' calls must stay in the same order as the column list.
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, NOW())"
                    Dim Command As OdbcCommand = New OdbcCommand(SQL)
                    Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Command)
                End If
            End If
        End If
    End Sub


    Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Result As New List(Of KeyValuePair(Of Date, Integer))
        Dim SQL As String = String.Empty


        ' COUNT(Date) counts rows with a non-NULL date in each grouped day.
        SQL += " SELECT Appoints.DATE AS AppointmentDate, COUNT(Date) As AppointmentCount"
        SQL += " FROM Appoints"
        ' Access date literal. The fixed yyyy-MM-dd format keeps it independent of the machine's
        ' culture, and it drops the time of StartDate. Days with no appointments are absent, not
        ' zero.
        SQL += " WHERE Appoints.Date >= #{0}#"
        SQL += " GROUP BY Appoints.date"
        SQL += " ORDER BY Appoints.DATE ASC"
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Result.Add(New KeyValuePair(Of Date, Integer)(Row("AppointmentDate"), Row("AppointmentCount")))
        Next

        Return Result
    End Function
    ''' <summary>
    ''' This writer offers no calendars, so an empty list is returned.
    ''' </summary>
    Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function
    Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        ' row_GUID is compared with the ID in braces, which is the text form Access uses for
        ' GUIDs.
        Dim SQL As String = "UPDATE Appoints SET [Status] = 'C' WHERE row_GUID = '{" + Utilities.Parameter(Appointment.AppointmentID) + "}'"
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim Result As New ReportProFileNameItem

        Result.Data = "DATAROW.BOT"
        Result.Est = "ESTROW.BOT"
        Result.Options = "OPTIONSROW.BOT"
        Result.Reports = "REPORTSROW.XML"


        Return Result
    End Function
    Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("", "")
    End Function


    Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Result As New SignatureItem

        ' An empty work-order ID returns an empty SignatureItem without querying. So does a
        ' missing signature row.
        If WorkOrder.WorkOrderID <> String.Empty Then
            Dim SigData As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" + Utilities.Parameter(WorkOrder.WorkOrderID) + "'")
            If SigData.Rows.Count = 1 Then
                Result.Signature = SigData.Rows(0).Item("SignatureImage")
                Result.DateTimeStamp = SigData.Rows(0).Item("DateTimeStamp")
            End If
        End If

        Return Result
    End Function
    Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Result As New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT DISTINCT BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, Catagory.Descript AS CategoryDescription"
        ' The comma makes a cross join of coupons with the RO/Due pair, and the WHERE clause ties
        ' them together. DISTINCT collapses repeats when several due items on the order share one
        ' category.
        SQL += " FROM BOT_Report_Coupons INNER JOIN Catagory ON BOT_Report_Coupons.CategoryID = Catagory.CATAGORY, RO INNER JOIN Due ON (RO.CUST_NO = Due.CUST) AND (RO.VEH_NO = Due.VEH)"
        ' The category code is the operation text minus its last three characters; a 7-character
        ' operation keeps its first 4. A NULL or empty operation maps to 'n/a', so it matches no
        ' category and skips LEN - 3 on an empty value.
        SQL += " WHERE  IIF( Due.Operation IS NOT NULL AND Due.Operation <> '',   LEFT(Due.Operation, LEN(Due.Operation) - 3) , 'n/a' ) = Catagory.Catagory AND  RO.RO_NO = '{0}'"
        SQL = String.Format(SQL, Utilities.Parameter(WorkOrder.WorkOrderID))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Result.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next

        Return Result
    End Function
    Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Result As New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL += "                          CATAGORY.Descript AS CategoryDescription"
        SQL += " FROM            BOT_Report_Coupons INNER JOIN"
        SQL += "                          CATAGORY ON BOT_Report_Coupons.CategoryId = CATAGORY.CATAGORY"
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Result.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next

        Return Result
    End Function
    Overrides Sub DeleteCoupon(Coupon As CouponItem)
        ' CLng throws on a non-numeric coupon ID before the delete runs.
        _DatabaseConnection.Execute("DELETE FROM BOT_Report_Coupons WHERE CouponID = " & CLng(Coupon.CouponID))
    End Sub
    Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        ' INSERT … SELECT with literal values adds exactly one row. CouponID is not listed, so the
        ' database assigns it.
        SQL += "   SELECT '{0}', '{1}', '{2}', '{3}'"
        SQL = String.Format(SQL, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Utilities.Parameter(Coupon.CategoryID))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = String.Empty
        ' Each order type is kept in its own table. Any other type leaves SQL empty and nothing is
        ' written.
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                SQL = "UPDATE ERO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.RepairOrder
                SQL = "UPDATE RO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.Invoice
                SQL = "UPDATE HRO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
        End Select
        If SQL <> String.Empty Then
            ' {1} OdometerIn fills MileageIn and {2} OdometerOut fills MILAGE. The odometer values
            ' are formatted in as numbers, unquoted.
            SQL = String.Format(SQL, Utilities.Parameter(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut)
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub
    Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Result As New List(Of InspectionItem)

        Dim SQL As String = " SELECT MPIHeaderID, ReportTitle FROM BOT_MPI_Header WHERE IsDeleted = 0 ORDER BY ReportTitle"
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = Row("MPIHeaderID")
            Inspection.Title = Row("ReportTitle")
            Result.Add(Inspection)
        Next

        Return Result
    End Function
    Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty
        ' The shop phone is placed as a constant column on every row. Each published row can then
        ' carry it without a separate lookup.
        SQL += " SELECT        '{0}' AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description, BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval,  "
        SQL += " 					IIF(CATAGORY.DESCRIPT IS NULL, '', CATAGORY.DESCRIPT) AS Category,"
        ' -1 marks a point that has no canned item, because real types come from the item row.
        SQL += " 					IIF(BOT_MPI_PointCannedItem.CannedItemType IS NULL, -1, BOT_MPI_PointCannedItem.CannedItemType) AS CannedItemType,  						   "
        SQL += " 					IIF(BOT_MPI_PointCannedItem.Title IS NULL, '', BOT_MPI_PointCannedItem.Title) AS Title, 						"
        SQL += " 					IIF(BOT_MPI_PointCannedItem.Description IS NULL, '', BOT_MPI_PointCannedItem.Description) AS CannedItemDescription, "
        SQL += " 					IIF(BOT_MPI_PointCannedItem.IsDefaultYellow IS NULL, False, BOT_MPI_PointCannedItem.IsDefaultYellow) AS IsDefaultYellow, "
        SQL += " 					IIF(BOT_MPI_PointCannedItem.IsDefaultRed IS NULL, False, BOT_MPI_PointCannedItem.IsDefaultRed) AS IsDefaultRed	"
        SQL += " FROM Catagory RIGHT JOIN (BOT_MPI_PointCannedItem RIGHT JOIN (BOT_MPI_Point INNER JOIN (BOT_MPI_GroupPoint INNER JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID) ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID) ON BOT_MPI_PointCannedItem.MPIPointID = BOT_MPI_Point.MPIPointID) ON Catagory.CATAGORY = BOT_MPI_Point.CategoryID"
        ' A point with no canned item comes through the RIGHT JOIN with NULL canned-item columns.
        ' Mapping the NULL IsDeleted to 0 keeps such points instead of filtering them out.
        SQL += " WHERE        (BOT_MPI_Group.IsDeleted = 0)  AND IIF ( BOT_MPI_PointCannedItem.IsDeleted IS NULL, 0,BOT_MPI_PointCannedItem.IsDeleted ) = 0 AND BOT_MPI_Header.MPIHeaderID = {1} "
        SQL += " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo "
        Dim Shop As ShopInfoItem = GetShop()
        ' CLng throws on a non-numeric header ID before any query runs. GetShop is called on every
        ' publish.
        SQL = String.Format(SQL, Utilities.Parameter(Shop.Phone), CLng(MPIHeaderID))

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return Data
    End Function
    ''' <summary>
    ''' Templates are only flagged deleted, and GetInspectionTemplates then hides them. Their groups
    ''' and points stay in place.
    ''' </summary>
    Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        Dim SQL As String = String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", CLng(MPIHeaderID))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim SQL As String = String.Format(" INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') ", Utilities.Parameter(ReportTitle))
        _DatabaseConnection.Execute(SQL)
        ' The new header's ID is taken as the highest ID in the table. This holds only if IDs
        ' increase and no other insert lands between these two statements.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIHeaderID) FROM BOT_MPI_Header")
    End Function
    Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim Result As New List(Of InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, IIF(BOT_MPI_Point.Description IS NULL, '', BOT_MPI_Point.Description) AS Description, BOT_MPI_Point.MonthInterval, "
        SQL += "                 BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL += " FROM BOT_MPI_Point RIGHT JOIN (BOT_MPI_GroupPoint RIGHT JOIN (BOT_MPI_Group INNER JOIN BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID) ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID) ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID"
        SQL += " WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (IIF(BOT_MPI_Point.IsDeleted IS NULL, 0, BOT_MPI_Point.IsDeleted) = 0)"
        SQL += " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo"
        Dim Group As New InspectionGroupItem
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, CLng(MPIHeaderID)))
        For Each Row As DataRow In Data.Rows
            ' Rows arrive ordered by group sequence, so all rows of one group are adjacent and a
            ' new group starts only when the ID changes. If two groups share a sequence number
            ' their rows can interleave, and the same group would then be added twice.
            If Group.MPIGroupID <> Row("MPIGroupID").ToString Then
                Group = New InspectionGroupItem(Row("MPIGroupID"), Row("GroupName"), Row("GroupSequence"))
                Result.Add(Group)
            End If
            ' The RIGHT JOINs also return a group that has no points, as one row with an empty
            ' description. Such a row creates the group but adds no point, so empty groups still
            ' appear in the result.
            If Row("Description") <> String.Empty Then
                Group.Points.Add(New InspectionPointItem(Row("MPIPointID"), Group.MPIGroupID, Row("Description"), Row("PointSequence")))
            End If
        Next

        Return Result
    End Function
    Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        ' Groups are also soft-deleted and are filtered by IsDeleted = 0 when read.
        Dim SQL As String = String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", CLng(Group.MPIGroupID))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        ' Unlike groups, a group-point link is removed outright. The point itself stays in
        ' BOT_MPI_Point.
        Dim SQL As String = String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", CLng(Point.MPIGroupID), CLng(Point.MPIPointID))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL += " VALUES ({0}, '{1}', {2})"
        SQL = String.Format(SQL, CLng(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), CLng(Group.Sequence))
        _DatabaseConnection.Execute(SQL)
        ' This uses the same highest-ID rule as the header insert. The ID is returned as a String
        ' to match the group item's ID type.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIGroupID) FROM BOT_MPI_Group")
    End Function
    Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL += " VALUES ({0}, {1}, {2} )"
        SQL = String.Format(SQL, CLng(Point.MPIGroupID), CLng(Point.MPIPointID), CLng(Point.Sequence))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        SQL = String.Format(SQL, CLng(Group.MPIGroupID), Utilities.Parameter(Group.GroupName), CLng(Group.Sequence))
        _DatabaseConnection.Execute(SQL)
    End Sub
    ''' <summary>
    ''' The existing link row is found by its old group ID, because Point.MPIGroupID may already
    ''' hold the group it is moving to. Both the group and the sequence are rewritten in one
    ''' statement.
    ''' </summary>
    Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        SQL = String.Format(SQL, CLng(OldMPIGroupID), CLng(Point.MPIPointID), CLng(Point.MPIGroupID), CLng(Point.Sequence))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        Dim SQL As String = String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", CLng(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Result As New List(Of InspectionPointItem)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each Row As DataRow In Data.Rows
            Result.Add(New InspectionPointItem(Row("MPIPointID"), Row("Description")))
        Next

        Return Result
    End Function
    Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        Dim SQL As String = String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CLng(CannedItem.MPIPointCannedItemID))
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' CSTR of a GUID column gives the braced text form, so the ID is wrapped in braces to
        ' compare as text. It is also limited to this point's link, so the same job stays linked
        ' to other points.
        Dim SQL As String = "DELETE FROM BOT_MPI_PointCannedJob WHERE CSTR(CannedJobID) = '" + "{" + Utilities.Parameter(CannedJob.CannedJobID) + "}' AND MPIPointID =  " & MPIPointID
        _DatabaseConnection.Execute(SQL)
    End Sub
    Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim Result As New List(Of InspectionCannedItem)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each Row As DataRow In Data.Rows
            Result.Add(New InspectionCannedItem With {
                       .MPIPointCannedItemID = Row("MPIPointCannedItemID"),
                       .MPIPointID = Row("MPIPointID"),
                       .Title = Row("Title"),
                       .Description = Row("Description"),
                       .CannedItemtype = Row("CannedItemtype"),
                       .IsDefaultRed = Row("IsDefaultRed"),
                       .IsDefaultYellow = Row("IsDefaultYellow")})
        Next

        Return Result
    End Function
    Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL += " FROM BOT_MPI_PointCannedJob INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON BOT_MPI_PointCannedJob.CannedJobId = Labor_Op.row_GUID"
        ' Labor operations with empty description lines are left out even when linked to the
        ' point.
        SQL += " WHERE (((Labor_Op.DESC_LINES)<>'')) AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL += " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"
        SQL = String.Format(SQL, MPIPointID)
        Dim Result As List(Of CannedJobItem) = ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
        Return Result
    End Function
    Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim Result As New InspectionPointItem()

        Dim SQL As String = String.Empty
        SQL += " SELECT BOT_MPI_Point.*, IIF(CATAGORY.Descript IS NULL, '', CATAGORY.Descript) AS Category"
        SQL += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL += " 			 CATAGORY ON BOT_MPI_Point.CategoryID = CATAGORY.CATAGORY"
        SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        ' At most one row is expected for the ID. With none, the returned item keeps its default
        ' values.
        For Each Row As DataRow In Data.Rows
            With Result
                .MPIPointID = Row("MPIPointID")
                .Description = Row("Description")
                .MonthInterval = Row("MonthInterval")
                .MileInterval = Row("MileInterval")
                ' Category and CategoryID default to empty when the point has no category.
                .Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            End With
        Next

        Return Result
    End Function
    Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, NOW())  "
        ' CInt of a VB Boolean gives -1 for True and 0 for False. For example, IsDefaultRed = True
        ' is written as -1, which is the Access Yes/No true value.
        SQL = String.Format(SQL, CLng(CannedItem.MPIPointID), CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        _DatabaseConnection.Execute(SQL)
        ' This uses the same highest-ID rule. The Integer return converts whatever Scalar yields,
        ' so an empty table (NULL) would fail here.
        Return _DatabaseConnection.Scalar("SELECT MAX(MPIPointCannedItemID) FROM BOT_MPI_PointCannedItem")
    End Function
    Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        Dim SQL As String = String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Utilities.Parameter(CannedJob.CannedJobID))
        _DatabaseConnection.Execute(SQL)
    End Sub
End Class
