' Reads and writes shop data for this back end by building SQL text with String.Format and running
' it through _DatabaseConnection: FillDataTable for reads, Scalar for inserts that must return the
' new identity, and Execute or ExecuteAsync for other writes. The three GetWorkOrders overloads
' differ only in their filters and all pass their table to ParseWorkOrdersDataTable, which turns
' each row into a WorkOrderItem with an optional customer and vehicle. Inspection templates are
' built as a chain. A header comes first, then groups that carry the header ID, then points linked
' to groups through group-point rows, so the ID returned by one insert is an input to the next.
' Every method that writes to the database calls SetAuthentication before it builds its statement.
' ID values pass through SqlInteger before they are placed in SQL text.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Linq
Imports EvdaTo.Extensions

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    ''' <summary>
    ''' Returns one item per non-deleted template header, sorted by title, with two counts from
    ''' correlated subqueries. Groups are counted only when not deleted. Points are counted through
    ''' the group-point links, skipping deleted groups and deleted points. DISTINCT makes a point
    ''' linked to two groups of the same header count once. Example: groups A and B where B is
    ''' deleted, and A links points 1 and 2 where point 2 is deleted, give TotalGroups 1 and
    ''' TotalPoints 1.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Results As New List(Of InspectionItem)
        Dim SQL As String = String.Empty


        SQL &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL &= "                  				(SELECT COUNT(DISTINCT BOT_MPI_Group.MPIGroupID)"
        SQL &= "                  				FROM BOT_MPI_Group"
        SQL &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL &= "                  				) AS TotalGroups,"
        SQL &= "                  				(SELECT COUNT(DISTINCT BOT_MPI_Point.MPIPointID)"
        SQL &= "                  				FROM BOT_MPI_Group INNER JOIN"
        SQL &= "                  						BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                                               BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID "
        SQL &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL &= "                  				) AS TotalPoints"
        SQL &= "                      FROM            BOT_MPI_Header t"
        SQL &= "                      WHERE        (t.IsDeleted = 0) "
        SQL &= "                      ORDER BY t.ReportTitle"


        Dim Temp As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Temp.Rows
            Dim InspectionItem As New InspectionItem

            InspectionItem.MPIHeaderID = CStr(Row("MPIHeaderID"))
            InspectionItem.Title = CStr(Row("ReportTitle"))
            ' COUNT yields 0 rather than NULL for a header with no groups or points, so these CInt
            ' calls always receive a number.
            InspectionItem.GroupCount = CInt(Row("TotalGroups"))
            InspectionItem.PointCount = CInt(Row("TotalPoints"))

            Results.Add(InspectionItem)
        Next

        Return Results
    End Function

    ''' <summary>
    ''' Fixed settings with no database access; only the IP address depends on the machine this runs
    ''' on.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim Results As New MobileConfigItem
        Results.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
        Results.Port = "10199"
        Results.IsConnectRequired = True
        Results.IsConfigOnDatabaseHostRequired = True

        Return Results
    End Function

    ''' <summary>
    ''' Constant file names for this back end; nothing is looked up.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim Results As New ReportProFileNameItem()
        Results.Data = "DATATM.BOT"
        Results.Est = "ESTTM.BOT"
        Results.Options = "OPTIONSTM.BOT"
        Results.Reports = "REPORTSTM.XML"
        Return Results
    End Function

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim Results As List(Of CannedJobItem)
        Return Results
    End Function

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim Results As List(Of UpsellItem)
        Return Results
    End Function

    ''' <summary>
    ''' Combines open orders from WINVOICE, tagged 'Repair Order' and limited to Deleted = 0, with
    ''' history rows from HINVOICE, tagged 'Invoice'. Both sides are restricted to the current
    ''' location and this customer. The LEFT joins keep orders that have no matching customer or
    ''' vehicle row, and ISNULL turns the missing vehicle text into ''. OrderTotal is the sum of the
    ''' six tax and amount columns. A row passes the KEYMOD filter only when its trimmed value is
    ''' blank or 'NA'. UNION ALL keeps both sides without removing duplicates, and there is no ORDER
    ''' BY.
    ''' </summary>
    Public Overrides Function GetWorkOrders(ByVal Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID,   WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM WINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0} AND WINVOICE.CUCD = {1}"
        SQL &= " 	  UNION ALL"
        SQL &= "       SELECT HINVOICE.Invoice AS OrderID, HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM HINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND HINVOICE.CUCD = {1}"

        ' The same {0} and {1} values fill both halves of the UNION. SqlInteger makes a
        ' non-numeric CustomerID throw before any query runs.
        SQL = String.Format(SQL, GetLocationID(), SqlInteger(Customer.CustomerID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(Results)
    End Function

    ''' <summary>
    ''' Matches a customer name containing the text, or an invoice number equal to the text once
    ''' cast to nvarchar. Example: "1042" returns invoice 1042 plus any order whose customer name
    ''' contains 1042. Both halves of the UNION use the same filter.
    ''' </summary>
    Public Overrides Function GetWorkOrders(ByVal SearchText As String) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= "       SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID,   WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM WINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE Deleted = 0   AND TRIM(KEYMOD) IN ('', 'NA') AND WINVOICE.SITENO = {0}   AND (Customer.Name  LIKE '%{1}%'  OR  CAST(WINVOICE.Invoice AS nvarchar(50)) = '{1}'  )"
        SQL &= " 	  UNION ALL"
        SQL &= "       SELECT HINVOICE.Invoice AS OrderID,HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM HINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        SQL &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND (Customer.Name  LIKE '%{1}%'  OR  CAST(HINVOICE.Invoice AS nvarchar(50)) = '{1}'  )"

        ' {1} appears four times in the template, and String.Format fills every occurrence with
        ' the same processed search text.
        SQL = String.Format(SQL, GetLocationID(), Utilities.Parameter(SearchText))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(Results)
    End Function

    ''' <summary>
    ''' Only HINVOICE is queried here, so open repair orders in WINVOICE never appear in a date
    ''' search.
    ''' </summary>
    Public Overrides Function GetWorkOrders(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= "       SELECT HINVOICE.Invoice AS OrderID,HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,"
        SQL &= "       		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,"
        SQL &= "       		COALESCE(INMILES, 0)  AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes,  "
        SQL &= "       		HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE  AS OrderTotal"
        SQL &= "       FROM HINVOICE LEFT OUTER JOIN"
        SQL &= "         CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN"
        SQL &= "         VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO"
        ' The date range runs from StartDate at 00:00 up to, but not including, midnight after
        ' EndDate. Any time part of the Date arguments is dropped.
        SQL &= "       WHERE   TRIM(KEYMOD) IN ('', 'NA') AND HINVOICE.SITENO = {0}  AND ( HINVOICE.INVDate >= '{1} 0:0' AND HINVOICE.INVDate < '{2} 0:0'   )"

        ' The fixed yyyy-MM-dd pattern keeps the literal in year-month-day order whatever the
        ' current culture. Adding one day to EndDate makes the end of the range exclusive.
        ' Example: StartDate and EndDate on the same day give a window of exactly that one day.
        SQL = String.Format(SQL, GetLocationID(), StartDate.ToString("yyyy-MM-dd"), EndDate.Date.AddDays(1).ToString("yyyy-MM-dd"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(Results)
    End Function

    ''' <summary>
    ''' Relies on the column aliases shared by all three GetWorkOrders queries; a renamed alias
    ''' would fail here at run time.
    ''' </summary>
    Private Function ParseWorkOrdersDataTable(ByVal Results As DataTable) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)
        For Each Result As DataRow In Results.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = CStr(Result("OrderID"))
            WorkOrder.LocationID = CStr(Result("OrderLocationID"))
            WorkOrder.WorkOrderNumber = CStr(Result("OrderNumber"))
            ' The queries wrap odometer values in COALESCE(…, 0), so these conversions never see
            ' DBNull.
            WorkOrder.OdometerIn = CInt(Result("OdometerIn"))
            WorkOrder.OdometerOut = CInt(Result("OdometerOut"))
            WorkOrder.OrderDate = CDate(Result("OrderDate"))

            ' The queries shown only produce 'Repair Order' and 'Invoice'. Any other value leaves
            ' WorkOrderType at its default.
            Select Case Result("OrderType")
                Case "Estimate"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' A customer is attached only when the ID is present and positive. Otherwise
            ' WorkOrder.Customer keeps whatever value a new WorkOrderItem starts with.
            ' CustomerName can still be NULL after the LEFT join, hence the CheckDbNull fallback
            ' to an empty string.
            If (Not IsDBNull(Result("CustomerID")) AndAlso Result("CustomerID") > 0) Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = CStr(Result("CustomerID"))
                Customer.LocationID = CStr(Result("CustomerLocationID"))
                Customer.FullName = CStr(Utilities.CheckDbNull(Result("CustomerName"), String.Empty))
                WorkOrder.Customer = Customer
            End If

            ' The same rule applies to vehicles: a NULL or non-positive VehicleID leaves Vehicle
            ' unset, while a present ID with missing vehicle details gets empty strings.
            If (Not IsDBNull(Result("VehicleID")) AndAlso Result("VehicleID") > 0) Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = CStr(Result("VehicleID"))
                Vehicle.LocationID = CStr(Result("VehicleLocationID"))
                Vehicle.Year = CStr(Utilities.CheckDbNull(Result("VehicleYear"), String.Empty))
                Vehicle.Make = CStr(Utilities.CheckDbNull(Result("VehicleMake"), String.Empty))
                Vehicle.Model = CStr(Utilities.CheckDbNull(Result("VehicleModel"), String.Empty))
                WorkOrder.Vehicle = Vehicle
            End If

            WorkOrders.Add(WorkOrder)
        Next

        Return WorkOrders
    End Function

    ''' <summary>
    ''' Looks up the stored signature by order number and location. When no row exists, an empty
    ''' SignatureItem is returned instead of Nothing.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(ByVal WorkOrder As WorkOrderItem) As SignatureItem
        Dim Result As New SignatureItem

        Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID = {0} AND RepairOrderLocationID = {1}"
        SQL = String.Format(SQL, SqlInteger(WorkOrder.WorkOrderID), SqlInteger(WorkOrder.LocationID))

        Dim Signature As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' TOP 1 caps the result at one row, so this test means a signature was found.
        If (Signature.Rows.Count = 1) Then
            Result.Signature = CStr(Signature.Rows(0)("SignatureImage"))
            Result.DateTimeStamp = CDate(Signature.Rows(0)("DateTimeStamp"))
        End If
        Return Result
    End Function

    ''' <summary>
    ''' All four values, CategoryID included, are written as quoted text literals.
    ''' </summary>
    Public Overrides Sub InsertCoupon(ByVal Coupon As CouponItem)
        SetAuthentication()
        Dim SQL As String = String.Empty

        SQL &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL &= "   SELECT '{0}', '{1}', '{2}', '{3}'"


        SQL = String.Format(SQL, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Utilities.Parameter(Coupon.CategoryID))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(ByVal Point As InspectionPointItem, ByVal Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Function InsertInspectionPoint(ByVal Point As InspectionPointItem) As Integer
        SetAuthentication()
        ' An empty CategoryID is stored as SQL NULL; any other value is written quoted.
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", "'" + Utilities.Parameter(Point.CategoryID) + "'")

        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) "
        SQL &= "VALUES ('{1}',{2}, {3}, {4} ) "
        ' The trailing SELECT @@identity makes Scalar return the new point's ID, which CInt
        ' converts for the caller.
        SQL &= "SELECT @@identity "
        SQL = String.Format(SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

    ''' <summary>
    ''' Adds a canned item to a point and returns its new ID. IsDeleted is written as 0 and the
    ''' timestamp comes from the server clock.
    ''' </summary>
    Public Overrides Function InsertInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem) As Integer
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate()) "
        SQL &= " SELECT @@identity  "
        ' In VB, CInt(True) is -1, so Math.Abs maps True to 1 and False to 0 for the two default
        ' flag columns. The item type is stored as its integer value.
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), Math.Abs(CInt(CannedItem.IsDefaultRed)), Math.Abs(CInt(CannedItem.IsDefaultYellow)))

        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

    ''' <summary>
    ''' The canned job ID is converted to a string and written as a quoted text literal, while
    ''' MPIPointID goes in as a bare number.
    ''' </summary>
    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        SetAuthentication()
        Dim SQL As String = String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Utilities.Parameter(Convert.ToString(CannedJob.CannedJobID)))
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' The returned header ID is the value later placed in InspectionGroupItem.MPIHeaderID when
    ''' groups are added to this template.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplate(ByVal ReportTitle As String) As Integer
        SetAuthentication()
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT @@identity as MPIHeaderID "
        SQL = String.Format(SQL, Utilities.Parameter(ReportTitle))

        Return CInt(_DatabaseConnection.Scalar(SQL))
    End Function

    ''' <summary>
    ''' Returns the new group ID as text, matching the string-typed MPIGroupID used by the group and
    ''' point items. Callers feed that value back through SqlInteger.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(ByVal Group As InspectionGroupItem) As String
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL &= " VALUES ({0}, '{1}', {2}) "
        SQL &= " SELECT  @@identity "
        SQL = String.Format(SQL, SqlInteger(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), Group.Sequence)

        Return CStr(_DatabaseConnection.Scalar(SQL))
    End Function

    ''' <summary>
    ''' Only links a point to a group. Both must already exist, for example from
    ''' InsertInspectionPoint and InsertInspectionTemplateGroup.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL &= " VALUES ({0}, {1}, {2} )"
        SQL = String.Format(SQL, SqlInteger(Point.MPIGroupID), SqlInteger(Point.MPIPointID), Point.Sequence)

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Appends the URL on a new line (CR LF) to the comments of the open WINVOICE order tied to
    ''' mobile inspection MPIID through its RepairOrderId and LocationID. COALESCE makes NULL
    ''' comments start with the line break followed by the URL. Orders held only in HINVOICE are not
    ''' touched.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean
        SetAuthentication()
        Dim SQL As String = String.Empty

        SQL &= "           UPDATE WINVOICE "
        SQL &= "           SET COMMENTS = COALESCE(COMMENTS, '') + CHAR(13) + CHAR(10) + '{1}' "
        SQL &= "           FROM WINVOICE INNER JOIN"
        SQL &= "           			BOT_Mobile_MPI_Header ON WINVOICE.INVOICE = BOT_Mobile_MPI_Header.RepairOrderId  AND WINVOICE.SITENO = BOT_Mobile_MPI_Header.LocationID"
        SQL &= "           WHERE TRIM(KEYMOD) IN ('', 'NA') AND BOT_Mobile_MPI_Header.MPIID = {0}"


        SQL = String.Format(SQL, MPIID, Utilities.Parameter(URL))

        _DatabaseConnection.Execute(SQL)
        ' True is returned once Execute completes, whether or not any row matched.
        Return True
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        Return
    End Sub

    ''' <summary>
    ''' Key is converted with Convert.ToString, so it is stored in its text form.
    ''' </summary>
    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        SetAuthentication()
        Dim SQL As String = String.Empty

        SQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL &= " VALUES ('{0}', '{1}', '{2}')"

        SQL = String.Format(SQL, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Convert.ToString(Upsell.Key)))

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Returns a new feature-set object on each call.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetTireMaster
    End Function

    Public Overrides Sub PerformPostInstallSteps(ByVal InstallationInfo As InstallationInfoItem)
    End Sub

    Public Overrides Sub UpdateAppointmentToConfirmed(ByVal Appointment As AppointmentItem)
        Return
    End Sub

    Public Overrides Sub UpdateCustomer(ByVal Customer As CustomerItem)
        ' These guards return before any database work when there is no customer or when the ID is
        ' not numeric. That means SqlInteger is never reached with a bad CustomerID.
        If (Customer Is Nothing) Then Return
        If Not (IsNumeric(Customer.CustomerID)) Then Return

        SetAuthentication()
        Dim SQL As String = String.Empty


        SQL &= "         UPDATE Customer "
        SQL &= " 			SET  NAME = '{2}',  ADDRESS1 = '{3}', "
        SQL &= "                  City = '{4}', [State] = '{5}', Zip = '{6}'   "
        SQL &= " 		WHERE CUCD = {0} AND SITENO = {1} "

        ' The customer row is matched on both number and location (CUCD and SITENO).
        SQL = String.Format(SQL, SqlInteger(Customer.CustomerID), SqlInteger(Customer.LocationID), Utilities.Parameter(Customer.FullName), Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))
        _DatabaseConnection.Execute(SQL)

        ' The email goes into CNumber of this customer's contact rows flagged EFlag = 1. If there
        ' is no such row, nothing changes and no contact row is created.
        SQL = String.Empty
        SQL &= " UPDATE CustContact"
        SQL &= " 	SET CNumber = '{2}'"
        SQL &= " WHERE CUCD = {0} AND CUCD_S = {1} AND EFlag = 1"
        SQL = String.Format(SQL, SqlInteger(Customer.CustomerID), SqlInteger(Customer.LocationID), Utilities.Parameter(Customer.Email))
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateInspectionDetail(ByVal Point As InspectionPointItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"

        ' Decision is stored as its integer value, while both text fields are written quoted.
        SQL = String.Format(SQL, SqlInteger(Point.MPIDetailID), CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionHeader(ByVal Inspection As InspectionItem)
        SetAuthentication()
        ' Status is written as its Convert.ToString text, not as a number.
        Dim SQL As String = String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", SqlInteger(Inspection.MPIID), Utilities.Parameter(Convert.ToString(Inspection.Status)))
        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionPoint(ByVal Point As InspectionPointItem)
        SetAuthentication()
        ' This uses the same CategoryID rule as InsertInspectionPoint: empty becomes NULL,
        ' anything else is written quoted.
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", String.Concat("'", Utilities.Parameter(Point.CategoryID), "'"))

        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   " &
            "WHERE MPIPointID = {0}"
        SQL = String.Format(SQL, SqlInteger(Point.MPIPointID), Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(ByVal Inspection As InspectionItem)
        SetAuthentication()
        Dim SQL As String = String.Format("UPDATE  BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", _
            SqlInteger(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        ' Renames a group and sets its sequence, matched by group ID.
        SQL &= " UPDATE  BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"

        SQL = String.Format(SQL, SqlInteger(Group.MPIGroupID), Utilities.Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub
    ''' <summary>
    ''' Finds the link by the old group and the point, then moves it to Point.MPIGroupID with the
    ''' new sequence. Passing the current group as OldMPIGroupID changes only the sequence.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem, ByVal OldMPIGroupID As String)
        SetAuthentication()
        Dim SQL As String = " UPDATE  BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        SQL = String.Format(SQL, SqlInteger(OldMPIGroupID), SqlInteger(Point.MPIPointID), SqlInteger(Point.MPIGroupID), Point.Sequence)

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' An order may be in either the open WINVOICE table or the history HINVOICE table, so both are
    ''' updated. The statement for the table without a matching row changes nothing. Each statement
    ''' is prefixed with GetStoreConnectionSQL.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(ByVal WorkOrder As WorkOrderItem)
        SetAuthentication()

        _DatabaseConnection.Execute(GetStoreConnectionSQL & String.Format(" UPDATE WINVOICE SET INMILES = {2}, OUTMILES = {3} WHERE INVOICE = {0} AND SITENO = {1} ", SqlInteger(WorkOrder.WorkOrderID), SqlInteger(WorkOrder.LocationID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
        _DatabaseConnection.Execute(GetStoreConnectionSQL & String.Format(" UPDATE HINVOICE SET INMILES = {2}, OUTMILES = {3} WHERE INVOICE = {0} AND SITENO = {1} ", SqlInteger(WorkOrder.WorkOrderID), SqlInteger(WorkOrder.LocationID), WorkOrder.OdometerIn, WorkOrder.OdometerOut))
    End Sub

    ''' <summary>
    ''' Converts an ID to Long with invariant culture, so the value placed in SQL text is a plain
    ''' integer. Non-numeric text throws FormatException, values beyond the Long range throw
    ''' OverflowException, and Nothing becomes 0.
    ''' </summary>
    Private Shared Function SqlInteger(ByVal Value As Object) As Long
        Return Convert.ToInt64(Value, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

End Class
