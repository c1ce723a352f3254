' Reads and writes shop-management data in a SQL Server database through the shared
' _DatabaseConnection: queued text messages, work-order line items, payments, a caller ID call log
' and per-customer visit statistics. Reads build a SQL string, fill a DataTable and map each row
' onto an item object. Writes use an OdbcCommand with positional ? placeholders, so parameters
' must be added in the same order as the placeholders, whatever names they are given. Several
' overrides return an empty list or do nothing, so callers get empty results for status tracking,
' line-item employees, payments read back and signatures.
Imports System.Data.Odbc

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    Public Overrides Function GetTextMessageQueueItems() As System.Collections.Generic.List(Of TextMessageQueueItem)
        Dim Items As New System.Collections.Generic.List(Of TextMessageQueueItem)

        ' Only rows not yet sent and not deleted are returned, newest DateTimeStamp first.
        Dim SQL As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tbl.Rows
            Dim Item As New TextMessageQueueItem
            ' CustName fills both the customer's FullName and the item's ContactName, so the two
            ' always match here.
            Item.Customer = New CustomerItem(row("CustID"))
            Item.Customer.FullName = row("CustName")
            Item.ContactName = row("CustName")
            Item.Message = row("TextMessage")
            Item.QueueID = row("QueueID")
            Items.Add(Item)
        Next


        Return Items
    End Function

    ''' <summary>
    ''' Status tracking has no backing data in this class, so every call gets a new empty list.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of WorkOrderItem)
        Return New List(Of WorkOrderItem)
    End Function

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of LineItemItem)
        Dim Items As New System.Collections.Generic.List(Of LineItemItem)
        Dim SQL As String = "
                                 DECLARE @ERCID int
                                 SET @ERCID = {0} 

                                 SELECT
			                                e.ERCID AS RepairOrderID,
			                                l.LineItemID,
			                                l.LineType,
			                                l.Description,
			                                l.Notes,
			                                l.Quantity,
			                                l.Cost,
			                                Part.PartNumber,
			                                l.LineTotal AS TotalSale,
			                                l.Retail AS UnitSale,
			                                Part.Manufacturer,
			                                Vendor.VendorName AS Vendor,
			                                Category.CategoryId,
			                                Category.Description AS Category,
			                                (ISNULL(j.JobNumber, 1) * 1000) + ISNULL(l.LineNumber, 1) AS SequenceNumber
                                 FROM ERCHistory e INNER JOIN
		                                JobHistory j ON e.ERCID = j.ERCID AND j.Include = 1 INNER JOIN
		                                ERCLineItemHistory l ON j.JobID = l.JobID AND l.Include = 1 LEFT OUTER JOIN
		                                Category ON j.Category = Category.CategoryId LEFT OUTER JOIN
		                                Part ON l.PartID = Part.PartID LEFT OUTER JOIN
		                                Vendor ON Part.VendorID = Vendor.VendorID
                                WHERE e.ERCID = @ERCID

                                UNION ALL

                                 SELECT
			                                e.ERCID AS RepairOrderID,
			                                l.LineItemID,
			                                l.LineType,
			                                l.Description,
			                                l.Notes,
			                                l.Quantity,
			                                l.Cost,
			                                Part.PartNumber,
			                                l.Retail * l.Quantity AS TotalSale,
			                                l.Retail AS UnitSale,
			                                Part.Manufacturer,
			                                Vendor.VendorName AS Vendor,
			                                Category.CategoryId,
			                                Category.Description AS Category,
			                                (ISNULL(j.JobNumber, 1) * 1000) + ISNULL(l.LineNumber, 1) AS SequenceNumber
                                 FROM ERC e INNER JOIN
		                                Job j ON e.ERCID = j.ERCID AND j.Include = 1 INNER JOIN
		                                ERCLineItem l ON j.JobID = l.JobID AND l.Include = 1 LEFT OUTER JOIN
		                                Category ON j.Category = Category.CategoryId LEFT OUTER JOIN
		                                Part ON l.PartID = Part.PartID LEFT OUTER JOIN
		                                Vendor ON Part.VendorID = Vendor.VendorID
                                WHERE e.ERCID = @ERCID
  
                                ORDER BY RepairOrderID, SequenceNumber
 "

        ' CInt makes the ID a plain integer, and the invariant culture keeps {0} free of
        ' culture-specific digit formatting. A WorkOrderID that cannot convert throws here, before
        ' any query runs.
        SQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, SQL, CInt(WorkOrder.WorkOrderID))

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tbl.Rows
            Dim Item As New LineItemItem
            With Item
                ' Each line gets a new WorkOrderItem carrying only the ID, not the WorkOrder
                ' object passed in.
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .LineItemID = row("LineItemId")
                .Description = CheckDbNull(row("description"), String.Empty)
                .WorkPerformed = CheckDbNull(row("Notes"), String.Empty)
                .Quantity = CheckDbNull(row("Quantity"), 0)
                ' The codes map as follows: 67 is a part, 68 labor, 69 sublet, 111 a note, and 70
                ' a part flagged as a tire. Any other code leaves LineType at its default.
                Select Case row("LineType")
                    Case 67
                        .LineType = LineItemItem.LineItemType.Part
                    Case 68
                        .LineType = LineItemItem.LineItemType.Labor
                        ' For labor the Quantity column holds hours: a row Quantity of 2.5 gives
                        ' Hours 2.5 and Quantity 1.
                        .Hours = CheckDbNull(row("Quantity"), 0)
                        .Quantity = 1
                    Case 69
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 111
                        .LineType = LineItemItem.LineItemType.Note
                        'We Do Not Use Part Description in Work Performed.
                        .Description = .WorkPerformed
                        .WorkPerformed = String.Empty
                    Case 70
                        .LineType = LineItemItem.LineItemType.Part
                        .IsTire = True
                End Select
                ' This reapplies the row quantity for every type except labor, so only labor keeps
                ' the forced Quantity of 1.
                If row("LineType") <> 68 Then .Quantity = CheckDbNull(row("Quantity"), 0)
                .Cost = CheckDbNull(row("Cost"), 0)
                .PartNumber = CheckDbNull(row("PartNumber"), String.Empty)
                .TotalSale = CheckDbNull(row("TotalSale"), 0)
                .UnitSale = CheckDbNull(row("UnitSale"), 0)
                .Manufacturer = CheckDbNull(row("Manufacturer"), String.Empty)
                .Vendor = CheckDbNull(row("Vendor"), String.Empty)
                .Category = CheckDbNull(row("Category"), String.Empty)
                .CategoryID = CheckDbNull(row("CategoryID"), String.Empty)
                ' A DBNull sequence yields the default False, which CInt turns into 0.
                .SequenceNumber = CInt(CheckDbNull(row("SequenceNumber"), False))
            End With
            Items.Add(Item)
        Next

        Return Items
    End Function

    ''' <summary>
    ''' Employees per line item are not tracked here, so the result is always empty.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As System.Collections.Generic.List(Of LineItemEmployeeItem)
        Return New List(Of LineItemEmployeeItem)
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        'Do Nothing, No Rewards Program Yet
    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()
        'Do Nothing, We Know Where To Find Them.
    End Sub

    ''' <summary>
    ''' The standard list from PaymentTypeItem is returned rather than payment types read from this
    ''' database.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As System.Collections.Generic.List(Of PaymentTypeItem)
        Return PaymentTypeItem.GetStandardPaymentTypes
    End Function

    ''' <summary>
    ''' A row is written only when the payment has a work order with a customer; otherwise nothing
    ''' is inserted. In both cases the same Payment object is returned unchanged. PaymentType is
    ''' fixed at 104, and the chosen type's Description goes into CCType. The payment date comes
    ''' from the server's GETDATE(), and CreditMemoApplied and DepositAmount are 0.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        'Save Work Order Payment
        If Not Payment.WorkOrder Is Nothing AndAlso Not Payment.WorkOrder.Customer Is Nothing Then
            Dim Sql As String = String.Empty
            Sql = " INSERT INTO Payment (CustomerID, ERCID, PaymentType, CCType, CCExperation, Amount, RefNumber, AuthNumber, PaymentDate, Notes,CreditMemoApplied,DepositAmount)"
            Sql &= " VALUES(?, ?, 104, ?, NULL, ?, ?, ?, GETDATE(), NULL, 0, 0)"

            ' The parameter names are only labels; ODBC binds by position in this order:
            ' CustomerID, ERCID, CCType, Amount, RefNumber, AuthNumber.
            Dim cmd As New OdbcCommand(Sql)
            cmd.Parameters.AddWithValue("@CustomerID", Payment.WorkOrder.Customer.CustomerID)
            cmd.Parameters.AddWithValue("@ERCID", Payment.WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@CCType", Payment.PaymentType.Description)
            cmd.Parameters.AddWithValue("@Amount", Payment.Amount)
            ' String.Format("{0}", ...) turns a null reference into an empty string, so RefNumber
            ' and AuthNumber are stored as text and never as NULL.
            cmd.Parameters.AddWithValue("@RefNumber", String.Format("{0}", Payment.TransactionId))
            cmd.Parameters.AddWithValue("@AuthNumber", String.Format("{0}", Payment.AuthorizationCode))
            _DatabaseConnection.Execute(cmd)
        End If

        Return Payment
    End Function
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        'Do Nothing
    End Sub

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of PaymentItem)
        ' Payments are not read back here, so the result is always an empty list.
        Return New List(Of PaymentItem)
    End Function

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As System.Collections.Generic.List(Of PhoneCallItem)
        ' Zero or a negative MaxCount becomes 99999, which in practice removes the row limit.
        If MaxCount <= 0 Then MaxCount = 99999

        Dim Items As New List(Of PhoneCallItem)

        Dim SQL As String = String.Empty

        ' DISTINCT collapses log rows whose selected columns are all identical.
        SQL &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE 1 = 1 "

        ' TOP is filled in before the filters are appended, so the format call sees only the {0}
        ' placeholder.
        SQL = String.Format(SQL, MaxCount)

        ' Comparing a Date with Nothing tests for Date.MinValue. The range applies only when both
        ' bounds are set; a single bound is ignored. The upper bound is midnight of the day after
        ' EndDate, so all calls on EndDate itself are included.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        If Not Customer Is Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' Apostrophes are doubled so the ID stays inside its quoted literal.
            SQL &= String.Format(" AND CustID = '{0}' ", Replace(Customer.CustomerID, "'", "''"))
        End If

        SQL &= " ORDER BY CallDate DESC"

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tbl.Rows
            Dim Item As New PhoneCallItem
            Item.CallDate = row("CallDate")
            Item.CallName = row("CallName")
            Item.PhoneNum = row("PhoneNum")
            ' A customer is attached only when CustID, read with a default of 0, is nonzero;
            ' otherwise Customer stays Nothing.
            If row.TryGetValue("CustID", 0) <> 0 Then Item.Customer = New CustomerItem(row("CustID"))
            ' The CallType text is turned into a direction here, and InsertPhoneCall writes it
            ' back through GetDirection.
            Item.SetDirection(row.TryGetValue("CallType", String.Empty))
            Item.CallDuration = row.TryGetValue("CallDuration", 0)
            Item.Rings = row.TryGetValue("Rings", 0)
            Item.LineNumber = row.TryGetValue("LineNumber", 0)
            Items.Add(Item)
        Next

        Return Items
    End Function
    ''' <summary>
    ''' The parameters follow the column order of the INSERT. CustID is written as DBNull when there
    ''' is no customer or its ID is empty. The same PhoneCall object is returned.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim Sql As String = String.Empty

        Sql &= " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        Sql &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        Dim cmd As New OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        If Not PhoneCall.Customer Is Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            cmd.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(cmd)

        Return PhoneCall
    End Function

    ''' <summary>
    ''' The log row is found by CallDate, LineNumber and PhoneNum together, so these must equal the
    ''' values stored when the call was inserted. Duration, name and rings are always overwritten.
    ''' CustID is overwritten only for a customer update with a non-empty ID.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim Sql As String = String.Empty

        Sql &= " UPDATE BOT_CallerID_Log "
        Sql &= " SET CallDuration = ?, "
        Sql &= "        CallName = ?,  "
        Sql &= "        Rings = ?  "
        If IsCustomerUpdate AndAlso Not PhoneCall.Customer Is Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            Sql &= ", CustID = ? "
        End If
        Sql &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim cmd As New OdbcCommand(Sql)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' This condition must match the one that added ", CustID = ?" above, or the placeholder
        ' and parameter counts would differ.
        If IsCustomerUpdate AndAlso Not PhoneCall.Customer Is Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        ' The WHERE parameters come last because their placeholders follow the optional CustID.
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' With a Nothing customer, a new CustomerExtendedStatsItem with default values is returned.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Item As New CustomerExtendedStatsItem

        If Not Customer Is Nothing Then

            ' Open ERC rows and posted ERCHistory rows are aggregated separately and then summed.
            ' The average divides total spend by the count of non-null totals, and NULLIF turns a
            ' zero count into NULL instead of a divide-by-zero error. For example, two open orders
            ' totalling 300 and one posted order of 100 give TotalSpent 400, TotalVisits 3 and
            ' AverageSpent 400/3. The result is cross-joined with the earliest future appointment.
            Dim SQL As String = "
             DECLARE @CustID int
             SET @CustID = '{0}'
             SELECT * FROM
             (
					SELECT SUM(TotalSpent) AS TotalSpent, SUM(TotalSpent) / NULLIF(SUM(SpentCount), 0) AS AverageSpent, SUM(TotalVisits) AS TotalVisits, MIN(FirstVisited) AS FirstVisited, MAX(LastVisited) AS LastVisited
					FROM (
						SELECT SUM(Total) AS TotalSpent, COUNT(Total) AS SpentCount, COUNT(ERCID) AS TotalVisits, MIN(CreateDate) AS FirstVisited, MAX(CreateDate) AS LastVisited
             			FROM ERC
             			WHERE ERC.CustomerID = @CustID  

						UNION ALL

						SELECT SUM(Total) AS TotalSpent, COUNT(Total) AS SpentCount, COUNT(ERCID) AS TotalVisits, MIN(PostedDate) AS FirstVisited, MAX(PostedDate) AS LastVisited
             			FROM ERCHistory
             			WHERE ERCHistory.CustomerID = @CustID 
					) s1			
				) t2,
             (SELECT MIN(Appointment.AppointmentDate) AS NextAppointment
             	FROM Appointment
             	WHERE Appointment.CustomerID = @CustID AND AppointmentDate > getdate()  
             ) t3
            "

            ' The escaped ID is placed in quotes and then assigned to the int variable @CustID, so
            ' SQL Server must convert it; an ID that is not numeric makes the query fail.
            SQL = String.Format(SQL, Replace(Customer.CustomerID, "'", "''"))
            Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' Aggregates without a GROUP BY return a single row even for a customer with no
            ' orders; its NULLs become 0 or Nothing through CheckDbNull.
            If tbl.Rows.Count = 1 Then
                Dim r As DataRow = tbl.Rows(0)
                Item.TotalVisits = CheckDbNull(r("TotalVisits"), 0)
                Item.TotalSpent = CheckDbNull(r("TotalSpent"), 0)
                Item.AverageSpent = CheckDbNull(r("AverageSpent"), 0)
                Item.LastVisit = CheckDbNull(r("LastVisited"), Nothing)
                Item.FirstVisit = CheckDbNull(r("FirstVisited"), Nothing)
                Item.NextAppointment = CheckDbNull(r("NextAppointment"), Nothing)
            End If
        End If

        Return Item
    End Function
End Class
