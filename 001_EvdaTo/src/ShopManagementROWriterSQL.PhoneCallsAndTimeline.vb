' Reads and writes a shop's payment types, work-order payments and signatures, a caller-ID call
' log, and per-customer statistics and an event timeline in a SQL Server database. Most methods
' build T-SQL text with String.Format, pass item strings through EscapeSqlLiteral, and then either
' run the text on _DatabaseConnection or fill a DataTable whose rows are mapped into item objects.
' The phone-call insert and update use positional ODBC parameters instead. The methods share only
' the class's _DatabaseConnection and _LicenseNo fields. Recording a payment also recomputes the
' work order's advance total from every stored payment.
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports System.Net
Imports System.Data
Imports System.Math
Imports Ionic.Zip
Imports EvdaTo.Utilities
Imports AngleSharp
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.ServiceProcess
Imports System.Data.Odbc
Imports System.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement
    ''' <summary>
    ''' Makes a value usable inside a single-quoted SQL literal by doubling each apostrophe, so
    ''' O'Brien becomes O''Brien. Nothing gives an empty string, which produces the literal ''.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(Value As Object) As String
        If Value Is Nothing Then Return String.Empty
        Return Value.ToString().Replace("'", "''")
    End Function
    ''' <summary>
    ''' Lists only cards rows with Inactive = 0, ordered by name, for choosing a payment type.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim Output As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL += "  SELECT PAYTYPE_GUID as PaymentTypeID, [Name] AS Description from cards WHERE Inactive = 0 order by [Name] "

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row In Results.Rows
            ' The ID is the PAYTYPE_GUID column rendered as text, which is the same value
            ' InsertWorkOrderPayment later matches against CARDS.PayType_Guid.
            Output.Add(New PaymentTypeItem(Row("PaymentTypeID").ToString(), Row("Description")))
        Next
        Return Output
    End Function
    ''' <summary>
    ''' Writes nothing unless both the work order and its customer are set, and returns the same
    ''' Payment object either way. PaymentType must be set, because its ID is read before the
    ''' insert.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            ' The card's POSITION value is copied into the Advance TYPE column. TOP 1 takes a
            ' single row if several cards share the GUID.
            Dim PayType As String = CStr(_DatabaseConnection.Scalar(String.Format("SELECT TOP 1 POSITION FROM CARDS WHERE PayType_Guid = '{0}'", EscapeSqlLiteral(Payment.PaymentType.PaymentTypeID))))

            Dim SQL As String = " INSERT INTO Advance ([DATE], BOXFER, RO_NO, REFERENCE, Advance.[Authorization], Expiration, AMOUNT, TYPE, CUST_NO, AddPayment,  PAYTYPE_GUID, ROW_GUID, LICNO)"
            ' The placeholders are not in column order: {7} fills TYPE, {3} fills AMOUNT and {8}
            ' fills LICNO. The last two are unquoted, so Amount and _LicenseNo are inserted as
            ' bare numeric text.
            SQL += " SELECT getdate(), 0, '{0}', '{1}', '{2}', '', {3}, '{7}', '{4}', 0, '{5}', '{6}', {8}"

            ' Each payment row gets a fresh GUID, so calling this twice with the same Payment
            ' stores two separate payments.
            SQL = String.Format(SQL, EscapeSqlLiteral(Payment.WorkOrder.WorkOrderID), EscapeSqlLiteral(Payment.TransactionId), EscapeSqlLiteral(Payment.AuthorizationCode), Payment.Amount, EscapeSqlLiteral(Payment.WorkOrder.Customer.CustomerID), EscapeSqlLiteral(Payment.PaymentType.PaymentTypeID), Guid.NewGuid().ToString(), EscapeSqlLiteral(PayType), _LicenseNo)

            _DatabaseConnection.Execute(SQL)

            'Update 
            SQL = "
                    DECLARE @Total money
                    DECLARE @RepairOrderID nvarchar(30)

                    SET @RepairOrderID = '{0}'
                    SET @Total = (SELECT SUM(AMOUNT) FROM Advance WHERE RO_NO = @RepairOrderID)

                    UPDATE RO
	                    SET ADVANCE = @Total
                    WHERE RO_NO = @RepairOrderID
                "
            SQL = String.Format(SQL, EscapeSqlLiteral(Payment.WorkOrder.WorkOrderID))
            ' The advance total is summed only after the insert, so it includes the new row. For
            ' example, an earlier 50.00 payment plus a new 25.00 payment sets RO.ADVANCE to 75.00.
            _DatabaseConnection.Execute(SQL)
        End If
        Return Payment
    End Function
    ''' <summary>
    ''' Stores one signature image per work order, replacing any earlier one. Work orders with an
    ''' empty ID are skipped, and Signature must be set because its text is read.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        If WorkOrder IsNot Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL = SQL & "         DECLARE @RepairOrderID  nvarchar(15);"
            SQL = SQL & "         DECLARE @SignatureImage nvarchar(max);"
            SQL = SQL & "         SET @RepairOrderID = '{0}';"
            SQL = SQL & "         SET @SignatureImage = '{1}';"

            SQL = SQL & "         begin tran"
            ' UPDLOCK with SERIALIZABLE holds a range lock from the existence check until the
            ' commit. Two concurrent calls for the same work order therefore cannot both take the
            ' insert branch.
            SQL = SQL & "         if exists (select RepairOrderID  from BOT_Mobile_SignatureImage with (updlock,serializable) where RepairOrderID  = @RepairOrderID )"
            SQL = SQL & "         begin"
            SQL = SQL & "         update BOT_Mobile_SignatureImage set SignatureImage = @SignatureImage"
            SQL = SQL & "         where RepairOrderID  = @RepairOrderID"
            SQL = SQL & "         end"
            SQL = SQL & "         else"
            SQL = SQL & "         begin"
            SQL = SQL & "         insert into BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage)"
            SQL = SQL & "         values (@RepairOrderID , @SignatureImage)"
            SQL = SQL & "         end"
            SQL = SQL & "         commit tran"

            ' The signature text is escaped like the ID and embedded in the script as an
            ' nvarchar(max) literal.
            SQL = String.Format(SQL, EscapeSqlLiteral(WorkOrder.WorkOrderID), EscapeSqlLiteral(Signature.Signature))
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub
    ''' <summary>
    ''' Always returns an empty list without querying the database.
    ''' </summary>
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Dim Output As New List(Of PaymentItem)
        Return Output
    End Function
#Region "Caller ID"
    ''' <summary>
    ''' Returns logged calls newest first. The results can be narrowed to a date range, a customer,
    ''' or both, and are capped at MaxCount rows.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' Zero or a negative MaxCount means no practical limit, which becomes TOP 99999.
        If MaxCount <= 0 Then MaxCount = 99999
        Dim Output As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL += " FROM BOT_CallerID_Log"
        SQL += " WHERE 1 = 1 "
        ' Only the TOP value is formatted into the base text. The later fragments are appended
        ' after this call and each is formatted separately.
        SQL = String.Format(SQL, MaxCount)
        ' Comparing a Date with Nothing tests for Date.MinValue. If only one bound is supplied, no
        ' date filter is applied at all.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            ' The time of day of StartDate and EndDate is ignored. The range covers every
            ' moment from 0:00 on StartDate through the end of EndDate.
            SQL += String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        ' A customer with an empty ID adds no filter, so calls for all customers are returned.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            SQL += String.Format(" AND CustID = '{0}' ", EscapeSqlLiteral(Customer.CustomerID))
        End If
        SQL += " ORDER BY CallDate DESC"

        Dim CallResults As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' DISTINCT removes duplicate rows, so identical log entries come back as a single call.
        For Each row As DataRow In CallResults.Rows
            Dim CallRecord As New PhoneCallItem
            CallRecord.CallDate = row("CallDate")
            CallRecord.CallName = row("CallName")
            CallRecord.PhoneNum = row("PhoneNum")
            'handles outbound phone calls without customer ID
            If Not IsDBNull(row("CustID")) Then
                ' A CustID that is empty or holds the literal text NULL is treated the same as a
                ' database NULL: the call keeps no customer.
                If Not row("CustID") = String.Empty AndAlso row("CustID") <> "NULL" Then
                    CallRecord.Customer = New CustomerItem(row("CustID"))
                End If
            End If
            ' Missing or null CallType, CallDuration, Rings and LineNumber values fall back to the
            ' empty string or zero.
            CallRecord.SetDirection(row.TryGetValue("CallType", String.Empty))
            CallRecord.CallDuration = row.TryGetValue("CallDuration", 0)
            CallRecord.Rings = row.TryGetValue("Rings", 0)
            CallRecord.LineNumber = row.TryGetValue("LineNumber", 0)

            Output.Add(CallRecord)
        Next
        Return Output
    End Function
    ''' <summary>
    ''' Adds one row to the call log and returns the same object unchanged.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        SQL += " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"
        ' ODBC binds ? markers by position and ignores the parameter names. The AddWithValue calls
        ' must therefore stay in the same order as the column list.
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        'handles outbound phone calls without customer ID
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            ' A call with no customer, or a customer with an empty ID, stores a database NULL for
            ' CustID. GetPhoneCalls reads such a row back as a call with no customer.
            Command.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        Command.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(Command)

        Return PhoneCall
    End Function
    ''' <summary>
    ''' Updates duration, caller name and ring count. It also updates CustID, but only when
    ''' IsCustomerUpdate is true and a customer is attached.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim SQL As String = String.Empty
        SQL += " UPDATE BOT_CallerID_Log "
        SQL += " SET CallDuration = ?, "
        SQL += "        CallName = ?,  "
        SQL += "        Rings = ?  "
        ' The optional CustID clause is added by the same condition that later adds its parameter,
        ' which keeps the markers and values aligned.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            SQL += ", CustID = ? "
        End If
        ' A call is identified by its date, line number and phone number together. Every row
        ' sharing all three values is updated.
        SQL += " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' The CustID value must be bound after Rings and before CallDate to match the marker
        ' order. A customer with an empty ID stores an empty string here, not NULL.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(Command)
    End Sub
#End Region
    ''' <summary>
    ''' Returns an empty stats object when Customer is Nothing. An empty customer ID still runs the
    ''' query.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Output As New CustomerExtendedStatsItem
        If Customer IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL += " DECLARE @CustID nvarchar(50)"
            SQL += " SET @CustID = '{0}'"
            SQL += " SELECT * "
            SQL += " FROM"
            SQL += " 	(			 "
            SQL += " 	SELECT        SUM(AR_AMOUNT) AS BalanceDue"
            SQL += " 	FROM            AR"
            ' The balance sums unpaid AR rows for any bill-to account that appears on the
            ' customer's HRO records.
            SQL += " 	WHERE        AR.ARCUSTNO IN (SELECT HRO.BILLTO FROM HRO WHERE HRO.CUST_NO = @CustID) AND ar_paid IS NULL"
            SQL += " 	) t1,"
            SQL += " 	("
            SQL += " 		SELECT MIN(RODATE) AS FirstVisited, "
            SQL += " 			MAX(RODATE) AS LastVisited, "
            SQL += " 			SUM(Total) AS TotalSpent, "
            SQL += " 			AVG(Total) AS AverageSpent, "
            SQL += " 			COUNT(RO_NO) AS TotalVisits"
            SQL += " 		FROM RO"
            SQL += " 		WHERE CUST_NO = @CustID"
            ' Each derived table is an aggregate without GROUP BY, so it yields exactly one row
            ' even when nothing matches. The comma joins then produce a single combined row.
            SQL += " 	) t2,"
            SQL += "     ("
            SQL += " 		SELECT MIN(Appoints.DATE) AS NextAppointment"
            SQL += "              	FROM Appoints"
            ' Only appointments after the current server time count, and the earliest of them is
            ' reported.
            SQL += "              	WHERE CUST_NO = @CustID AND Appoints.DATE > getdate()  "
            SQL += "     ) t3"


            SQL = String.Format(SQL, EscapeSqlLiteral(Customer.CustomerID))

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' When the customer has no rows, the sums, averages and dates come back NULL, while
            ' COUNT gives 0.
            If Results.Rows.Count = 1 Then
                Dim row As DataRow = Results.Rows(0)

                ' NULL aggregates become 0 for the amounts and counts, and Nothing for the three
                ' dates.
                Output.PastDueBalance = CheckDbNull(row("BalanceDue"), 0)
                Output.TotalVisits = CheckDbNull(row("TotalVisits"), 0)
                Output.TotalSpent = CheckDbNull(row("TotalSpent"), 0)
                Output.AverageSpent = CheckDbNull(row("AverageSpent"), 0)
                Output.LastVisit = CheckDbNull(row("LastVisited"), Nothing)
                Output.FirstVisit = CheckDbNull(row("FirstVisited"), Nothing)
                Output.NextAppointment = CheckDbNull(row("NextAppointment"), Nothing)
            End If
        End If
        Return Output
    End Function
    ''' <summary>
    ''' Gathers every kind of event tied to one customer into a single list, newest first. An absent
    ''' customer or an empty ID returns an empty list.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim Output As New List(Of TimeLineItem)
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL += " DECLARE @CustomerID nvarchar(50)"
            SQL += " SET @CustomerID = '{0}'"
            ' The table variable collects all events inside the one batch. TypeID records which of
            ' the fifteen sources below produced each row.
            SQL += " DECLARE @EventTimeLine table ("
            SQL += "        TypeID int,"
            SQL += "        ItemID varchar(100), "
            SQL += "        VehicleID int,"
            SQL += "        DateTimeStamp datetime,"
            SQL += "        Title nvarchar(255),"
            SQL += "        [Description]  nvarchar(4000),"
            SQL += "        Technician nvarchar(255),"
            SQL += "        Dollars money,"
            SQL += "        ImageGuid nvarchar(200)"
            SQL += " )"

            ' Types 1 and 2 come from the same inspection headers. Type 2 is added only once a
            ' start time exists, and carries the order total recorded before the inspection.
            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            SQL += " FROM dbo.BOT_Mobile_MPI_Header"
            SQL += " WHERE CustID = @CustomerID"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            SQL += " FROM dbo.BOT_Mobile_MPI_Header"
            SQL += " WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' Completed inspections are matched to the customer through the linked work order
            ' rather than the header's CustID, and they take their vehicle and total from that
            ' work order.
            SQL += " SELECT 3, MPIID, RO.VEH_NO, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  RO.TOTAL"
            SQL += " FROM dbo.BOT_Mobile_MPI_Header INNER JOIN"
            SQL += "               dbo.RO ON BOT_Mobile_MPI_Header.RepairOrderId = RO.RO_NO"
            SQL += " WHERE RO.CUST_NO = @CustomerID AND EndDateTime IS NOT NULL"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' Text messages have no item or vehicle ID. DISTINCT keeps a single row for identical
            ' messages at the same time.
            SQL += " SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            SQL += " FROM dbo.BOT_Text_Transaction"
            SQL += " WHERE CustID = @CustomerID"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            ' Vehicle images are found through the vehicle's owner, so they follow the vehicle's
            ' current CUST_NO.
            SQL += " SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VEH_NO, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            SQL += " FROM dbo.BOT_Mobile_VehicleImage INNER JOIN"
            SQL += "               dbo.Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VEH_NO"
            SQL += " WHERE Vehicle.CUST_NO = @CustomerID "

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            SQL += " SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            SQL += " FROM dbo.BOT_Mobile_MPIImage INNER JOIN"
            SQL += "               dbo.BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            SQL += "               dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            SQL += " WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 7, row_GUID, Appoints.VEH_NO, Appoints.Date, 'Appointment Scheduled', Appoints.DESC_LINES, '', NULL"
            SQL += " FROM dbo.Appoints "
            SQL += " WHERE Appoints.CUST_NO = @CustomerID "

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 8, RO.RO_NO, RO.VEH_NO, RO.CREATED, 'Work Order Created', '', '', NULL"
            SQL += " FROM dbo.RO "
            SQL += " WHERE RO.CUST_NO = @CustomerID  AND RO.CREATED IS NOT NULL"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 9, RO.RO_NO, RO.VEH_NO, RO.RODATE, 'Work Order Posted', '', '', RO.TOTAL"
            SQL += " FROM dbo.RO "
            SQL += " WHERE RO.CUST_NO = @CustomerID  AND RO.RODATE IS NOT NULL"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 10, Due.row_GUID, Due.VEH, Due.DUE_DATE, 'Recommendation Created', Due.CHECK_DESC, '', NULL"
            SQL += " FROM dbo.Due INNER JOIN"
            SQL += "               dbo.Vehicle ON Due.VEH = Vehicle.VEH_NO"
            ' Style 108 renders the ROVERSION time as hh:mi:ss. Recommendations whose time part is
            ' exactly 19:00:00 or 00:00:00 are left out.
            SQL += " WHERE Vehicle.CUST_NO = @CustomerID  AND CONVERT(VARCHAR(8),Due.ROVERSION,108) NOT IN ('19:00:00', '00:00:00')"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' Types 11 and 12 each merge labor and parts lines with UNION ALL. A Labor: or Parts:
            ' prefix is added to the description, and an empty string is used when the description
            ' is NULL.
            SQL += " SELECT 11, L.row_GUID, RO.VEH_NO, L.CREATED, 'Revision Created (Unsold)', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            SQL += " 						 FROM dbo.ELABOR L"
            SQL += "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            SQL += " 						 WHERE RO.CUST_NO = @CustomerID AND L.REC_Status = 0"
            SQL += " UNION ALL"
            SQL += " SELECT 11, P.row_GUID, RO.VEH_NO, P.CREATED, 'Revision Created (Unsold)', 'Parts: ' + ISNULL(P.PARTDESC, ''), '', P.EXTEND"
            SQL += " 						 from dbo.EPARTS P"
            SQL += "                          INNER JOIN dbo.RO ON P.RO_NO = dbo.RO.RO_NO"
            SQL += " 						 WHERE RO.CUST_NO = @CustomerID AND P.REC_Status = 0"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 12, L.row_GUID, RO.VEH_NO, L.CREATED, 'Revision Sold', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            SQL += " 						 FROM dbo.LABOR L"
            SQL += "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            ' Sold revisions come from the LABOR and PARTS tables and require UNDECLINED = 1.
            ' Unsold ones come from the ELABOR and EPARTS tables.
            SQL += " 						 WHERE RO.CUST_NO = @CustomerID AND L.REC_Status = 0 AND UNDECLINED = 1"
            SQL += " UNION ALL"
            SQL += " SELECT 12, P.row_GUID, RO.VEH_NO, P.CREATED, 'Revision Sold', 'Parts: ' + ISNULL(P.PARTDESC, ''), '', P.EXTEND"
            SQL += " 						 from dbo.PARTS P"
            SQL += "                          INNER JOIN dbo.RO ON P.RO_NO = dbo.RO.RO_NO"
            SQL += " 						 WHERE RO.CUST_NO = @CustomerID AND P.REC_Status = 0 AND UNDECLINED = 1"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' The call direction text from the log is appended to the title, for example Phone
            ' Call IN.
            SQL += " SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            SQL += " FROM dbo.BOT_CallerID_Log"
            SQL += " WHERE BOT_CallerID_Log.CustID = @CustomerID"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            SQL += " SELECT 14, L.row_GUID, RO.VEH_NO, L.CREATED, 'Line Item Completed', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            SQL += " 						 FROM dbo.HLABOR L"
            SQL += "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            SQL += " 						 WHERE RO.CUST_NO = @CustomerID AND L.FINISHED = 1"

            SQL += " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' A payment event uses the work order's full total, stamped with its PAY_DATE.
            SQL += " SELECT 15, RO.RO_NO, RO.VEH_NO, RO.PAY_DATE, 'Payment', '', '', RO.TOTAL"
            SQL += " FROM dbo.RO"
            SQL += "  WHERE RO.CUST_NO = @CustomerID AND RO.PAY_DATE is not null"


            ' The vehicle join is a LEFT join, so events without a vehicle are kept. YMM
            ' concatenates year, make and model with plain +, so YMM is NULL whenever any of those
            ' parts is NULL.
            SQL += " SELECT t.*, Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            SQL += "      Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel "
            SQL += " FROM @EventTimeLine t LEFT OUTER JOIN"
            SQL += "               dbo.Vehicle ON t.VehicleID = Vehicle.VEH_NO"
            SQL += " ORDER BY DateTimeStamp DESC"

            ' The whole script passes through String.Format, so its text must not contain literal
            ' braces. Every {0} becomes the escaped customer ID.
            SQL = String.Format(SQL, EscapeSqlLiteral(Customer.CustomerID))

            Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each row As DataRow In Results.Rows
                ' Any exception while mapping a row discards only that row, and the remaining
                ' events are still returned.
                Try
                    Dim TimeLineData As New TimeLineItem

                    TimeLineData.TypeID = row("TypeID")
                    TimeLineData.ItemID = CheckDbNull(row("ItemID"), String.Empty)
                    TimeLineData.DateTimeStamp = row("DateTimeStamp")
                    TimeLineData.Title = row("Title")
                    TimeLineData.Description = CheckDbNull(row("Description"), String.Empty)
                    TimeLineData.Dollars = CheckDbNull(row("Dollars"), Nothing)
                    If Not IsDBNull(row("ImageGuid")) Then
                        TimeLineData.ImageGuid = row("ImageGuid").ToString()
                    End If

                    ' Vehicle details are copied only for events that carry a vehicle ID. The
                    ' Vehicle object of the other events is left untouched.
                    If Not IsDBNull(row("VehicleID")) Then
                        TimeLineData.Vehicle.VehicleID = row("VehicleID")
                        TimeLineData.Vehicle.Year = CheckDbNull(row("VehicleYear"), String.Empty)
                        TimeLineData.Vehicle.Make = CheckDbNull(row("VehicleMake"), String.Empty)
                        TimeLineData.Vehicle.Model = CheckDbNull(row("VehicleModel"), String.Empty)
                    End If

                    ' A NULL technician becomes Nothing. Most sources insert an empty string here,
                    ' so their technician name ends up empty rather than Nothing.
                    TimeLineData.Technician.Name = CheckDbNull(row("Technician"), Nothing)

                    Output.Add(TimeLineData)
                Catch ex As Exception
                End Try
            Next
        End If
        Return Output
    End Function
End Class
