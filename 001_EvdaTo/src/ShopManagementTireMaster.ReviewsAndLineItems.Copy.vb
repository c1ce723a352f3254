' Reads and writes one shop location's records for cloud print jobs, text reviews, a
' review-request text queue, work order line items with their mechanics, and caller ID logs. Each
' override builds SQL, runs it through the shared _DatabaseConnection, and maps the resulting rows
' into item objects. Reads are limited to the current shop through GetLocationID, and most writes
' call SetAuthentication before touching the database. Several overrides for status tracking,
' rewards, payments and signatures return empty or standard results without querying.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data.Common
Imports EvdaTo.BayIQHelper

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

#Region "Cloud Print"

    ''' <summary>
    ''' Returns print jobs stamped after LastDate for one computer at this location, newest first.
    ''' If the location ID is not numeric, no query runs and the list comes back empty.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Prints As New List(Of CloudPrintItem)
        Dim LocationID As String = Me.GetLocationID()

        ' The location ID is placed into the SQL without quotes, so this check keeps a non-numeric
        ' value out of the statement.
        If IsNumeric(LocationID) Then
            Dim Sql = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}'   AND LocationID  = {2}  ORDER BY DateTimeStamp DESC"
            ' LastDate is formatted to the second and compared with a strict greater-than, so a
            ' job stamped exactly at LastDate is not returned again. The computer name is
            ' upper-cased to match UPPER(ComputerName), which makes the match ignore case.
            Sql = String.Format(Sql, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper), Me.GetLocationID())
            Dim PrintTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
            For Each row As DataRow In PrintTable.Rows
                Dim Print As New CloudPrintItem

                ' PrintType is stored as an integer and cast to the enum. Only StickerData gets a
                ' default for DBNull, so a null in any of the other columns fails the assignment.
                Print.PrintType = CType(row("PrintType"), CloudPrintItem.PrintTypes)
                Print.VehicleID = row("VehicleID")
                Print.CurrentMiles = row("CurrentMiles")
                Print.SelectedInterval = row("SelectedInterval")
                Print.ComputerName = row("ComputerName")
                Print.DateTimeStamp = row("DateTimeStamp")
                Print.StickerData = Utilities.CheckDbNull(row("StickerData"), String.Empty)
                Prints.Add(Print)
            Next
        End If
        Return Prints
    End Function

#End Region

#Region "Text Reviews"

    ''' <summary>
    ''' Loads every summary row and every detail row for this location in two queries, then attaches
    ''' details to summaries in memory. This takes summaries times details comparisons.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)

        Dim ReviewTable As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = {0} ", Me.GetLocationID()))
        Dim ReviewDetailTable As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = {0} ", Me.GetLocationID()))

        For Each row As DataRow In ReviewTable.Rows
            Dim Review As New ReviewItem
            Review.Source = CType(row("SourceID"), ReviewItem.ReviewSource)
            Review.AverageRating = row("AverageRating")
            Review.TotalRatings = row("TotalRatings")

            ' A detail row is attached only to the summary with the same SourceID. A detail with
            ' no matching summary is left out, and a summary with no details keeps an empty
            ' ReviewDetails list.
            For Each detailrow As DataRow In ReviewDetailTable.Rows
                If detailrow("SourceID") = Review.Source Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)
                    ReviewDetail.Person = detailrow("Person")
                    ReviewDetail.RatingValue = detailrow("RatingValue")
                    ReviewDetail.ReviewText = detailrow("ReviewText")
                    ReviewDetail.ReviewDate = detailrow("ReviewDate")
                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next

            Reviews.Add(Review)
        Next

        Return Reviews


    End Function
    ''' <summary>
    ''' Adds one review detail row. The ODBC command uses positional ? markers, so the parameter
    ''' names are ignored and the AddWithValue calls must stay in the same order as the column list.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        SetAuthentication()

        Dim Sql As String = String.Empty
        Sql &= " 	INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        Sql &= " 	VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim cmd As New Odbc.OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@LocationID", Me.GetLocationID())
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' Review text is cut to 3997 characters before it is stored.
        cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(cmd)
    End Sub
    ''' <summary>
    ''' Upserts the summary for this location and review source, then always appends a row to the
    ''' summary log. The log therefore keeps every reported average and total, whichever branch ran.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        SetAuthentication()

        Dim Sql As String = String.Empty
        ' The placeholders are {0} location, {1} source, {2} average and {3} total. The same
        ' values fill both the UPDATE and the INSERT branch.
        Sql &= "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {1} AND LocationID = {0}) "
        Sql &= "          THEN "
        Sql &= "          		UPDATE  BOT_Text_ReviewSummary"
        Sql &= "          			SET SourceID = {1},"
        Sql &= "          				AverageRating = {2},"
        Sql &= "          				TotalRatings = {3},"
        Sql &= "          				DateTimeStamp = getdate()"
        Sql &= "          		WHERE SourceID = {1} AND LocationID = {0}"
        Sql &= "          ELSE "
        Sql &= "          		INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        Sql &= "          		VALUES ({0}, {1}, {2}, {3})"
        Sql &= "          END IF"

        ' The invariant culture formats AverageRating with a dot, for example 4.5. A culture that
        ' writes "4,5" would split the value into two items of the VALUES list.
        Sql = String.Format(Globalization.CultureInfo.InvariantCulture, Sql, Me.GetLocationID(), CInt(Review.Source), Review.AverageRating, Review.TotalRatings)

        _DatabaseConnection.Execute(Sql)


        'Insert into Log table
        Sql = " 		INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        Sql &= " 		VALUES ({0}, {1}, {2}, {3})"

        Sql = String.Format(Globalization.CultureInfo.InvariantCulture, Sql, Me.GetLocationID(), CInt(Review.Source), Review.AverageRating, Review.TotalRatings)

        _DatabaseConnection.Execute(Sql)
    End Sub
    ''' <summary>
    ''' Queues a review-request text for customers invoiced at this location in the last seven days
    ''' who have no row in BOT_Text_Queue yet. Only invoices whose KEYMOD trims to empty or 'NA' are
    ''' counted. Each call handles at most 20 invoices. Customers queued by one call drop out of
    ''' later calls through the outer join, so repeated calls work through the rest.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        SetAuthentication()

        Dim Sql As String = String.Empty
        Sql &= " SELECT TOP 20 HINVOICE.CUCD AS CustID, HINVOICE.CUCD_S AS CustLocationID,CUSTOMER.NAME AS CustName"
        Sql &= " FROM HINVOICE LEFT OUTER JOIN"
        Sql &= " 	  BOT_Text_Queue ON HINVOICE.CUCD = BOT_Text_Queue.CustID AND HINVOICE.CUCD_S = BOT_Text_Queue.CustLocationID INNER JOIN"
        Sql &= " 	  CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO "
        ' BOT_Text_Queue.QueueID IS NULL keeps only invoice rows with no matching queue row, which
        ' is the anti-join that skips customers already queued.
        Sql &= " WHERE  TRIM(KEYMOD) IN ('', 'NA') AND BOT_Text_Queue.QueueID IS NULL AND "
        Sql &= " 			HINVOICE.INVDATE > DATEADD(day, -7, getdate()) AND"
        Sql &= " 			HINVOICE.SITENO = {0} "
        Sql &= " ORDER BY INVDATE DESC"

        Dim NewQueues As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Me.GetLocationID()))

        If NewQueues.Rows.Count > 0 Then
            'Get messages
            Dim ReviewMessage As String = Me.Settings("BOT.MessageManager.ReviewRequestMessage")
            ' When the review-request message setting is empty, nothing is queued, even if there
            ' are eligible invoices.
            If ReviewMessage <> String.Empty Then
                Dim QueuedCustomers As New HashSet(Of String)
                For Each row As DataRow In NewQueues.Rows
                    ' One customer can have several invoices among the 20 rows. The key
                    ' "CustID|CustLocationID" makes sure each customer is queued only once per
                    ' call. HashSet.Add returns False for a repeat, and that row is skipped.
                    If Not QueuedCustomers.Add(row("CustID").ToString() & "|" & row("CustLocationID").ToString()) Then Continue For
                    Dim Queue As New TextMessageQueueItem
                    Queue.QueueTypeID = 1 'Review Request
                    Queue.Customer = New CustomerItem(row("CustID"), row("CustLocationID"))
                    Queue.Customer.FullName = row("CustName")
                    Queue.Message = ReviewMessage
                    Queue.IsSent = False
                    Queue.IsDeleted = False
                    Me.InsertTextMessageQueueItem(Queue)
                Next
            End If
        End If

    End Sub
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

        Dim Sql As String = String.Empty
        Sql &= " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustLocationID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        Sql &= " VALUES (?, ?, ?, ?, ?, ?, ?, ?, getdate())   "
        Sql &= " DECLARE @ID INT"
        Sql &= " SET @ID = (SELECT @@identity)"
        Sql &= " SELECT @ID"

        Dim cmd As New Odbc.OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@LocationID", Me.GetLocationID)
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        cmd.Parameters.AddWithValue("@CustLocationID", Queue.Customer.LocationID)
        ' CustName comes from Customer.ToString(), not directly from FullName.
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString())
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        Queue.QueueID = _DatabaseConnection.Scalar(cmd)

        Return Queue
    End Function
    ''' <summary>
    ''' Rewrites the message text and the sent and deleted flags of one queue row, matched by
    ''' QueueID. The parameter order must match the order of the ? markers: text, sent, deleted, ID.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        SetAuthentication()

        Dim Sql As String = String.Empty
        Sql &= " UPDATE BOT_Text_Queue"
        Sql &= " 	SET  "
        Sql &= " 		TextMessage = ?,"
        Sql &= " 		IsSent = ?,"
        Sql &= " 		IsDeleted = ?"
        Sql &= " WHERE QueueID = ?"

        Dim cmd As New Odbc.OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)

        _DatabaseConnection.Execute(cmd)
    End Sub
    ''' <summary>
    ''' Returns the queue rows for this location that are neither sent nor deleted, newest first.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As New List(Of TextMessageQueueItem)

        Dim Sql As String = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = {0} ORDER BY DateTimeStamp DESC"
        Dim QueueTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Me.GetLocationID))
        For Each row As DataRow In QueueTable.Rows
            Dim Queue As New TextMessageQueueItem
            Queue.Customer = New CustomerItem(row("CustID"), row("CustLocationID"))
            Queue.Customer.FullName = row("CustName")
            ' The stored CustName fills both the customer's FullName and the ContactName.
            ' QueueTypeID, IsSent and IsDeleted are not read, so they keep whatever values a new
            ' TextMessageQueueItem starts with.
            Queue.ContactName = row("CustName")
            Queue.Message = row("TextMessage")
            Queue.QueueID = row("QueueID")
            Items.Add(Queue)
        Next

        Return Items

    End Function
#End Region

#Region "Status Tracker"

    ''' <summary>
    ''' Returns an empty list without querying.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)


        Return WorkOrders

    End Function

#End Region


#Region "LineItemEmployees"

    ''' <summary>
    ''' Combines open work order lines (WINVOICE/WTRANS) with invoiced history lines
    ''' (HINVOICE/TRANS) for one invoice number and site. Header and line must both have a KEYMOD
    ''' that trims to empty. Rows are sorted by line number.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)

        Dim Sql As String = String.Empty
        'Paid (kh blank) or Unpaid(invoice)
        Sql &= " 		SELECT "
        Sql &= " 			 line.INVOICE AS RepairOrderID,"
        Sql &= " 			 line.linenum AS LineItemID,"
        Sql &= " 			 line.linenum AS Sequence,"
        Sql &= " 			 line.descr AS [Description],"
        ' Sale is the unit amount plus labor, times quantity. For example, amount 40, labor 10 and
        ' quantity 2 give (40 + 10) * 2 = 100.
        Sql &= " 			 (line.amount + line.labor) * line.QTY AS Sale,"
        Sql &= " 			 0 AS Sublet,"
        Sql &= " 			 line.QTY AS Qty,"
        Sql &= " 			 line.INVNO  AS PartNo,"
        Sql &= " 			 '' AS WorkPerformed,"
        ' Part_Labor is 0 when the line has no labor charge and 1 otherwise. The loop below maps
        ' these values to Part and Labor.
        Sql &= " 			 CASE "
        Sql &= " 				WHEN line.Labor = 0  THEN 0"
        Sql &= " 				ELSE 1"
        Sql &= " 			 END AS Part_Labor, line.Cost, invcat.cat AS CategoryID, invcat.name AS Category, line.linekey"
        Sql &= " 		FROM WINVOICE ro INNER JOIN"
        Sql &= " 			  WTRANS line ON ro.INVOICE = line.INVOICE AND ro.SITENO = line.SITENO LEFT OUTER JOIN"
        Sql &= " INVCAT ON line.CAT = INVCAT.CAT"
        Sql &= " 		WHERE TRIM(ro.KeyMod) = '' AND TRIM(line.KEYMOD) = ''   "
        Sql &= " 					AND line.INVOICE = '{0}' AND line.SITENO = '{1}' "
        Sql &= " 		UNION ALL"
        'Paid (kh = 'H')
        Sql &= " 		SELECT "
        Sql &= " 			 line.INVOICE AS RepairOrderID,"
        Sql &= " 			 line.linenum AS LineItemID,"
        Sql &= " 			 line.linenum AS Sequence,"
        Sql &= " 			 line.descr AS [Description],"
        Sql &= " 			  (line.amount + line.labor) * line.QTY AS Sale,"
        Sql &= " 			 0 AS Sublet,"
        Sql &= " 			 line.QTY AS Qty,"
        Sql &= " 			 line.INVNO  AS PartNo,"
        Sql &= " 			 '' AS WorkPerformed,"
        Sql &= " 			 CASE "
        Sql &= " 				WHEN line.Labor = 0  THEN 0"
        Sql &= " 				ELSE 1"
        Sql &= " 			 END AS Part_Labor,"
        ' History lines have their linenum aliased as linekey. Their LineItemID is therefore the
        ' line number, which is the value GetLineItemEmployees matches against TRANS.linenum.
        Sql &= " 		line.cost, invcat.cat AS CategoryID, invcat.name AS Category, line.linenum AS linekey"
        Sql &= " 		FROM  HINVOICE ro INNER JOIN"
        Sql &= " 			  TRANS line ON ro.INVOICE = line.INVOICE AND ro.SITENO = line.SITENO LEFT OUTER JOIN"
        Sql &= " INVCAT ON line.CAT = INVCAT.CAT"
        Sql &= " 		WHERE TRIM(ro.KeyMod) = '' AND TRIM(line.KEYMOD) = ''   "
        Sql &= " 					AND line.INVOICE = '{0}' AND line.SITENO = '{1}'"
        Sql &= " 		ORDER BY Sequence"

        ' {0} is the work order ID and {1} the location. Both appear quoted in the SQL and are
        ' passed through Utilities.Parameter.
        Sql = String.Format(Sql, Utilities.Parameter(WorkOrder.WorkOrderID), Utilities.Parameter(WorkOrder.LocationID))

        Dim LineItemTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each row As DataRow In LineItemTable.Rows
            Dim LineItem As New LineItemItem
            Select Case row("part_labor")
                Case 0
                    LineItem.LineType = LineItemItem.LineItemType.Part
                Case 1
                    LineItem.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    LineItem.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    LineItem.LineType = LineItemItem.LineItemType.Note
            End Select
            ' Each line gets its own new WorkOrderItem that holds only the work order ID and
            ' location.
            LineItem.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID, WorkOrder.LocationID)
            LineItem.LineItemID = row("linekey")
            LineItem.Description = Utilities.CheckDbNull(row("description"), String.Empty)
            LineItem.WorkPerformed = Utilities.CheckDbNull(row("WorkPerformed"), String.Empty)
            ' Each nullable column falls back to an empty string or 0 through CheckDbNull.
            LineItem.Quantity = Utilities.CheckDbNull(row("Qty"), 0)
            LineItem.Cost = Utilities.CheckDbNull(row("Cost"), 0)
            LineItem.PartNumber = Utilities.CheckDbNull(row("partno"), String.Empty)
            LineItem.TotalSale = Utilities.CheckDbNull(row("Sale"), 0)
            LineItem.Category = Utilities.CheckDbNull(row("Category"), String.Empty)
            LineItem.CategoryID = Utilities.CheckDbNull(row("CategoryID"), String.Empty)
            LineItem.SequenceNumber = Utilities.CheckDbNull(row("Sequence"), 0)

            LineItems.Add(LineItem)
        Next

        Return LineItems
    End Function

    ''' <summary>
    ''' Looks up the mechanics in the three slots MECH1, MECH2 and MECH3 of one TRANS line. Each
    ''' slot is joined to EMPLOYEE on both code and site. The slot number 1, 2 or 3 becomes
    ''' LineItemEmployeeID, so rows from different slots never collapse under UNION. An empty or
    ''' unmatched slot drops out of the inner join. A line with no mechanics returns an empty list.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItems.LineItemItem) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        Dim Sql As String = "SELECT 1 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH1 = E.ECUCD AND line.MECH1_S = E.SITENO
	                WHERE line.INVOICE = '{0}' AND line.SITENO = '{1}' AND line.linenum = '{2}'
                UNION SELECT 2 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH2 = E.ECUCD AND line.MECH2_S = E.SITENO
	                WHERE line.INVOICE = '{0}' AND line.SITENO = '{1}' AND line.linenum = '{2}'
                UNION SELECT 3 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH3 = E.ECUCD AND line.MECH3_S = E.SITENO  
	                    WHERE line.INVOICE = '{0}' AND line.SITENO = '{1}' AND line.linenum = '{2}'"

        ' {0} is the work order ID, {1} the location and {2} the line item ID, which is compared
        ' with TRANS.linenum.
        Sql = String.Format(Sql, Utilities.Parameter(LineItem.WorkOrder.WorkOrderID), Utilities.Parameter(LineItem.WorkOrder.LocationID), Utilities.Parameter(LineItem.LineItemID))
        Dim LineItemEmployeeTable As DataTable = _DatabaseConnection.FillDataTable(Sql)

        For Each Row As DataRow In LineItemEmployeeTable.Rows
            Dim LineItemEmployee As New LineItemEmployeeItem
            With LineItemEmployee
                ' The ID combines the line's service history ID, the work order's service history
                ' ID and the slot number, separated by "|". For example, slot 2 ends in "|2".
                .LineItemEmployeeID = LineItem.GetServiceHistoryId & "|" & LineItem.WorkOrder.GetServiceHistoryId & "|" & Row("LineItemEmployeeID")
                .Employee = New EmployeeItem With {
                    .EmployeeID = Row("EmployeeId"),
                    .LocationID = Row("SITENO"),
                    .Name = Row("NAME")
                }
                ' Hours and labor cost are not read from the database and are set to zero.
                .ActualHours = 0
                .AssignedHours = 0
                .LaborCost = 0
            End With

            LineItemEmployees.Add(LineItemEmployee)
        Next

        Return LineItemEmployees
    End Function

#End Region

#Region "Reward Points"
    ''' <summary>
    ''' Does nothing for this system.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

    End Sub


#End Region

#Region "PhoneHome"
    ''' <summary>
    ''' Does nothing for this system.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub
#End Region

#Region "Payments"
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        ' Returns the shared standard payment types instead of querying the shop database.
        Return PaymentTypeItem.GetStandardPaymentTypes()
    End Function
    ''' <summary>
    ''' Does nothing; the signature is not stored.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub
    ''' <summary>
    ''' Writes nothing and returns a new, empty PaymentItem instead of the one passed in.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem

        Return New PaymentItem
    End Function
    ''' <summary>
    ''' Returns an empty list without querying.
    ''' </summary>
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function
#End Region

#Region "Phone Calls"
    ''' <summary>
    ''' Returns caller ID log rows for this location, newest first. An optional date range and an
    ''' optional customer narrow the results, and DISTINCT removes identical log rows.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItems.CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' A MaxCount of zero or less is treated as 99999, which in practice means no limit.
        If MaxCount <= 0 Then MaxCount = 99999
        Dim PhoneCalls As New List(Of PhoneCallItem)

        Dim Sql As String = String.Empty

        Sql &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CustLocationID, CallType, CallDuration, Rings, LineNumber "
        Sql &= " FROM BOT_CallerID_Log"
        Sql &= " WHERE LocationID = {1}  "
        ' The base query is formatted before the filters are appended. Each filter is formatted on
        ' its own, so the placeholders in the later pieces are never filled by this call.
        Sql = String.Format(Sql, MaxCount, GetLocationID())

        ' The date filter applies only when both dates are set. If either is left at its default,
        ' no date filter is added. The end is moved to midnight of the next day, so the last day
        ' counts in full. A StartDate and EndDate on the same day cover midnight to midnight of
        ' that day.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            Sql &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        ' The customer filter is added only for a customer with a non-empty ID, and it matches
        ' both CustID and CustLocationID.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> "" Then
            Sql &= String.Format(" AND CustID = '{0}' AND CustLocationID = '{1}'  ", Utilities.Parameter(Customer.CustomerID), Utilities.Parameter(Customer.LocationID))
        End If

        Sql &= " ORDER BY CallDate DESC"

        Dim PhoneCallTable As DataTable = _DatabaseConnection.FillDataTable(Sql)

        For Each Row As DataRow In PhoneCallTable.Rows
            Dim PhoneCall As New PhoneCallItem
            PhoneCall.CallDate = Row("CallDate")
            PhoneCall.CallName = Row("CallName")
            PhoneCall.PhoneNum = Row("PhoneNum")
            ' A customer is attached only when both ID columns are present. Otherwise
            ' PhoneCall.Customer keeps its default value.
            If Not IsDBNull(Row("CustID")) AndAlso Not IsDBNull(Row("CustLocationID")) Then
                PhoneCall.Customer = New CustomerItem(Row("CustID").ToString(), Row("CustLocationID").ToString())
            End If
            ' Optional columns are read through TryGetValue with defaults of an empty string or 0.
            ' CallType is turned back into a direction by SetDirection.
            PhoneCall.SetDirection(Row.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = Row.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = Row.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = Row.TryGetValue("LineNumber", 0)

            PhoneCalls.Add(PhoneCall)
        Next

        Return PhoneCalls
    End Function

    ''' <summary>
    ''' Stores one caller ID log row and returns the same object unchanged; no generated ID is read
    ''' back. The positional ? markers require the parameters in column-list order.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        SetAuthentication()

        Dim Sql As String = String.Empty
        Sql &= " INSERT INTO BOT_CallerID_Log (LocationID, CallDate, CallName, PhoneNum, CustID, CustLocationId, CallType, CallDuration, Rings, LineNumber) "
        Sql &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

        Dim cmd As New Odbc.OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' Calls with no customer, or a customer with an empty ID, store DBNull in both customer
        ' columns. GetPhoneCalls then leaves Customer unset when it reads such a row back.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> "" Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
            cmd.Parameters.AddWithValue("@CustLocationId", PhoneCall.Customer.LocationID)
        Else
            cmd.Parameters.AddWithValue("@CustID", DBNull.Value)
            cmd.Parameters.AddWithValue("@CustLocationId", DBNull.Value)
        End If

        ' GetDirection produces the CallType value that SetDirection turns back into a direction
        ' when GetPhoneCalls reads the row.
        cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)

        _DatabaseConnection.Execute(cmd)

        Return PhoneCall
    End Function
#End Region

End Class
