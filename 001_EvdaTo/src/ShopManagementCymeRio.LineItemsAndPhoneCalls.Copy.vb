Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Web
Imports Newtonsoft.Json
Imports EvdaTo.Extensions

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

#Region "Text Messages"

    ''' <summary>
    ''' Each queued row maps to one item whose customer is built from CustID and named from
    ''' CustName.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As System.Collections.Generic.List(Of TextMessageQueueItem)
        Dim ret As New List(Of TextMessageQueueItem)

        ' Only unsent, undeleted messages are returned, newest first.
        Dim sql As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows
            Dim rItem As New TextMessageQueueItem
            rItem.Customer = New CustomerItem(dr("CustID"))
            rItem.Customer.FullName = dr("CustName")
            rItem.ContactName = dr("CustName")
            rItem.Message = dr("TextMessage")
            rItem.QueueID = dr("QueueID")

            ret.Add(rItem)
        Next

        Return ret
    End Function

#End Region

#Region "Status Tracker"

    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of WorkOrderItem)
        Return New List(Of WorkOrderItem)
    End Function

#End Region

#Region "ShopManagementCymeRio Line Items"

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim ret As New List(Of LineItemItem)

        ' Posted orders (ERCHistory tables) and open orders (ERC tables) are combined with
        ' UNION ALL, so one ID can draw rows from both. The final ORDER BY sorts the combined
        ' set.
        Dim sql As String = "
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

        ' Round-tripping the ID through Long.Parse means only a parsed whole number is
        ' formatted into the SQL text. A non-numeric ID throws a FormatException before any
        ' query runs.
        sql = String.Format(sql, Long.Parse(WorkOrder.WorkOrderID, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows
            Dim newItem As New LineItemItem
            With newItem
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .LineItemID = dr("LineItemId")
                .Description = Utilities.CheckDbNull(dr("description"), String.Empty)
                .WorkPerformed = Utilities.CheckDbNull(dr("Notes"), String.Empty)
                .Quantity = Utilities.CheckDbNull(dr("Quantity"), 0)

                ' LineType codes not listed here leave LineType at its default.
                Select Case dr("LineType")
                    Case 67
                        .LineType = LineItemItem.LineItemType.Part
                    Case 68
                        .LineType = LineItemItem.LineItemType.Labor
                        ' For labor lines the Quantity column holds hours.
                        .Hours = Utilities.CheckDbNull(dr("Quantity"), 0)
                        .Quantity = 1
                    Case 69
                        .LineType = LineItemItem.LineItemType.Sublet
                    ' A note line keeps its text in Notes, so that text becomes the
                    ' Description and WorkPerformed is cleared.
                    Case 111
                        .LineType = LineItemItem.LineItemType.Note
                        .Description = .WorkPerformed
                        .WorkPerformed = String.Empty
                    Case 70
                        .LineType = LineItemItem.LineItemType.Part
                        .IsTire = True
                End Select

                If dr("LineType") <> 68 Then .Quantity = Utilities.CheckDbNull(dr("Quantity"), 0)
                .Cost = Utilities.CheckDbNull(dr("Cost"), 0)
                .PartNumber = Utilities.CheckDbNull(dr("PartNumber"), String.Empty)
                .TotalSale = Utilities.CheckDbNull(dr("TotalSale"), 0)
                .UnitSale = Utilities.CheckDbNull(dr("UnitSale"), 0)
                .Manufacturer = Utilities.CheckDbNull(dr("Manufacturer"), String.Empty)
                .Vendor = Utilities.CheckDbNull(dr("Vendor"), String.Empty)
                .Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
                .SequenceNumber = Utilities.CheckDbNull(dr("SequenceNumber"), False)
            End With
            ret.Add(newItem)
        Next

        Return ret
    End Function

#End Region

#Region "ShopManagementCymeRio Line Items Employees"

    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Return New List(Of LineItemEmployeeItem)
    End Function

#End Region

#Region "ShopManagementCymeRio Customer Rewards"

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub

#End Region

#Region "Stock Type Sales"

    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Return PaymentTypeItem.GetStandardPaymentTypes()
    End Function

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem

        ' Without a work order and customer, nothing is written and the payment is returned
        ' unchanged.
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim sql As String = String.Empty

            ' ODBC binds ? placeholders by position, not by name. The AddWithValue calls below
            ' must stay in column order.
            sql = " INSERT INTO Payment (CustomerID, ERCID, PaymentType, CCType, CCExperation, Amount, RefNumber, AuthNumber, PaymentDate, Notes,CreditMemoApplied,DepositAmount)"
            sql += " SELECT ?,?,104,?,NULL,?,?,?,GETDATE(),NULL,0,0"

            Dim cmd As New System.Data.Odbc.OdbcCommand(sql)
            cmd.Parameters.AddWithValue("@CustomerID", Payment.WorkOrder.Customer.CustomerID)
            cmd.Parameters.AddWithValue("@ERCID", Payment.WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@CCType", Payment.PaymentType.Description)
            cmd.Parameters.AddWithValue("@Amount", Payment.Amount)
            ' A null transaction ID or auth code is stored as an empty string rather than
            ' NULL.
            cmd.Parameters.AddWithValue("@RefNumber", If(Payment.TransactionId, String.Empty))
            cmd.Parameters.AddWithValue("@AuthNumber", If(Payment.AuthorizationCode, String.Empty))

            _DatabaseConnection.Execute(cmd)
        End If

        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub

#End Region

#Region "Credit Cards"

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function

#End Region

#Region "Caller ID"

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' Zero or a negative count means effectively no limit, capped at 99999 rows.
        If MaxCount <= 0 Then MaxCount = 99999
        Dim ret As New List(Of PhoneCallItem)

        Dim sql As String = String.Empty
        sql += " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        sql += " FROM BOT_CallerID_Log"
        sql += " WHERE 1 = 1 "
        ' TOP is formatted in first because the filters appended below are not passed through
        ' this Format call.
        sql = String.Format(sql, MaxCount)

        ' An unset Date equals Date.MinValue, so the range filter applies only when both dates
        ' are given.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            ' The range covers whole days: from midnight of the start day up to, but not
            ' including, midnight after the end day.
            sql += String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' The customer ID is parsed as a whole number before it goes into the SQL. A
            ' non-numeric ID throws here.
            sql += String.Format(" AND CustID = {0} ", Long.Parse(Customer.CustomerID, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        End If

        sql += " ORDER BY CallDate DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows
            Dim newItem As New PhoneCallItem
            newItem.CallDate = dr("CallDate")
            newItem.CallName = dr("CallName")
            newItem.PhoneNum = dr("PhoneNum")
            ' A CustID of 0 leaves Customer as Nothing, meaning the caller is not linked to a
            ' customer.
            If dr.TryGetValue("CustID", 0) <> 0 Then
                newItem.Customer = New CustomerItem(dr("CustID"))
            End If
            newItem.SetDirection(dr.TryGetValue("CallType", String.Empty))
            newItem.CallDuration = dr.TryGetValue("CallDuration", 0)
            newItem.Rings = dr.TryGetValue("Rings", 0)
            newItem.LineNumber = dr.TryGetValue("LineNumber", 0)
            ret.Add(newItem)
        Next

        Return ret
    End Function

    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim sql As String = String.Empty
        ' The parameter order below must match the column list, because ODBC binds by
        ' position.
        sql += " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        sql += " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        Dim cmd As New System.Data.Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing or empty customer ID is stored as NULL so the call is logged unlinked.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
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
    ''' The row is matched on CallDate, LineNumber and PhoneNum together. Every row sharing all
    ''' three values is updated.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim sql As String = String.Empty
        sql += " UPDATE BOT_CallerID_Log "
        sql += " SET CallDuration = ?, "
        sql += "        CallName = ?,  "
        sql += "        Rings = ?  "
        ' CustID changes only on a customer update that carries a non-empty ID; otherwise the
        ' stored link is kept.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then sql += ", CustID = ? "
        sql += " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim cmd As New System.Data.Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' This condition must stay identical to the one that adds "CustID = ?". Otherwise the
        ' placeholder and parameter counts no longer line up.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        ' These three come last because the WHERE placeholders follow the SET placeholders.
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

        _DatabaseConnection.Execute(cmd)
    End Sub

#End Region

#Region "Customer Extended Stats"


    ''' <summary>
    ''' Returns an empty stats item when Customer is Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim ret As New CustomerExtendedStatsItem
        If Customer IsNot Nothing Then

            ' Both parts are aggregates without GROUP BY, so their cross join always yields
            ' exactly one row. With no orders or future appointments, the sums, dates and
            ' NextAppointment come back NULL.
            Dim sql As String = "
             DECLARE @CustID int
             SET @CustID = {0}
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
            ' The customer ID must parse as a whole number, or this throws before the query
            ' runs.
            sql = String.Format(sql, Long.Parse(Customer.CustomerID, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                ' NULL totals become 0, and NULL dates become Nothing.
                ret.TotalVisits = Utilities.CheckDbNull(dr("TotalVisits"), 0)
                ret.TotalSpent = Utilities.CheckDbNull(dr("TotalSpent"), 0)
                ret.AverageSpent = Utilities.CheckDbNull(dr("AverageSpent"), 0)
                ret.LastVisit = Utilities.CheckDbNull(dr("LastVisited"), Nothing)
                ret.FirstVisit = Utilities.CheckDbNull(dr("FirstVisited"), Nothing)
                ret.NextAppointment = Utilities.CheckDbNull(dr("NextAppointment"), Nothing)
            End If

        End If

        Return ret
    End Function

#End Region

End Class
