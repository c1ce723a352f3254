' Reads and writes the Firebird shop database over ODBC for reviews, the text-message queue,
' work-order line items and their technicians, rewards credits, card payments and the caller-ID
' log. Each method builds SQL text and runs it through the shared _DatabaseConnection. Values go
' in either through positional ? markers bound by OdbcCommand parameters, or through String.Format
' placeholders filled by IdLiteral, NumberLiteral or Parameter. New keys come from Firebird
' generators through NEXT VALUE FOR or GEN_ID. Queue rows written by
' InsertTextMessageQueueReviewRequests through InsertTextMessageQueueItem are read back by
' GetTextMessageQueueItems and changed by UpdateTextMessageQueueItem.
Imports System.Data.SqlClient
Imports System.Globalization
Imports EvdaTo.BayIQHelper
Imports Newtonsoft.Json

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    ''' <summary>
    ''' ODBC binds the ? markers by position and ignores the parameter names, so the AddWithValue
    ''' calls must stay in the column order SourceID, RatingValue, Person, ReviewText, ReviewDate.
    ''' ReviewDetailID comes from the generator and DateTimeStamp from the server clock.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty

        SQL &= " 	INSERT INTO  BOT_Text_ReviewDetail (ReviewDetailID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (NEXT VALUE FOR BOT_Text_ReviewDetail_GEN, ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)"

        Dim Cmd As New System.Data.Odbc.OdbcCommand(SQL)
        ' Source is stored as its integer value.
        Cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        Cmd.Parameters.AddWithValue("@ReviewText", Truncate(ReviewDetail.ReviewText, 3997))
        Cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' UPDATE OR INSERT ... MATCHING (SourceID) is Firebird's upsert. A row with the same SourceID
    ''' is overwritten, otherwise one is added, so the table keeps one summary per source. On a
    ''' match, every listed column is set, so ReviewSummaryID also takes the newly drawn generator
    ''' value.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim SQL As String = String.Empty

        SQL &= " 		UPDATE OR INSERT INTO BOT_Text_ReviewSummary (ReviewSummaryID, SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (NEXT VALUE FOR BOT_Text_ReviewSummary_GEN, {0}, {1}, {2})"
        SQL &= "        MATCHING (SourceID)"
        ' NumberLiteral always writes a '.' decimal point. For example, an average of 4.5 stays
        ' "4.5" under a comma culture instead of "4,5", which SQL would read as two separate
        ' values.
        SQL = String.Format(SQL, CInt(Review.Source), NumberLiteral(Review.AverageRating), NumberLiteral(Review.TotalRatings))
        _DatabaseConnection.Execute(SQL)

        ' The log insert runs on every call, so BOT_Text_ReviewSummaryLog keeps one row per update
        ' while the summary table holds only the latest figures.
        SQL = " 		INSERT INTO  BOT_Text_ReviewSummaryLog (ReviewSummaryLogID, SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (NEXT VALUE FOR BOT_Text_ReviewSummaryLog_GEN, {0}, {1}, {2})"
        SQL = String.Format(SQL, CInt(Review.Source), NumberLiteral(Review.AverageRating), NumberLiteral(Review.TotalRatings))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        '' This is where we check for new invoiced work orders that have completed and 
        '' queue those that are good candidates for a review request so they can be
        '' sent to the text client.
        Dim SQL As String = String.Empty

        ' DISTINCT on CustID and CustName collapses several qualifying invoices for one customer
        ' into a single row. FIRST 30 then caps the batch.
        SQL &= "          SELECT FIRST 30 DISTINCT "
        SQL &= "              ROH.CUSTID as CustID, "
        SQL &= "              COALESCE(CUSTOMER.CustName, '') AS CustName"
        SQL &= "            FROM ROH INNER JOIN"
        SQL &= "                 CUSTOMER ON ROH.CUSTID = CUSTOMER.CUSTID  LEFT OUTER JOIN"
        ' Together with the CustID IS NULL test, this left join drops any customer who has any
        ' BOT_Text_Queue row, whether sent, deleted or pending. This method therefore queues a
        ' customer at most once.
        SQL &= "                 BOT_Text_Queue ON ROH.CUSTID = BOT_Text_Queue.CustID"
        SQL &= "            WHERE ROH.CANCELEDDATE IS null AND ROH.INVOICEDATE IS NOT null AND ROH.ROSTATUS = 'Invoice'  AND ROH.CUSTID > 0 AND"
        ' The window starts at midnight two days before the newest non-deleted queue row's
        ' timestamp, or seven days back when there is none. It ends at midnight at the start of today, so invoices
        ' dated today wait for a later run. Each insert below stamps the current time, so customers
        ' past the first 30 are still in the next run's window.
        SQL &= "                     ROH.INVOICEDATE BETWEEN CAST(COALESCE(DATEADD(day, -2, (SELECT FIRST 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)),DATEADD(day, -7, current_timestamp)) AS DATE) AND "
        ' The upper bound is built as text from year, month and day with a zero time, giving a
        ' 'Y-M-D 0:0:0' string that Firebird compares as the start of today.
        SQL &= "                     extract(year from CURRENT_TIMESTAMP) || '-' || extract(month from CURRENT_TIMESTAMP) || '-' || extract(day from CURRENT_TIMESTAMP) || ' 0:0:0' AND BOT_Text_Queue.CustID IS NULL"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Data.Rows.Count > 0 Then
            Dim Queue As New List(Of Queue)

            ' When the setting is empty, nothing is inserted. No queue timestamp then moves the
            ' window, so the same customers are found again on a later run.
            Dim Message As String = Settings("BOT.MessageManager.ReviewRequestMessage")
            If Message <> String.Empty Then
                For Each Row As DataRow In Data.Rows
                    Dim Item As New TextMessageQueueItem()

                    Item.QueueTypeID = 1 '' Review Request for Now

                    ' CustName was coalesced to '' in the query, so FullName never receives DBNull
                    ' here.
                    Item.Customer = New CustomerItem(Row("CustID"))
                    Item.Customer.FullName = Row("CustName")

                    Item.Message = Message

                    Item.IsSent = False
                    Item.IsDeleted = False
                    ' Each row is inserted with its own statement.
                    InsertTextMessageQueueItem(Item)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The ? markers are positional, as in InsertReviewDetail. RETURNING QueueID hands the
    ''' generator value back through Scalar. It is written into the object that was passed in, and
    ''' that same object is returned.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (QueueID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (NEXT VALUE FOR BOT_Text_Queue_GEN, ?, ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)  RETURNING QueueID;"
        Dim Cmd As New System.Data.Odbc.OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        Cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' The name column takes Customer.ToString() and not FullName directly.
        Cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        Cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(Cmd)

        Return Queue
    End Function

    ''' <summary>
    ''' Only TextMessage, IsSent and IsDeleted change; the type, customer and timestamp stay as they
    ''' were. {0} is the QueueID in the WHERE clause, even though it comes first in the Format call.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty

        SQL &= " UPDATE BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = '{1}',"
        SQL &= " 		IsSent = {2},"
        SQL &= " 		IsDeleted = {3}"
        SQL &= " WHERE QueueID = {0}"
        ' In VB, CInt(True) is -1 and CInt(False) is 0, so a sent item stores IsSent = -1.
        ' GetTextMessageQueueItems still excludes it, because it tests IsSent = 0.
        SQL = String.Format(SQL, IdLiteral(Queue.QueueID), Parameter(Queue.Message), CInt(Queue.IsSent), CInt(Queue.IsDeleted))

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Returns pending items, newest first. A NULL IsDeleted counts as not deleted, but a NULL
    ''' IsSent fails IsSent = 0, so such rows are not returned. QueueTypeID, IsSent and IsDeleted
    ''' are not read and keep the item's defaults.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As New List(Of TextMessageQueueItem)

        Dim SQL = "SELECT * FROM BOT_Text_Queue WHERE IsSent = 0 AND COALESCE(IsDeleted, 0) = 0 ORDER BY DateTimeStamp DESC"
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim Item As New TextMessageQueueItem()
            Item.Customer = New CustomerItem(Row("CustID"))
            Item.Customer.FullName = Row("CustName")
            ' CustName fills both Customer.FullName and ContactName.
            Item.ContactName = Row("CustName")
            Item.Message = Row("TextMessage")
            Item.QueueID = Row("QueueID")
            Items.Add(Item)
        Next

        Return Items
    End Function

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)

        Return WorkOrders
    End Function

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim LineItems As New List(Of LineItemItem)

        Dim SQL = String.Empty

        ' lower(itemtype) makes the type match case-insensitive. Labor maps to 1, part to 0,
        ' sublet to 4, note to 5 and charge to 6. Any other type yields NULL, which the loop below
        ' turns into -1.
        SQL &= " select roitem.roid AS RepairOrderID, roitem.roitemid AS LineItemID, roitem.seqnum As Sequence, coalesce(roitem.description,'') AS Description,"
        SQL &= "              case lower(itemtype) when 'labor' then 1"
        SQL &= "                                               when 'part' then 0"
        SQL &= "                                               when 'sublet' then 4"
        SQL &= "                                               when 'note' then 5"
        SQL &= "                                               when 'charge' then 6"
        SQL &= "              end AS part_labor,"
        SQL &= "              case lower(itemtype) when 'charge' then 1"
        SQL &= "                                                 else 0"
        SQL &= "              end AS TireFee,"
        SQL &= "           case lower(itemtype) when 'labor' then "
        SQL &= "                                 roitem.total"
        SQL &= "                               when 'part' then "
        SQL &= "                                 roitem.total"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 0"
        SQL &= "                               when 'note' then "
        SQL &= "                                 0"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 roitem.total"
        SQL &= "              end AS sale,"
        SQL &= "              case lower(itemtype) when 'labor' then "
        SQL &= "                                 0"
        SQL &= "                               when 'part' then "
        SQL &= "                                 roitem.price"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 0"
        SQL &= "                               when 'note' then "
        SQL &= "                                 0"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 roitem.price"
        SQL &= "              end AS list,          "
        ' Labor lines report a Qty of 0, because their qty is read as hours in HoursCharged below.
        SQL &= "                           case lower(itemtype) when 'labor' then "
        SQL &= "                                 0"
        SQL &= "                               when 'part' then "
        SQL &= "                                 roitem.qty"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 roitem.qty"
        SQL &= "                               when 'note' then "
        SQL &= "                                 0"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 roitem.qty"
        SQL &= "              end AS Qty ,"
        ' Only labor, sublet and note lines carry their NOTE text as the work performed.
        SQL &= "                          case lower(itemtype) when 'labor' then "
        SQL &= "                                 COALESCE(ROITEM.NOTE, '')"
        SQL &= "                               when 'part' then "
        SQL &= "                                 ''"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 COALESCE(ROITEM.NOTE, '')"
        SQL &= "                               when 'note' then "
        SQL &= "                                 COALESCE(ROITEM.NOTE, '')"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 ''"
        SQL &= "              end AS WorkPerformed,"
        ' Only part lines expose ROITEM.ITEM as a part number.
        SQL &= "                  case lower(itemtype) when 'labor' then "
        SQL &= "                                 ''"
        SQL &= "                               when 'part' then "
        SQL &= "                                 COALESCE(ROITEM.ITEM, '')"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 ''"
        SQL &= "                               when 'note' then "
        SQL &= "                                 ''"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 ''"
        SQL &= "              end AS PartNo,"
        SQL &= "                  case lower(itemtype) when 'labor' then "
        SQL &= "                                 0"
        SQL &= "                               when 'part' then "
        SQL &= "                                 0"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                  roitem.total"
        SQL &= "                               when 'note' then "
        SQL &= "                                 0"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 0"
        SQL &= "              end AS Sublet,"
        ' Labor and sublet lines take roitem.qty as hours. For example, a labor row with qty 2.5
        ' gives Qty 0 and HoursCharged 2.5, and a sublet row with qty 1 gives Qty 1 and
        ' HoursCharged 1.
        SQL &= "                               case lower(itemtype) when 'labor' then "
        SQL &= "                                 roitem.qty"
        SQL &= "                               when 'part' then "
        SQL &= "                                 0"
        SQL &= "                               when 'sublet' then "
        SQL &= "                                 roitem.qty"
        SQL &= "                               when 'note' then "
        SQL &= "                                 0"
        SQL &= "                               when 'charge' then "
        SQL &= "                                 0"
        SQL &= "              end AS HoursCharged,"
        SQL &= "              '' AS symptom, 1 AS PartCommitted, 0 AS ParentLineItemId, Cost, price, total, category, vendor"
        SQL &= "     from roitem where roitem.roid = {0}"
        ' Rows with a ROITEMID of zero or below are left out.
        SQL &= "                            and roitem.roitemid > 0"
        SQL &= "     order by roitem.roid, roitem.roitemid, roitem.seqnum ;"
        SQL = String.Format(SQL, IdLiteral(WorkOrder.WorkOrderID))

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim Item As New LineItemItem()
            ' A NULL type code becomes -1, which matches no Case, so LineType keeps its default
            ' for unknown item types.
            Select Case CheckDbNull(Row("part_labor"), -1)
                Case 0
                    Item.LineType = LineItemItem.LineItemType.Part
                Case 1
                    Item.LineType = LineItemItem.LineItemType.Labor
                Case 4
                    Item.LineType = LineItemItem.LineItemType.Sublet
                Case 5
                    Item.LineType = LineItemItem.LineItemType.Note
                Case 6
                    Item.LineType = LineItemItem.LineItemType.Fee
            End Select

            ' Each line gets a new WorkOrderItem that carries only the ID, not the caller's
            ' object.
            Item.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            Item.LineItemID = Row("LineItemID")
            Item.Description = CheckDbNull(Row("description"), String.Empty)
            Item.WorkPerformed = CheckDbNull(Row("WorkPerformed"), String.Empty)
            Item.Quantity = CheckDbNull(Row("qty"), 0)
            Item.Cost = CheckDbNull(Row("Cost"), 0)
            Item.PartNumber = CheckDbNull(Row("partno"), String.Empty)
            Item.Hours = CheckDbNull(Row("HoursCharged"), 0)
            ' TotalSale and UnitSale come from the raw total and price columns for every line
            ' type, not from the type-dependent sale and list columns.
            Item.TotalSale = CheckDbNull(Row("total"), 0)
            Item.UnitSale = CheckDbNull(Row("price"), 0)
            Item.Vendor = CheckDbNull(Row("Vendor"), String.Empty)
            Item.Category = CheckDbNull(Row("Category"), String.Empty)
            ' The same Category text fills both Category and CategoryID.
            Item.CategoryID = CheckDbNull(Row("Category"), String.Empty)
            LineItems.Add(Item)
        Next

        Return LineItems
    End Function

    ''' <summary>
    ''' The inner join on ROITEM.TECH = EMPLOYEE.EMPCODE returns nothing when the line has no tech
    ''' code or the code matches no employee, and the list is then empty.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim LineItemEmployees As New List(Of LineItemEmployeeItem)
        Dim SQL As String

        SQL = "
                SELECT ROITEM.ROITEMID, ROITEM.ACTUALHRS, ROITEM.BILLEDHRS,
                        EMPLOYEE.EMPLOYEEID, EMPLOYEE.NAME
                FROM ROITEM INNER join
                        EMPLOYEE ON ROITEM.TECH = EMPLOYEE.EMPCODE
                WHERE ROITEM.ROITEMID = {0}
            "
        SQL = String.Format(SQL, IdLiteral(LineItem.LineItemID))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim LineItemEmployee As New LineItemEmployeeItem
            With LineItemEmployee
                ' LineItemEmployeeID is the line's own ROITEMID, not a separate key.
                .LineItemEmployeeID = Row("ROITEMID")
                .Employee = New EmployeeItem With
                    {
                        .EmployeeID = Row("EmployeeId"),
                        .Name = Row("NAME")
                    }
                .ActualHours = CheckDbNull(Row("ACTUALHRS"), 0)
                .AssignedHours = CheckDbNull(Row("BILLEDHRS"), 0)
                ' Labor cost is not looked up and is always 0.
                .LaborCost = 0
            End With
            LineItemEmployees.Add(LineItemEmployee)
        Next

        Return LineItemEmployees
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As TransactionData)
        Dim SQL As String = String.Empty

        '' Make sure we have a REWARDS charge item
        Dim ItemId As String = _DatabaseConnection.Scalar("SELECT FIRST 1 ItemID FROM ITEM WHERE ItemType = 'Charge' AND ITEM = 'REWARDS'   ")
        ' When no REWARDS charge item exists yet, one is created with TAX 'D' and zero cost and
        ' list. RETURNING yields its new ITEMID for the copy below.
        If ItemId = String.Empty Then
            SQL = " INSERT INTO ITEM (ITEMID, ITEMTYPE, ITEM, DESCRIPTION, MFG, QTY, TAX, COST, LIST, ACTIVEFLAG, CALCSUPPLIES, DISPLAYITEM, LOCKCOSTYN, LOCKLISTYN, TIREYN, USEMULTIPRICE, USEAVERAGECOST)"
            SQL &= " VALUES (NEXT VALUE FOR ITEMID_GEN, 'Charge', 'REWARDS', 'REWARDS POINTS', '', 1, 'D', 0, 0, 'Y', 'N', 'REWARDS POINTS',  'N', 'N', 'N', 'N', 'N')"
            SQL &= " RETURNING ITEMID"
            ItemId = _DatabaseConnection.Scalar(SQL)
        End If

        ' The line is copied from the ITEM row. SEQNUM is the order's highest existing SEQNUM plus
        ' 1, or 1 when the order has no lines yet.
        SQL = "             INSERT INTO ROITEM (ROID, ROITEMID, SEQNUM, INDENTLEVEL, ITEMFORMAT, ITEMID, MFG, DESCRIPTION, UOM, QTY, NOTE, ITEM, ITEMTYPE, MITCHELL,"
        SQL &= "             ASSETACCT, COSTACCT, SALESACCT, COST, LIST, PRICE, CATEGORY,  RATEID, RATENAME,"
        SQL &= "             BILLEDHRS, VENDOR, VENDID, CALCSUPPLIES, TOTALCOST,"
        SQL &= "             TIREYN, TIRESIZE, ALTPARTNUMBER, TAX)"
        SQL &= "              SELECT {0}, NEXT VALUE FOR ROITEMID_GEN, (COALESCE((SELECT MAX(SEQNUM) FROM ROITEM WHERE ROID = {0}), 0) + 1), 0, 0, ITEMID, MFG, DESCRIPTION, UOM, QTY, NOTE, ITEM, ITEMTYPE, 'N',"
        ' LIST and PRICE are the negated point_dollar value. For example, 5 becomes -5.
        SQL &= "                     ASSETACCT, COSTACCT, SALESACCT, COST, -{2}, -{2}, CATEGORY, RATEID, RATENAME,"
        SQL &= "                     COALESCE(BILLEDHRS, 0), VENDOR, VENDID, CALCSUPPLIES, COST,"
        SQL &= "                     TIREYN, TIRESIZE, ALTPARTNUMBER,"
        ' A TAX of 'D' is resolved by item type from the CFGTAX row whose CLASSNAME matches the
        ' order's. Other TAX values are copied as they are. The REWARDS item created above is a
        ' 'D' charge, so it takes TAXOTHERCHARGE.
        SQL &= "                     CASE WHEN TAX = 'D' THEN ("
        SQL &= "                     CASE WHEN ITEMTYPE = 'Labor' THEN (SELECT TAXLABOR FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        SQL &= "                     WHEN ITEMTYPE = 'Part' THEN (SELECT TAXPART FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        SQL &= "                     WHEN ITEMTYPE = 'Charge' THEN (SELECT TAXOTHERCHARGE FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0}))"
        SQL &= "                     WHEN ITEMTYPE = 'Sublet' THEN (SELECT TAXSUBLET FROM CFGTAX WHERE CLASSNAME = (SELECT CLASSNAME FROM ROH WHERE ROID = {0})) END"
        SQL &= "                     ) ELSE TAX END"
        SQL &= "              FROM ITEM"
        SQL &= "              WHERE ITEMID = {1};"

        ' {0} is the order ID, {1} the item ID and {2} the point value.
        SQL = String.Format(SQL, IdLiteral(ShopManagementWorkOrder.WorkOrderID), IdLiteral(ItemId), NumberLiteral(RewardsTransaction.transaction.rewards.point_dollar))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()
        '' Left Intentionally Blank
    End Sub

    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)

        Dim SQL As String = String.Empty

        SQL &= "  SELECT DESCRIPTION  FROM CFGCARD ORDER BY DESCRIPTION "

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row In Data.Rows
            ' Description serves as both arguments, and the list is sorted by it.
            PaymentTypes.Add(New PaymentTypeItem(Row.item("Description"), Row.item("Description")))
        Next

        Return PaymentTypes
    End Function

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        ' Without both a work order and its customer, nothing is written, and Payment comes back
        ' with PaymentID unchanged.
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim SQL As String = String.Empty

            SQL = "INSERT INTO ARH (ARID, CUSTID, TRXDATE, AUTHOR, AUTHORSTATION, ARTRXTYPE, CHECKNBR, CARDNBR, CARDTYPE, EXPIREDATE, NOTE, ARACCT, CASHACCT, TRXAMT)"
            ' GEN_ID(ARID_GEN, 1) draws the next ARID. The amount is negated in SQL; for example,
            ' an Amount of 120.5 is stored as 120.5 * -1 = -120.5.
            SQL &= " VALUES (GEN_ID(ARID_GEN, 1), {0}, current_timestamp, null, 'Main Console', 'Credit Card Payment', null, '{1}', '{2}', null, '{3}', 'Accounts Receivable', 'Merchant Account', {4} * -1) returning arid;"
            ' LastFourDigits goes to CARDNBR, the payment type description to CARDTYPE and
            ' TransactionId to NOTE.
            SQL = String.Format(SQL, IdLiteral(Payment.WorkOrder.Customer.CustomerID), Parameter(Truncate(Payment.LastFourDigits, 20, False)), Parameter(Payment.PaymentType.Description), Parameter(Payment.TransactionId), NumberLiteral(Payment.Amount))
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Results.Rows.Count > 0 Then
                ' The ledger row below needs this ARID as its REFID, so the ARH insert must come
                ' first. If no row is returned, the ledger and paid-flag steps are skipped.
                Payment.PaymentID = Results.Rows(0)("arid")

                SQL = "INSERT INTO accttrx (ACCTTRXTYPE, REFID, TRXDATE, POSTED, CUSTID, VENDID, TRXTYPE, TRXAMT,POSTEDTIME)"
                SQL &= " VALUES('AR', {0}, current_timestamp, 'N', {1}, 0, 'Credit Card Payment', {2} * -1, null)"
                SQL = String.Format(SQL, IdLiteral(Payment.PaymentID), IdLiteral(Payment.WorkOrder.Customer.CustomerID), NumberLiteral(Payment.Amount))
                _DatabaseConnection.Execute(SQL)

                ' The order is flagged as paid whatever the amount was.
                SQL = "UPDATE ROH SET PAIDYN = 'Y' WHERE ROID = {0}"
                SQL = String.Format(SQL, IdLiteral(Payment.WorkOrder.WorkOrderID))
                _DatabaseConnection.Execute(SQL)
            End If
        End If

        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        '' The system doesn't yet support a method for inserting a signature
    End Sub

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Dim Payments As New List(Of PaymentItem)

        Return Payments
    End Function

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' A MaxCount of zero or below is treated as 99999.
        If MaxCount <= 0 Then MaxCount = 99999
        Dim Calls As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty

        ' Only the FIRST count is formatted in at this point. The filters appended below are plain
        ' text concatenation, so they must not contain braces meant for Format. DISTINCT collapses
        ' log rows that are identical in every selected column.
        SQL &= " SELECT  FIRST {0} DISTINCT CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE 1 = 1 "
        SQL = String.Format(SQL, MaxCount)


        ' A Date left as Nothing holds its minimum value, so the range applies only when both
        ' ends are set. The range runs from midnight at the start of the start day up to,
        ' but not including, midnight after the end day.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        ' The customer filter applies only when a CustomerID is set.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            SQL &= String.Format(" AND CustID = {0} ", IdLiteral(Customer.CustomerID))
        End If

        SQL &= " ORDER BY CallDate DESC"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim PhoneCall As New PhoneCallItem()
            PhoneCall.CallDate = Row("CallDate")
            PhoneCall.CallName = Row("CallName")
            PhoneCall.PhoneNum = Row("PhoneNum")
            ' A CustID of 0, or the fallback 0 used when no value is returned, leaves Customer as
            ' Nothing.
            If Row.TryGetValue("CustID", 0) <> 0 Then
                PhoneCall.Customer = New CustomerItem(Row("CustID"))
            End If
            PhoneCall.SetDirection(Row.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = Row.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = Row.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = Row.TryGetValue("LineNumber", 0)
            Calls.Add(PhoneCall)
        Next

        Return Calls
    End Function

    Private Shared Function IdLiteral(Value As Object) As String
        ' The value round-trips through Long.Parse, so only integer text reaches the SQL. For
        ' example, " 42" becomes "42", while "12a", Nothing (which becomes "") or a value beyond
        ' the Long range throws.
        Return Long.Parse(Convert.ToString(Value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function NumberLiteral(Value As Object) As String
        ' Converts with the invariant culture, giving '.' as the decimal point and no group
        ' separators; for example, 1000.5 becomes "1000.5". Nothing converts to 0.
        Return Convert.ToDecimal(Value, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

End Class
