' Reads and writes a shop database through the shared ShopManagement._DatabaseConnection: review
' summaries and details, a queue of outgoing text messages, and work-order line items with their
' technicians. Review requests are built from recently closed orders whose customers have no queue
' row yet. Those queued rows are later read back as unsent items and updated once handled. Line
' items come from a labor table and a parts table chosen by the work order's type, merged with
' UNION ALL and ordered by a computed sequence; employees for one line item are found by that
' item's row GUID. Writes bind values through ODBC "?" markers, so the order of parameters must
' follow the marker order.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    ''' <summary>
    ''' License number written as text (via CStr) into the LICNO column of the rewards-points labor
    ''' row that InsertWorkOrderRewardsPoints adds.
    ''' </summary>
    Private _LicenseNo As Integer

#Region "Review"

    ''' <summary>
    ''' Loads both review tables in full, then gives each summary every detail row with the same
    ''' SourceID through a nested scan. A detail whose SourceID has no summary row is not returned,
    ''' and no summaries at all gives an empty list.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews = New List(Of ReviewItem)
        Dim ReviewSummaries = ShopManagement._DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim ReviewDetails = ShopManagement._DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")
        For Each drSum As DataRow In ReviewSummaries.Rows
            Dim TempReview As New ReviewItem
            TempReview.Source = CType(drSum("SourceID"), ReviewItem.ReviewSource)
            TempReview.AverageRating = drSum("AverageRating")
            TempReview.TotalRatings = drSum("TotalRatings")
            For Each drDet As DataRow In ReviewDetails.Rows
                ' The summary's Source enum is cast back to its integer so it can be compared with
                ' the raw SourceID column of the detail row.
                If drDet("SourceID") = CType(TempReview.Source, Integer) Then
                    Dim TempDetail = New ReviewItem.ReviewDetailItem(TempReview.Source)
                    TempDetail.Person = drDet("Person")
                    TempDetail.RatingValue = CType(drDet("RatingValue"), Integer)
                    TempDetail.ReviewText = drDet("ReviewText")
                    TempDetail.ReviewDate = drDet("ReviewDate")
                    TempReview.ReviewDetails.Add(TempDetail)
                End If
            Next
            Reviews.Add(TempReview)
        Next
        GetReviews = Reviews
    End Function

    ''' <summary>
    ''' ODBC binds "?" markers by position, so these AddWithValue calls must stay in the column
    ''' order SourceID, RatingValue, Person, ReviewText, ReviewDate; the names are only labels.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim sql As String = String.Empty
        sql &= " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        sql &= " 	VALUES (?, ?, ?, ?, ?, getdate())"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@SourceID", CType(ReviewDetail.Source, Integer))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text passes through Truncate with a limit of 3997 before it is bound.
        cmd.Parameters.AddWithValue("@ReviewText", Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        ShopManagement._DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Inserts the summary for a SourceID if none exists, otherwise updates it. The log insert sits
    ''' after the IF/ELSE, so it runs in both cases: two calls for the same source give one summary
    ''' row, updated once, and two log rows.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim sql As String = String.Empty
        sql &= " DECLARE @SourceID int"
        sql &= " DECLARE @AverageRating decimal(9,2)"
        sql &= " DECLARE @TotalRatings int"
        ' Each positional value is bound once into a local variable, so it can be reused by the
        ' existing-row check, the insert or update, and the log insert; the order SourceID,
        ' AverageRating, TotalRatings must match the parameters added below.
        sql &= " SET @SourceID  = ? "
        sql &= " SET @AverageRating = ? "
        sql &= " SET @TotalRatings = ? "
        sql &= " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        sql &= " 	BEGIN"
        sql &= " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        sql &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        sql &= " 	END"
        sql &= " ELSE"
        sql &= " 	BEGIN"
        sql &= " 		UPDATE dbo.BOT_Text_ReviewSummary"
        sql &= " 			SET SourceID = @SourceID,"
        sql &= " 				AverageRating = @AverageRating,"
        sql &= " 				TotalRatings = @TotalRatings,"
        sql &= " 				DateTimeStamp = getdate()"
        sql &= " 		WHERE SourceID = @SourceID"
        sql &= " 	END"
        sql &= " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        sql &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"


        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@SourceID", CType(Review.Source, Integer))
        cmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        cmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        ShopManagement._DatabaseConnection.Execute(cmd)
    End Sub

#End Region

#Region "Text Message Queue Processing"

    ''' <summary>
    ''' Queues up to 30 review-request texts for distinct customers on closed orders that have no
    ''' row of any type or state in BOT_Text_Queue.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim sql As String = String.Empty

        sql &= " DECLARE @MaxDate datetime"
        ' The window starts two days before the newest non-deleted queue row, so it overlaps the
        ' previous run. If the queue has no such row, @MaxDate stays NULL and the COALESCE in the
        ' WHERE falls back to seven days ago.
        sql &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        sql &= " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "

        sql &= "          SELECT DISTINCT TOP 30 HRO.CUST_NO AS CustID, Customer.BNAME AS CustName"
        sql &= "          FROM dbo.HRO INNER JOIN"
        sql &= " 				dbo.Customer  ON HRO.CUST_NO =  Customer.CUST_NO LEFT OUTER JOIN"
        sql &= "          		dbo.BOT_Text_Queue ON dbo.HRO.CUST_NO = dbo.BOT_Text_Queue.CustID"
        ' The upper bound DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) is midnight at the start of
        ' today, so orders closed today wait for a later run. For example, with the newest queue
        ' row stamped two days ago at 15:00, the window runs from four days ago at 15:00 to this
        ' morning at 00:00.
        sql &= "          WHERE HRO.CLOSED BETWEEN  COALESCE(@MaxDate, DATEADD(day, -7, getdate())) AND DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) AND "
        ' The LEFT JOIN with QueueID IS NULL keeps only customers that never appear in the queue,
        ' so no customer gets a second request, even after a deleted one.
        sql &= "          		dbo.BOT_Text_Queue.QueueID IS NULL AND HRO.CUST_NO IS NOT NULL"

        Dim dt = ShopManagement._DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count > 0 Then
            Dim ReviewMessageTemplate As String = CType(Settings("BOT.MessageManager.ReviewRequestMessage"), String)
            ' With an empty template setting, nothing is queued even when customers qualify.
            If ReviewMessageTemplate <> String.Empty Then

                For Each drSum As DataRow In dt.Rows
                    Dim tmi = New TextMessageQueueItem
                    ' QueueTypeID 1 is the review request.
                    tmi.QueueTypeID = 1
                    tmi.Customer = New CustomerItem(CType(drSum("CustID"), String))
                    tmi.Customer.FullName = CType(drSum("CustName"), String)
                    tmi.Message = ReviewMessageTemplate
                    tmi.IsSent = False
                    tmi.IsDeleted = False
                    ' Each customer is inserted with its own round trip, and its new QueueID is
                    ' set on tmi by InsertTextMessageQueueItem.
                    InsertTextMessageQueueItem(tmi)
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs the INSERT and SELECT SCOPE_IDENTITY() as one batch, so Scalar returns the identity
    ''' created by this insert. That value is stored in Queue.QueueID, and the same object is
    ''' returned.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim sql As String = String.Empty
        sql &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        sql &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"


        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' CustName gets Customer.ToString rather than FullName, so the stored name is whatever
        ' CustomerItem's ToString gives.
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = CType(ShopManagement._DatabaseConnection.Scalar(cmd), Integer)
        InsertTextMessageQueueItem = Queue
    End Function


    ''' <summary>
    ''' Changes only TextMessage, IsSent and IsDeleted for one QueueID; the type, customer and
    ''' timestamp stay as inserted.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim sql As String = String.Empty
        sql &= " DECLARE @QueueID int"
        ' QueueID is the first "?" in the text through this variable, which is why it is added
        ' first, ahead of the three SET values in their written order.
        sql &= " SET @QueueID = ?"
        sql &= " UPDATE dbo.BOT_Text_Queue"
        sql &= " 	SET  "
        sql &= " 		TextMessage = ?,"
        sql &= " 		IsSent = ?,"
        sql &= " 		IsDeleted = ?"
        sql &= " WHERE QueueID = @QueueID"


        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        ShopManagement._DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Returns unsent, undeleted queue rows, newest first. Only customer, name, message and QueueID
    ''' are copied; QueueTypeID, IsSent and IsDeleted are not read from the row.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim items = New List(Of TextMessageQueueItem)
        Dim sql = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim dt = ShopManagement._DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim tmi = New TextMessageQueueItem
            tmi.Customer = New CustomerItem(CType(dr("CustID"), String))
            tmi.Customer.FullName = CType(dr("CustName"), String)
            ' The same CustName column fills both Customer.FullName and ContactName.
            tmi.ContactName = CType(dr("CustName"), String)
            tmi.Message = CType(dr("TextMessage"), String)
            tmi.QueueID = CType(dr("QueueID"), Integer)
            items.Add(tmi)
        Next
        GetTextMessageQueueItems = items
    End Function

#End Region

    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)


    End Function

    ''' <summary>
    ''' Builds line items from a labor table ({0}) and a parts table ({1}) for one order ID ({2}),
    ''' joined with UNION ALL and sorted by Sequence. Sequence is ITEM_NO*100+1, so item '3' gives
    ''' 301; labor quantity is fixed at 0. Sequence is used only for ordering and is not copied onto
    ''' the items.
    ''' </summary>
    Private Function _GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim sql = "SELECT T.RO_NO AS RepairOrderID, 
	            T.row_GUID AS LineItemID, 
	            CASE WHEN T.Sublet = 'Y' THEN 4 ELSE 1 END AS part_labor,
	            T.DESC_Lines AS Description, 
	            '' AS WorkPerformed,
	            0 AS Quantity,
	            T.T_COST  AS Cost,
	            '' AS PartNO,
	            T.[Time] as HoursCharged,
	            T.Charge   AS TotalSale,
	            T.Charge   AS UnitSale,
	            CASE WHEN T.ITEM_NO = '' THEN 1001 ELSE COALESCE((T.ITEM_NO * 100) + 1, 1002) END AS Sequence
	            FROM {0} as T
	            WHERE T.RO_NO = '{2}' AND T.[ITEM_NO]<>'' AND DECLINED = 0
            UNION ALL
	            SELECT T.RO_NO AS RepairOrderID, 
	            T.row_GUID AS LineItemID, 
	            0  AS part_labor,
	            T.PARTDESC AS Description, 
	            '' AS WorkPerformed,
	            T.QUANITY AS Quantity,
	            T.PARTCOST  AS Cost,
	            T.PARTNO AS PartNO,
	            T.[Time] as HoursCharged,
	            T.EXTEND AS TotalSale,
	            T.PARTPRICE UnitSale,
	            CASE WHEN T.ITEM_NO = '' THEN 1001 ELSE COALESCE((T.ITEM_NO * 100) + 1, 1002) END  AS Sequence
	            FROM {1} as T
	            WHERE T.RO_NO = '{2}' AND T.[ITEM_NO]<>'' AND DECLINED = 0
            ORDER BY Sequence"

        ' The prefix picks the table pair: repair orders use Labor/Parts, estimates ELabor/EParts,
        ' invoices HLabor/HParts.
        Dim pl = ""
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.RepairOrder
                pl = ""
            Case WorkOrderItem.OrderType.Estimate
                pl = "E"
            Case WorkOrderItem.OrderType.Invoice
                pl = "H"
        End Select
        ' Single quotes in the order ID are doubled, because the ID is placed inside a quoted SQL
        ' literal by String.Format.
        sql = String.Format(sql, pl & "Labor", pl & "Parts", Replace(WorkOrder.WorkOrderID, "'", "''"))
        Dim dt = ShopManagement._DatabaseConnection.FillDataTable(sql)

        Dim LineItems = New List(Of LineItemItem)

        For Each dr As DataRow In dt.Rows
            Dim TempLineItem = New LineItemItem
            With TempLineItem
                ' The part_labor codes come from the query: 0 for parts rows, 4 for labor rows
                ' with Sublet = 'Y', and 1 for other labor rows.
                Select Case dr("part_labor")
                    Case 0
                        .LineType = LineItemItem.LineItemType.Part
                    Case 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 4
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 5
                        .LineType = LineItemItem.LineItemType.Note
                End Select
                .LineItemID = dr("LineItemID").ToString()
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                ' Each column goes through CheckDbNull with a fallback of an empty string or 0,
                ' matching the property's kind.
                .Description = CheckDbNull(dr("description"), String.Empty)
                .WorkPerformed = CheckDbNull(dr("WorkPerformed"), String.Empty)
                .Quantity = CheckDbNull(dr("Quantity"), 0)
                .Cost = CheckDbNull(dr("Cost"), 0)
                .PartNumber = CheckDbNull(dr("partno"), String.Empty)
                .Hours = CheckDbNull(dr("HoursCharged"), 0)
                .TotalSale = CheckDbNull(dr("TotalSale"), 0)
                .UnitSale = CheckDbNull(dr("UnitSale"), 0)
            End With
            LineItems.Add(TempLineItem)
        Next

        _GetLineItems = LineItems
    End Function

    ''' <summary>
    ''' Returns the line items of one work order with category, manufacturer and vendor. Labor rows
    ''' are joined to CATAGORY and parts rows to Supplier, with empty strings for the columns the
    ''' other half lacks.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)
        Dim sql = String.Empty
        sql &= "
                   SELECT {1}.RO_NO AS RepairOrderID, 
         		            {1}.row_GUID AS LineItemID, 
         		            IIF({1}.Sublet = 'Y', 4, 1) AS part_labor,
         		            {1}.DESC_Lines AS Description, 
         		            '' AS WorkPerformed,
         		            1 AS Quantity,
         		            {1}.T_COST  AS Cost,
         		            '' AS PartNO,
         		            {1}.[Time] as HoursCharged,
         		            {1}.Charge   AS TotalSale,
         		            {1}.Charge   AS UnitSale,
                            ''   AS Manufacturer,
                            '' AS Vendor,
                            CATAGORY.CATAGORY AS CategoryID,
                            CATAGORY.DESCRIPT AS Category,
         		            ({1}.ITEM_NO * 1000)  AS Sequence
                     FROM {1} LEFT OUTER JOIN
                            CATAGORY ON {1}.CATAGORY = CATAGORY.CATAGORY
                     WHERE {1}.RO_NO = '{0}' AND {1}.[ITEM_NO] <> '' AND DECLINED = 0 AND {1}.REC_Status = {3}
                    UNION ALL
                        SELECT {2}.RO_NO AS RepairOrderID, 
         		            {2}.row_GUID AS LineItemID, 
         		            0 AS part_labor,
         		            {2}.PARTDESC AS Description, 
         		            '' AS WorkPerformed,
         		            {2}.QUANITY AS Quantity,
         		            {2}.PARTCOST  AS Cost,
         		            {2}.PARTNO,
         		            {2}.[Time] as HoursCharged,
         		            {2}.EXTEND AS TotalSale,
         		            {2}.PARTPRICE AS UnitSale,
                            {2}.Manufacturer AS Manufacturer,
                            Supplier.SUP_NAME AS Vendor,
                            '' AS CategoryID,
                            '' AS Category,
         		            ({2}.ITEM_NO * 1000) + 1  AS Sequence
			            FROM {2}  LEFT OUTER JOIN
					            Supplier ON {2}.SUPPLIER = Supplier.SUPPLIER
                        WHERE {2}.RO_NO = '{0}' AND {2}.[ITEM_NO] <>'' AND {2}.DECLINED = 0 AND {2}.REC_Status = {3}

                     ORDER BY Sequence
            "

        ' Estimates read ELabor/EParts. Repair orders and invoices both read Labor/Parts and are
        ' told apart only by REC_Status: 1 for repair orders and 0 for invoices.
        Dim strLabor As String = String.Empty
        Dim strParts As String = String.Empty
        Dim strStatus As String = String.Empty
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                strLabor = "ELabor"
                strParts = "EParts"
                strStatus = "1"
            Case WorkOrderItem.OrderType.RepairOrder
                strLabor = "Labor"
                strParts = "Parts"
                strStatus = "1"
            Case WorkOrderItem.OrderType.Invoice
                strLabor = "Labor"
                strParts = "Parts"
                strStatus = "0"
        End Select

        ' Placeholders are {0} for the quote-doubled order ID, {1} for the labor table, {2} for
        ' the parts table and {3} for the status value.
        sql = String.Format(sql, Replace(WorkOrder.WorkOrderID, "'", "''"), strLabor, strParts, strStatus)
        Dim dt = ShopManagement._DatabaseConnection.FillDataTable(sql)

        ' Labor rows get Sequence ITEM_NO*1000 and parts rows ITEM_NO*1000+1, so item 2 sorts its
        ' labor at 2000 just before its parts at 2001. Labor quantity is fixed at 1 here.
        For Each dr As DataRow In dt.Rows
            Dim li = New LineItemItem
            With li
                Select Case dr("part_labor")
                    Case 0
                        .LineType = LineItemItem.LineItemType.Part
                    Case 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 4
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 5
                        .LineType = LineItemItem.LineItemType.Note
                End Select
                .LineItemID = dr("LineItemID").ToString()
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .Description = CheckDbNull(dr("description"), String.Empty)
                .WorkPerformed = CheckDbNull(dr("WorkPerformed"), String.Empty)
                .Quantity = CheckDbNull(dr("Quantity"), 0)
                .Cost = CheckDbNull(dr("Cost"), 0)
                .PartNumber = CheckDbNull(dr("partno"), String.Empty)
                .Hours = CheckDbNull(dr("HoursCharged"), 0)
                .TotalSale = CheckDbNull(dr("TotalSale"), 0)
                .UnitSale = CheckDbNull(dr("UnitSale"), 0)
                .Manufacturer = CheckDbNull(dr("Manufacturer"), String.Empty)
                .Vendor = CheckDbNull(dr("Vendor"), String.Empty)
                .Category = CheckDbNull(dr("Category"), String.Empty)
                .CategoryID = CheckDbNull(dr("CategoryID"), String.Empty)
                ' SequenceNumber is set only for a non-null numeric Sequence; otherwise the item
                ' keeps whatever value LineItemItem starts with.
                If IsDBNull(dr("Sequence")) = False AndAlso IsNumeric(dr("Sequence")) Then
                    .SequenceNumber = CType(dr("Sequence"), Integer)
                End If
            End With
            LineItems.Add(li)
        Next

        GetLineItems = LineItems
    End Function

    ''' <summary>
    ''' The first SELECT gives the technician on the labor row itself (SubLabor = 0). The second
    ''' gives technicians on sub-labor rows (SubLabor = 1, empty ITEM_NO) that share LaborID and
    ''' RO_NO with it. Employees are matched by Tech.TECH_NAME equal to Employee.BNAME, and UNION
    ''' drops exact duplicate rows.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim Employees = New List(Of LineItemEmployeeItem)
        ' Hours and cost come from the main labor row L in both halves, with nulls taken as 0:
        ' TIME 1.5 and T_COST 40 give LaborCost 60. Only the LineItemEmployeeID differs, taken
        ' from L in the first half and from the sub-labor row SL in the second.
        Dim sql = "SELECT L.row_GUID AS LineItemEmployeeID, L.RO_NO AS RepairOrderID, L.row_GUID AS LineItemID, L.ITEM_NO AS LineItemNumber,
                IIf([L].[TIME] Is Null,0,[L].[TIME])*IIf([L].[T_COST] Is Null,0,[L].[T_COST]) AS LaborCost,
                IIf([L].[TIME] Is Null,0,[L].[TIME]) AS LaborHours,
                IIf([L].[ELAPSED] Is Null,0,[L].[ELAPSED]) AS ActualHours,
                T.row_Guid AS EmployeeID,
                IIF(E.BNAME IS NULL, '', E.BNAME) as FullName
                FROM (Labor AS L 
                INNER JOIN Tech AS T ON L.TECH_NO = T.TECH)
                INNER JOIN Employee AS E ON T.TECH_NAME = E.BNAME
                WHERE (L.SubLabor = 0) AND (L.row_GUID='{0}') AND (L.ITEM_NO<>'')
              UNION
                SELECT SL.row_GUID AS LineItemEmployeeID, L.RO_NO AS RepairOrderID, L.row_GUID AS LineItemID, L.ITEM_NO AS LineItemNumber,
                IIf([L].[TIME] Is Null,0,[L].[TIME])*IIf([L].[T_COST] Is Null,0,[L].[T_COST]) AS LaborCost,
                IIf([L].[TIME] Is Null,0,[L].[TIME]) AS LaborHours,
                IIf([L].[ELAPSED] Is Null,0,[L].[ELAPSED]) AS ActualHours,
                T.row_Guid AS EmployeeID,
                IIF(E.BNAME IS NULL, '', E.BNAME) as FullName
                FROM ((Labor AS L INNER JOIN Labor AS SL ON (L.LaborID = SL.LaborID) AND (L.RO_NO = SL.RO_NO))
                INNER JOIN Tech AS T ON SL.TECH_NO = T.TECH) 
                INNER JOIN Employee AS E ON T.TECH_NAME = E.BNAME
                WHERE (SL.SubLabor = 1) AND (L.row_GUID='{0}') AND (SL.ITEM_NO='') "
        ' The line item's ID is its row GUID and is placed, quote-doubled, into both WHERE clauses
        ' through {0}.
        sql = String.Format(sql, Replace(LineItem.LineItemID, "'", "''"))
        Dim dt = ShopManagement._DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim emp = New LineItemEmployeeItem
            With emp
                .LineItemEmployeeID = dr("LineItemEmployeeID").ToString()
                ' EmployeeID is the Tech row's GUID, and the name falls back to '' in SQL when no
                ' BNAME is found.
                .Employee = New EmployeeItem With {.EmployeeID = dr("EmployeeId").ToString, .Name = CType(dr("FullName"), String)}
                .ActualHours = CheckDbNull(dr("ActualHours"), 0)
                .AssignedHours = CheckDbNull(dr("LaborHours"), 0)
                .LaborCost = CheckDbNull(dr("LaborCost"), 0)
            End With
            Employees.Add(emp)
        Next
        GetLineItemEmployees = Employees
    End Function


    ''' <summary>
    ''' Adds a labor line titled 'Rewards Points' with ITEM_NO '99' whose charge is the negated
    ''' point_dollar value, so 5 becomes -5. Estimates write to ELabor and every other type to
    ''' Labor. Only the table name goes in through String.Format; the values are bound in "?" order:
    ''' RO_NO, Charge, LICNO.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        Dim sql = String.Empty
        sql &= " INSERT INTO {0} (RO_NO, LABOR_OP, DESC_LINES, Charge, ITEM_NO,  LICNO, REC_Status, ROWID)"
        sql &= " SELECT ?, 0, 'Rewards Points', ?, '99', ?, 1, NEWID()"
        Dim WhichTable As String = "Labor"
        If ShopManagementWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate Then
            WhichTable = "ELabor"
        End If
        sql = String.Format(sql, WhichTable)

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@RO_NO", ShopManagementWorkOrder.WorkOrderID)
        cmd.Parameters.AddWithValue("@Charge", -CDec(RewardsTransaction.transaction.rewards.point_dollar))
        cmd.Parameters.AddWithValue("@LICNO", CStr(_LicenseNo))
        ShopManagement._DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Does nothing for this writer.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

End Class
