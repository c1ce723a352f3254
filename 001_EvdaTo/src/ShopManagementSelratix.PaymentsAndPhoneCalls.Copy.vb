' Reads and writes shop-management data through _DatabaseConnection: technician hours on a line
' item, payment types and payments, work-order signatures, caller-ID call logs, and per-customer
' visit statistics. Most reads build SQL text with String.Format, pass string values through
' EscapeLiteral, and map each DataTable row to an item object. Writes build OdbcCommand objects
' with ? placeholders, which ODBC binds by position, so the order of the AddWithValue calls must
' match the order of the placeholders, not the parameter names. The payment and signature writes
' run their read-then-write inside a transaction with UPDLOCK and SERIALIZABLE hints. The rewards
' members and GetWorkOrderPayments do no database work.
Imports System.Data.Common
Imports BayIQHelper

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "EMPLOYEES"

    ''' <summary>
    ''' Returns up to two employees for a line item, one for each technician slot (TechnicianId1 and
    ''' TechnicianId2). Each slot is its own TOP 1 SELECT, and the two are joined with UNION ALL.
    ''' Because of the INNER JOIN, a slot with no matching Technician row gives no row, so the list
    ''' can hold zero, one or two entries.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)


        Dim Employees As New List(Of LineItemEmployeeItem)
        Dim QueryString As String

        ' The line-item ID is written into a T-SQL variable so that both halves of the UNION
        ' filter on the same value. A slot's hours are TechnicianHours scaled by its percentage
        ' when that percentage is above 0. A percentage of 0 or below gives the full
        ' TechnicianHours, so 8 hours and a percentage of 0 yields 8, and COALESCE turns a null
        ' result into 0.
        QueryString = "
                DECLARE @LineItemID uniqueidentifier
                SET @LineItemID = '{0}'
                SELECT TOP 1  CAST(SrLineItem.UniqueId AS nvarchar(50)) + '-1' AS LineItemEmployeeID, Technician.UniqueId AS EmployeeID,
		                ISNULL(Technician.NameFirst, '') AS FirstName, ISNULL(Technician.NameLast, '') AS LastName,
		                COALESCE(CASE WHEN TechnicianPercentage1 > 0 THEN TechnicianHours * (TechnicianPercentage1 / 100) ELSE TechnicianHours END, 0) AS AssignedHours	
                FROM SrLineItem INNER JOIN
		                Technician ON SrLineItem.TechnicianId1 = Technician.TechnicianId
                WHERE SrLineItem.UniqueID = @LineItemID
                UNION ALL
                SELECT TOP 1  CAST(SrLineItem.UniqueId AS nvarchar(50)) + '-2' AS LineItemEmployeeID, Technician.UniqueId AS EmployeeID,
		                ISNULL(Technician.NameFirst, '') AS FirstName, ISNULL(Technician.NameLast, '') AS LastName,
		                COALESCE(CASE WHEN TechnicianPercentage2 > 0 THEN TechnicianHours * (TechnicianPercentage2 / 100) ELSE TechnicianHours END, 0) AS AssignedHours	
                FROM SrLineItem INNER JOIN
		                Technician ON SrLineItem.TechnicianId2 = Technician.TechnicianId
                WHERE SrLineItem.UniqueID = @LineItemID
            "

        ' The ID is put inside the quoted '{0}' literal, so EscapeLiteral doubles any single
        ' quotes before it is substituted.
        QueryString = String.Format(QueryString, EscapeLiteral(LineItem.LineItemID))

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(QueryString)
        For Each Row As DataRow In Table.Rows
            Dim Employee As New LineItemEmployeeItem
            With Employee
                ' The ID is the line item's UniqueId with "-1" or "-2" added, so the two slots of
                ' one line item stay distinct.
                .LineItemEmployeeID = Row("LineItemEmployeeID")
                .Employee = New EmployeeItem With {.EmployeeID = Row("EmployeeId").ToString, .FirstName = Row("FirstName"), .LastName = Row("LastName")}
                ' The query supplies only assigned hours, so actual hours and labor cost always
                ' start at 0.
                .ActualHours = 0
                .AssignedHours = Row("AssignedHours")
                .LaborCost = 0
            End With
            Employees.Add(Employee)
        Next

        Return Employees

    End Function

    ''' <summary>
    ''' Turns a value into text for a single-quoted SQL literal. A null value becomes an empty
    ''' string, and each ' becomes '', so O'Brien becomes O''Brien.
    ''' </summary>
    Private Shared Function EscapeLiteral(Value As Object) As String
        Return If(Convert.ToString(Value), String.Empty).Replace("'", "''")
    End Function

#End Region

#Region "REWARDS"

    ''' <summary>
    ''' Has an empty body, so calling it has no effect.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

    End Sub

    ''' <summary>
    ''' Has an empty body, so the daily call does no work here.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub

#End Region

#Region "PAYMENTS"

    ''' <summary>
    ''' Lists payment types from the CreditCard table, sorted by CreditCardID. That column fills
    ''' both the ID and the description of each item.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)
        Dim QueryString As String = String.Empty

        QueryString &= "  SELECT CreditCardID AS PaymentTypeID, CreditCardID AS Description FROM CreditCard ORDER BY CreditCardID"

        Dim Table As System.Data.DataTable = _DatabaseConnection.FillDataTable(QueryString)
        For Each Row In Table.Rows
            PaymentTypes.Add(New PaymentTypeItem(Row.item("PaymentTypeID"), Row.item("Description")))
        Next
        Return PaymentTypes
    End Function

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        ' Nothing is written unless the payment has both a work order and a customer, but the
        ' payment is returned either way.
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then


            ' Keeps at most the first 20 characters, so a 25-character value loses its last 5
            ' before it is stored in CheckNumber.
            If Payment.LastFourDigits.Length > 20 Then
                Payment.LastFourDigits = Payment.LastFourDigits.Substring(0, 20)
            End If

            Dim QueryString As String = String.Empty

            QueryString = "DECLARE @NextPayID int"
            ' UPDLOCK with SERIALIZABLE holds the range until commit, so two concurrent callers
            ' cannot both read the same MAX and take the same next ID.
            QueryString &= " begin tran"
            ' The next SrPaymentID is numbered per location and order, with CompanyID fixed at 1.
            ' An order with no payments yet gets 1 through ISNULL(MAX, 0) + 1, and one whose
            ' highest ID is 4 gets 5.
            QueryString &= " SET @NextPayID = (SELECT ISNULL(MAX(SrPaymentID), 0) + 1 from SrPayment with (updlock,serializable) WHERE CompanyID = 1 AND LocationID = ? AND srOrderID = ?)"

            QueryString &= "INSERT INTO SrPayment (CompanyID, LocationID, SrOrderID, SrPaymentID, PaymentTypeID, PaymentAmount, CheckNumber, CreditCardName, IsGenerated, IsForPos, IsForReport, DateCreated, ModTs, PaymentStatus, AuthorizationNumber)"

            ' The inserted row always has CompanyID 1, PaymentTypeID 3, the three flags set to 0,
            ' both timestamps set to GETDATE(), and an empty PaymentStatus. The chosen payment
            ' type goes into CreditCardName.
            QueryString &= " SELECT 1,?,?,@NextPayID,3,?,?,?,0,0,0,GETDATE(),GETDATE(), '',?"
            QueryString &= " commit tran"

            Dim Command As New Data.Odbc.OdbcCommand(QueryString)
            ' The values are bound in placeholder order: location and order for the MAX lookup,
            ' then location and order again for the INSERT, then amount, check number, card name
            ' and authorization. Each pair is added twice because positional ? markers cannot be
            ' reused.
            Command.Parameters.AddWithValue("@LocationID", GetLocationID)
            Command.Parameters.AddWithValue("@SrOrderID", Payment.WorkOrder.WorkOrderID)
            Command.Parameters.AddWithValue("@LocationID2", GetLocationID)
            Command.Parameters.AddWithValue("@SrOrderID2", Payment.WorkOrder.WorkOrderID)
            Command.Parameters.AddWithValue("@PaymentAmount", Payment.Amount)
            Command.Parameters.AddWithValue("@CheckNumber", Payment.LastFourDigits)
            Command.Parameters.AddWithValue("@CreditCardName", Payment.PaymentType.PaymentTypeID)
            ' A missing authorization code is stored as an empty string.
            Command.Parameters.AddWithValue("@AuthorizationNumber", If(Payment.AuthorizationCode, String.Empty))

            _DatabaseConnection.Execute(Command)
        End If

        Return Payment

    End Function

#End Region

#Region "SIGNATURE"

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        ' A work order that is Nothing or has an empty ID is ignored without error.
        If WorkOrder IsNot Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty Then

            Dim QueryString As String = String.Empty

            QueryString &= "         DECLARE @RepairOrderID  int;"
            QueryString &= "         DECLARE @SignatureImage nvarchar(max);"
            QueryString &= "         DECLARE @LocationID  int;"
            QueryString &= "         SET @RepairOrderID = ?;"
            QueryString &= "         SET @SignatureImage = ?;"
            QueryString &= "         SET @LocationID = ?;"
            QueryString &= "         begin tran"
            ' Updates the row for the same order and location if one exists, and inserts it
            ' otherwise. The lock hints keep two concurrent callers from both finding no row and
            ' both inserting.
            QueryString &= "         if exists (select RepairOrderID  from  BOT_Mobile_SignatureImage with (updlock,serializable) where RepairOrderID  = @RepairOrderID AND LocationId = @LocationID )"
            QueryString &= "         begin"
            QueryString &= "         update  BOT_Mobile_SignatureImage set SignatureImage = @SignatureImage"
            QueryString &= "         where RepairOrderID  = @RepairOrderID AND LocationID = @LocationID"
            QueryString &= "         end"
            QueryString &= "         else"
            QueryString &= "         begin"
            QueryString &= "         insert into  BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage, LocationID)"
            QueryString &= "         values (@RepairOrderID , @SignatureImage, @LocationID)"
            QueryString &= "         end"
            QueryString &= "         commit tran"

            Dim Command As New Data.Odbc.OdbcCommand(QueryString)
            ' The three values are bound in the same order as the three SET statements. The
            ' location comes from the work order itself, whereas the payment and phone-call
            ' methods use GetLocationID.
            Command.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
            Command.Parameters.AddWithValue("@SignatureImage", Signature.Signature)
            Command.Parameters.AddWithValue("@LocationID", WorkOrder.LocationID)

            _DatabaseConnection.Execute(Command)
        End If
    End Sub

    ''' <summary>
    ''' Always returns a new empty list and runs no query.
    ''' </summary>
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Dim Payments As New List(Of PaymentItem)


        Return Payments

    End Function

#End Region

#Region "PHONE CALLS"

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' A MaxCount of zero or less is treated as 99999.
        If MaxCount <= 0 Then MaxCount = 99999
        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim QueryString As String = String.Empty

        QueryString &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        QueryString &= " FROM BOT_CallerID_Log"
        QueryString &= " WHERE LocationID = {1}  "
        ' TOP and LocationID are substituted here, before the optional clauses are added, so the
        ' text appended below never passes through String.Format with this template.
        QueryString = String.Format(QueryString, MaxCount, GetLocationID)

        ' A Date that was never set equals Nothing, so the date filter applies only when both
        ' dates are given. The range covers whole days, up to midnight after the end day.
        If StartDate <> Nothing And EndDate <> Nothing Then
            QueryString &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' The customer ID is compared as a quoted string literal, so it goes through
            ' EscapeLiteral first.
            QueryString &= String.Format(" AND CustID = '{0}' ", EscapeLiteral(Customer.CustomerID))
        End If

        ' DISTINCT drops exact duplicate log rows, and the ORDER BY with TOP keeps the newest
        ' MaxCount calls.
        QueryString &= " ORDER BY CallDate DESC"

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(QueryString)
        For Each Row As DataRow In Table.Rows

            Dim PhoneCall As New PhoneCallItem
            PhoneCall.CallDate = Row("CallDate")
            PhoneCall.CallName = Row("CallName")
            PhoneCall.PhoneNum = Row("PhoneNum")
            ' A null CustID leaves Customer as Nothing instead of creating an empty customer.
            If Not IsDBNull(Row("CustID")) Then
                PhoneCall.Customer = New CustomerItem(Row("CustID").ToString)
            End If

            ' SetDirection reads the stored CallType, which InsertPhoneCall writes through
            ' GetDirection.
            PhoneCall.SetDirection(Extensions.TryGetValue(Row, "CallType", String.Empty))

            PhoneCall.CallDuration = Extensions.TryGetValue(Row, "CallDuration", 0)
            PhoneCall.Rings = Extensions.TryGetValue(Row, "Rings", 0)

            PhoneCall.LineNumber = Extensions.TryGetValue(Row, "LineNumber", 0)

            PhoneCalls.Add(PhoneCall)
        Next
        Return PhoneCalls
    End Function

    ''' <summary>
    ''' Adds one caller-ID log row for the current location and returns the same PhoneCallItem it
    ''' was given.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem

        Dim QueryString As String = String.Empty
        QueryString &= " INSERT INTO BOT_CallerID_Log (LocationID, CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        QueryString &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?)"

        Dim Command As New Data.Odbc.OdbcCommand(QueryString)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID)
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty CustomerID is stored as NULL. GetPhoneCalls reads that
        ' NULL back as a call with no Customer.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            Command.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        Command.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(Command)

        Return PhoneCall
    End Function

    ''' <summary>
    ''' The log has no single key, so the row is found by CallDate, LineNumber, PhoneNum and
    ''' location together. Any of those four changing on the item means no row is updated. Duration,
    ''' name and rings are always overwritten.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim QueryString As String = String.Empty
        QueryString &= " UPDATE BOT_CallerID_Log "
        QueryString &= " SET CallDuration = ?, "
        QueryString &= "        CallName = ?,  "
        QueryString &= "        Rings = ?  "
        ' The same condition adds both the CustID clause and its parameter, so placeholders and
        ' values stay aligned. When it is false, CustID in the row is left unchanged.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            QueryString &= ", CustID = ? "
        End If
        QueryString &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ? AND LocationID = ? "

        Dim Command As New Data.Odbc.OdbcCommand(QueryString)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID)

        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "CUSTOMER EXTENDED STATS"

    ''' <summary>
    ''' Returns a new, empty stats item when Customer is Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim ExtendedStats As New CustomerExtendedStatsItem
        If Customer IsNot Nothing Then

            Dim Querystring As String = String.Empty
            ' The three derived tables are joined without conditions. Each one is either a
            ' constant or an aggregate with no GROUP BY, so each yields exactly one row and the
            ' result is a single row. t1 always has BalanceDue set to 0.
            Querystring &= " DECLARE @CustomerID uniqueidentifier = '{0}'"
            Querystring &= " SELECT *"
            Querystring &= " FROM ("
            Querystring &= " 	SELECT  0 AS BalanceDue"
            Querystring &= " ) t1,"
            Querystring &= " ("
            ' t2 covers only orders with SrOrderStateId 90 for this CustomerMember. The visit date
            ' is DateCompleted, or DateCreated when that is null, and totals come from
            ' dbo.fnCalOrderTotal for each order.
            Querystring &= " 	SELECT        MIN(COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated)) AS FirstVisited,"
            Querystring &= " 				  MAX(COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated)) AS LastVisited,		  "
            Querystring &= " 				  SUM(dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)) AS TotalSpent,"
            Querystring &= " 				  AVG(dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)) AS AverageSpent,"
            Querystring &= " 				  COUNT(SrHeader.srOrderID) AS TotalVisits"
            Querystring &= " 	FROM            SrHeader INNER JOIN"
            Querystring &= " 							Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            Querystring &= " 							CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            Querystring &= " 							SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId  "
            Querystring &= " 	WHERE        SrHeader.SrOrderStateId = 90 AND (SrHeader.CompanyId = 1)   AND CustomerMember.UniqueId  = @CustomerID"
            Querystring &= " ) t2,"
            Querystring &= " ("
            ' t3 takes the earliest AppointmentDate after the current time among orders with
            ' SrOrderStateId 7 that have a calendar cross-reference.
            Querystring &= " 	SELECT      MIN(SrHeader.AppointmentDate) AS NextAppointment"
            Querystring &= " 	FROM            SrHeader INNER JOIN"
            Querystring &= " 							Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            Querystring &= " 							CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            Querystring &= " 							SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
            Querystring &= " 							AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId"
            Querystring &= " 	WHERE        (SrHeader.CompanyId = 1)  AND (SrHeader.SrOrderStateId = 7) AND CustomerMember.Uniqueid = @CustomerID"
            Querystring &= " 		AND SrHeader.AppointmentDate > getdate()"
            Querystring &= " ) t3"

            Querystring = String.Format(Querystring, EscapeLiteral(Customer.CustomerID))

            Dim Table As DataTable = _DatabaseConnection.FillDataTable(Querystring)

            ' With no matching orders, MIN, MAX, SUM and AVG return NULL and COUNT returns 0.
            ' CheckDbNull then turns the NULLs into 0 or Nothing, so a customer with no visits
            ' gets zeros and no dates.
            If Table.Rows.Count = 1 Then
                Dim Row As DataRow = Table.Rows(0)

                ' PastDueBalance always comes from the constant BalanceDue column, so it is 0.
                ExtendedStats.PastDueBalance = CheckDbNull(Row("BalanceDue"), 0)
                ExtendedStats.TotalVisits = CheckDbNull(Row("TotalVisits"), 0)
                ExtendedStats.TotalSpent = CheckDbNull(Row("TotalSpent"), 0)
                ExtendedStats.AverageSpent = CheckDbNull(Row("AverageSpent"), 0)
                ExtendedStats.LastVisit = CheckDbNull(Row("LastVisited"), Nothing)
                ExtendedStats.FirstVisit = CheckDbNull(Row("FirstVisited"), Nothing)
                ExtendedStats.NextAppointment = CheckDbNull(Row("NextAppointment"), Nothing)
            End If

        End If
        Return ExtendedStats
    End Function

#End Region

End Class
