Imports System.Data.OleDb
Imports EvdaTo.BayIQHelper
Imports Newtonsoft.Json
Imports EvdaTo.WebService.RepairShoppr.Responses

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)

        Dim SummaryDT = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Text_ReviewSummary")
        Dim DetailDT = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Text_ReviewDetail")
        For Each SummaryDR As DataRow In SummaryDT.Rows
            Dim SummaryItem = New ReviewItem()
            SummaryItem.Source = CType(SummaryDR("SourceID"), ReviewItem.ReviewSource)
            SummaryItem.AverageRating = CType(SummaryDR("AverageRating"), Decimal)
            SummaryItem.TotalRatings = CType(SummaryDR("TotalRatings"), Integer)

            For Each DetailDR As DataRow In DetailDT.Rows
                If DetailDR("SourceID") = SummaryItem.Source Then
                    Dim DetailItem = New ReviewItem.ReviewDetailItem(SummaryItem.Source)
                    DetailItem.Person = CType(DetailDR("Person"), String)
                    DetailItem.RatingValue = CType(DetailDR("RatingValue"), Integer)
                    DetailItem.ReviewText = CType(DetailDR("ReviewText"), String)
                    DetailItem.ReviewDate = CType(DetailDR("ReviewDate"), Date)
                    SummaryItem.ReviewDetails.Add(DetailItem)
                End If
            Next

            Reviews.Add(SummaryItem)
        Next

        Return Reviews
    End Function
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

        Dim SQL As String = String.Empty
        SQL &= " 	INSERT INTO  BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES ({0}, {1}, '{2}', '{3}', #{4}#, now())"

        SQL = String.Format(SQL, CType(ReviewDetail.Source, Integer), ReviewDetail.RatingValue, Utilities.Parameter(ReviewDetail.Person),
                            Utilities.Parameter(ReviewDetail.ReviewText), ReviewDetail.ReviewDate.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

        _DatabaseConnection.Execute(SQL)
    End Sub
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)

        'check if we already have a summary row.
        'if we do then update it
        'if we don't insert it
        Dim SQL As String = String.Format("SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {0}", CType(Review.Source, Integer))

        Dim DT = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count = 1 Then
            SQL = " 		UPDATE  BOT_Text_ReviewSummary"
            SQL &= " 			SET "
            SQL &= " 				AverageRating = {1},"
            SQL &= " 				TotalRatings = {2},"
            SQL &= " 				DateTimeStamp = now()"
            SQL &= " 		WHERE SourceID = {0}"

            _DatabaseConnection.Execute(String.Format(SQL, CType(Review.Source, Integer), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings))
        Else
            SQL = " 		INSERT INTO  BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
            SQL &= " 		VALUES ({0}, {1}, {2})"
            _DatabaseConnection.Execute(String.Format(SQL, CType(Review.Source, Integer), Review.AverageRating.ToString(System.Globalization.CultureInfo.InvariantCulture), Review.TotalRatings))
        End If

    End Sub
    Public Overrides Sub InsertTextMessageQueueReviewRequests()

        Dim SQL As String = String.Empty
        SQL &= "SELECT top 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim LastWorkOrderDate As Date = Nothing
        Dim DT = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count > 0 Then
            LastWorkOrderDate = CType(DT.Rows(0)("DateTimeStamp"), Date)
        End If

        SQL = "          SELECT DISTINCT TOP 30 HRO.CUST_NO AS CustID, Customer.BNAME AS CustName"
        SQL &= "          FROM  (BOT_Text_Queue RIGHT JOIN (Customer INNER JOIN HRO ON Customer.CUST_NO = HRO.CUST_NO) ON BOT_Text_Queue.CustID = HRO.CUST_NO) "
        SQL &= "          WHERE CDATE(IIF(HRO.CLOSED IS NULL, #01/01/1900#, HRO.CLOSED)) >  "
        If LastWorkOrderDate = Nothing OrElse LastWorkOrderDate < CType("1/1/2000", Date) Then
            SQL &= " DATEADD('d', -7, now()) "
        Else
            SQL &= " CDate(#" & LastWorkOrderDate.AddDays(-2).ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "#) "
        End If
        SQL &= "     AND CDate(IIF(HRO.CLOSED IS NULL, #01/01/1900#, HRO.CLOSED)) < Format (now(), 'Short Date') AND BOT_Text_Queue.QueueID IS NULL"


        Dim WorkOrders = _DatabaseConnection.FillDataTable(SQL)

        If WorkOrders.Rows.Count > 0 Then
            Dim CustomersProcessed As New List(Of String)

            Dim Message As String = CType(Settings("BOT.MessageManager.ReviewRequestMessage"), String)
            If Message = String.Empty Then
                Exit Sub
            End If

            For Each DR As DataRow In WorkOrders.Rows

                Dim newItem As New TextMessageQueueItem()
                newItem.QueueTypeID = 1
                newItem.Customer = New CustomerItem(CType(DR("CustID"), String))
                newItem.Customer.FullName = CType(DR("CustName"), String)
                newItem.Message = Message
                newItem.IsSent = False
                newItem.IsDeleted = False

                If Not CustomersProcessed.Contains(newItem.Customer.CustomerID) Then
                    InsertTextMessageQueueItem(newItem)
                    CustomersProcessed.Add(newItem.Customer.CustomerID)
                End If

            Next

        End If

    End Sub
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES ({0}, '{1}', '{2}', '{3}', {4}, {5}, Now())"

        SQL = String.Format(SQL, Queue.QueueTypeID, Utilities.Parameter(Queue.Customer.CustomerID), Queue.Customer.ToString.toParam, Queue.Message.toParam,
                            If(Queue.IsSent, "-1", "0"), If(Queue.IsDeleted, "-1", "0"))

        _DatabaseConnection.Execute(SQL)

        'retreive the ID 
        Queue.QueueID = CType(_DatabaseConnection.Scalar("SELECT TOP 1 QueueID FROM BOT_Text_Queue ORDER BY QueueID DESC"), Integer)

        Return Queue

    End Function
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)

        Dim SQL As String = String.Empty
        SQL &= " UPDATE  BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = '{1}',"
        SQL &= " 		IsSent = {2},"
        SQL &= " 		IsDeleted = {3}"
        SQL &= " WHERE QueueID = {0} "
        SQL = String.Format(SQL, Queue.QueueID, Queue.Message.toParam, If(Queue.IsSent, -1, 0), If(Queue.IsDeleted, -1, 0))

        _DatabaseConnection.Execute(SQL)

    End Sub
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)

        Dim MessageQueue As New List(Of TextMessageQueueItem)

        Dim SQL As String = ""
        SQL = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"

        Dim DT = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim item As New TextMessageQueueItem
            item.Customer = New CustomerItem(CType(DR("CustID"), String))
            item.Customer.FullName = CType(DR("CustName"), String)
            item.ContactName = CType(DR("CustName"), String)
            item.Message = CType(DR("TextMessage"), String)
            item.QueueID = CType(DR("QueueID"), Integer)
            MessageQueue.Add(item)
        Next


        Return MessageQueue
    End Function
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)

        Dim SQL As String = String.Empty
        SQL &= "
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
                    '' AS CategoryID,
                    '' AS Category,
                    ({2}.ITEM_NO * 1000) + 1  AS Sequence
                FROM  {2} LEFT OUTER JOIN
                            Supplier ON {2}.SUPPLIER = Supplier.SUPPLIER
                WHERE {2}.RO_NO = '{0}' AND ((({2}.[ITEM_NO])<>''))  AND {2}.DECLINED = 0 
                ORDER BY Sequence
            "
        Dim LaborTableName As String = "Labor"
        Dim PartTableName As String = "Parts"
        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                LaborTableName = "ELabor"
                PartTableName = "EParts"
            Case WorkOrderItem.OrderType.Invoice
                LaborTableName = "HLabor"
                PartTableName = "HParts"
        End Select
        SQL = String.Format(SQL, Utilities.Parameter(WorkOrder.WorkOrderID), LaborTableName, PartTableName)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In dt.Rows
            Dim LI As New LineItemItem
            Select Case DR("part_labor")
                Case 0
                    LI.LineType = LineItemItem.LineItemType.Part
                Case 1
                    LI.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    LI.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    LI.LineType = LineItemItem.LineItemType.Note
            End Select
            LI.LineItemID = DR("LineItemID").ToString
            LI.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            LI.Description = CType(Utilities.CheckDbNull(DR("description"), String.Empty), String)
            LI.WorkPerformed = CType(Utilities.CheckDbNull(DR("WorkPerformed"), String.Empty), String)
            LI.Quantity = CType(Utilities.CheckDbNull(DR("Quantity"), 0), Decimal)
            LI.Cost = CType(Utilities.CheckDbNull(DR("Cost"), 0), Decimal)
            LI.PartNumber = CType(Utilities.CheckDbNull(DR("partno"), String.Empty), String)
            LI.Hours = CType(Utilities.CheckDbNull(DR("HoursCharged"), 0), Decimal)
            LI.TotalSale = CType(Utilities.CheckDbNull(DR("TotalSale"), 0), Decimal)
            LI.UnitSale = CType(Utilities.CheckDbNull(DR("UnitSale"), 0), Decimal)
            LI.Manufacturer = CType(Utilities.CheckDbNull(DR("Manufacturer"), String.Empty), String)
            LI.Vendor = CType(Utilities.CheckDbNull(DR("Vendor"), String.Empty), String)
            LI.Category = CType(Utilities.CheckDbNull(DR("Category"), String.Empty), String)
            LI.CategoryID = CType(Utilities.CheckDbNull(DR("CategoryID"), String.Empty), String)
            If Not IsDBNull(DR("Sequence")) AndAlso IsNumeric(DR("Sequence")) Then LI.SequenceNumber = CType(DR("Sequence"), Integer)

            LineItems.Add(LI)
        Next
        Return LineItems
    End Function
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)

        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)

        Dim SQL As String = "SELECT L.row_GUID AS LineItemEmployeeID, L.RO_NO AS RepairOrderID, L.row_GUID AS LineItemID, L.ITEM_NO AS LineItemNumber,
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


        SQL = String.Format(SQL, Utilities.Parameter(LineItem.LineItemID))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In dt.Rows
            Dim LIE As New LineItemEmployeeItem
            With LIE
                .LineItemEmployeeID = DR("LineItemEmployeeID").ToString
                .Employee = New EmployeeItem With {.EmployeeID = DR("EmployeeId").ToString, .Name = CType(DR("FullName"), String)}
                .ActualHours = CType(Utilities.CheckDbNull(DR("ActualHours"), 0), Decimal)
                .AssignedHours = CType(Utilities.CheckDbNull(DR("LaborHours"), 0), Decimal)
                .LaborCost = CType(Utilities.CheckDbNull(DR("LaborCost"), 0), Decimal)
            End With

            LineItemEmployees.Add(LIE)
        Next
        Return LineItemEmployees
    End Function
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO {1} (RO_NO, LABOR_OP, DESC_LINES, Charge, ITEM_NO,   ROWID)"
        SQL &= " SELECT '{0}', 0, 'Rewards Points', -{2}, '99',  '{3}'"


        Dim LaborTable As String = "Labor"
        Select Case ShopManagementWorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                LaborTable = "ELabor"
        End Select
        SQL = String.Format(SQL, Utilities.Parameter(ShopManagementWorkOrder.WorkOrderID), LaborTable, RewardsTransaction.transaction.rewards.point_dollar, Guid.NewGuid.ToString)
        _DatabaseConnection.Execute(SQL)

    End Sub
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)

        Dim PaymentTypes As New List(Of PaymentTypeItem)

        Dim SQL As String = String.Empty
        SQL &= "  select paytype_guid as PaymentTypeID, [Name] AS Description from cards WHERE Inactive = 0 order by [Name] "

        Dim DT = _DatabaseConnection.FillDataTable(SQL)
        For Each i In DT.Rows
            PaymentTypes.Add(New PaymentTypeItem(i.item("PaymentTypeID").ToString, CType(i.item("Description"), String)))
        Next

        Return PaymentTypes
    End Function
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem

        If Not Payment.WorkOrder Is Nothing AndAlso Not Payment.WorkOrder.Customer Is Nothing Then

            Dim SQL As String = "SELECT TOP 1 POSITION FROM CARDS WHERE PayType_Guid = '{" & Utilities.Parameter(Payment.PaymentType.PaymentTypeID) & "}'"
            Dim PaymentPosition As String = CType(_DatabaseConnection.Scalar(SQL), String)

            SQL = " INSERT INTO Advance ([DATE], BOXFER, RO_NO, REFERENCE, Authorization, Expiration, AMOUNT, TYPE, CUST_NO, AddPayment,  PAYTYPE_GUID, ROW_GUID)"
            SQL &= " SELECT DATE(), 0, '{0}', '{1}', '{2}', '', {3}, '{7}', '{4}', 0, '{5}', '{6}'"

            SQL = String.Format(SQL, Utilities.Parameter(Payment.WorkOrder.WorkOrderID), Utilities.Parameter(Payment.TransactionId), Utilities.Parameter(Payment.AuthorizationCode), Payment.Amount,
                                Utilities.Parameter(Payment.WorkOrder.Customer.CustomerID), Utilities.Parameter(Payment.PaymentType.PaymentTypeID), Guid.NewGuid.ToString, Utilities.Parameter(PaymentPosition))

            _DatabaseConnection.Execute(SQL)

            SQL = String.Format("SELECT SUM(AMOUNT) FROM Advance WHERE RO_NO = '{0}'", Utilities.Parameter(Payment.WorkOrder.WorkOrderID))
            Dim Advance As String = CType(_DatabaseConnection.Scalar(SQL), String)
            If String.IsNullOrEmpty(Advance) Then Advance = "0"
            SQL = "UPDATE RO SET ADVANCE = {1} WHERE RO_NO = '{0}' "
            SQL = String.Format(SQL, Utilities.Parameter(Payment.WorkOrder.WorkOrderID), Advance)
            _DatabaseConnection.Execute(SQL)
        End If
        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

        If Not WorkOrder Is Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty AndAlso
                Signature.Signature <> String.Empty Then

            Dim SQL As String
            SQL = String.Format("SELECT RepairOrderID FROM BOT_Mobile_SignatureImage WHERE RepairORderID = '{0}'", Utilities.Parameter(WorkOrder.WorkOrderID))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If dt.Rows.Count = 0 Then
                SQL = " INSERT INTO BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage, DateTimeStamp)"
                SQL &= " SELECT '{0}', '{1}', now()"
            Else
                SQL = " UPDATE BOT_Mobile_SignatureImage SET SignatureImage = '{1}', DateTimeStamp = now() "
                SQL &= " WHERE RepairOrderID  =  '{0}' "
            End If

            SQL = String.Format(SQL, Utilities.Parameter(WorkOrder.WorkOrderID), Utilities.Parameter(Signature.Signature))
            _DatabaseConnection.Execute(SQL)

        End If

    End Sub
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function


End Class
