Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Globalization

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)

        Dim ReviewSummarys As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM  BOT_Text_ReviewSummary")
        Dim ReviewDetails As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM  BOT_Text_ReviewDetail")

        For Each dr As DataRow In ReviewSummarys.Rows
            Dim Review As New ReviewItem
            Review.Source = dr("SourceID")
            Review.AverageRating = dr("AverageRating")
            Review.TotalRatings = dr("TotalRatings")

            For Each drDetail As DataRow In ReviewDetails.Rows
                If drDetail("SourceID") = Review.Source Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)
                    ReviewDetail.Person = drDetail("Person")
                    ReviewDetail.RatingValue = drDetail("RatingValue")
                    ReviewDetail.ReviewText = drDetail("ReviewText")
                    ReviewDetail.ReviewDate = drDetail("ReviewDate")

                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next

            Reviews.Add(Review)
        Next

        Return Reviews
    End Function
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

        Dim sql As String = String.Empty
        sql &= " 	INSERT INTO  BOT_Text_ReviewDetail (ReviewDetailID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        sql &= " 	VALUES (NEXT VALUE FOR BOT_Text_ReviewDetail_GEN, ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)"

        Dim cmd As New OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(cmd)

    End Sub
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim sql As String = String.Empty
        sql &= " 		UPDATE OR INSERT INTO BOT_Text_ReviewSummary (ReviewSummaryID, SourceID, AverageRating, TotalRatings)"
        sql &= " 		VALUES (NEXT VALUE FOR BOT_Text_ReviewSummary_GEN, {0}, {1}, {2})"
        sql &= "        MATCHING (SourceID)"
        sql = String.Format(CultureInfo.InvariantCulture, sql, CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(sql)
        sql = " 		INSERT INTO  BOT_Text_ReviewSummaryLog (ReviewSummaryLogID, SourceID, AverageRating, TotalRatings)"
        sql &= " 		VALUES (NEXT VALUE FOR BOT_Text_ReviewSummaryLog_GEN, {0}, {1}, {2})"
        sql = String.Format(CultureInfo.InvariantCulture, sql, CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(sql)
    End Sub
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim sql As String = String.Empty
        sql &= "          SELECT FIRST 30 DISTINCT "
        sql &= "              ROH.CUSTID as CustID, "
        sql &= "              COALESCE(CUSTOMER.CustName, '') AS CustName"
        sql &= "            FROM ROH INNER JOIN"
        sql &= "                 CUSTOMER ON ROH.CUSTID = CUSTOMER.CUSTID  LEFT OUTER JOIN"
        sql &= "                 BOT_Text_Queue ON ROH.CUSTID = BOT_Text_Queue.CustID"
        sql &= "            WHERE ROH.CANCELEDDATE IS null AND ROH.INVOICEDATE IS NOT null AND ROH.ROSTATUS = 'Invoice'  AND ROH.CUSTID > 0 AND"
        sql &= "                     ROH.INVOICEDATE BETWEEN CAST(COALESCE(DATEADD(day, -2, (SELECT FIRST 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)),DATEADD(day, -7, current_timestamp)) AS DATE) AND "
        sql &= "                     extract(year from CURRENT_TIMESTAMP) || '-' || extract(month from CURRENT_TIMESTAMP) || '-' || extract(day from CURRENT_TIMESTAMP) || ' 0:0:0' AND BOT_Text_Queue.CustID IS NULL"

        Dim CustList As DataTable = _DatabaseConnection.FillDataTable(sql)

        If CustList.Rows.Count > 0 Then
            Dim Message As String = Settings("BOT.MessageManager.ReviewRequestMessage")

            If Message = String.Empty Then
                Exit Sub
            End If

            For Each dr As DataRow In CustList.Rows
                Dim Queue As New TextMessageQueueItem
                Queue.QueueTypeID = 1
                Queue.Customer = New CustomerItem(CStr(dr("CustID")))
                Queue.Customer.FullName = dr("CustName")
                Queue.Message = Message
                Queue.IsSent = False
                Queue.IsDeleted = False

                InsertTextMessageQueueItem(Queue)
            Next
        End If
    End Sub
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_Text_Queue (QueueID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        sql &= " VALUES (NEXT VALUE FOR BOT_Text_Queue_GEN, ?, ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)  RETURNING QueueID;"

        Dim cmd As New OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString())
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        Queue.QueueID = _DatabaseConnection.Scalar(cmd)

        Return Queue
    End Function
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim sql As String = String.Empty
        sql &= " UPDATE BOT_Text_Queue"
        sql &= " 	SET  "
        sql &= " 		TextMessage = ?,"
        sql &= " 		IsSent = ?,"
        sql &= " 		IsDeleted = ?"
        sql &= " WHERE QueueID = ?"

        Dim cmd As New OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", CInt(Queue.IsSent))
        cmd.Parameters.AddWithValue("@IsDeleted", CInt(Queue.IsDeleted))
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)

        _DatabaseConnection.Execute(cmd)
    End Sub
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Queues As New List(Of TextMessageQueueItem)

        Dim sql As String = "SELECT * FROM BOT_Text_Queue WHERE IsSent = 0 AND COALESCE(IsDeleted, 0) = 0 ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows
            Dim Queue As New TextMessageQueueItem
            Queue.Customer = New CustomerItem(CStr(dr("CustID")))
            Queue.Customer.FullName = dr("CustName")
            Queue.ContactName = dr("CustName")
            Queue.Message = dr("TextMessage")
            Queue.QueueID = dr("QueueID")

            Queues.Add(Queue)
        Next

        Return Queues
    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of WorkOrderItem)
        Return New List(Of WorkOrderItem)
    End Function
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)

        Dim sql As String = String.Empty
        sql &= " select roitem.roid AS RepairOrderID, roitem.roitemid AS LineItemID, roitem.seqnum As Sequence, coalesce(roitem.description,'') AS Description,"
        sql &= "              case lower(itemtype) when 'labor' then 1"
        sql &= "                                               when 'part' then 0"
        sql &= "                                               when 'sublet' then 4"
        sql &= "                                               when 'note' then 5"
        sql &= "                                               when 'charge' then 6"
        sql &= "              end AS part_labor,"
        sql &= "              case lower(itemtype) when 'charge' then 1"
        sql &= "                                                 else 0"
        sql &= "              end AS TireFee,"
        sql &= "           case lower(itemtype) when 'labor' then "
        sql &= "                                 roitem.total"
        sql &= "                               when 'part' then "
        sql &= "                                 roitem.total"
        sql &= "                               when 'sublet' then "
        sql &= "                                 0"
        sql &= "                               when 'note' then "
        sql &= "                                 0"
        sql &= "                               when 'charge' then "
        sql &= "                                 roitem.total"
        sql &= "              end AS sale,"
        sql &= "              case lower(itemtype) when 'labor' then "
        sql &= "                                 0"
        sql &= "                               when 'part' then "
        sql &= "                                 roitem.price"
        sql &= "                               when 'sublet' then "
        sql &= "                                 0"
        sql &= "                               when 'note' then "
        sql &= "                                 0"
        sql &= "                               when 'charge' then "
        sql &= "                                 roitem.price"
        sql &= "              end AS list,          "
        sql &= "                           case lower(itemtype) when 'labor' then "
        sql &= "                                 0"
        sql &= "                               when 'part' then "
        sql &= "                                 roitem.qty"
        sql &= "                               when 'sublet' then "
        sql &= "                                 roitem.qty"
        sql &= "                               when 'note' then "
        sql &= "                                 0"
        sql &= "                               when 'charge' then "
        sql &= "                                 roitem.qty"
        sql &= "              end AS Qty ,"
        sql &= "                          case lower(itemtype) when 'labor' then "
        sql &= "                                 COALESCE(ROITEM.NOTE, '')"
        sql &= "                               when 'part' then "
        sql &= "                                 ''"
        sql &= "                               when 'sublet' then "
        sql &= "                                 COALESCE(ROITEM.NOTE, '')"
        sql &= "                               when 'note' then "
        sql &= "                                 COALESCE(ROITEM.NOTE, '')"
        sql &= "                               when 'charge' then "
        sql &= "                                 ''"
        sql &= "              end AS WorkPerformed,"
        sql &= "                  case lower(itemtype) when 'labor' then "
        sql &= "                                 ''"
        sql &= "                               when 'part' then "
        sql &= "                                 COALESCE(ROITEM.ITEM, '')"
        sql &= "                               when 'sublet' then "
        sql &= "                                 ''"
        sql &= "                               when 'note' then "
        sql &= "                                 ''"
        sql &= "                               when 'charge' then "
        sql &= "                                 ''"
        sql &= "              end AS PartNo,"
        sql &= "                  case lower(itemtype) when 'labor' then "
        sql &= "                                 0"
        sql &= "                               when 'part' then "
        sql &= "                                 0"
        sql &= "                               when 'sublet' then "
        sql &= "                                  roitem.total"
        sql &= "                               when 'note' then "
        sql &= "                                 0"
        sql &= "                               when 'charge' then "
        sql &= "                                 0"
        sql &= "              end AS Sublet,"
        sql &= "                               case lower(itemtype) when 'labor' then "
        sql &= "                                 roitem.qty"
        sql &= "                               when 'part' then "
        sql &= "                                 0"
        sql &= "                               when 'sublet' then "
        sql &= "                                 roitem.qty"
        sql &= "                               when 'note' then "
        sql &= "                                 0"
        sql &= "                               when 'charge' then "
        sql &= "                                 0"
        sql &= "              end AS HoursCharged,"
        sql &= "              '' AS symptom, 1 AS PartCommitted, 0 AS ParentLineItemId, Cost, price, total, category, vendor"
        sql &= "     from roitem where roitem.roid = {0}"
        sql &= "                            and roitem.roitemid > 0"
        sql &= "     order by roitem.roid, roitem.roitemid, roitem.seqnum ;"

        sql = String.Format(sql, WorkOrder.WorkOrderID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows
            Dim LineItem As New LineItemItem
            Select Case CheckDbNull(dr("part_labor"), -1)
                Case 0
                    LineItem.LineType = LineItemItem.LineItemType.Part
                Case 1
                    LineItem.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    LineItem.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    LineItem.LineType = LineItemItem.LineItemType.Note
                Case 6
                    LineItem.LineType = LineItemItem.LineItemType.Fee
            End Select
            LineItem.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            LineItem.LineItemID = dr("LineItemID")
            LineItem.Description = Utilities.CheckDbNull(dr("description"), String.Empty)
            LineItem.WorkPerformed = Utilities.CheckDbNull(dr("WorkPerformed"), String.Empty)
            LineItem.Quantity = Utilities.CheckDbNull(dr("qty"), 0)
            LineItem.Cost = Utilities.CheckDbNull(dr("Cost"), 0)
            LineItem.PartNumber = Utilities.CheckDbNull(dr("partno"), String.Empty)
            LineItem.Hours = Utilities.CheckDbNull(dr("HoursCharged"), 0)
            LineItem.TotalSale = Utilities.CheckDbNull(dr("total"), 0)
            LineItem.UnitSale = Utilities.CheckDbNull(dr("price"), 0)
            LineItem.Vendor = Utilities.CheckDbNull(dr("Vendor"), String.Empty)
            LineItem.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
            LineItem.CategoryID = Utilities.CheckDbNull(dr("Category"), String.Empty)
            LineItems.Add(LineItem)
        Next

        Return LineItems
    End Function
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        Dim sql As String = "
                SELECT ROITEM.ROITEMID, ROITEM.ACTUALHRS, ROITEM.BILLEDHRS,
                        EMPLOYEE.EMPLOYEEID, EMPLOYEE.NAME
                FROM ROITEM INNER join
                        EMPLOYEE ON ROITEM.TECH = EMPLOYEE.EMPCODE
                WHERE ROITEM.ROITEMID = {0}
            "

        sql = String.Format(sql, LineItem.LineItemID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each dr As DataRow In dt.Rows

            Dim LineItemEmployee As New LineItemEmployeeItem
            With LineItemEmployee
                .LineItemEmployeeID = dr("ROITEMID")
                .Employee = New EmployeeItem With {.EmployeeID = dr("EmployeeId"), .Name = dr("NAME")}
                .ActualHours = Utilities.CheckDbNull(dr("ACTUALHRS"), 0)
                .AssignedHours = Utilities.CheckDbNull(dr("BILLEDHRS"), 0)
                .LaborCost = 0
            End With
            LineItemEmployees.Add(LineItemEmployee)
        Next
        Return LineItemEmployees
    End Function
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        Dim sql As String = String.Empty
        Dim RewardsItemID As String = _DatabaseConnection.Scalar("SELECT FIRST 1 ItemID FROM ITEM WHERE ItemType = 'Charge' AND ITEM = 'REWARDS'   ")

        If RewardsItemID = String.Empty Then
            sql = " INSERT INTO ITEM (ITEMID, ITEMTYPE, ITEM, DESCRIPTION, MFG, QTY, TAX, COST, LIST, ACTIVEFLAG, CALCSUPPLIES, DISPLAYITEM, LOCKCOSTYN, LOCKLISTYN, TIREYN, USEMULTIPRICE, USEAVERAGECOST)"
            sql &= " VALUES (NEXT VALUE FOR ITEMID_GEN, 'Charge', 'REWARDS', 'REWARDS POINTS', '', 1, 'D', 0, 0, 'Y', 'N', 'REWARDS POINTS',  'N', 'N', 'N', 'N', 'N')"
            sql &= " RETURNING ITEMID"
            RewardsItemID = _DatabaseConnection.Scalar(sql)
        End If

        sql = "             INSERT INTO ROITEM (ROID, ROITEMID, SEQNUM, INDENTLEVEL, ITEMFORMAT, ITEMID, MFG, DESCRIPTION, UOM, QTY, NOTE, ITEM, ITEMTYPE, MITCHELL,"
        sql &= "             ASSETACCT, COSTACCT, SALESACCT, COST, LIST, PRICE, CATEGORY,  RATEID, RATENAME,"
        sql &= "             BILLEDHRS, VENDOR, VENDID, CALCSUPPLIES, TOTALCOST,"
        sql &= "             TIREYN, TIRESIZE, ALTPARTNUMBER, TAX)"
        sql &= "              SELECT {0}, NEXT VALUE FOR ROITEMID_GEN, (COALESCE((SELECT MAX(SEQNUM) FROM ROITEM WHERE ROID = {0}), 0) + 1), 0, 0, ITEMID, MFG, DESCRIPTION, UOM, QTY, NOTE, ITEM, ITEMTYPE, 'N',"
        sql &= "                     ASSETACCT, COSTACCT, SALESACCT, COST, -{2}, -{2}, CATEGORY, RATEID, RATENAME,"
        sql &= "                     COALESCE(BILLEDHRS, 0), VENDOR, VENDID, CALCSUPPLIES, COST,"
        sql &= "                     TIREYN, TIRESIZE, ALTPARTNUMBER,"
        sql &= "                     CASE WHEN TAX = 'D' THEN ("
        sql &= "                     CASE WHEN ITEMTYPE = 'Labor' THEN (SELECT TAXLABOR FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        sql &= "                     WHEN ITEMTYPE = 'Part' THEN (SELECT TAXPART FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        sql &= "                     WHEN ITEMTYPE = 'Charge' THEN (SELECT TAXOTHERCHARGE FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        sql &= "                     WHEN ITEMTYPE = 'Sublet' THEN (SELECT TAXSUBLET FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0})) END"
        sql &= "                     ) ELSE TAX END"
        sql &= "              FROM ITEM"
        sql &= "              WHERE ITEMID = {1};"
        sql = String.Format(sql, ShopManagementWorkOrder.WorkOrderID, RewardsItemID, RewardsTransaction.transaction.rewards.point_dollar)

        _DatabaseConnection.Execute(sql)
    End Sub
    Friend Overrides Sub PerformPhoneHomeDaily()
        'Not Applicable
    End Sub
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)

        Dim sql As String = String.Empty
        sql &= "  SELECT DESCRIPTION  FROM CFGCARD ORDER BY DESCRIPTION "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr In dt.Rows
            PaymentTypes.Add(New PaymentTypeItem(dr.item("Description"), dr.item("Description")))
        Next

        Return PaymentTypes
    End Function
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim sql As String = String.Empty

            sql = "INSERT INTO ARH (ARID, CUSTID, TRXDATE, AUTHOR, AUTHORSTATION, ARTRXTYPE, CHECKNBR, CARDNBR, CARDTYPE, EXPIREDATE, NOTE, ARACCT, CASHACCT, TRXAMT)"
            sql &= " VALUES (GEN_ID(ARID_GEN, 1), ?, current_timestamp, null, 'Main Console', 'Credit Card Payment', null, ?, ?, null, ?, 'Accounts Receivable', 'Merchant Account', ?) returning arid;"

            Dim cmdAR As New OdbcCommand(sql)
            cmdAR.Parameters.AddWithValue("@CustID", Payment.WorkOrder.Customer.CustomerID)
            cmdAR.Parameters.AddWithValue("@CardNbr", Utilities.Truncate(Payment.LastFourDigits, 20, False))
            cmdAR.Parameters.AddWithValue("@CardType", Payment.PaymentType.Description)
            cmdAR.Parameters.AddWithValue("@Note", Payment.TransactionId)
            cmdAR.Parameters.AddWithValue("@TrxAmt", Payment.Amount * -1)

            Dim ARID As Object = _DatabaseConnection.Scalar(cmdAR)

            If ARID IsNot Nothing AndAlso Not IsDBNull(ARID) Then
                Payment.PaymentID = ARID

                sql = "INSERT INTO accttrx (ACCTTRXTYPE, REFID, TRXDATE, POSTED, CUSTID, VENDID, TRXTYPE, TRXAMT,POSTEDTIME)"
                sql &= " VALUES('AR', ?, current_timestamp, 'N', ?, 0, 'Credit Card Payment', ?, null)"
                Dim cmdTrx As New OdbcCommand(sql)
                cmdTrx.Parameters.AddWithValue("@RefID", Payment.PaymentID)
                cmdTrx.Parameters.AddWithValue("@CustID", Payment.WorkOrder.Customer.CustomerID)
                cmdTrx.Parameters.AddWithValue("@TrxAmt", Payment.Amount * -1)
                _DatabaseConnection.Execute(cmdTrx)

                sql = "UPDATE ROH SET PAIDYN = 'Y' WHERE ROID = ?"
                Dim cmdRoh As New OdbcCommand(sql)
                cmdRoh.Parameters.AddWithValue("@ROID", Payment.WorkOrder.WorkOrderID)
                _DatabaseConnection.Execute(cmdRoh)
            End If
        End If

        Return Payment
    End Function
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
    End Sub
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function


End Class
