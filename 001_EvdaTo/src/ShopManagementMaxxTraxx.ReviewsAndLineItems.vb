' Stores and reads shop-management data in a SQL Server database over ODBC: review details and
' summaries, the outgoing text-message queue, repair-order status changes, invoice line items and
' their technicians, payment types and payments, and the caller ID log. Each method builds its own
' SQL text and runs it through the shared _DatabaseConnection, either binding positional ?
' parameters or splicing values in with String.Format. BOT_Text_Queue links the queue methods:
' InsertTextMessageQueueReviewRequests chooses its date window from the newest queue row and skips
' customers who already have a row, then writes through InsertTextMessageQueueItem.
' GetStatusTrackerItems keeps a timestamp watermark in Settings between calls.
' GetLineItemEmployees expects the "L-" line item IDs that GetLineItems produces.
Imports System.Data.Odbc

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

#Region "Review Methods"

    ''' <summary>
    ''' Adds one review row; ODBC binds ? markers by position, so the parameters must be added in
    ''' column order and their names are ignored. The source is converted with CInt to give
    ''' SourceID, the review text goes through Utilities.Truncate with a limit of 3997, and the
    ''' server supplies DateTimeStamp with getdate().
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty
        SQL &= " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (?, ?, ?, ?, ?, getdate())"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Command.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Command.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        Command.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        Command.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Upserts the summary row for one source and then logs the values. The three ? markers only
    ''' fill T-SQL variables, so each value is bound once and reused by the EXISTS test, the insert
    ''' or update, and the log insert. The binding order SourceID, AverageRating, TotalRatings must
    ''' match the SET lines.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @SourceID int"
        SQL &= " DECLARE @AverageRating decimal(9,2)"
        SQL &= " DECLARE @TotalRatings int"
        SQL &= " SET @SourceID  = ? "
        SQL &= " SET @AverageRating = ? "
        SQL &= " SET @TotalRatings = ? "
        SQL &= " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        SQL &= " 	BEGIN"
        SQL &= " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        SQL &= " 	END"
        SQL &= " ELSE"
        SQL &= " 	BEGIN"
        SQL &= " 		UPDATE dbo.BOT_Text_ReviewSummary"
        SQL &= " 			SET SourceID = @SourceID,"
        SQL &= " 				AverageRating = @AverageRating,"
        SQL &= " 				TotalRatings = @TotalRatings,"
        SQL &= " 				DateTimeStamp = getdate()"
        SQL &= " 		WHERE SourceID = @SourceID"
        SQL &= " 	END"
        ' This insert comes after the IF/ELSE, so it runs on both branches and every call adds one
        ' history row to the summary log.
        SQL &= " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        Command.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        Command.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Text Message Queue Methods"

    ''' <summary>
    ''' Queues a review-request text for up to 30 customers who have a posted invoice (or StaID -2)
    ''' in the window and no BOT_Text_Queue row at all. The LEFT JOIN with QueueID IS NULL does not
    ''' filter on IsDeleted, so a customer with even a deleted queue row is skipped.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @MaxDate datetime"
        ' The window starts two days before the newest non-deleted queue row, which gives some
        ' overlap with the previous run. If the queue is empty, @MaxDate stays NULL and the
        ' COALESCE below falls back to seven days ago.
        SQL &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        SQL &= " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "
        SQL &= " DECLARE @StartDate int"
        SQL &= " DECLARE @EndDate int"
        ' Both bounds pass through dbo.BOT_SQLToMaxxTraxxDate because InvoiceDate is compared as
        ' an int. The end bound is today's date with the time removed by the DATEDIFF/DATEADD
        ' pair.
        SQL &= " SET @StartDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(COALESCE(@MaxDate, DATEADD(day, -7, getdate()))))"
        SQL &= " SET @EndDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))))"
        ' DISTINCT on customer ID and name folds several invoices for one customer into one row.
        ' TOP 30 caps how many texts one run can queue.
        SQL &= " SELECT DISTINCT TOP 30 InvoiceHeader.CuID AS CustID,  ISNULL(Customers.SortName, '') AS CustName  "
        SQL &= " FROM dbo.InvoiceHeader INNER JOIN 				"
        SQL &= " 	dbo.Customers ON  InvoiceHeader.CuID = Customers.ID LEFT OUTER JOIN          	"
        SQL &= "     dbo.BOT_Text_Queue ON dbo.InvoiceHeader.CuID = dbo.BOT_Text_Queue.CustID   "
        SQL &= " WHERE	(InvoiceHeader.StaID = -2 OR InvoiceHeader.IsPosted = 1) AND"
        SQL &= "         BOT_Text_Queue.QueueID IS NULL AND   "
        SQL &= " 		InvoiceDate  BETWEEN  @StartDate AND @EndDate"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count > 0 Then
            ' Every queued row gets the same configured message. If that setting is empty, the
            ' query result is discarded and nothing is written.
            Dim Message As String = CType(Settings("BOT.MessageManager.ReviewRequestMessage"), String)
            If Message <> String.Empty Then
                For Each DR As DataRow In DT.Rows
                    Dim Queue As New TextMessageQueueItem()
                    Queue.QueueTypeID = 1
                    Queue.Customer = New CustomerItem(CType(DR("CustID"), String))
                    Queue.Customer.FullName = CType(DR("CustName"), String)
                    Queue.Message = Message
                    Queue.IsSent = False
                    Queue.IsDeleted = False
                    ' Each customer is inserted in its own round trip, so the queue rows written
                    ' before a failed insert stay in place.
                    InsertTextMessageQueueItem(Queue)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts a queue row and returns the same object with QueueID filled in. SELECT
    ''' SCOPE_IDENTITY() runs in the same batch, so Scalar returns the identity created by this
    ''' insert. CustName stores whatever CustomerItem.ToString returns, not FullName directly.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        Command.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        Command.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        Command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = CType(_DatabaseConnection.Scalar(Command), Integer)
        Return Queue
    End Function

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @QueueID int"
        SQL &= " SET @QueueID = ?"
        SQL &= " UPDATE dbo.BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = @QueueID"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        Command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Returns unsent, undeleted queue rows, newest first. CustName is copied into both
    ''' Customer.FullName and ContactName. IsSent, IsDeleted and QueueTypeID are not read from the
    ''' row. CType cannot convert DBNull, so CustID, CustName, TextMessage and QueueID must be
    ''' non-null.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As System.Collections.Generic.List(Of TextMessageQueueItem)
        Dim QueueItems As New List(Of TextMessageQueueItem)
        Dim SQL As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim Queue As New TextMessageQueueItem()
            Queue.Customer = New CustomerItem(CType(DR("CustID"), String))
            Queue.Customer.FullName = CType(DR("CustName"), String)
            Queue.ContactName = CType(DR("CustName"), String)
            Queue.Message = CType(DR("TextMessage"), String)
            Queue.QueueID = CType(DR("QueueID"), Integer)
            QueueItems.Add(Queue)
        Next
        Return QueueItems
    End Function

#End Region

#Region "Status Tracker Methods"

    ''' <summary>
    ''' Returns repair-order status changes recorded after the saved watermark, and also within the
    ''' last two days. Each item carries the shop phone, which is read once before the query.
    ''' </summary>
    Public Overrides Function GetStatusTrackerItems() As List(Of WorkOrderStatusItem)
        Dim Statuses As New List(Of WorkOrderStatusItem)
        Dim LastDate As Date = CType(Settings("BOT.MessageManager.StatusTrackerLastDate"), Date)
        Dim ShopPhone As String = GetShop.Phone
        Dim SQL As String = String.Empty
        SQL &= "          Declare @LastDate datetime"
        ' The watermark is formatted without fractional seconds, and one second is added so the
        ' row whose time was saved is not returned again. For example, a saved time of 09:15:30
        ' makes @LastDate 09:15:31.
        SQL &= "          Set @LastDate = DATEADD(second, 1, '{0}')"
        SQL &= "          SELECT  dbo.InvoiceHeader.ID AS RepairOrderID, "
        SQL &= " 					ISNULL(InvoiceHeader.InvNum, InvoiceHeader.ID)AS WorkOrderNumber, "
        SQL &= " 					[Status].[Description] AS StatusDescription, "
        SQL &= "          			BOT_RepairOrderStatus.DateTimeStamp"
        SQL &= "          FROM  dbo.Status INNER JOIN"
        SQL &= " 				dbo.BOT_RepairOrderStatus ON Status.ID = BOT_RepairOrderStatus.StatusID INNER JOIN"
        SQL &= "          		dbo.InvoiceHeader ON BOT_RepairOrderStatus.RepairOrderID = InvoiceHeader.ID"
        SQL &= "          WHERE dbo.BOT_RepairOrderStatus.DateTimeStamp > COALESCE(@LastDate, DATEADD(day, -1, getdate())) AND"
        SQL &= "          			dbo.BOT_RepairOrderStatus.DateTimeStamp > DATEADD(day, -2, getdate())"
        SQL &= "          ORDER BY DateTimeStamp DESC"
        ' The watermark value is inserted into the quoted literal with String.Format before the
        ' SQL is run.
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count > 0 Then
            For i As Integer = 0 To DT.Rows.Count - 1
                Dim DR As DataRow = DT.Rows(i)
                Dim Status As New WorkOrderStatusItem
                Status.WorkOrderId = CType(DR("RepairOrderID"), String)
                ' WorkOrderNumber is the invoice number, or the invoice ID when the number is
                ' NULL, shown with an "Order #" prefix.
                Status.WorkOrderNumber = "Order #" & DR("WorkOrderNumber")
                Status.StatusText = CType(DR("StatusDescription"), String)
                Status.DateTimeStamp = CType(DR("DateTimeStamp"), Date)
                Status.ShopPhone = ShopPhone
                Statuses.Add(Status)
                ' Rows are sorted newest first, so row 0 holds the latest time, and it is saved
                ' straight away as the next watermark. For example, with rows at 09:20:00 and
                ' 09:16:10, the setting becomes 09:20:00. When nothing is found, the watermark is
                ' left as it was.
                If i = 0 Then Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastDate", Status.DateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))
            Next
        End If
        Return Statuses
    End Function

#End Region

#Region "Line Item Methods"

    ''' <summary>
    ''' Returns one invoice's labor lines and part lines in one UNION ALL result. The "L-" and "P-"
    ''' prefixes keep the IDs apart because they come from different tables. Sequence puts each part
    ''' straight after its labor line: job 2, labor 3 gives 20300, and part 1 under it gives 20301.
    ''' This order holds while labor and part line numbers stay below 100.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)
        Dim SQL As String = "          
         
        DECLARE @RepairOrderID int
         SET @RepairOrderID = '{0}'

             SELECT        
                            InvoiceHeader.ID AS RepairOrderID, 
         				  'L-' + CAST(LaborSolds.ID AS nvarchar(20)) AS LineItemID,
         				  (JobSolds.LineNumber * 10000) + (LaborSolds.LineNumber * 100)  AS Sequence,
         					CASE WHEN LaborSolds.ShortDescription = '' THEN LaborCode ELSE LaborSolds.ShortDescription END AS Description,
         					LaborSolds.Extension AS Sale,
         					0 AS Sublet,
                             1 AS qty,
                             LaborSolds.Quantity AS HoursCharged,
         					'' AS PartNo,
         					LaborSolds.Description AS WorkPerformed, 
         					1 AS part_labor, 
         					'' AS Symptom, 
         					0 AS PartCommited,
         					'' AS Technician,
         					0 AS TireFee,
         					0 AS ParentLineItemID,
         					LaborSolds.Price, 
         					LaborSolds.Cost,
         					CatalogCategory.ID AS CategoryID,
         					CatalogCategory.Description AS Category,
                            0 As IsTire,
							'' AS Vendor,
							'' AS Manufacturer
             FROM            InvoiceHeader INNER JOIN
                                         JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN
                                         LaborSolds ON JobSolds.ID = LaborSolds.JbsID LEFT OUTER JOIN
         								CatalogCategory ON JobSolds.CacID = CatalogCategory.ID
             WHERE        (InvoiceHeader.ID = @RepairOrderID)
             UNION ALL
             SELECT        InvoiceHeader.ID AS RepairOrderID, 

                          'P-' + CAST(PartSolds.ID AS nvarchar(20)) AS LineItemID,
         				  (JobSolds.LineNumber * 10000) + (LaborSolds.LineNumber * 100) + PartSolds.LineNumber  AS Sequence,
         					PartSolds.Description ,
         					PartSolds.Extension AS Sale,
         					0 AS Sublet,
                             PartSolds.Quantity AS qty,
                             0 AS HoursCharged,
         					PartSolds.PartNumber AS PartNo,
         					'' AS WorkPerformed, 
         					0 AS part_labor, 
         					'' AS Symptom, 
         					0 AS PartCommited,
         					'' AS Technician,
         					0 AS TireFee,
         					0 AS ParentLineItemID,
         					PartSolds.Price, 
         					PartSolds.Cost,
         					CatalogCategory.ID AS CategoryID,
         					CatalogCategory.Description AS Category,
                            PartSolds.IsTire,
							PartSolds.Vendor,
							MfgCust.CompanyName AS Manufacturer
             FROM            InvoiceHeader INNER JOIN
                                JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN
                                LaborSolds ON JobSolds.ID = LaborSolds.JbsID INNER JOIN
                                PartSolds ON LaborSolds.ID = PartSolds.LsID LEFT OUTER JOIN
         						CatalogCategory ON JobSolds.CacID = CatalogCategory.ID LEFT OUTER JOIN
								Parts ON PartSolds.ParID = Parts.ID LEFT OUTER JOIN
								Manufacturers ON Parts.MfgID = Manufacturers.ID LEFT OUTER JOIN
								Customers AS MfgCust ON Manufacturers.CusID = MfgCust.ID
             WHERE        (InvoiceHeader.ID = @RepairOrderID)
         	 ORDER BY Sequence


            "
        ' Single quotes in WorkOrderID are doubled so the value stays inside the '{0}' literal.
        ' SQL Server then converts that literal to the int @RepairOrderID, so a non-numeric ID
        ' makes the batch fail.
        SQL = String.Format(SQL, Replace(WorkOrder.WorkOrderID, "'", "''"))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim LineItem As New LineItemItem
            ' The query sets part_labor to 1 for labor rows and 0 for part rows. Those values
            ' decide LineType here.
            Select Case DR("part_labor")
                Case 0
                    LineItem.LineType = LineItemItem.LineItemType.Part
                Case 1
                    LineItem.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    LineItem.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    LineItem.LineType = LineItemItem.LineItemType.Note
            End Select
            LineItem.LineItemID = DR("LineItemID").ToString
            ' Each line gets a new WorkOrderItem that holds only the ID, not the WorkOrder object
            ' that was passed in.
            LineItem.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            ' Every column goes through CheckDbNull with a default. A part whose catalog category,
            ' part record or manufacturer is missing from its LEFT JOIN therefore gets empty text
            ' instead of failing.
            LineItem.Description = CType(Utilities.CheckDbNull(DR("description"), String.Empty), String)
            LineItem.WorkPerformed = CType(Utilities.CheckDbNull(DR("WorkPerformed"), String.Empty), String)
            LineItem.Quantity = CType(Utilities.CheckDbNull(DR("qty"), 0), Decimal)
            LineItem.Cost = CType(Utilities.CheckDbNull(DR("Cost"), 0), Decimal)
            LineItem.PartNumber = CType(Utilities.CheckDbNull(DR("partno"), String.Empty), String)
            LineItem.Hours = CType(Utilities.CheckDbNull(DR("HoursCharged"), 0), Decimal)
            LineItem.TotalSale = CType(Utilities.CheckDbNull(DR("Sale"), 0), Decimal)
            LineItem.UnitSale = CType(Utilities.CheckDbNull(DR("Price"), 0), Decimal)
            LineItem.Manufacturer = CType(Utilities.CheckDbNull(DR("Manufacturer"), String.Empty), String)
            LineItem.Vendor = CType(Utilities.CheckDbNull(DR("Vendor"), String.Empty), String)
            LineItem.Category = CType(Utilities.CheckDbNull(DR("Category"), String.Empty), String)
            LineItem.CategoryID = CType(Utilities.CheckDbNull(DR("CategoryID"), String.Empty), String)
            LineItem.IsTire = CType(Utilities.CheckDbNull(DR("IsTire"), False), Boolean)
            LineItem.SequenceNumber = CType(Utilities.CheckDbNull(DR("Sequence"), False), Integer)
            LineItems.Add(LineItem)
        Next
        Return LineItems
    End Function

    ''' <summary>
    ''' Lists the technicians assigned to one labor line. Other line types, and IDs that are not
    ''' numeric once cleaned, give an empty list without querying.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        If LineItem.LineType = LineItemItem.LineItemType.Labor Then
            ' Strips the "L-" prefix made by GetLineItems, so "L-42" becomes "42". The IsNumeric
            ' check matters because the value goes into the WHERE clause without quotes.
            Dim LaborId As String = Utilities.RemoveNonNumeric(LineItem.LineItemID)
            If IsNumeric(LaborId) Then
                Dim SQL As String = "
                    SELECT LaborAssign.ID AS LineItemEmployeeID, LaborAssign.FlatRateHours AS AssignedHours,
		                    Employees.ID AS EmployeeID, ISNULL(Customers.FirstName, '') As FirstName, ISNULL(Customers.LastName, '') As LastName
                    FROM            LaborSolds   INNER JOIN
					                    LaborAssign ON LaborSolds.ID = LaborAssign.LbsID INNER JOIN
					                    Employees ON LaborAssign.EmpID = Employees.ID INNER JOIN
					                    Customers ON Employees.CusID = Customers.ID
                    WHERE LaborSolds.ID = {0}
                "
                SQL = String.Format(SQL, LaborId)
                Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
                For Each DR As DataRow In DT.Rows
                    Dim LineItemEmployee As New LineItemEmployeeItem
                    With LineItemEmployee
                        .LineItemEmployeeID = CType(DR("LineItemEmployeeID"), String)
                        ' The employee's names come from the linked Customers row, and ISNULL
                        ' turns a missing first or last name into an empty string.
                        .Employee = New EmployeeItem With {.EmployeeID = DR("EmployeeId").ToString, .FirstName = CType(DR("FirstName"), String), .LastName = CType(DR("LastName"), String)}
                        ' Only the assigned flat-rate hours are queried, so actual hours and labor
                        ' cost are set to zero.
                        .ActualHours = 0
                        .AssignedHours = CType(DR("AssignedHours"), Decimal)
                        .LaborCost = 0
                    End With
                    LineItemEmployees.Add(LineItemEmployee)
                Next
            End If
        End If
        Return LineItemEmployees
    End Function

#End Region

#Region "Rewards Methods"

    Public Overrides Sub InsertWorkOrderRewardsPoints(ByVal ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        'Does not apply here
    End Sub

#End Region

#Region "Phone Home"

    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

#End Region

#Region "Payment Methods"

    ''' <summary>
    ''' Returns active payment methods with BaseType 3, sorted by description. Each ID is converted
    ''' to a string.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT ID AS PaymentTypeID, Description	"
        SQL &= " FROM [dbo].[PaymentMethods]"
        SQL &= " WHERE IsActive = 1  AND BaseType = 3"
        SQL &= " ORDER BY Description"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Item In DT.Rows
            PaymentTypes.Add(New PaymentTypeItem(CType(Item.item("PaymentTypeID"), String), CType(Item.item("Description"), String)))
        Next
        Return PaymentTypes
    End Function

    ''' <summary>
    ''' Writes a payment row only when the payment has both a work order and a customer. Otherwise
    ''' it returns the payment without writing anything. The returned object is the one passed in,
    ''' and no new ID is set on it.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL = " INSERT INTO Payment (CustomerID, ERCID, PaymentType, CCType, CCExperation, Amount, RefNumber, AuthNumber, PaymentDate, Notes,CreditMemoApplied,DepositAmount)"
            ' Six ? markers are bound in order: customer, work order, type description, amount,
            ' transaction ID and authorization code. PaymentType is fixed at 104, and the
            ' remaining columns get literal values.
            SQL &= " SELECT ?,?,104,?,NULL,?,?,?,GETDATE(),NULL,0,0"
            Dim Command As New OdbcCommand(SQL)
            Command.Parameters.AddWithValue("@CustomerID", Payment.WorkOrder.Customer.CustomerID)
            Command.Parameters.AddWithValue("@ERCID", Payment.WorkOrder.WorkOrderID)
            Command.Parameters.AddWithValue("@CCType", Payment.PaymentType.Description)
            Command.Parameters.AddWithValue("@Amount", Payment.Amount)
            Command.Parameters.AddWithValue("@RefNumber", Payment.TransactionId)
            Command.Parameters.AddWithValue("@AuthNumber", Payment.AuthorizationCode)
            _DatabaseConnection.Execute(Command)
        End If
        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function

#End Region

#Region "Phone Call"

    ''' <summary>
    ''' Reads caller ID log rows, newest first, optionally filtered by day range and customer. A
    ''' MaxCount of zero or less becomes 99999. DISTINCT drops log rows that match in all eight
    ''' columns.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If Not MaxCount > 0 Then MaxCount = 99999
        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE 1 = 1 "
        ' TOP's {0} is filled now, before the filter clauses are added. Those clauses are
        ' formatted separately.
        SQL = String.Format(SQL, MaxCount)
        ' Comparing a Date with Nothing checks for Date.MinValue, so the filter applies only when
        ' both dates are set. The range covers StartDate through EndDate by whole day.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        ' Single quotes in the customer ID are doubled so the value stays inside the quoted
        ' literal.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then SQL &= String.Format(" AND CustID = '{0}' ", Replace(Customer.CustomerID, "'", "''"))
        SQL &= " ORDER BY CallDate DESC"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim PhoneCall As New PhoneCallItem
            PhoneCall.CallDate = CType(DR("CallDate"), Date)
            PhoneCall.CallName = CType(DR("CallName"), String)
            PhoneCall.PhoneNum = CType(DR("PhoneNum"), String)
            ' A missing CustID or a CustID of 0 leaves PhoneCall.Customer unset.
            If DR.TryGetValue("CustID", 0) <> 0 Then
                PhoneCall.Customer = New CustomerItem(CType(DR("CustID"), String))
            End If
            ' Missing CallType, duration, rings or line number fall back to an empty string or
            ' zero through TryGetValue.
            PhoneCall.SetDirection(DR.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = DR.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = DR.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = DR.TryGetValue("LineNumber", 0)
            PhoneCalls.Add(PhoneCall)

        Next
        Return PhoneCalls
    End Function


#End Region

End Class
