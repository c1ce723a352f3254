' Reads and writes one location's shop data through _DatabaseConnection: review summaries and
' details, a text-message queue, cloud-print rows and work-order line items, with every query
' filtered by GetLocationID. Most methods build SQL with String.Format placeholders. The
' review-detail and queue insert and update methods use positional ODBC parameters instead.
' Results come back as DataTables and are copied row by row into item objects that are returned as
' lists. InsertTextMessageQueueReviewRequests feeds InsertTextMessageQueueItem,
' GetTextMessageQueueItems returns the rows still unsent and undeleted, and
' UpdateTextMessageQueueItem changes their flags. PerformPhoneHomeWeekly aggregates inspection
' totals and sends them out as an HTTP query string.
Imports System.Data.Odbc

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

    ''' <summary>
    ''' Compares each completed order's total before inspection with its final taxable plus
    ''' non-taxable total, for orders in state 90 at this location. It also averages completed
    ''' orders from the two years before the earliest header timestamp against those created after
    ''' it.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeWeekly()

        Dim SQL As String = String.Empty
        ' {0} is the only placeholder and is filled from GetLocationID by String.Format further
        ' down, so any literal brace added to this SQL must be doubled or the format call throws.
        SQL &= " DECLARE @LocationID int = {0} "
        ' No LocationID filter here, so the split date is the earliest header timestamp across
        ' every location in the table, not just this one.
        SQL &= "  Declare @StartDate datetime =  (Select MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)"
        ' Only orders with a positive final total are averaged, so zero-value orders do not drag
        ' the figure down: totals of 100, 0 and 300 average 200 rather than 133.33.
        SQL &= "  DECLARE @AverageBeforeStartDate money = (SELECT AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) FROM srHeader WHERE srHeader.LocationID = @LocationID AND (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) > 0  AND srHeader.SrOrderStateId = 90 AND DateCreated BETWEEN DATEADD(year, -2, @StartDate) AND @StartDate)"
        SQL &= "  Declare @AverageAfterStartDate money = (Select AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) FROM srHeader WHERE srHeader.LocationID = @LocationID And   (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) > 0  And srHeader.SrOrderStateId = 90 And DateCreated > @StartDate)"
        ' The sums and averages have no GROUP BY, so the query returns a single row even when
        ' nothing matches, with NULL totals and a TotalCount of 0.
        SQL &= "  SELECT        SUM(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) AS TotalAfterInspection, "
        ' The difference is taken per order before summing: an order of 120 before inspection that
        ' closes at 180 adds 60.
        SQL &= "                      SUM( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) As TotalDifference, AVG(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) As AverageBeforeInspection, "
        SQL &= "                      AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) AS AverageAfterInspection, AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference,"
        SQL &= "                      COUNT(srHeader.srOrderID) As TotalCount,  @StartDate As StartDate, @AverageBeforeStartDate As AverageBeforeStart, @AverageAfterStartDate As AverageAfterStart"
        SQL &= "  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        ' Headers are matched on both order ID and location, so the same order number at another
        ' location is not paired.
        SQL &= "                     SrHeader On BOT_Mobile_MPI_Header.RepairOrderID = SrHeader.srOrderID And "
        SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "BOT_Mobile_MPI_Header.LocationId = SrHeader.LocationId "
        SQL &= " WHERE         srHeader.LocationID = @LocationID AND BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL AND srHeader.SrOrderStateId = 90 "
        SQL = String.Format(SQL, GetLocationID)

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' The aggregate normally yields one row, so this check mainly guards against an unexpected
        ' result shape; with no row, nothing is sent.
        If tbl.Rows.Count = 1 Then
            Dim r As DataRow = tbl.Rows(0)
            ' Placeholder positions must stay in step with the argument list. NULL aggregates
            ' arrive as DBNull and become empty query values.
            Dim URL As String = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}", EncodeQueryValue(GetShop.Phone), EncodeQueryValue(r("TotalBeforeInspection")), EncodeQueryValue(r("TotalAfterInspection")), EncodeQueryValue(r("TotalDifference")), EncodeQueryValue(r("AverageBeforeInspection")), EncodeQueryValue(r("AverageAfterInspection")), EncodeQueryValue(r("AverageDifference")), EncodeQueryValue(r("TotalCount")), EncodeQueryValue(r("StartDate")), EncodeQueryValue(r("AverageBeforeStart")), EncodeQueryValue(r("AverageAfterStart")))
            ' The whole report travels as query-string values appended to a fixed endpoint, with
            ' no request body.
            HttpHelper.ExecuteUrlAsync("https://stats.example/bot/web/inbound/reportmpistats.asp" & URL)
        End If
    End Sub

    ''' <summary>
    ''' Convert.ToString formats numbers and dates with the current culture, so 1234.5 under a
    ''' comma-decimal culture is sent as "1234,5", escaped as "1234%2C5". DBNull becomes an empty
    ''' string.
    ''' </summary>
    Private Shared Function EncodeQueryValue(Value As Object) As String
        Return Uri.EscapeDataString(Convert.ToString(Value))
    End Function


    ''' <summary>
    ''' Returns auto-print rows newer than LastDate for one computer, newest first. The name is
    ''' matched case-insensitively by uppercasing both sides, and the list is empty when the
    ''' location ID is not numeric.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Items As List(Of CloudPrintItem) = New List(Of CloudPrintItem)
        Dim LocationID As String = GetLocationID()
        If IsNumeric(LocationID) = True Then
            Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}'   AND LocationID  = {2}  ORDER BY DateTimeStamp DESC"
            ' LastDate loses its milliseconds in this format, so with LastDate at 10:00:00.300 a
            ' row stamped 10:00:00.500 still compares greater than '10:00:00' and is returned
            ' again.
            SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper), GetLocationID)
            Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each r As DataRow In tbl.Rows
                Dim i As New CloudPrintItem
                i.PrintType = r("PrintType")
                i.VehicleID = r("VehicleID").ToString
                i.CurrentMiles = r("CurrentMiles")
                i.SelectedInterval = r("SelectedInterval")
                i.ComputerName = r("ComputerName").ToString
                i.DateTimeStamp = r("DateTimeStamp").ToString
                ' StickerData is the only column here given a DBNull fallback. The others are read
                ' as stored, so a NULL in them fails on assignment.
                i.StickerData = CheckDbNull((r("StickerData")), String.Empty)
                Items.Add(i)
            Next
        End If
        Return Items

    End Function


    ''' <summary>
    ''' Loads all summaries and all details for the location in two queries, then for each summary
    ''' scans every detail row and attaches those with the same SourceID. Details whose source has
    ''' no summary row are not returned.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Items As List(Of ReviewItem) = New List(Of ReviewItem)

        Dim tblReventSummary As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = {0} ", GetLocationID))
        Dim tblReviewDetail As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = {0} ", GetLocationID))
        For Each SummaryRow As DataRow In tblReventSummary.Rows
            Dim i As New ReviewItem
            i.Source = SummaryRow("SourceID")
            i.AverageRating = SummaryRow("AverageRating")
            i.TotalRatings = SummaryRow("TotalRatings")
            For Each DetailRow As DataRow In tblReviewDetail.Rows
                ' The detail's SourceID is compared against the summary source converted with
                ' CInt, so the two stay comparable whatever type Source holds.
                If DetailRow("SourceID") = CInt(i.Source) Then
                    Dim d As New ReviewItem.ReviewDetailItem(i.Source)
                    d.Person = DetailRow("Person")
                    d.RatingValue = DetailRow("RatingValue")
                    d.ReviewText = DetailRow("ReviewText")
                    d.ReviewDate = DetailRow("ReviewDate")
                    i.ReviewDetails.Add(d)
                End If
            Next
            Items.Add(i)
        Next

        Return Items

    End Function

    ''' <summary>
    ''' OdbcCommand binds by position, not by name, so the parameters below must be added in the
    ''' same order as the columns and ? markers. The "@" names are labels only.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

        Dim SQL As String = String.Empty
        SQL &= " " & vbTab & "INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " " & vbTab & "VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim cmd As OdbcCommand = New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text goes through Truncate with a limit of 3997 before being stored.
        cmd.Parameters.AddWithValue("@ReviewText", Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Updates the summary row for this source and location if one exists, otherwise inserts it. In
    ''' either case it then appends a log row, so the log keeps one entry per call.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)

        Dim SQL As String = String.Empty
        ' {0} is the location, {1} the source, {2} the average rating and {3} the rating count.
        ' Both the existence test and the UPDATE key on the same source and location pair.
        SQL &= "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {1} AND LocationID = {0}) "
        SQL &= "          BEGIN "
        SQL &= "          " & vbTab & vbTab & "UPDATE  BOT_Text_ReviewSummary"
        SQL &= "          " & vbTab & vbTab & vbTab & "SET SourceID = {1},"
        SQL &= "          " & vbTab & vbTab & vbTab & vbTab & "AverageRating = {2},"
        SQL &= "          " & vbTab & vbTab & vbTab & vbTab & "TotalRatings = {3},"
        SQL &= "          " & vbTab & vbTab & vbTab & vbTab & "DateTimeStamp = getdate()"
        SQL &= "          " & vbTab & vbTab & "WHERE SourceID = {1} AND LocationID = {0}"
        SQL &= "           END     "
        SQL &= "          ELSE "
        SQL &= "          BEGIN "
        SQL &= "          " & vbTab & vbTab & "INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= "          " & vbTab & vbTab & "VALUES ({0}, {1}, {2}, {3})"
        SQL &= "           END     "

        ' The rating is formatted with the invariant culture so 4.5 is written as 4.5. Under a
        ' comma-decimal culture it would become 4,5 and read as two values in the VALUES list.
        SQL = String.Format(SQL, GetLocationID(), CInt(Review.Source), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)

        ' The log insert runs as a separate statement after the upsert, with the same four values
        ' formatted the same way.
        SQL = " " & vbTab & vbTab & "INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= " " & vbTab & vbTab & "VALUES ({0}, {1}, {2}, {3})"
        SQL = String.Format(SQL, GetLocationID(), CInt(Review.Source), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Finds up to 20 customers with completed orders in the date window who have no queue row at
    ''' all, and queues the configured review-request text for each. Nothing is queued when the
    ''' setting is empty.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()

        Dim SQL As String = String.Empty
        SQL &= " DECLARE @LocationID int"
        SQL &= " DECLARE @MaxDate datetime"
        SQL &= " SET @LocationID = {0}"
        SQL &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE LocationID = @LocationID AND IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        ' TOP 20 caps each run. Customers beyond the cap stay unqueued and can be picked up by a
        ' later run while their orders remain inside the window.
        SQL &= " SELECT DISTINCT TOP 20   ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustID, "
        SQL &= "                         ISNULL(CustomerMember.NameFirst, '') + ' ' + ISNULL(CustomerMember.NameLast, '') AS CustName"
        SQL &= " FROM            SrHeader INNER JOIN"
        SQL &= "                         Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
        SQL &= "                         SrOrderState ON SrHeader.SrOrderStateId = SrOrderState.SrOrderStateId INNER JOIN"
        SQL &= "                         CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
        SQL &= "                         SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId LEFT OUTER JOIN"
        ' The queue is joined on CustID alone, with no location or deleted filter, so a customer
        ' with any queue row is excluded by the IS NULL test below.
        SQL &= "                   " & vbTab & "BOT_Text_Queue ON CustomerMember.UniqueId  =  BOT_Text_Queue.CustID"
        ' Only company 1 and order state 90 qualify.
        SQL &= " WHERE        (SrHeader.CompanyId = 1) AND (SrHeader.LocationId = @LocationID) AND (SrHeader.SrOrderStateId = 90) AND"
        ' DATEDIFF(dd, 0, getdate()) is a whole day count that converts back to midnight today, so
        ' at 15:00 the window still ends at 00:00 and orders completed today wait for a later run.
        ' The window starts seven days before the newest live queue row, or seven days back with none.
        SQL &= "          " & vbTab & "   dbo.BOT_Text_Queue.QueueID IS NULL AND SrHeader.DateCompleted  BETWEEN  DATEADD(day, -7, COALESCE(@MaxDate, getdate())) AND DATEDIFF(dd, 0, getdate())"

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID))
        If tbl.Rows.Count > 0 Then
            ' The same message body is used for every customer, unchanged.
            Dim Body As String = Settings("BOT.MessageManager.ReviewRequestMessage")
            If Body <> String.Empty Then
                For Each r As DataRow In tbl.Rows
                    Dim i As New TextMessageQueueItem
                    ' Each row is queued as type 1, unsent and undeleted, through
                    ' InsertTextMessageQueueItem, which also assigns its QueueID.
                    i.QueueTypeID = 1
                    i.Customer = New CustomerItem(r("CustID"))
                    i.Customer.FullName = r("CustName")
                    i.Message = Body
                    i.IsSent = False
                    i.IsDeleted = False
                    InsertTextMessageQueueItem(i)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts the row and reads SCOPE_IDENTITY in the same batch, so the returned ID belongs to
    ''' this insert. It is stored on the passed object, which is returned.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"

        Dim cmd As OdbcCommand = New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' The name column takes Customer.ToString rather than reading FullName directly.
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(cmd)
        Return Queue

    End Function

    ''' <summary>
    ''' Rewrites the message and both flags for one queue row. The ? markers are positional, so
    ''' QueueID must remain the last parameter added.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)

        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_Text_Queue"
        SQL &= " " & vbTab & "SET  "
        SQL &= " " & vbTab & vbTab & "TextMessage = ?,"
        SQL &= " " & vbTab & vbTab & "IsSent = ?,"
        SQL &= " " & vbTab & vbTab & "IsDeleted = ?"
        SQL &= " WHERE QueueID = ?"

        Dim cmd As OdbcCommand = New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        _DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Returns this location's unsent, undeleted queue rows, newest first. Only the customer,
    ''' names, message and QueueID are filled; other fields keep their defaults.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As List(Of TextMessageQueueItem) = New List(Of TextMessageQueueItem)

        ' CustID is cast to nvarchar so CustomerItem receives a string form of the identifier.
        Dim SQL As String = "SELECT BOT_Text_Queue.*, CAST(CustID AS nvarchar(50)) AS CustomerIDString FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = {0} ORDER BY DateTimeStamp DESC"
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID))
        For Each r As DataRow In tbl.Rows
            Dim i As New TextMessageQueueItem
            i.Customer = New CustomerItem(r("CustomerIDString"))
            i.Customer.FullName = r("CustName")
            i.ContactName = r("CustName")
            i.Message = r("TextMessage")
            i.QueueID = r("QueueID")
            Items.Add(i)
        Next

        Return Items

    End Function

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Dim Items As List(Of WorkOrderItem) = New List(Of WorkOrderItem)
        Return Items
    End Function

    ''' <summary>
    ''' Loads the line items of one work order, excluding the named transfer and cash customers and
    ''' the listed line-item states, ordered by package and then line.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim Items As List(Of LineItemItem) = New List(Of LineItemItem)

        ' Fills in the caller's WorkOrderItem when its LocationID is empty, so the object passed
        ' in is changed.
        If WorkOrder.LocationID = String.Empty Then WorkOrder.LocationID = GetLocationID()
        Dim WorkOrderNumber As Long
        Dim LocationNumber As Long
        ' Both IDs must parse as Long, otherwise an empty list comes back. Only the parsed numbers
        ' are formatted into the SQL.
        If Not Long.TryParse(Convert.ToString(WorkOrder.WorkOrderID), WorkOrderNumber) OrElse Not Long.TryParse(Convert.ToString(WorkOrder.LocationID), LocationNumber) Then
            Return Items
        End If
        Dim SQL As String = "SELECT DISTINCT 
	                            LI.UniqueID, 
	                            WO.SrOrderId AS WorkOrderID, 
	                            LI.LocationId,
	                            (srPackage.srPackageID + 1) * 100 + LI.srLineItemID AS SequenceNumber, 
	                            LI.srLineItemTypeID, 
	                            LI.Description, 
	                            LI.PublicComment, 
	                            LI.ItemNumber, 
	                            LI.Quantity, 
	                            LI.Cost, 
	                            LI.Price, 
	                            isnull(case when LI.srLineItemTypeID in (2,3,4,9) then LI.Price else 0 end, 0) as UnitSale,
	                            isnull(LI.TechnicianHours, 0) as HoursCharged,
	                            LI.NonTaxableAmount + LI.TaxableAmount AS Total,
	                            --CASE WHEN Tire.TireSize <> '0' THEN 1 ELSE 0 END AS IsTire,
	                            isnull(case when LI.srLineItemTypeID = 6 then 1 else 0 end, 0) as IsTire,
	                            Sku.ManufacturerSkuCode AS PartCode,
	                            '' AS Account,
				                ISNULL(QwPackageType.TypeName, '') AS Category,
				                ISNULL(CAST(QwPackageType.QwPackageTypeId AS nvarchar(50)), '') AS CategoryID,
				                ISNULL(LI.Manufacturer, '') AS Manufacturer
                FROM            CustomerVehicle INNER JOIN
                                         SrHeader AS WO INNER JOIN
                                         CustomerMember ON WO.CustomerId = CustomerMember.CustomerId AND WO.CompanyId = CustomerMember.CompanyId ON CustomerVehicle.CustomerVehicleId = WO.CustomerVehicleId AND 
                                         CustomerVehicle.CustomerId = WO.CustomerId AND CustomerVehicle.CompanyId = WO.CompanyId INNER JOIN
                                         SrPackage ON WO.CompanyId = SrPackage.CompanyId AND WO.LocationId = SrPackage.LocationId AND WO.SrOrderId = SrPackage.SrOrderId INNER JOIN
                                         SrLineItem AS LI ON SrPackage.CompanyId = LI.CompanyId AND SrPackage.LocationId = LI.LocationId AND SrPackage.SrOrderId = LI.SrOrderId AND SrPackage.SrPackageId = LI.SrPackageId LEFT OUTER JOIN
                                         Sku ON LI.SkuId = Sku.SkuId LEFT OUTER JOIN
                                         Tire ON Sku.SkuId = Tire.SkuId LEFT OUTER JOIN
						                 QwPackage ON LI.QwPackageId = QwPackage.PackageID LEFT OUTER JOIN
						                 QwPackageType ON  QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId
                WHERE (CustomerMember.NameLast NOT IN ('Transfer', 'Cash Customer'))
	                            AND LI.srLineItemStateID NOT IN (10,20, 85,89,98) AND WO.srOrderID = {0} AND WO.Locationid = {1}
	                            ORDER BY WO.SrOrderId, (((srPackage.srPackageID + 1) * 100) + LI.srLineItemID)"
        SQL = String.Format(SQL, WorkOrderNumber, LocationNumber)

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In tbl.Rows
            Dim i As New LineItemItem
            With i
                ' Types 0 and 1 map to Labor and 2 through 9 to Part. Any other type leaves
                ' LineType at its default.
                Select Case r("srLineItemTypeID")
                    Case 0, 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 2, 3, 4, 5, 6, 7, 8, 9
                        .LineType = LineItemItem.LineItemType.Part
                End Select
                .LineItemID = r("UniqueID").ToString
                ' Each item gets its own WorkOrderItem built from the row's order and location
                ' IDs, not the instance passed in.
                .WorkOrder = New WorkOrderItem(r("WorkOrderID"), r("LocationID"))
                .SequenceNumber = r("SequenceNumber")
                .Description = CheckDbNull(r("description"), String.Empty)
                .Quantity = CheckDbNull(r("Quantity"), 0)
                .Cost = CheckDbNull(r("Cost"), 0)
                .PartNumber = CheckDbNull(r("ItemNumber"), String.Empty)
                .TotalSale = CheckDbNull(r("Total"), 0)
                .UnitSale = CheckDbNull(r("UnitSale"), 0)
                .Hours = CheckDbNull(r("HoursCharged"), 0)
                ' IsTire arrives as 0 or 1 from the SQL CASE. False is only the fallback for
                ' DBNull.
                .IsTire = CheckDbNull(r("IsTire"), False)
                .PartCode = CheckDbNull(r("PartCode"), String.Empty)
                .Manufacturer = CheckDbNull(r("Manufacturer"), String.Empty)
                .Category = CheckDbNull(r("Category"), String.Empty)
                .CategoryID = CheckDbNull(r("CategoryID"), String.Empty)
            End With
            Items.Add(i)
        Next

        Return Items

    End Function

End Class
