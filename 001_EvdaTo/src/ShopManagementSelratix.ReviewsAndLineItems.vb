' Reads and writes a shop-management database for one location. It covers review summaries and
' details, a text-message queue, cloud-print requests and work-order line items, and it sends a
' weekly inspection-statistics report to an HTTP endpoint. Queries are scoped by GetLocationID and
' run through the shared _DatabaseConnection, either as String.Format-built SQL or as ODBC
' commands with positional ? markers. InsertTextMessageQueueReviewRequests picks recently
' completed orders and feeds each one through InsertTextMessageQueueItem. GetTextMessageQueueItems
' and UpdateTextMessageQueueItem later read and mark those rows. GetReviews rebuilds what
' InsertOrUpdateReviewSummary and InsertReviewDetail store by pairing rows on SourceID.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Security.Cryptography
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement
    Friend Overrides Sub PerformPhoneHomeWeekly()

        Dim SQL As String = String.Empty
        SQL &= " DECLARE @LocationID int = {0} "

        SQL &= "  Declare @StartDate datetime =  (Select MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)"
        ' Only orders with a positive final total are averaged, so zero-value orders do not pull
        ' the figure down. The window is the two years up to @StartDate. If the header table is
        ' empty, @StartDate is NULL and both averages come out NULL.
        SQL &= "  DECLARE @AverageBeforeStartDate money = (SELECT AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) FROM srHeader WHERE srHeader.LocationID = @LocationID AND (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) > 0  AND srHeader.SrOrderStateId = 90 AND DateCreated BETWEEN DATEADD(year, -2, @StartDate) AND @StartDate)"
        SQL &= "  Declare @AverageAfterStartDate money = (Select AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) FROM srHeader WHERE srHeader.LocationID = @LocationID And   (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) > 0  And srHeader.SrOrderStateId = 90 And DateCreated > @StartDate)"
        ' The final total treats NULL taxable and non-taxable amounts as 0. The difference is
        ' computed per row: before 200 and final 350 gives 150, and SUM and AVG then run over
        ' those per-row values.
        SQL &= "  SELECT        SUM(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) AS TotalAfterInspection, "
        SQL &= "                      SUM( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) As TotalDifference, AVG(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) As AverageBeforeInspection, "
        SQL &= "                      AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0))) AS AverageAfterInspection, AVG( (ISNULL(FinalTaxableAmount, 0) + ISNULL(FinalNonTaxableAmount, 0)) - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference,"
        SQL &= "                      COUNT(srHeader.srOrderID) As TotalCount,  @StartDate As StartDate, @AverageBeforeStartDate As AverageBeforeStart, @AverageAfterStartDate As AverageAfterStart"
        ' The join matches on both order ID and location ID, so a header whose order number exists
        ' at another location is not paired with this location's order.
        SQL &= "  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                     SrHeader On BOT_Mobile_MPI_Header.RepairOrderID = SrHeader.srOrderID And "
        SQL &= " 							BOT_Mobile_MPI_Header.LocationId = SrHeader.LocationId "

        ' Rows without a before-inspection total are dropped, so every sum and average is taken
        ' over the same set of paired orders.
        SQL &= " WHERE         srHeader.LocationID = @LocationID AND BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL AND srHeader.SrOrderStateId = 90 "
        SQL = String.Format(SQL, GetLocationID())
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' An aggregate query without GROUP BY returns exactly one row even when nothing matches.
        ' In that case this branch still runs and the DBNull values format as empty strings in the
        ' query string.
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            ' Appending String.Empty turns a Nothing phone into "" before escaping, because
            ' Uri.EscapeDataString throws on null. StartDate is escaped because its text form
            ' contains spaces and separators.
            Dim QueryString As String = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}", Uri.EscapeDataString(GetShop.Phone & String.Empty), dr("TotalBeforeInspection"), dr("TotalAfterInspection"), dr("TotalDifference"), dr("AverageBeforeInspection"), dr("AverageAfterInspection"), dr("AverageDifference"), dr("TotalCount"), Uri.EscapeDataString(dr("StartDate").ToString), dr("AverageBeforeStart"), dr("AverageAfterStart"))
            ' The request is started through ExecuteUrlAsync and is not awaited here, so this
            ' method returns without seeing the response.
            HttpHelper.ExecuteUrlAsync("https://mpi-stats.example/inbound/reportmpistats.asp" & QueryString)
        End If
    End Sub
    ''' <summary>
    ''' Returns auto-print requests for one computer that are newer than LastDate, newest first. The
    ''' list is empty when the location ID is not numeric.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As DateTime, ComputerName As String) As List(Of CloudPrintItem)
        Dim Items As New List(Of CloudPrintItem)

        Dim LocationID As String = GetLocationID()
        ' The location ID is placed unquoted into the SQL text, so a non-numeric value is skipped
        ' instead of producing an invalid query.
        If IsNumeric(LocationID) Then
            Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}'   AND LocationID  = {2}  ORDER BY DateTimeStamp DESC"
            ' LastDate is written to the second, and the filter uses a strict >, so a row stamped
            ' at exactly that second is not returned again. The computer name is upper-cased here
            ' and in SQL, which makes the match case-insensitive.
            SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper), GetLocationID)
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each dr As DataRow In dt.Rows
                Dim Item As New CloudPrintItem
                ' The stored integer is cast straight into the PrintTypes enum. Values the enum
                ' does not name still pass through.
                Item.PrintType = CType(dr("PrintType"), CloudPrintItem.PrintTypes)
                Item.VehicleID = dr("VehicleID").ToString
                Item.CurrentMiles = CType(dr("CurrentMiles"), Integer)
                Item.SelectedInterval = CType(dr("SelectedInterval"), Integer)
                Item.ComputerName = dr("ComputerName").ToString
                ' The timestamp is kept as text from the DataRow's ToString, so its format follows
                ' the current culture.
                Item.DateTimeStamp = dr("DateTimeStamp").ToString
                ' StickerData may be NULL in the table and then becomes an empty string.
                Item.StickerData = CheckDbNull(dr("StickerData"), String.Empty)
                Items.Add(Item)
            Next
        End If
        Return Items
    End Function
    ''' <summary>
    ''' Loads every summary row and every detail row for the location in two queries, then attaches
    ''' each detail to the summary with the same SourceID. Details whose SourceID has no summary row
    ''' are dropped.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Items As New List(Of ReviewItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = {0} ", GetLocationID()))
        Dim dtDetail As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = {0} ", GetLocationID()))
        For Each dr As DataRow In dt.Rows
            Dim Item As New ReviewItem
            Item.Source = CType(dr("SourceID"), ReviewItem.ReviewSource)
            Item.AverageRating = CType(dr("AverageRating"), Decimal)
            Item.TotalRatings = CType(dr("TotalRatings"), Integer)
            For Each drDetail As DataRow In dtDetail.Rows
                ' This compares the row's Object value with the enum by numeric value through late
                ' binding. Every detail row is rescanned for each summary.
                If drDetail("SourceID") = Item.Source Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Item.Source)
                    ReviewDetail.Person = CType(drDetail("Person"), String)
                    ReviewDetail.RatingValue = CType(drDetail("RatingValue"), Integer)
                    ReviewDetail.ReviewText = CType(drDetail("ReviewText"), String)
                    ' These fields are cast directly, so a NULL Person, ReviewText or ReviewDate
                    ' throws InvalidCastException.
                    ReviewDetail.ReviewDate = CType(drDetail("ReviewDate"), DateTime)
                    Item.ReviewDetails.Add(ReviewDetail)
                End If
            Next
            Items.Add(Item)
        Next
        Return Items
    End Function
    ''' <summary>
    ''' ODBC binds ? markers by position and ignores the parameter names, so the AddWithValue calls
    ''' must stay in the column order of the INSERT. DateTimeStamp comes from the server clock.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty
        SQL &= " 	INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (?, ?, ?, ?, ?, ?, getdate())"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' Review text is cut to at most 3997 characters before it is stored.
        cmd.Parameters.AddWithValue("@ReviewText", Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(cmd)
    End Sub
    ''' <summary>
    ''' Upserts the summary keyed on LocationID plus SourceID, then always appends a row to the log
    ''' table, so the log records every call even when nothing changed.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim SQL As String = String.Empty
        SQL &= "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {1} AND LocationID = {0}) "
        SQL &= "          BEGIN "
        SQL &= "          		UPDATE  BOT_Text_ReviewSummary"
        SQL &= "          			SET SourceID = {1},"
        SQL &= "          				AverageRating = {2},"
        SQL &= "          				TotalRatings = {3},"
        SQL &= "          				DateTimeStamp = getdate()"
        SQL &= "          		WHERE SourceID = {1} AND LocationID = {0}"
        SQL &= "           END     "
        SQL &= "          ELSE "
        SQL &= "          BEGIN "
        SQL &= "          		INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= "          		VALUES ({0}, {1}, {2}, {3})"
        SQL &= "           END     "
        ' AverageRating is formatted with the invariant culture, so 4.5 is written as 4.5 and
        ' never as 4,5, which would split the VALUES list. Source is written as its integer value.
        SQL = String.Format(SQL, GetLocationID, CInt(Review.Source), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)
        ' The same four values are written to the log after the upsert. The log row does not
        ' depend on which branch ran.
        SQL = " 		INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES ({0}, {1}, {2}, {3})"
        SQL = String.Format(SQL, GetLocationID, CInt(Review.Source), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)
    End Sub
    ''' <summary>
    ''' Queues review-request texts for customers whose orders at this location reached state 90 in
    ''' the recent window and who have no queue row yet.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @LocationID int"
        SQL &= " DECLARE @MaxDate datetime"
        SQL &= " SET @LocationID = {0}"
        SQL &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE LocationID = @LocationID AND IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        ' DISTINCT TOP 20 caps one run at 20 customers. CustID is cast to text and names are
        ' NULL-safe, so the casts below never meet DBNull.
        SQL &= " SELECT DISTINCT TOP 20   ISNULL(CAST(CustomerMember.UniqueId AS nvarchar(50)), '') AS CustID, "
        SQL &= "                         ISNULL(CustomerMember.NameFirst, '') + ' ' + ISNULL(CustomerMember.NameLast, '') AS CustName"
        SQL &= " FROM            SrHeader INNER JOIN"
        SQL &= "                         Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
        SQL &= "                         SrOrderState ON SrHeader.SrOrderStateId = SrOrderState.SrOrderStateId INNER JOIN"
        SQL &= "                         CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
        SQL &= "                         SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId LEFT OUTER JOIN"
        ' The LEFT JOIN matches on CustID alone, and the later QueueID IS NULL test keeps only
        ' customers with no queue row at all, whatever its location, sent flag or deleted flag.
        SQL &= "                   	BOT_Text_Queue ON CustomerMember.UniqueId  =  BOT_Text_Queue.CustID"
        SQL &= " WHERE        (SrHeader.CompanyId = 1) AND (SrHeader.LocationId = @LocationID) AND (SrHeader.SrOrderStateId = 90) AND"
        ' The window starts 7 days before the newest non-deleted queue entry, or 7 days back if there is
        ' none. DATEDIFF(dd, 0, getdate()) is a whole day count that converts to midnight today,
        ' so orders completed today wait for a later run.
        SQL &= "          	   dbo.BOT_Text_Queue.QueueID IS NULL AND SrHeader.DateCompleted  BETWEEN  DATEADD(day, -7, COALESCE(@MaxDate, getdate())) AND DATEDIFF(dd, 0, getdate())"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID()))
        If dt.Rows.Count > 0 Then
            ' With an empty message setting nothing is queued, even when customers were found.
            Dim Message As String = Settings("BOT.MessageManager.ReviewRequestMessage")
            If Message <> String.Empty Then
                For Each dr As DataRow In dt.Rows
                    Dim Item As New TextMessageQueueItem
                    Item.QueueTypeID = 1
                    Item.Customer = New CustomerItem(CType(dr("CustID"), String))
                    Item.Customer.FullName = CType(dr("CustName"), String)
                    Item.Message = Message
                    Item.IsSent = False
                    Item.IsDeleted = False
                    ' Each customer is inserted separately through InsertTextMessageQueueItem,
                    ' which also fills in the new QueueID.
                    Me.InsertTextMessageQueueItem(Item)
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts a queue row and returns the same object with QueueID set to the identity generated
    ''' by that insert.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        ' SCOPE_IDENTITY runs in the same batch as the INSERT, so it returns the ID from this
        ' statement rather than one created by another scope. The parameters must follow the
        ' column order because the markers are positional.
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = CType(_DatabaseConnection.Scalar(cmd), Integer)
        Return Queue
    End Function
    ''' <summary>
    ''' Rewrites the message and both flags of one queue row. QueueID must come from
    ''' InsertTextMessageQueueItem or GetTextMessageQueueItems. The QueueID parameter is added last
    ''' because its marker is last in the text.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = ?"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        _DatabaseConnection.Execute(cmd)
    End Sub
    ''' <summary>
    ''' Returns the rows that are neither sent nor deleted, newest first. IsSent, IsDeleted and
    ''' QueueTypeID are not copied from the row, so a caller must set the flags before passing an
    ''' item to UpdateTextMessageQueueItem.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As New List(Of TextMessageQueueItem)
        ' CustID is cast to nvarchar in SQL, so CustomerItem always receives a string whatever the
        ' column type is.
        Dim SQL As String = "SELECT BOT_Text_Queue.*, CAST(CustID AS nvarchar(50)) AS CustomerIDString FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = {0} ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID()))
        For Each dr As DataRow In dt.Rows
            Dim Item As New TextMessageQueueItem
            Item.Customer = New CustomerItem(CType(dr("CustomerIDString"), String))
            ' The stored CustName fills both the customer's full name and ContactName.
            Item.Customer.FullName = CType(dr("CustName"), String)
            Item.ContactName = CType(dr("CustName"), String)
            Item.Message = CType(dr("TextMessage"), String)
            Item.QueueID = CType(dr("QueueID"), Integer)
            Items.Add(Item)
        Next
        Return Items
    End Function
    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of WorkOrderItem)
        Dim Items As New List(Of WorkOrderItem)
        Return Items
    End Function
    ''' <summary>
    ''' Loads the line items of one work order, ordered by package and line. When the work order has
    ''' no location, the current location is used.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim Items As New List(Of LineItemItem)
        If WorkOrder.LocationID = String.Empty Then WorkOrder.LocationID = GetLocationID()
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
        ' Long.Parse throws FormatException on a non-numeric order or location ID before any query
        ' runs. Only the parsed numbers reach the SQL text.
        SQL = String.Format(SQL, Long.Parse(WorkOrder.WorkOrderID), Long.Parse(WorkOrder.LocationID))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim Item As New LineItemItem
            With Item
                ' Types 0 and 1 become labor and 2 through 9 become parts. Any other type leaves
                ' LineType at its default.
                Select Case dr("srLineItemTypeID")
                    Case 0, 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 2, 3, 4, 5, 6, 7, 8, 9
                        .LineType = LineItemItem.LineItemType.Part
                End Select
                .LineItemID = dr("UniqueID").ToString
                ' Each item gets a new WorkOrderItem built from the row's IDs, not the instance
                ' that was passed in.
                .WorkOrder = New WorkOrderItem(CType(dr("WorkOrderID"), String), CType(dr("LocationID"), String))
                .SequenceNumber = CType(dr("SequenceNumber"), Integer)
                .Description = CType(CheckDbNull(dr("description"), String.Empty), String)
                .Quantity = CType(CheckDbNull(dr("Quantity"), 0), Decimal)
                .Cost = CType(CheckDbNull(dr("Cost"), 0), Decimal)
                .PartNumber = CType(CheckDbNull(dr("ItemNumber"), String.Empty), String)
                .TotalSale = CType(CheckDbNull(dr("Total"), 0), Decimal)
                .UnitSale = CType(CheckDbNull(dr("UnitSale"), 0), Decimal)
                .Hours = CType(CheckDbNull(dr("HoursCharged"), 0), Decimal)
                ' The 1 or 0 from SQL converts to True or False. A NULL falls back to False.
                .IsTire = CType(CheckDbNull(dr("IsTire"), False), Boolean)
                .PartCode = CType(CheckDbNull(dr("PartCode"), String.Empty), String)
                .Manufacturer = CType(CheckDbNull(dr("Manufacturer"), String.Empty), String)
                .Category = CType(CheckDbNull(dr("Category"), String.Empty), String)
                .CategoryID = CType(CheckDbNull(dr("CategoryID"), String.Empty), String)
            End With
            Items.Add(Item)
        Next
        Return Items
    End Function
End Class
