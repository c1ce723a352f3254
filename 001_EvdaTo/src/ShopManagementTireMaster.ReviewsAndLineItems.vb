Imports EvdaTo.BayIQHelper
Imports EvdaTo.ReviewItem
Imports System.Data.Odbc
Imports System.String
Imports System.Math
Imports Newtonsoft.Json
Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    Public Overrides Function GetCloudPrint(LastDate As DateTime, ComputerName As String) As List(Of CloudPrintItem)
        Dim Items As New List(Of CloudPrintItem)
        Dim LocationID = GetLocationID()
        If IsNumeric(LocationID) Then
            Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' " & _
                "  AND LocationID  = {2}  ORDER BY DateTimeStamp DESC"
            SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper), GetLocationID)
            Dim tbl As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each row As DataRow In tbl.Rows
                Dim Print As New CloudPrintItem
                Print.PrintType = row("PrintType")
                Print.VehicleID = row("VehicleID")
                Print.CurrentMiles = row("CurrentMiles")
                Print.SelectedInterval = row("SelectedInterval")
                Print.ComputerName = row("ComputerName")
                Print.DateTimeStamp = row("DateTimeStamp")
                Print.StickerData = CheckDBNull(row("StickerData"), String.Empty)
                Items.Add(Print)
            Next
        End If
        Return Items
    End Function

    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)
        Dim tblSummary As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = {0} ", GetLocationID))
        Dim tblDetail As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = {0} ", GetLocationID))
        For Each rowSummary As DataRow In tblSummary.Rows
            Dim ReviewSummary As New ReviewItem
            ReviewSummary.Source = rowSummary("SourceID")
            ReviewSummary.AverageRating = rowSummary("AverageRating")
            ReviewSummary.TotalRatings = rowSummary("TotalRatings")
            For Each rowDetail As DataRow In tblDetail.Rows
                If rowDetail("SourceID") = CInt(ReviewSummary.Source) Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(ReviewSummary.Source)
                    ReviewDetail.Person = rowDetail("Person")
                    ReviewDetail.RatingValue = rowDetail("RatingValue")
                    ReviewDetail.ReviewText = rowDetail("ReviewText")
                    ReviewDetail.ReviewDate = rowDetail("ReviewDate")
                    ReviewSummary.ReviewDetails.Add(ReviewDetail)
                End If
            Next
            Reviews.Add(ReviewSummary)
        Next
        Return Reviews
    End Function

    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewDetailItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL = SQL & " 	INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL = SQL & " 	VALUES (?, ?, ?, ?, ?, ?, getdate())"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL = SQL & "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {1} AND LocationID = {0}) "
        SQL = SQL & "          THEN "
        SQL = SQL & "          " & "		UPDATE  BOT_Text_ReviewSummary"
        SQL = SQL & "          " & "			SET SourceID = {1},"
        SQL = SQL & "          " & "				AverageRating = {2},"
        SQL = SQL & "          " & "				TotalRatings = {3},"
        SQL = SQL & "          " & "				DateTimeStamp = getdate()"
        SQL = SQL & "          " & "		WHERE SourceID = {1} AND LocationID = {0}"
        SQL = SQL & "          ELSE "
        SQL = SQL & "          " & "		INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL = SQL & "          " & "		VALUES ({0}, {1}, {2}, {3})"
        SQL = SQL & "          END IF"
        SQL = String.Format(Globalization.CultureInfo.InvariantCulture, SQL, GetLocationID, CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)
        SQL = " 		INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL = SQL & " 		VALUES ({0}, {1}, {2}, {3})"
        SQL = String.Format(Globalization.CultureInfo.InvariantCulture, SQL, GetLocationID, CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT TOP 20 HINVOICE.CUCD AS CustID, HINVOICE.CUCD_S AS CustLocationID,CUSTOMER.NAME AS CustName"
        SQL = SQL & " FROM HINVOICE LEFT OUTER JOIN"
        SQL = SQL & " 	  BOT_Text_Queue ON HINVOICE.CUCD = BOT_Text_Queue.CustID AND HINVOICE.CUCD_S = BOT_Text_Queue.CustLocationID INNER JOIN"
        SQL = SQL & " 	  CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO "
        SQL = SQL & " WHERE  TRIM(KEYMOD) IN ('', 'NA') AND BOT_Text_Queue.QueueID IS NULL AND "
        SQL = SQL & " 			HINVOICE.INVDATE > DATEADD(day, -7, getdate()) AND"
        SQL = SQL & " 			HINVOICE.SITENO = {0} "
        SQL = SQL & " GROUP BY HINVOICE.CUCD, HINVOICE.CUCD_S, CUSTOMER.NAME"
        SQL = SQL & " ORDER BY MAX(HINVOICE.INVDATE) DESC"
        Dim tblCustomers As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID))
        If tblCustomers.Rows.Count > 0 Then
            Dim Queue As New List(Of Queue)
            Dim Message As String
            Message = Settings("BOT.MessageManager.ReviewRequestMessage")
            If Not Message = String.Empty Then
                For Each rowCustomer As DataRow In tblCustomers.Rows
                    Dim Item As New TextMessageQueueItem
                    Item.QueueTypeID = 1
                    Item.Customer = New CustomerItem(rowCustomer("CustID"), rowCustomer("CustLocationID"))
                    Item.Customer.FullName = rowCustomer("CustName")
                    Item.Message = Message
                    Item.IsSent = False
                    Item.IsDeleted = False
                    InsertTextMessageQueueItem(Item)
                Next
            End If
        End If
    End Sub

    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL = SQL & " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustLocationID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL = SQL & " VALUES (?, ?, ?, ?, ?, ?, ?, ?, getdate())   "
        SQL = SQL & " DECLARE @ID INT"
        SQL = SQL & " SET @ID = (SELECT @@identity)"
        SQL = SQL & " SELECT @ID"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        cmd.Parameters.AddWithValue("@CustLocationID", Queue.Customer.LocationID)
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(cmd)
        Return Queue
    End Function

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL = SQL & " UPDATE BOT_Text_Queue"
        SQL = SQL & " 	SET  "
        SQL = SQL & " 		TextMessage = ?,"
        SQL = SQL & " 		IsSent = ?,"
        SQL = SQL & " 		IsDeleted = ?"
        SQL = SQL & " WHERE QueueID = ?"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As New List(Of TextMessageQueueItem)
        Dim SQL As String = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = {0} ORDER BY DateTimeStamp DESC"
        Dim tblAppts As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, GetLocationID))
        For Each rowMessage As DataRow In tblAppts.Rows
            Dim Item As New TextMessageQueueItem
            Item.Customer = New CustomerItem(rowMessage("CustID"), rowMessage("CustLocationID"))
            Item.Customer.FullName = rowMessage("CustName")
            Item.ContactName = rowMessage("CustName")
            Item.Message = rowMessage("TextMessage")
            Item.QueueID = rowMessage("QueueID")
            Items.Add(Item)
        Next
        Return Items
    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Return New List(Of WorkOrderItem)
    End Function

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)
        Dim SQL As String = String.Empty
        SQL &= " 		SELECT "
        SQL &= " 			 line.INVOICE AS RepairOrderID,"
        SQL &= " 			 line.linenum AS LineItemID,"
        SQL &= " 			 line.linenum AS Sequence,"
        SQL &= " 			 line.descr AS [Description],"
        SQL &= " 			 (line.amount + line.labor) * line.QTY AS Sale,"
        SQL &= " 			 0 AS Sublet,"
        SQL &= " 			 line.QTY AS Qty,"
        SQL &= " 			 line.INVNO  AS PartNo,"
        SQL &= " 			 '' AS WorkPerformed,"
        SQL &= " 			 CASE "
        SQL &= " 				WHEN line.Labor = 0  THEN 0"
        SQL &= " 				ELSE 1"
        SQL &= " 			 END AS Part_Labor, line.Cost, invcat.cat AS CategoryID, invcat.name AS Category, line.linekey"
        SQL &= " 		FROM WINVOICE ro INNER JOIN"
        SQL &= " 			  WTRANS line ON ro.INVOICE = line.INVOICE AND ro.SITENO = line.SITENO LEFT OUTER JOIN"
        SQL &= " INVCAT ON line.CAT = INVCAT.CAT"
        SQL &= " 		WHERE TRIM(ro.KeyMod) = '' AND TRIM(line.KEYMOD) = ''   "
        SQL &= " 					AND line.INVOICE = {0} AND line.SITENO = {1} "
        SQL &= " 		UNION ALL"
        SQL &= " 		SELECT "
        SQL &= " 			 line.INVOICE AS RepairOrderID,"
        SQL &= " 			 line.linenum AS LineItemID,"
        SQL &= " 			 line.linenum AS Sequence,"
        SQL &= " 			 line.descr AS [Description],"
        SQL &= " 			  (line.amount + line.labor) * line.QTY AS Sale,"
        SQL &= " 			 0 AS Sublet,"
        SQL &= " 			 line.QTY AS Qty,"
        SQL &= " 			 line.INVNO  AS PartNo,"
        SQL &= " 			 '' AS WorkPerformed,"
        SQL &= " 			 CASE "
        SQL &= " 				WHEN line.Labor = 0  THEN 0"
        SQL &= " 				ELSE 1"
        SQL &= " 			 END AS Part_Labor,"
        SQL &= " 		line.cost, invcat.cat AS CategoryID, invcat.name AS Category, line.linenum AS linekey"
        SQL &= " 		FROM  HINVOICE ro INNER JOIN"
        SQL &= " 			  TRANS line ON ro.INVOICE = line.INVOICE AND ro.SITENO = line.SITENO LEFT OUTER JOIN"
        SQL &= " INVCAT ON line.CAT = INVCAT.CAT"
        SQL &= " 		WHERE TRIM(ro.KeyMod) = '' AND TRIM(line.KEYMOD) = ''   "
        SQL &= " 					AND line.INVOICE = {0} AND line.SITENO = {1}"
        SQL &= " 		ORDER BY Sequence"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID, WorkOrder.LocationID)
        Dim tblLineItems As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tblLineItems.Rows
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
            LineItem.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID, WorkOrder.LocationID)
            LineItem.LineItemID = row("linekey")
            LineItem.Description = CheckDBNull(row("description"), String.Empty)
            LineItem.WorkPerformed = CheckDBNull(row("WorkPerformed"), String.Empty)
            LineItem.Quantity = CheckDBNull(row("Qty"), 0)
            LineItem.Cost = CheckDBNull(row("Cost"), 0)
            LineItem.PartNumber = CheckDBNull(row("partno"), String.Empty)
            LineItem.TotalSale = CheckDBNull(row("Sale"), 0)
            LineItem.Category = CheckDBNull(row("Category"), String.Empty)
            LineItem.CategoryID = CheckDBNull(row("CategoryID"), String.Empty)
            LineItem.SequenceNumber = CheckDBNull(row("Sequence"), 0)
            LineItems.Add(LineItem)
        Next
        Return LineItems
    End Function

    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim Employees As New List(Of LineItemEmployeeItem)
        Dim SQL As String = "SELECT 1 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH1 = E.ECUCD AND line.MECH1_S = E.SITENO
	                WHERE line.INVOICE = {0} AND line.SITENO = {1} AND line.linenum = {2}
                UNION SELECT 2 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH2 = E.ECUCD AND line.MECH2_S = E.SITENO
	                WHERE line.INVOICE = {0} AND line.SITENO = {1} AND line.linenum = {2}
                UNION SELECT 3 AS LineItemEmployeeID, E.ECUCD AS EmployeeId, E.NAME AS NAME, E.SITENO
	                FROM TRANS AS line JOIN EMPLOYEE E ON line.MECH3 = E.ECUCD AND line.MECH3_S = E.SITENO  
	                    WHERE line.INVOICE = {0} AND line.SITENO = {1} AND line.linenum = {2}"
        SQL = String.Format(SQL, LineItem.WorkOrder.WorkOrderID, LineItem.WorkOrder.LocationID, LineItem.LineItemID)
        Dim tblEmployees As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tblEmployees.Rows
            Dim LaborEmployee As New LineItemEmployeeItem
            With LaborEmployee
                .LineItemEmployeeID = LineItem.GetServiceHistoryId & "|" & LineItem.WorkOrder.GetServiceHistoryId & "|" & row("LineItemEmployeeID")
                .Employee = New EmployeeItem
                .Employee.EmployeeID = row("EmployeeId")
                .Employee.LocationID = row("SITENO")
                .Employee.Name = row("NAME")
                .ActualHours = 0D
                .AssignedHours = 0D
                .LaborCost = 0D
            End With
            Employees.Add(LaborEmployee)
        Next
        Return Employees
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As TransactionData)
        'Do nothing
    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()
        'Do nothing
    End Sub
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Return PaymentTypeItem.GetStandardPaymentTypes
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        'intentionally do nothing

    End Sub

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        Return New PaymentItem
    End Function

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        'intentionally do nothing
        Return New List(Of PaymentItem)
    End Function

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999
        Dim Items As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CustLocationID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE LocationID = {1}  "
        SQL = String.Format(SQL, MaxCount, GetLocationID)
        If Not StartDate = Nothing AndAlso Not EndDate = Nothing Then _
            SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        If Not Customer Is Nothing AndAlso Not Customer.CustomerID = String.Empty Then _
            SQL &= String.Format(" AND CustID = '{0}' AND CustLocationID = '{1}'  ", Parameter(Customer.CustomerID), Parameter(Customer.LocationID))
        SQL &= " ORDER BY CallDate DESC"
        Dim tblAppts As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In tblAppts.Rows
            Dim PhoneCall As New PhoneCallItem
            PhoneCall.CallDate = row("CallDate")
            PhoneCall.CallName = row("CallName")
            PhoneCall.PhoneNum = row("PhoneNum")
            If Not IsDBNull(row("CustID")) AndAlso Not IsDBNull(row("CustLocationID")) _
            Then PhoneCall.Customer = New CustomerItem(row("CustID").ToString, row("CustLocationID").ToString)
            PhoneCall.SetDirection(row.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = row.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = row.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = row.TryGetValue("LineNumber", 0)
            Items.Add(PhoneCall)
        Next
        Return Items
    End Function

    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_CallerID_Log (LocationID, CallDate, CallName, PhoneNum, CustID, CustLocationId, CallType, CallDuration, Rings, LineNumber) "
        SQL &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        If Not PhoneCall.Customer Is Nothing AndAlso Not PhoneCall.Customer.CustomerID = String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
            cmd.Parameters.AddWithValue("@CustLocationId", PhoneCall.Customer.LocationID)
        Else
            cmd.Parameters.AddWithValue("@CustID", DBNull.Value)
            cmd.Parameters.AddWithValue("@CustLocationId", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(cmd)
        Return PhoneCall
    End Function

End Class
