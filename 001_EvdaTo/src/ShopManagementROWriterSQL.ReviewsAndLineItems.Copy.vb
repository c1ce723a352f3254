' Stores review data and text-message queue rows through ODBC commands, and reads line items,
' per-line technician labor and payment types from the shop-management tables. Each method builds
' a SQL string, binds values and hands it to the shared _DatabaseConnection through Execute,
' Scalar or FillDataTable. InsertTextMessageQueueReviewRequests selects recently closed customers
' who have no queue row yet and passes each one to InsertTextMessageQueueItem.
' GetTextMessageQueueItems reads back rows that are neither sent nor deleted. The line-item
' queries pick table names from the work order type and put the quote-escaped ID into the SQL with
' String.Format instead of binding it as a parameter.
Imports EvdaTo.BayIQHelper
Imports System.Data.Odbc
Imports System
Imports System.Security

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    ''' <summary>
    ''' ODBC binds "?" placeholders by position, not by the "@" names given here, so the
    ''' AddWithValue calls must stay in the same order as the VALUES list. DateTimeStamp is filled
    ''' on the server by getdate().
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim sql As String = String.Empty
        sql &= " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        sql &= " 	VALUES (?, ?, ?, ?, ?, getdate())"

        Dim command As New OdbcCommand(sql)
        command.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        command.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        command.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text goes through Utilities.Truncate with a limit of 3997 before it is bound.
        command.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        command.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(command)
    End Sub

    ''' <summary>
    ''' Updates the summary row for a source, or inserts it if it does not exist, keyed on SourceID.
    ''' It then appends a log row on every call.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim sql As String = String.Empty
        sql &= " DECLARE @SourceID int"
        sql &= " DECLARE @AverageRating decimal(9,2)"
        sql &= " DECLARE @TotalRatings int"

        ' Each placeholder is copied into a T-SQL variable so it is bound once but used in several
        ' statements. The SET order fixes the binding order: SourceID, AverageRating,
        ' TotalRatings.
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
        ' This insert sits after the IF/ELSE, so a ReviewSummaryLog row is written whether the
        ' summary was inserted or updated.
        sql &= " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        sql &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"

        Dim command As New OdbcCommand(sql)
        command.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        command.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        command.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(command)
    End Sub

    ''' <summary>
    ''' Queues review-request texts for up to 30 customers whose orders closed within a window. The
    ''' window starts two days before the newest non-deleted queue timestamp. It ends at midnight at
    ''' the start of today, so orders closed today are not picked yet.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim sql As String = String.Empty

        sql &= " DECLARE @MaxDate datetime"
        ' If no non-deleted queue row exists, @MaxDate stays NULL and the COALESCE below falls
        ' back to seven days before now. Example: if the newest queue row is stamped day 10 at
        ' 15:00, the window opens on day 8 at 15:00.
        sql &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        sql &= " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "
        sql &= "          SELECT DISTINCT TOP 30 HRO.CUST_NO AS CustID, Customer.BNAME AS CustName"
        sql &= "          FROM dbo.HRO INNER JOIN"
        ' The left join with "QueueID IS NULL" drops any customer who already has a queue row of
        ' any kind, sent or deleted.
        sql &= " 				dbo.Customer  ON HRO.CUST_NO =  Customer.CUST_NO LEFT OUTER JOIN"
        sql &= "          		dbo.BOT_Text_Queue ON dbo.HRO.CUST_NO = dbo.BOT_Text_Queue.CustID"
        sql &= "          WHERE HRO.CLOSED BETWEEN  COALESCE(@MaxDate, DATEADD(day, -7, getdate())) AND DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) AND "
        sql &= "          	dbo.BOT_Text_Queue.QueueID IS NULL AND HRO.CUST_NO IS NOT NULL"

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        If results.Rows.Count > 0 Then
            Dim queue As New List(Of Queue)
            ' The message text comes from a setting. If the setting is empty, nothing is queued
            ' even when customers match.
            Dim MessageConfig As String = Settings("BOT.MessageManager.ReviewRequestMessage")
            If MessageConfig <> String.Empty Then
                For Each queueRow As DataRow In results.Rows
                    Dim item = New TextMessageQueueItem
                    ' Queue type 1 marks review requests.
                    item.QueueTypeID = 1 'Review Requests
                    item.Customer = New CustomerItem(queueRow("CustID"))
                    item.Customer.FullName = queueRow("CustName")
                    item.Message = MessageConfig
                    item.IsSent = 0
                    item.IsDeleted = 0
                    ' Each customer is inserted with its own command, so this takes one round trip
                    ' per row.
                    Me.InsertTextMessageQueueItem(item)
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' The batch ends with SELECT SCOPE_IDENTITY(), so Scalar returns the new QueueID. That ID is
    ''' written into the passed-in object, and the same object is returned.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim sql As String = String.Empty
        sql &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        sql &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"

        Dim command As New OdbcCommand(sql)

        command.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        command.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' CustName is bound from Customer.ToString, not from FullName directly.
        command.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(command)
        Return Queue

    End Function

    ''' <summary>
    ''' Changes only the message text and the sent/deleted flags of one queue row. QueueTypeID,
    ''' customer fields and DateTimeStamp stay as they are.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim sql As String = String.Empty
        sql &= " DECLARE @QueueID int"
        ' QueueID is bound first because its "?" comes first in the text. It is held in a variable
        ' so it can be used in the WHERE clause that follows the other placeholders.
        sql &= " SET @QueueID = ?"
        sql &= " UPDATE dbo.BOT_Text_Queue"
        sql &= " 	SET  "
        sql &= " 		TextMessage = ?,"
        sql &= " 		IsSent = ?,"
        sql &= " 		IsDeleted = ?"
        sql &= " WHERE QueueID = @QueueID"

        Dim command As New OdbcCommand(sql)
        command.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        _DatabaseConnection.Execute(command)
    End Sub

    ''' <summary>
    ''' Returns unsent, non-deleted queue rows, newest first. QueueTypeID and the flags are not read
    ''' back, so those properties keep their default values on the returned items.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As System.Collections.Generic.List(Of TextMessageQueueItem)
        Dim items As New List(Of TextMessageQueueItem)
        Dim sql As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each QueueRow As DataRow In results.Rows
            Dim item As New TextMessageQueueItem
            item.Customer = New CustomerItem(QueueRow("CustID"))
            ' CustName fills both Customer.FullName and ContactName. Unlike the line-item readers,
            ' these columns do not go through CheckDbNull.
            item.Customer.FullName = QueueRow("CustName")
            item.ContactName = QueueRow("CustName")
            item.Message = QueueRow("TextMessage")
            item.QueueID = QueueRow("QueueID")
            items.Add(item)
        Next
        Return items
    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of WorkOrderItem)

    End Function

    ''' <summary>
    ''' Builds one UNION ALL over a labor table ({0}) and a parts table ({1}) for the work order ID
    ''' ({2}). Sublet labor lines get code 4, other labor lines get 1, and parts get 0. Labor
    ''' quantity is fixed at 0.
    ''' </summary>
    Private Function _GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim sql As String = "SELECT T.RO_NO AS RepairOrderID, 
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

        Dim StartOfTables As String = ""

        ' The table prefix is "" for repair orders, "E" for estimates and "H" for invoices, giving
        ' for example HLabor and HParts. Any other type keeps the unprefixed tables.
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.RepairOrder
                StartOfTables = ""
            Case WorkOrderItem.OrderType.Estimate
                StartOfTables = "E"
            Case WorkOrderItem.OrderType.Invoice
                StartOfTables = "H"
        End Select


        ' Single quotes are doubled so the ID can sit inside the quoted literal in the WHERE
        ' clauses.
        sql = String.Format(sql, StartOfTables & "Labor", StartOfTables & "Parts", Replace(WorkOrder.WorkOrderID, "'", "''"))

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        Dim items As New List(Of LineItemItem)
        For Each row As DataRow In results.Rows

            Dim item As New LineItemItem
            With item
                ' A part_labor code other than 0, 1, 4 or 5 leaves LineType at its default.
                Select Case row("part_labor")
                    Case 0
                        .LineType = LineItemItem.LineItemType.Part
                    Case 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 4
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 5
                        .LineType = LineItemItem.LineItemType.Note
                End Select
                .LineItemID = row("LineItemID").ToString
                ' Each line gets a new WorkOrderItem that carries only the ID, not the caller's
                ' object.
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .Description = Utilities.CheckDbNull(row("description"), String.Empty)
                .WorkPerformed = Utilities.CheckDbNull(row("WorkPerformed"), String.Empty)
                .Quantity = Utilities.CheckDbNull(row("Quantity"), 0)
                .Cost = Utilities.CheckDbNull(row("Cost"), 0)
                .PartNumber = Utilities.CheckDbNull(row("partno"), String.Empty)
                .Hours = Utilities.CheckDbNull(row("HoursCharged"), 0)
                .TotalSale = Utilities.CheckDbNull(row("TotalSale"), 0)
                .UnitSale = Utilities.CheckDbNull(row("UnitSale"), 0)
            End With

            items.Add(item)

        Next

        Return items
    End Function

    ''' <summary>
    ''' Labor rows ({1}) and parts rows ({2}) are combined for one work order ({0}), filtered by
    ''' REC_Status ({3}). Parts are inner-joined to their labor line on RO_NO and ITEM_NO, so a part
    ''' is returned only when its labor line exists and is not declined. The part's category comes
    ''' from that labor line.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim Items As New List(Of LineItemItem)
        Dim sql As String = String.Empty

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
                            CATAGORY.CATAGORY AS CategoryID,
                            CATAGORY.DESCRIPT AS Category,
         		            ({2}.ITEM_NO * 1000) + 1  AS Sequence
			            FROM {2} INNER JOIN
					            {1} ON {2}.RO_NO = {1}.RO_NO AND {1}.ITEM_NO = {2}.ITEM_NO LEFT OUTER JOIN
					            Catagory ON {1}.CATAGORY = CATAGORY.CATAGORY LEFT OUTER JOIN
					            Supplier ON {2}.SUPPLIER = Supplier.SUPPLIER
                        WHERE {2}.RO_NO = '{0}' AND {2}.[ITEM_NO] <>'' AND {2}.DECLINED = 0 AND {1}.DECLINED = 0 AND {2}.REC_Status = {3}

                     ORDER BY Sequence
            "

        ' Estimates read ELabor/EParts with REC_Status 1. Repair orders and invoices share
        ' Labor/Parts and differ only in REC_Status: 1 for repair orders, 0 for invoices.
        Dim StartOfTables As String = String.Empty
        Dim EmpData As String = String.Empty
        Dim Done As String = String.Empty
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                StartOfTables = "ELabor"
                EmpData = "EParts"
                Done = "1"
            Case WorkOrderItem.OrderType.RepairOrder
                StartOfTables = "Labor"
                EmpData = "Parts"
                Done = "1"
            Case WorkOrderItem.OrderType.Invoice
                StartOfTables = "Labor"
                EmpData = "Parts"
                Done = "0"
        End Select


        ' The arguments must stay in the placeholder order: escaped ID, labor table, parts table,
        ' status.
        sql = String.Format(sql, Replace(WorkOrder.WorkOrderID, "'", "''"), StartOfTables, EmpData, Done)

        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim item As New LineItemItem
            Select Case row("part_labor")
                Case 0
                    item.LineType = LineItemItem.LineItemType.Part
                Case 1
                    item.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    item.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    item.LineType = LineItemItem.LineItemType.Note
            End Select
            item.LineItemID = row("LineItemID").ToString
            item.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            ' Every column except Sequence is read through Utilities.CheckDbNull with a default
            ' that matches its type.
            item.Description = Utilities.CheckDbNull(row("description"), String.Empty)
            item.WorkPerformed = Utilities.CheckDbNull(row("WorkPerformed"), String.Empty)
            item.Quantity = Utilities.CheckDbNull(row("Quantity"), 0)
            item.Cost = Utilities.CheckDbNull(row("Cost"), 0)
            item.PartNumber = Utilities.CheckDbNull(row("partno"), String.Empty)
            item.Hours = Utilities.CheckDbNull(row("HoursCharged"), 0)
            item.TotalSale = Utilities.CheckDbNull(row("TotalSale"), 0)
            item.UnitSale = Utilities.CheckDbNull(row("UnitSale"), 0)
            item.Manufacturer = Utilities.CheckDbNull(row("Manufacturer"), String.Empty)
            item.Vendor = Utilities.CheckDbNull(row("Vendor"), String.Empty)
            item.Category = Utilities.CheckDbNull(row("Category"), String.Empty)
            item.CategoryID = Utilities.CheckDbNull(row("CategoryID"), String.Empty)
            ' SequenceNumber is set only for a non-null numeric value. Otherwise it keeps its
            ' default.
            If Not IsDBNull(row("Sequence")) AndAlso IsNumeric(row("Sequence")) Then item.SequenceNumber = row("Sequence")


            Items.Add(item)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Finds the technicians on one labor line, which is matched by row_GUID in the Labor table
    ''' whatever the work order type. The first branch takes the technician set on the line itself
    ''' (SubLabor = 0). The second takes sub-labor rows that share its LaborID and RO_NO and have an
    ''' empty ITEM_NO. Technicians are joined to Employee by name.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As System.Collections.Generic.List(Of LineItemEmployeeItem)
        Dim items As New List(Of LineItemEmployeeItem)
        Dim sql As String = "SELECT L.row_GUID AS LineItemEmployeeID, L.RO_NO AS RepairOrderID, L.row_GUID AS LineItemID, L.ITEM_NO AS LineItemNumber,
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

        sql = String.Format(sql, Replace(LineItem.LineItemID, "'", "''"))
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In results.Rows
            Dim item As New LineItemEmployeeItem
            With item
                ' These IDs and the name are assigned without CheckDbNull. FullName is already
                ' turned into '' for a NULL name inside the SQL.
                .LineItemEmployeeID = row("LineItemEmployeeID")

                .Employee = New EmployeeItem With {.EmployeeID = row("EmployeeId"), .Name = row("FullName")}
                .ActualHours = Utilities.CheckDbNull(row("ActualHours"), 0)
                .AssignedHours = Utilities.CheckDbNull(row("LaborHours"), 0)
                .LaborCost = Utilities.CheckDbNull(row("LaborCost"), 0)

            End With
            items.Add(item)
        Next

        Return items
    End Function

    ''' <summary>
    ''' Adds a "Rewards Points" labor line with ITEM_NO '99' and REC_Status 1. Its charge is the
    ''' transaction's point_dollar value made negative, so 5 becomes -5.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        Dim sql As String = String.Empty
        sql &= " INSERT INTO {1} (RO_NO, LABOR_OP, DESC_LINES, Charge, ITEM_NO,  LICNO, REC_Status, ROWID)"
        sql &= " SELECT ?, 0, 'Rewards Points', -?, '99', ?, 1, NEWID()"

        Dim TableName As String = "Labor"

        ' The RepairOrder case does nothing on purpose. Repair orders and any type other than
        ' Estimate, invoices included, keep the "Labor" table. Only estimates use ELabor.
        Select Case ShopManagementWorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.RepairOrder
            Case WorkOrderItem.OrderType.Estimate
                TableName = "ELabor"
        End Select

        ' {0} is filled with an empty string and {1} with the table name. The remaining "?" marks
        ' are bound in the order RO_NO, Charge, LICNO.
        sql = String.Format(sql, String.Empty, TableName)

        Dim command As New OdbcCommand(sql)
        command.Parameters.AddWithValue("@RO_NO", ShopManagementWorkOrder.WorkOrderID)
        command.Parameters.AddWithValue("@Charge", RewardsTransaction.transaction.rewards.point_dollar)
        command.Parameters.AddWithValue("@LICNO", CStr(_LicenseNo))
        _DatabaseConnection.Execute(command)
    End Sub
    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

    ''' <summary>
    ''' Returns active card accounts ordered by name. The account becomes the payment type ID and
    ''' the name becomes its description.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As System.Collections.Generic.List(Of PaymentTypeItem)
        Dim items As New List(Of PaymentTypeItem)
        Dim sql As String = String.Empty
        sql &= "  select account as PaymentTypeID, [Name] AS Description from cards WHERE Inactive = 0 order by [Name] "
        Dim results As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row In results.Rows
            items.Add(New PaymentTypeItem(row.item("PaymentTypeID"), row.item("Description")))
        Next
        Return items
    End Function

End Class
