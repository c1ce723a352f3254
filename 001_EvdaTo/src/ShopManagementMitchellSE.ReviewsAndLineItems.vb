' Implements the ShopManagement overrides for one shop database schema: review summaries and
' details, a text-message queue, status-tracker polling, line items with their technicians, and
' reward-point payments. All database access goes through the shared
' ShopManagement._DatabaseConnection. It uses either parameterized ODBC commands with positional ?
' markers or SQL text into which IDs and a date are formatted.
' InsertTextMessageQueueReviewRequests feeds the queue through InsertTextMessageQueueItem,
' GetTextMessageQueueItems reads the unsent rows back with their QueueID, and
' UpdateTextMessageQueueItem writes changes by that ID. GetStatusTrackerItems keeps its position
' between calls in the StatusTrackerLastDate setting, and GetLineItemEmployees takes a
' LineItemItem as GetLineItems builds it.
Imports System.Globalization

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Builds one ReviewItem per summary row and attaches every detail row whose SourceID equals
    ''' that summary's source, scanning the whole detail table once per summary. Detail rows with no
    ''' matching summary are not returned, and two summaries with the same SourceID would each get
    ''' the same details. The columns here are cast with plain CType, so a DBNull in any of them
    ''' makes the cast fail.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)

        Dim retVal As New List(Of ReviewItem)

        Dim dtSummary As DataTable = ShopManagement._DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Text_ReviewSummary")
        Dim dtDetail As DataTable = ShopManagement._DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Text_ReviewDetail")

        For Each reviewRow As DataRow In dtSummary.Rows
            Dim newReview As New ReviewItem

            newReview.Source = CType(reviewRow("SourceID"), ReviewItem.ReviewSource)
            newReview.AverageRating = CType(reviewRow("AverageRating"), Decimal)
            newReview.TotalRatings = CType(reviewRow("TotalRatings"), Integer)

            For Each rev As DataRow In dtDetail.Rows
                ' The enum is turned back into its integer so it can be compared with the stored
                ' SourceID, which is read as Object and compared through late binding.
                If rev("SourceID") = CType(newReview.Source, Integer) Then
                    Dim rdi As New ReviewItem.ReviewDetailItem(newReview.Source)

                    rdi.Person = CType(rev("Person"), String)
                    rdi.RatingValue = CType(rev("RatingValue"), Integer)
                    rdi.ReviewText = CType(rev("ReviewText"), String)
                    rdi.ReviewDate = CType(rev("ReviewDate"), Date)
                    newReview.ReviewDetails.Add(rdi)
                End If
            Next

            retVal.Add(newReview)

        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Adds one review row stamped with the server time. OdbcCommand binds by position, so the
    ''' parameter names are ignored and the five AddWithValue calls must stay in the same order as
    ''' the five ? markers and the column list.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim cmdText As String = String.Empty
        cmdText &= " 	INSERT INTO SM.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        cmdText &= " 	VALUES (?, ?, ?, ?, ?, getdate())"


        Dim cmd As New Odbc.OdbcCommand(cmdText)

        cmd.Parameters.AddWithValue("@SourceID", CType(ReviewDetail.Source, Integer))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text passes through Utilities.Truncate with a limit of 3997 before it is
        ' bound.
        cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        ' Any exception from the insert is caught and dropped here, so the caller gets no sign of
        ' whether the row was written.
        Try
            ShopManagement._DatabaseConnection.Execute(cmd)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Upserts the summary for one source in a single batch. The three ? values are copied into
    ''' T-SQL variables first, because each value is used several times and a positional marker is
    ''' bound only once. A row is inserted when no summary exists for the SourceID; otherwise that
    ''' row is updated and its DateTimeStamp refreshed.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim cmdText As String = String.Empty
        cmdText &= " DECLARE @SourceID int"
        ' The decimal(9,2) type means an average such as 4.567 is stored rounded to two places,
        ' 4.57.
        cmdText &= " DECLARE @AverageRating decimal(9,2)"
        cmdText &= " DECLARE @TotalRatings int"
        cmdText &= " SET @SourceID  = ? "
        cmdText &= " SET @AverageRating = ? "
        cmdText &= " SET @TotalRatings = ? "
        cmdText &= " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM SM.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        cmdText &= " 	BEGIN"
        cmdText &= " 		INSERT INTO SM.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        cmdText &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        cmdText &= " 	END"
        cmdText &= " ELSE"
        cmdText &= " 	BEGIN"
        cmdText &= " 		UPDATE SM.BOT_Text_ReviewSummary"
        cmdText &= " 			SET SourceID = @SourceID,"
        cmdText &= " 				AverageRating = @AverageRating,"
        cmdText &= " 				TotalRatings = @TotalRatings,"
        cmdText &= " 				DateTimeStamp = getdate()"
        cmdText &= " 		WHERE SourceID = @SourceID"
        cmdText &= " 	END"
        ' This insert sits after the IF/ELSE rather than inside it, so every call appends one log
        ' row whichever branch ran.
        cmdText &= " 		INSERT INTO SM.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        cmdText &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"

        Dim cmd As New Odbc.OdbcCommand(cmdText)

        ' The order must match the three SET lines above: SourceID, then AverageRating, then
        ' TotalRatings.
        cmd.Parameters.AddWithValue("@SourceID", CType(Review.Source, Integer))
        cmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        cmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)

        ' Unlike InsertReviewDetail, failures here reach the caller.
        ShopManagement._DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Finds up to 30 distinct customers with posted orders who have never appeared in the text
    ''' queue. It queues the configured review-request message for each of them through
    ''' InsertTextMessageQueueItem.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim cmdText As String = String.Empty
        cmdText &= " DECLARE @MaxDate datetime"
        ' The lower bound is two days before the newest non-deleted queue row. For example, a
        ' newest row at Tuesday 15:00 gives a window starting Sunday 15:00. With no such row,
        ' @MaxDate stays NULL and the COALESCE below falls back to seven days ago.
        cmdText &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM SM.BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        cmdText &= " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "
        cmdText &= " SELECT DISTINCT TOP 30 RepairOrder.CustID, COALESCE(SM.fnGetCustomerName(RepairOrder.CustID), '') AS CustName"
        cmdText &= " FROM SM.RepairOrder LEFT OUTER JOIN"
        ' The left join with QueueID IS NULL keeps only customers with no queue row at all. The
        ' join does not filter on IsDeleted, so a deleted queue entry still excludes the customer.
        cmdText &= " 		SM.BOT_Text_Queue ON SM.RepairOrder.CustID = SM.BOT_Text_Queue.CustID"
        cmdText &= " 	WHERE	RepairOrder.RepairOrderPhaseID = 6 AND"
        cmdText &= " 		SM.BOT_Text_Queue.QueueID IS NULL AND   RepairOrder.CustID IS NOT NULL AND "
        ' DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) is the start of today, so orders posted later
        ' today are left for a later run; BETWEEN includes both ends.
        cmdText &= "      RepairOrder.DatePosted BETWEEN  COALESCE(@MaxDate, DATEADD(day, -7, getdate())) AND DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))"

        Dim dt As DataTable = ShopManagement._DatabaseConnection.FillDataTable(cmdText)
        If dt.Rows.Count > 0 Then
            Dim messageText As String = Settings("BOT.MessageManager.ReviewRequestMessage")
            ' An empty message setting skips queuing entirely, even when customers were found.
            If messageText <> String.Empty Then
                For Each row As DataRow In dt.Rows
                    Dim newTextQueueItem As New TextMessageQueueItem
                    newTextQueueItem.QueueTypeID = 1
                    newTextQueueItem.Customer = New CustomerItem(CType(row("CustID"), String))
                    newTextQueueItem.Customer.FullName = CType(row("CustName"), String)
                    newTextQueueItem.Message = messageText
                    newTextQueueItem.IsSent = False
                    newTextQueueItem.IsDeleted = False
                    ' Each insert is its own command. If one fails partway, the customers already
                    ' queued stay queued and drop out of the next run through the join above.
                    InsertTextMessageQueueItem(newTextQueueItem)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts the row and reads back its new identity in the same batch; SCOPE_IDENTITY returns
    ''' the ID from this insert rather than one made by another session. The passed object is given
    ''' that QueueID and returned, so callers can use either reference. Parameters bind in order to
    ''' the six ? markers.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim cmdText As String = String.Empty
        cmdText &= " INSERT INTO SM.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        cmdText &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"

        Dim cmd As New Odbc.OdbcCommand(cmdText)

        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' CustName stores Customer.ToString rather than FullName, and that stored text is what
        ' GetTextMessageQueueItems later reads back as the name.
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        Queue.QueueID = CType(ShopManagement._DatabaseConnection.Scalar(cmd), Integer)

        Return Queue

    End Function

    ''' <summary>
    ''' Writes the message text and the sent and deleted flags for one queue row, matched by
    ''' QueueID. The ID is bound first because its ? comes first in the batch, through the Set line,
    ''' even though it is used in the WHERE at the end. Other columns, such as CustID, are left as
    ''' they were.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim cmdText As String = String.Empty
        cmdText &= " Declare @QueueID int"
        cmdText &= " Set @QueueID = ?"
        cmdText &= " UPDATE SM.BOT_Text_Queue"
        cmdText &= " 	Set  "
        cmdText &= " 		TextMessage = ?,"
        cmdText &= " 		IsSent = ?,"
        cmdText &= " 		IsDeleted = ?"
        cmdText &= " WHERE QueueID = @QueueID"

        Dim cmd As New Odbc.OdbcCommand(cmdText)

        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        ShopManagement._DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Returns unsent, undeleted queue rows, newest first. QueueID is kept so
    ''' UpdateTextMessageQueueItem can later mark the same row, and the stored CustName fills both
    ''' the customer's FullName and ContactName.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim retVal As New List(Of TextMessageQueueItem)

        Dim queueText As String = "Select * FROM SM.BOT_Text_Queue WHERE IsSent = 0 And IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim dtQueue As DataTable = ShopManagement._DatabaseConnection.FillDataTable(queueText)
        For Each row As DataRow In dtQueue.Rows
            Dim item As New TextMessageQueueItem

            item.Customer = New CustomerItem(CType(row("CustID"), String))
            item.Customer.FullName = CType(row("CustName"), String)
            item.ContactName = CType(row("CustName"), String)
            item.Message = CType(row("TextMessage"), String)
            item.QueueID = CType(row("QueueID"), Integer)

            retVal.Add(item)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Returns status changes newer than the saved StatusTrackerLastDate setting, newest first,
    ''' each carrying the shop phone from GetShop. The newest row's stamp is saved back as the new
    ''' position, so each call sees only rows added since the last call that found any. When nothing
    ''' is found, the setting stays unchanged.
    ''' </summary>
    Public Overrides Function GetStatusTrackerItems() As List(Of WorkOrderStatusItem)

        Dim retVal As New List(Of WorkOrderStatusItem)

        ' The setting value is converted implicitly to Date; it is written back below in
        ' yyyy-MM-dd HH:mm:ss.fff form.
        Dim LastDateTime As Date = Settings("BOT.MessageManager.StatusTrackerLastDate")
        Dim ShopPhone As String = GetShop().Phone

        Dim SqlCmd As String = String.Empty
        SqlCmd &= " Declare @LastDate datetime"
        ' The saved stamp is text to milliseconds, and one millisecond is added so the row it
        ' came from is not returned again, while later rows in the same second are still read.
        ' The second condition also limits results to the last 2 days, whatever the saved date is.
        SqlCmd &= " Set @LastDate = DATEADD(millisecond, 1, '{0}')"
        ' WorkOrderNumber prefers the RecordNumberID and falls back to the RepairOrderID when the
        ' order has no RecordNumber row.
        SqlCmd &= " SELECT  SM.RepairOrder.RepairOrderID, COALESCE(SM.RecordNUmber.RecordNumberID, SM.RepairOrder.RepairOrderID) AS WorkOrderNumber, BOT_RepairOrderStatus.StatusDescription, "
        SqlCmd &= " 			BOT_RepairOrderStatus.DateTimeStamp"
        SqlCmd &= " FROM  SM.BOT_RepairOrderStatus INNER JOIN"
        SqlCmd &= " 		SM.RepairOrder ON BOT_RepairOrderStatus.RepairOrderID = RepairORder.RepairOrderId LEFT OUTER JOIN"
        SqlCmd &= " 		SM.RecordNumber ON RepairOrder.RepairOrderId = RecordNumber.RepairOrderId"
        SqlCmd &= " WHERE SM.BOT_RepairOrderStatus.DateTimeStamp > COALESCE(@LastDate, DATEADD(day, -1, getdate())) AND"
        SqlCmd &= " 			SM.BOT_RepairOrderStatus.DateTimeStamp > DATEADD(day, -2, getdate())"
        SqlCmd &= " ORDER BY DateTimeStamp DESC"

        ' The date fills the {0} placeholder, so the SQL text must hold no other braces, or
        ' String.Format throws.
        SqlCmd = String.Format(SqlCmd, LastDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))

        Dim dtStatusItems As DataTable = ShopManagement._DatabaseConnection.FillDataTable(SqlCmd)
        If dtStatusItems.Rows.Count > 0 Then
            For index = 0 To dtStatusItems.Rows.Count - 1
                Dim row As DataRow = dtStatusItems.Rows(index)
                Dim newStatus As New WorkOrderStatusItem

                newStatus.WorkOrderId = CType(row("RepairOrderID"), String)
                ' For example, a RecordNumberID of 1042 gives "Order #1042"; with no record
                ' number, a RepairOrderID of 77 gives "Order #77".
                newStatus.WorkOrderNumber = "Order #" & row("WorkOrderNumber")
                newStatus.StatusText = CType(row("StatusDescription"), String)
                newStatus.DateTimeStamp = CType(row("DateTimeStamp"), Date)
                newStatus.ShopPhone = ShopPhone

                retVal.Add(newStatus)

                ' Rows are ordered newest first, so index 0 holds the latest stamp; it is saved as
                ' soon as that row is built, before the rest of the loop runs.
                If index = 0 Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastDate", newStatus.DateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                End If
            Next
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Loads a work order's line items in Sequence order and maps each one to a LineItemItem. The
    ''' inner query tags each row with a type code from the first child table that matches, checked
    ''' in the order part, labor, sublet, note, so a line with both a part and a labor row counts as
    ''' a part. Rows with no match get a NULL code, and the outer WHERE removes them.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim retVal As New List(Of LineItemItem)

        ' Lines whose description is '<None>' or blank take the note text instead. UnitSale falls
        ' back to the line's Sale when no part row exists. The only braces in this text are {0},
        ' as String.Format requires.
        Dim cmdText As String =
            "SELECT * FROM (
                SELECT SM.LineItem.LineItemId, 
                (CASE WHEN SM.PartItem.PartItemID IS NOT NULL THEN 0 WHEN SM.LaborItem.LaborItemID IS NOT NULL THEN 1 WHEN SM.SubletItem.SubletItemID IS NOT NULL THEN 4 WHEN SM.NoteItem.NoteItemID IS NOT NULL THEN 5 END) AS part_labor,
                ISNULL(CASE WHEN LineItem.Description = '<None>' OR ISNULL(LineItem.Description, '') = '' THEN NoteItem.NoteText ELSE LineItem.Description END, '') AS Description, 
                SM.RepairOrderLineItemSequence.RepairOrderId, 
                SM.LaborItem.WorkPerformed, 
                SM.PartItem.Quantity, 
                SM.LineItem.Cost, 
                SM.LineItem.Sale AS TotalSale, 
                COALESCE(SM.PartItem.UnitSale, LineItem.Sale ) AS UnitSale,
                HoursCharged, 
                PartNo, 
			    Size,
                SM.RepairOrderLineItemSequence.Sequence,
                COALESCE(SM.Category.Description, '') AS Category, 
                SM.Category.CategoryID, 
                COALESCE(SM.Vendor.Name, '') AS Vendor, 
                COALESCE(SM.PartManufacturer.Name, '') AS Manufacturer,
	            SM.PartItem.IsTire as IsTire,
	            SM.PartItem.PartNo as PartCode,
	            COALESCE(SM.AccountClass.AccountType, '') AS Account
                FROM SM.RepairOrderLineItemSequence 
                INNER JOIN SM.RepairOrder ON SM.RepairOrderLineItemSequence.RepairOrderId = SM.RepairOrder.RepairOrderId 
                INNER JOIN SM.LineItem ON SM.RepairOrderLineItemSequence.LineItemId = SM.LineItem.LineItemId
                LEFT OUTER JOIN SM.PartItem ON SM.LineItem.LineItemId = SM.PartItem.LineItemId 
                LEFT OUTER JOIN SM.SubletItem ON SM.LineItem.LineItemId = SM.SubletItem.LineItemId 
                LEFT OUTER JOIN SM.NoteItem ON SM.LineItem.LineItemId = SM.NoteItem.LineItemId 
                LEFT OUTER JOIN SM.LaborItem ON SM.LineItem.LineItemId = SM.LaborItem.LineItemId 
                LEFT OUTER JOIN SM.Category ON SM.LineItem.CategoryId = Category.CategoryId 
                LEFT OUTER JOIN SM.Vendor ON SM.PartItem.VendorId = Vendor.VendorId 
                LEFT OUTER JOIN SM.PartManufacturer ON SM.PartItem.ManufacturerId = PartManufacturer.ManufacturerId
	            LEFT OUTER JOIN SM.AccountClass ON SM.LineItem.AcctClassId = SM.AccountClass.AccountClassId
                WHERE RepairOrder.RepairOrderID = {0}
            ) t1
        WHERE part_labor IS NOT NULL 
        ORDER BY Sequence"

        ' FormatIdLiteral turns the ID into plain integer text before it is placed into the SQL,
        ' and it throws if the ID is not an integer.
        cmdText = String.Format(cmdText, FormatIdLiteral(WorkOrder.WorkOrderID))
        Dim dt As DataTable = ShopManagement._DatabaseConnection.FillDataTable(cmdText)
        For Each r As DataRow In dt.Rows
            Dim li As New LineItemItem
            With li
                ' These cases cover the four codes the query can still produce after the outer
                ' filter.
                Select Case r("part_labor")
                    Case 0
                        .LineType = LineItemItem.LineItemType.Part
                    Case 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 4
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 5
                        .LineType = LineItemItem.LineItemType.Note
                End Select
                ' A new WorkOrderItem holding only the ID is attached, not the passed object.
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .LineItemID = CType(r("LineItemId"), String)
                ' The query aliases this column as Description and lowercases nothing. The lookup
                ' by "description", like "partno" below, still works because DataRow column names
                ' fall back to case-insensitive matching when there is no exact match.
                .Description = CType(Utilities.CheckDBNull(r("description"), String.Empty), String)
                .WorkPerformed = CType(Utilities.CheckDBNull(r("WorkPerformed"), String.Empty), String)
                .Quantity = CType(Utilities.CheckDBNull(r("Quantity"), 0), Decimal)
                .Cost = CType(Utilities.CheckDBNull(r("Cost"), 0), Decimal)
                .PartNumber = CType(Utilities.CheckDBNull(r("partno"), String.Empty), String)
                .Hours = CType(Utilities.CheckDBNull(r("HoursCharged"), 0), Decimal)
                .TotalSale = CType(Utilities.CheckDBNull(r("TotalSale"), 0), Decimal)
                .UnitSale = CType(Utilities.CheckDBNull(r("UnitSale"), 0), Decimal)
                .Manufacturer = CType(Utilities.CheckDBNull(r("Manufacturer"), String.Empty), String)
                .Vendor = CType(Utilities.CheckDBNull(r("Vendor"), String.Empty), String)
                .Category = CType(Utilities.CheckDBNull(r("Category"), String.Empty), String)
                .CategoryID = CType(Utilities.CheckDBNull(r("CategoryID"), String.Empty), String)
                .IsTire = CType(Utilities.CheckDBNull(r("IsTire"), False), Boolean)
                .Size = CType(Utilities.CheckDBNull(r("Size"), String.Empty), String)
                .SequenceNumber = CType(Utilities.CheckDBNull(r("Sequence"), 0), Integer)
            End With
            retVal.Add(li)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Lists the technicians on one line item with their hours and a computed labor cost; the inner
    ''' join to Employee drops any tech row with no matching employee. LaborCost is the pay-type
    ''' amount plus any commission. For PayTypeId 1 it is WageAmount times HoursPay. For PayTypeId
    ''' 2, WageAmount is divided by 52 times PayPeriodHours and then multiplied by HoursPay; the
    ''' PayPeriodHours &gt; 0 check avoids dividing by zero. Otherwise it is 0. Example: 52000 / (52
    ''' × 40) = 25, × 2 hours = 50, + commission 5 = 55.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim retVal As New List(Of LineItemEmployeeItem)

        Dim cmdText As String = "SELECT          SM.LineItemTechs.LineItemTechsID,
                            ISNULL(SM.Employee.EmployeeID, '') AS EmployeeID,
				            ISNULL(SM.Employee.FirstName, '') AS FirstName,
				            ISNULL(SM.Employee.LastName, '') AS LastName,
				            COALESCE (SM.LineItemTechs.HoursActual, 0) AS ActualHours,
				            CASE 
				            WHEN  Employee.PayTypeId = 1 THEN COALESCE (SM.Employee.WageAmount, 0) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				            WHEN  Employee.PayTypeId = 2 AND COALESCE(PayPeriodHours, 0) > 0 THEN (COALESCE (SM.Employee.WageAmount, 0) /  (52 * PayPeriodHours)) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				            ELSE 0 END + COALESCE(LineItemTechs.Commission, 0) AS LaborCost, 
				            COALESCE (SM.LineItemTechs.HoursPay, 0) AS AssignedHours
            FROM            SM.LineItemTechs INNER JOIN
                                     SM.LineItem ON SM.LineItem.LineItemId = SM.LineItemTechs.LineItemId INNER JOIN
                                     SM.Employee ON SM.Employee.EmployeeId = SM.LineItemTechs.EmployeeId  
            WHERE   SM.LineItem.LineItemId = {0} 
            "

        ' The line item's ID goes through FormatIdLiteral, so an ID that is not integer text makes
        ' this call throw before any query runs.
        cmdText = String.Format(cmdText, FormatIdLiteral(LineItem.LineItemID))
        Dim dt As DataTable = ShopManagement._DatabaseConnection.FillDataTable(cmdText)
        For Each r As DataRow In dt.Rows
            Dim item As New LineItemEmployeeItem

            With item
                .LineItemEmployeeID = CType(r("LineItemTechsID"), String)
                .Employee = New EmployeeItem With {
                    .EmployeeID = CType(r("EmployeeId"), String),
                    .FirstName = CType(r("FirstName"), String),
                    .LastName = CType(r("LastName"), String)
                }
                .AssignedHours = CType(Utilities.CheckDBNull(r("AssignedHours"), 0), Decimal)
                .ActualHours = CType(Utilities.CheckDBNull(r("ActualHours"), 0), Decimal)
                .LaborCost = CType(Utilities.CheckDBNull(r("LaborCost"), 0), Decimal)
            End With

            retVal.Add(item)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Records reward points as a payment on a work order in one batch. It looks for an
    ''' AccountClass whose AccountType starts with C and which is linked to a GLAccounts row
    ''' described 'Reward Points'. If none exists, it creates a C3 class with that GL row. It then
    ''' adds an empty PaymentTransaction and a Payment whose Amount and TotalPayment both equal the
    ''' rewards point_dollar value.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

        Dim cmdText As String = String.Empty
        ' The two ? markers sit in these DECLARE initializers, so the values must be added in this
        ' order: RepairOrderID, then Amount. The decimal(8,2) type rounds the amount to cents.
        cmdText &= " DECLARE @RepairOrderID int = ? "
        cmdText &= " DECLARE @Amount decimal(8,2) = ? "

        cmdText &= " DECLARE @AccountClassID int"
        cmdText &= " SET @AccountClassID = ("
        cmdText &= "     SELECT TOP 1    SM.AccountClass.AccountClassId"
        cmdText &= "     FROM         SM.AccountClass INNER JOIN"
        cmdText &= "           				SM.GLAccounts ON SM.AccountClass.AccountClassId = SM.GLAccounts.AccountClassId"
        cmdText &= "     WHERE AccountType like 'C%'  AND [Description] = 'Reward Points'"
        cmdText &= "     ORDER BY [Description]"
        cmdText &= " )"
        cmdText &= " IF @AccountClassID IS NULL"
        cmdText &= " BEGIN			"
        cmdText &= "     INSERT INTO SM.AccountClass (AccountType) VALUES ('C3')"
        cmdText &= "     SET @AccountClassID = (SELECT SCOPE_IDENTITY())"
        cmdText &= "     INSERT INTO SM.GLAccounts(AccountClassId, GLCode, [Description], EntryTypeId)"
        cmdText &= "     VALUES (@AccountClassID, 'Rewards', 'Reward Points', 1)"
        cmdText &= " END"

        cmdText &= " INSERT INTO SM.[PaymentTransaction] DEFAULT VALUES;	"
        cmdText &= " DECLARE @PaymentTractionID int = (SELECT SCOPE_IDENTITY())"

        cmdText &= " DECLARE @RecordNumberID int = (SELECT TOP 1 RecordNumberID FROM SM.RecordNumber WHERE RepairOrderID = @RepairOrderID)"
        cmdText &= " DECLARE @CustID int = (SELECT TOP 1 CustID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
        ' InvoiceStatusId is 1 when the order's phase is 2 or 3 and 2 otherwise. If the order does
        ' not exist, all three lookups are NULL.
        cmdText &= " DECLARE @InvoiceStatusID int = (SELECT TOP 1 CASE WHEN RepairOrderPhaseId IN (2,3) THEN 1 ELSE 2 END FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"

        cmdText &= " INSERT INTO SM.Payment (RepairOrderId, RecordNumber, CustomerId, PaymentDate,"
        cmdText &= " 	CheckData, AuthData, Amount, InvoiceStatusId, IsNSF, IsNSFReversal, IsFeePayment, TotalPayment, DeletionDate, PaymentTransactionId, AccountClassId)"
        cmdText &= " SELECT @RepairOrderID, @RecordNumberID, @CustID, getdate(), "
        cmdText &= " 	'', '', @Amount, @InvoiceStatusID, 0, 0, 0, @Amount, NULL, @PaymentTractionID, @AccountClassID"

        Dim cmd As New Odbc.OdbcCommand(cmdText)

        cmd.Parameters.AddWithValue("@RepairOrderID", ShopManagementWorkOrder.WorkOrderID)
        cmd.Parameters.AddWithValue("@Amount", RewardsTransaction.transaction.rewards.point_dollar)

        ShopManagement._DatabaseConnection.Execute(cmd)

        cmdText = " DECLARE @LineItemID int"
        cmdText &= " 										INSERT INTO [SM].[LineItem] ([AcctClassId], [CategoryId], [Description], [Cost], [Sale], [TaxExempt], [NoCommission], [FixedCommission], [CannedJobId], [OrderRevisionId])"
        cmdText &= " 										VALUES		(NULL, NULL, '{1}', 0,0,0,0,0,NULL,NULL);"
        cmdText &= " 										SET @LineItemID = (SELECT SCOPE_IDENTITY())"
        cmdText &= " 										EXEC [SM].[NoteItemInsert] '{1}', @NoteText,1"
        cmdText &= " 										INSERT INTO SM.RepairOrderLineItemSequence (LineItemId, Sequence, RepairOrderId)"
        cmdText &= " 										VALUES		(@LineItemID, -999, {0})"

    End Sub

    ''' <summary>
    ''' Rebuilds an ID as invariant integer text so that only a whole number is formatted into SQL.
    ''' NumberStyles.Integer accepts surrounding spaces and a leading sign, so " 42 " becomes "42"
    ''' and "+7" becomes "7". Text such as "4.5" or "12a", a value beyond Long's range, or Nothing
    ''' makes Long.Parse throw.
    ''' </summary>
    Private Shared Function FormatIdLiteral(value As Object) As String
        Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
        Return Long.Parse(text, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
