Imports System.Management
Imports System.Net
Imports System.Net.Mail
Imports System.Transactions
Imports Newtonsoft.Json


Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Layout
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Windows.Forms

Imports System.Data.SqlClient
Imports Ionic.Zip


Imports BayIQHelper


Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

#Region "Reviews"
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)

        Dim ReviewSummaryData As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Text_ReviewSummary")
        Dim ReviewDetailData As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Text_ReviewDetail")

        For Each rowReview As DataRow In ReviewSummaryData.Rows
            Dim NewReview As New ReviewItem
            NewReview.Source = rowReview("SourceID")
            NewReview.AverageRating = rowReview("AverageRating")
            NewReview.TotalRatings = rowReview("TotalRatings")

            For Each rowReviewDetail As DataRow In ReviewDetailData.Rows
                If rowReviewDetail("SourceID") = NewReview.Source Then
                    Dim NewReviewDetail As New ReviewItem.ReviewDetailItem(NewReview.Source)
                    NewReviewDetail.Person = rowReviewDetail("Person")
                    NewReviewDetail.RatingValue = rowReviewDetail("RatingValue")
                    NewReviewDetail.ReviewText = rowReviewDetail("ReviewText")
                    NewReviewDetail.ReviewDate = rowReviewDetail("ReviewDate")

                    NewReview.ReviewDetails.Add(NewReviewDetail)
                End If
            Next

            Reviews.Add(NewReview)
        Next

        Return Reviews
    End Function

    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim sSQL As String = String.Empty

        sSQL += " 	INSERT INTO  BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        sSQL += " 	VALUES (?, ?, ?, ?, ?, now())"

        Dim dbCommand As New Odbc.OdbcCommand(sSQL)
        dbCommand.Parameters.AddWithValue("@SourceID", ReviewDetail.Source)
        dbCommand.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        dbCommand.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        dbCommand.Parameters.AddWithValue("@ReviewText", ReviewDetail.ReviewText)
        dbCommand.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(dbCommand)
    End Sub

    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim sSQL As String = String.Format("SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {0}", Review.Source)
        Dim checkData As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        If checkData.Rows.Count = 1 Then
            sSQL = " 		UPDATE  BOT_Text_ReviewSummary"
            sSQL += " 			SET "
            sSQL += " 				AverageRating = ?,"
            sSQL += " 				TotalRatings = ?,"
            sSQL += " 				DateTimeStamp = now()"
            sSQL += " 		WHERE SourceID = ?"

            Dim updateCommand As New Odbc.OdbcCommand(sSQL)
            updateCommand.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
            updateCommand.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
            updateCommand.Parameters.AddWithValue("@SourceID", Review.Source)

            _DatabaseConnection.Execute(updateCommand)
        Else
            sSQL = " 		INSERT INTO  BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
            sSQL += " 		VALUES (?, ?, ?)"

            Dim insertCommand As New Odbc.OdbcCommand(sSQL)
            insertCommand.Parameters.AddWithValue("@SourceID", Review.Source)
            insertCommand.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
            insertCommand.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)

            ' Insert
            _DatabaseConnection.Execute(insertCommand)
        End If
    End Sub

    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim sSQL As String = String.Empty

        sSQL += "SELECT top 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC"

        Dim LastQueueDate As DateTime = DateTime.MinValue
        Dim LastQueueData As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        If LastQueueData.Rows.Count > 0 Then
            LastQueueDate = LastQueueData.Rows(0)("DateTimeStamp")
        End If

        sSQL = "          SELECT DISTINCT TOP 30 HRO.CUST_NO AS CustID, Customer.BNAME AS CustName"
        sSQL += "          FROM  (BOT_Text_Queue RIGHT JOIN (Customer INNER JOIN HRO ON Customer.CUST_NO = HRO.CUST_NO) ON BOT_Text_Queue.CustID = HRO.CUST_NO) "
        sSQL += "          WHERE CDATE(IIF(HRO.CLOSED IS NULL, #01/01/1900#, HRO.CLOSED)) >  "
        If LastQueueDate = DateTime.MinValue OrElse LastQueueDate < "1/1/2000" Then
            sSQL += " DATEADD('d', -7, now()) " ' Default is 7 days
        Else
            sSQL += " CDate(#" & LastQueueDate.AddDays(-2).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) "

        End If

        sSQL += "     AND CDate(IIF(HRO.CLOSED IS NULL, #01/01/1900#, HRO.CLOSED)) < Format (now(), 'Short Date') AND BOT_Text_Queue.QueueID IS NULL"


        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        If dt.Rows.Count > 0 Then

            Dim queued As New List(Of String)
            Dim message As String
            Dim queue As TextMessageQueueItem
            message = Settings("BOT.MessageManager.ReviewRequestMessage")
            If message <> String.Empty Then
                For Each row As DataRow In dt.Rows
                    queue = New TextMessageQueueItem()

                    queue.QueueTypeID = 1 'Review Request
                    queue.Customer = New CustomerItem(row("CustID"))
                    queue.Customer.Fullname = row("CustName")
                    queue.Message = message
                    queue.IsSent = False
                    queue.IsDeleted = False

                    ' Make sure we only queue one message per customer
                    If Not queued.Contains(queue.Customer.CustomerId) Then
                        InsertTextMessageQueueItem(queue)
                        queued.Add(queue.Customer.CustomerId)
                    End If

                Next
            End If
        End If
    End Sub

    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim sSQL As String = String.Empty

        sSQL += " INSERT INTO BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        sSQL += " VALUES (?, ?, ?, ?, ?, ?, Now())"

        Dim dbCommand As New Odbc.OdbcCommand(sSQL)
        dbCommand.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        dbCommand.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        dbCommand.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        dbCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        dbCommand.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        dbCommand.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        _DatabaseConnection.Execute(dbCommand)

        Queue.QueueID = _DatabaseConnection.Scalar("SELECT TOP 1 QueueID FROM BOT_Text_Queue ORDER BY QueueID DESC")

        Return Queue
    End Function

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim sSQL As String = String.Empty
        sSQL += " UPDATE  BOT_Text_Queue"
        sSQL += " 	SET  "
        sSQL += " 		TextMessage = ?,"
        sSQL += " 		IsSent = ?,"
        sSQL += " 		IsDeleted = ?"
        sSQL += " WHERE QueueID = ? "

        Dim dbCommand As New Odbc.OdbcCommand(sSQL)
        dbCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        dbCommand.Parameters.AddWithValue("@IsSent", CInt(Queue.IsSent))
        dbCommand.Parameters.AddWithValue("@IsDeleted", CInt(Queue.IsDeleted))
        dbCommand.Parameters.AddWithValue("@QueueID", Queue.QueueID)

        _DatabaseConnection.Execute(dbCommand)
    End Sub

    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Queues As New List(Of TextMessageQueueItem)
        Dim sSQL As String = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each row As DataRow In dt.Rows
            Dim queue As New TextMessageQueueItem
            queue.Customer = New CustomerItem(row("CustID"))
            queue.Customer.Fullname = row("CustName")
            queue.ContactName = row("CustName")
            queue.Message = row("TextMessage")
            queue.QueueID = row("QueueID")
            Queues.Add(queue)
        Next

        Return Queues
    End Function
#End Region


#Region "WorkOrders"
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function
#End Region


#Region "LineItems"
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)
        Dim sSQL As String = String.Empty
        sSQL += "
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
                     FROM {1} LEFT JOIN
                            CATAGORY ON {1}.CATAGORY = CATAGORY.CATAGORY
                     WHERE {1}.RO_NO = '{0}' AND ((({1}.[ITEM_NO])<>''))  AND DECLINED = 0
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
                     FROM Catagory RIGHT JOIN ({1} INNER JOIN ({2} LEFT JOIN Supplier ON {2}.SUPPLIER = Supplier.SUPPLIER) ON ({1}.RO_NO = {2}.RO_NO) AND ({1}.ITEM_NO = {2}.ITEM_NO)) ON Catagory.CATAGORY = {1}.CATAGORY
                     WHERE {2}.RO_NO = '{0}' AND ((({2}.[ITEM_NO])<>''))  AND {2}.DECLINED = 0 AND {1}.DECLINED = 0
                     ORDER BY Sequence
            "
        'WorkOrder.WorkOrderID, Labor, Parts
        Dim Labor As String = "Labor"
        Dim Parts As String = "Parts"
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                Labor = "ELabor"
                Parts = "EParts"
            Case WorkOrderItem.OrderType.Invoice
                Labor = "HLabor"
                Parts = "HParts"
        End Select

        sSQL = String.Format(sSQL, Parameter(WorkOrder.WorkOrderID), Labor, Parts)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each row As DataRow In data.Rows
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

            LineItem.LineItemID = row("LineItemID").ToString
            LineItem.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            LineItem.Description = CheckDbNull(row("description"), String.Empty)
            LineItem.WorkPerformed = CheckDbNull(row("WorkPerformed"), String.Empty)
            LineItem.Quantity = CheckDbNull(row("Quantity"), 0)
            LineItem.Cost = CheckDbNull(row("Cost"), 0)
            LineItem.PartNumber = CheckDbNull(row("partno"), String.Empty)
            LineItem.Hours = CheckDbNull(row("HoursCharged"), 0)
            LineItem.TotalSale = CheckDbNull(row("TotalSale"), 0)
            LineItem.UnitSale = CheckDbNull(row("UnitSale"), 0)
            LineItem.Manufacturer = CheckDbNull(row("Manufacturer"), String.Empty)
            LineItem.Vendor = CheckDbNull(row("Vendor"), String.Empty)
            LineItem.Category = CheckDbNull(row("Category"), String.Empty)
            LineItem.CategoryID = CheckDbNull(row("CategoryID"), String.Empty)

            If Not IsDBNull(row("Sequence")) Then
                If IsNumeric(row("Sequence")) Then
                    LineItem.SequenceNumber = row("Sequence")
                End If
            End If

            LineItems.Add(LineItem)
        Next

        Return LineItems
    End Function

    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        ' Labor.SubLabor - Y if yes, N if no
        ' Need to use select case to insert the correct number for each type

        Dim sSQL As String = "SELECT L.row_GUID AS LineItemEmployeeID, L.RO_NO AS RepairOrderID, L.row_GUID AS LineItemID, L.ITEM_NO AS LineItemNumber,
                IIf([L].[TIME] Is Null,0,[L].[TIME])*IIf([L].[T_COST] Is Null,0,[L].[T_COST]) AS LaborCost,
                IIf([L].[TIME] Is Null,0,[L].[TIME]) AS LaborHours,
                IIf([L].[ELAPSED] Is Null,0,[L].[ELAPSED]) AS ActualHours,
                T.row_Guid AS EmployeeID,
                IIF(E.BNAME IS NULL, '', E.BNAME) as FullName
                FROM (Labor AS L 
                INNER JOIN Tech AS T ON L.TECH_NO = T.TECH)
                INNER JOIN Employee AS E ON T.TECH_NAME = E.BNAME
                WHERE (L.SubLabor=False) AND (L.row_GUID='{0}') AND (L.ITEM_NO<>'')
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
                WHERE (SL.SubLabor=True) AND (L.row_GUID='{0}') AND (SL.ITEM_NO='');"
        sSQL = String.Format(sSQL, Parameter(LineItem.LineItemID))

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each row As DataRow In data.Rows
            Dim LineItemEmployee As New LineItemEmployeeItem
            With LineItemEmployee
                .LineItemEmployeeID = row("LineItemEmployeeID").ToString
                .Employee = New EmployeeItem With {
                    .EmployeeID = row("EmployeeId").ToString,
                    .Name = row("FullName")
                }
                .ActualHours = CheckDbNull(row("ActualHours"), 0)
                .AssignedHours = CheckDbNull(row("LaborHours"), 0)
                .LaborCost = CheckDbNull(row("LaborCost"), 0)
            End With
            LineItemEmployees.Add(LineItemEmployee)

        Next

        Return LineItemEmployees
    End Function

#End Region

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As TransactionData)
        Dim sSQL As String = String.Empty
        sSQL += " INSERT INTO {1} (RO_NO, LABOR_OP, DESC_LINES, Charge, ITEM_NO,   ROWID)"
        sSQL += " SELECT '{0}', 0, 'Rewards Points', -{2}, '99',  '{3}'"
        Dim Labor = "Labor"
        Select Case ShopManagementWorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Invoice

            Case WorkOrderItem.OrderType.Estimate
                Labor = "ELabor"
        End Select
        sSQL = String.Format(sSQL, Parameter(ShopManagementWorkOrder.WorkOrderID), Labor, RewardsTransaction.transaction.rewards.point_dollar, Guid.NewGuid().ToString)

        _DatabaseConnection.Execute(sSQL)
    End Sub

#Region "Phone Home"
    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub
#End Region

#Region "Payment Types"
    Public Overrides Function GetPaymentTypes() As System.Collections.Generic.List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)
        Dim sSQL As String = String.Empty
        sSQL += "  select paytype_guid as PaymentTypeID, [Name] AS Description from cards WHERE Inactive = 0 order by [Name] "

        Dim types As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each row In types.Rows
            PaymentTypes.Add(New PaymentTypeItem(row.item("PaymentTypeID").ToString, row.item("Description")))
        Next
        Return PaymentTypes
    End Function
#End Region

#Region "Payments"
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Not Payment.WorkOrder Is Nothing AndAlso Not Payment.WorkOrder.Customer Is Nothing Then
            Dim PaymentPosition As String = _DatabaseConnection.Scalar("SELECT TOP 1 POSITION FROM CARDS WHERE PayType_Guid = '{" & Parameter(Payment.PaymentType.PaymentTypeID) & "}'")
            Dim sSQL As String = " INSERT INTO Advance ([DATE], BOXFER, RO_NO, REFERENCE, Authorization, Expiration, AMOUNT, TYPE, CUST_NO, AddPayment,  PAYTYPE_GUID, ROW_GUID)"
            sSQL += " SELECT DATE(), 0, '{0}', '{1}', '{2}', '', {3}, '{7}', '{4}', 0, '{5}', '{6}'"
            sSQL = String.Format(sSQL, Parameter(Payment.WorkOrder.WorkOrderID), Parameter(Payment.TransactionId), Parameter(Payment.AuthorizationCode), Payment.Amount, Parameter(Payment.WorkOrder.Customer.CustomerID), Parameter(Payment.PaymentType.PaymentTypeID), Guid.NewGuid.ToString(), Parameter(PaymentPosition))
            _DatabaseConnection.Execute(sSQL)
        End If
        Return Payment
    End Function
#End Region

#Region "Signatures"
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub
#End Region

#Region "Payments"
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function
#End Region

#Region "Phone Calls"
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999

        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim sSQL As String = String.Empty
        sSQL += " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        sSQL += " FROM BOT_CallerID_Log"
        sSQL += " WHERE 1 = 1 "
        sSQL = String.Format(sSQL, MaxCount)

        If StartDate <> DateTime.MinValue AndAlso EndDate <> DateTime.MinValue Then
            sSQL += String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), EndDate.AddDays(1).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
        End If
        If Not Customer Is Nothing AndAlso Customer.CustomerID <> String.Empty Then
            sSQL += String.Format(" AND CustID = '{0}' ", Parameter(Customer.CustomerID))
        End If


        sSQL += " ORDER BY CallDate DESC"

        Dim dataPhoneCalls As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each rowPhoneCall As DataRow In dataPhoneCalls.Rows
            Dim ThePhoneCall As New PhoneCallItem
            ThePhoneCall.CallDate = rowPhoneCall("CallDate")
            ThePhoneCall.CallName = rowPhoneCall("CallName")
            ThePhoneCall.PhoneNum = rowPhoneCall("PhoneNum")
            If Not IsDBNull(rowPhoneCall("CustID")) Then
                If Not rowPhoneCall("CustID") = String.Empty AndAlso rowPhoneCall("CustID") <> "NULL" Then
                    ThePhoneCall.Customer = New CustomerItem(rowPhoneCall("CustID"))
                End If
            End If
            ThePhoneCall.SetDirection(Extensions.TryGetValue(rowPhoneCall, "CallType", String.Empty))
            ThePhoneCall.CallDuration = Extensions.TryGetValue(rowPhoneCall, "CallDuration", 0)
            ThePhoneCall.Rings = Extensions.TryGetValue(rowPhoneCall, "Rings", 0)
            ThePhoneCall.LineNumber = Extensions.TryGetValue(rowPhoneCall, "LineNumber", 0)
            PhoneCalls.Add(ThePhoneCall)
        Next


        Return PhoneCalls
    End Function
#End Region

End Class
