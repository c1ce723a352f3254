' Reads and writes shop records in a SQL database through the shared _DatabaseConnection:
' technician hour splits for a line item, payment types, work-order payments and signatures,
' caller ID log entries and customer visit statistics. Reads build a query string, pass it to
' FillDataTable and copy each returned DataRow into an item object. Writes build an ODBC command
' with "?" placeholders and hand it to Execute. Many queries are scoped to GetLocationID and a
' company ID of 1. ODBC binds "?" markers by position, not by the names given to AddWithValue, so
' the order of the AddWithValue calls must follow the order of the markers in the SQL.
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "Methods"

    ''' <summary>
    ''' Returns at most two entries for the line item, one per technician slot, because each half of
    ''' the UNION ALL inner-joins one of TechnicianId1 or TechnicianId2 to Technician. A slot with
    ''' no matching technician adds no row. Assigned hours are TechnicianHours scaled by that slot's
    ''' percentage when it is above zero. A zero or NULL percentage fails the "&gt; 0" test and
    ''' gives the full TechnicianHours. A NULL result becomes 0 through COALESCE.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(ByVal LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim ShopManagementLineItemEmployees As New List(Of LineItemEmployeeItem)

        Dim query As String = "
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
        ' The line item ID fills the {0} placeholder inside a quoted literal, so any single quote
        ' in it is doubled to keep the value inside that literal.
        query = String.Format(query, Replace(Convert.ToString(LineItem.LineItemID), "'", "''"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        For Each dr As DataRow In dt.Rows
            Dim LineItemEmployee As New LineItemEmployeeItem
            With LineItemEmployee
                ' The ID is the line item's unique ID plus "-1" or "-2", so the two slots of one
                ' line item get different IDs.
                .LineItemEmployeeID = dr("LineItemEmployeeID")
                .Employee = New EmployeeItem With {
                    .EmployeeID = dr("EmployeeId").ToString,
                    .FirstName = dr("FirstName"),
                    .LastName = dr("LastName")
                }
                ' The query returns no actual hours or labor cost, so both are set to zero.
                .ActualHours = 0
                .AssignedHours = dr("AssignedHours")
                .LaborCost = 0
            End With
            ShopManagementLineItemEmployees.Add(LineItemEmployee)
        Next

        Return ShopManagementLineItemEmployees
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ByVal ShopManagementWorkOrder As WorkOrderItem, ByVal RewardsTransaction As BayIQHelper.TransactionData)
    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

    ''' <summary>
    ''' Lists payment types from the CreditCard table in credit card ID order. The same credit card
    ''' ID serves as both the payment type ID and its description.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim ShopManagementPaymentTypes As New List(Of PaymentTypeItem)

        Dim query As String = String.Empty
        query &= "  SELECT CreditCardID AS PaymentTypeID, CreditCardID AS Description FROM CreditCard ORDER BY CreditCardID"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        For Each dr In dt.Rows
            ShopManagementPaymentTypes.Add(New PaymentTypeItem(dr.item("PaymentTypeID"), dr.item("Description")))
        Next

        Return ShopManagementPaymentTypes
    End Function

    ''' <summary>
    ''' Writes the payment only when it has both a work order and a customer. Otherwise nothing is
    ''' stored. In both cases the same Payment object comes back, with LastFourDigits possibly
    ''' shortened.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(ByVal Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then

            ' LastFourDigits is stored in the CheckNumber column. Longer values are cut to their
            ' first 20 characters.
            If Payment.LastFourDigits.Length > 20 Then
                Payment.LastFourDigits = Payment.LastFourDigits.Substring(0, 20)
            End If

            Dim query As String = String.Empty
            query = "DECLARE @NextPayID int"
            ' UPDLOCK with SERIALIZABLE holds the range until commit, so two concurrent callers
            ' cannot both read the same MAX and take the same next ID.
            query &= " begin tran"
            ' The new SrPaymentID is one more than the highest existing ID for this location and
            ' order, and starts at 1 when none exist. For example, existing IDs 1 and 2 give 3.
            query &= " SET @NextPayID = (SELECT ISNULL(MAX(SrPaymentID), 0) + 1 from SrPayment with (updlock,serializable) WHERE CompanyID = 1 AND LocationID = ? AND srOrderID = ?)"
            query &= "INSERT INTO SrPayment (CompanyID, LocationID, SrOrderID, SrPaymentID, PaymentTypeID, PaymentAmount, CheckNumber, CreditCardName, IsGenerated, IsForPos, IsForReport, DateCreated, ModTs, PaymentStatus, AuthorizationNumber)"
            ' Company 1, payment type 3, the three flags at 0, both timestamps from GETDATE() and
            ' an empty status are fixed here. Only location, order, amount, check number, card
            ' name and authorization come from placeholders.
            query &= " SELECT 1,?,?,@NextPayID,3,?,?,?,0,0,0,GETDATE(),GETDATE(), '',?"
            query &= " commit tran"
            Dim cmd As New Odbc.OdbcCommand(query)
            ' The first two values fill the MAX lookup's WHERE clause, and the next two fill
            ' LocationID and SrOrderID of the INSERT. That is why the location and the work order
            ' are each bound twice.
            cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
            cmd.Parameters.AddWithValue("@WorkOrderID", Payment.WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@PaymentLocationID", GetLocationID)
            cmd.Parameters.AddWithValue("@PaymentWorkOrderID", Payment.WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@PaymentAmount", Payment.Amount)
            cmd.Parameters.AddWithValue("@CheckNumber", Payment.LastFourDigits)
            ' The payment type ID is written as text into CreditCardName, which matches
            ' GetPaymentTypes, where a credit card ID doubles as the payment type ID.
            cmd.Parameters.AddWithValue("@CreditCardName", Convert.ToString(Payment.PaymentType.PaymentTypeID))
            cmd.Parameters.AddWithValue("@AuthorizationNumber", Convert.ToString(Payment.AuthorizationCode))
            _DatabaseConnection.Execute(cmd)
        End If

        Return Payment
    End Function

    ''' <summary>
    ''' Stores one signature per repair order and location: it updates the image when a row exists
    ''' and inserts one otherwise. Nothing is written when the work order is Nothing or its ID is
    ''' empty.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderSignature(ByVal WorkOrder As WorkOrderItem, ByVal Signature As SignatureItem)
        If WorkOrder IsNot Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty Then
            Dim query As String = String.Empty
            query &= "         DECLARE @RepairOrderID  int;"
            query &= "         DECLARE @SignatureImage nvarchar(max);"
            query &= "         DECLARE @LocationID  int;"
            query &= "         SET @RepairOrderID = ?;"
            query &= "         SET @SignatureImage = ?;"
            query &= "         SET @LocationID = ?;"
            query &= "         begin tran"
            ' Locking the existence check until commit keeps two concurrent calls for the same
            ' repair order and location from both taking the insert branch.
            query &= "         if exists (select RepairOrderID  from  BOT_Mobile_SignatureImage with (updlock,serializable) where RepairOrderID  = @RepairOrderID AND LocationId = @LocationID )"
            query &= "         begin"
            query &= "         update  BOT_Mobile_SignatureImage set SignatureImage = @SignatureImage"
            query &= "         where RepairOrderID  = @RepairOrderID AND LocationID = @LocationID"
            query &= "         end"
            query &= "         else"
            query &= "         begin"
            query &= "         insert into  BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage, LocationID)"
            query &= "         values (@RepairOrderID , @SignatureImage, @LocationID)"
            query &= "         end"
            query &= "         commit tran"
            Dim cmd As New Odbc.OdbcCommand(query)
            ' These three values fill the SET statements in order: repair order, signature image,
            ' location.
            cmd.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@SignatureImage", Convert.ToString(Signature.Signature))
            cmd.Parameters.AddWithValue("@LocationID", WorkOrder.LocationID)
            _DatabaseConnection.Execute(cmd)
        End If
    End Sub

    Public Overrides Function GetWorkOrderPayments(ByVal WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)
    End Function

    ''' <summary>
    ''' Returns the most recent caller ID log entries for the current location, optionally limited
    ''' by a date range and a customer.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Customer As CustomerItem, ByVal MaxCount As Integer) As List(Of PhoneCallItem)
        ' Zero or a negative MaxCount is replaced by 99999, which acts as a very high TOP limit.
        If Not MaxCount > 0 Then MaxCount = 99999
        Dim ShopManagementPhoneCalls As New List(Of PhoneCallItem)

        Dim query As String = String.Empty
        query &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        query &= " FROM BOT_CallerID_Log"
        query &= " WHERE LocationID = {1}  "
        ' This fills only the TOP count and the location. The optional filters are appended
        ' afterwards with their own Format calls.
        query = String.Format(query, MaxCount, GetLocationID)
        ' A Date left as Nothing holds its default value, so leaving either date unset drops the
        ' date filter entirely.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            ' The range covers whole days: from midnight of the start date up to, but not
            ' including, midnight after the end date.
            query &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        ' The customer ID goes into a quoted literal, so single quotes are doubled.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            query &= String.Format(" AND CustID = '{0}' ", Replace(Customer.CustomerID, "'", "''"))
        End If

        ' Sorting newest first means TOP keeps the latest MaxCount calls.
        query &= " ORDER BY CallDate DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        For Each dr As DataRow In dt.Rows
            Dim PhoneNote As New PhoneCallItem
            PhoneNote.CallDate = dr("CallDate")
            PhoneNote.CallName = dr("CallName")
            PhoneNote.PhoneNum = dr("PhoneNum")
            ' Rows with a NULL CustID leave Customer as Nothing, which is how InsertPhoneCall
            ' stores calls without a customer.
            If Not IsDBNull(dr("CustID")) Then
                PhoneNote.Customer = New CustomerItem(dr("CustID").ToString)
            End If
            PhoneNote.SetDirection(dr.TryGetValue("CallType", String.Empty))
            PhoneNote.CallDuration = dr.TryGetValue("CallDuration", 0)
            PhoneNote.Rings = dr.TryGetValue("Rings", 0)
            PhoneNote.LineNumber = dr.TryGetValue("LineNumber", 0)
            ShopManagementPhoneCalls.Add(PhoneNote)
        Next

        Return ShopManagementPhoneCalls
    End Function

    ''' <summary>
    ''' Inserts one log row for the current location and returns the same PhoneCall object
    ''' unchanged.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(ByVal PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim query As String = String.Empty
        query &= " INSERT INTO BOT_CallerID_Log (LocationID, CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        query &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?, ?)"
        Dim cmd As New Odbc.OdbcCommand(query)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty customer ID is stored as NULL, not as an empty string.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            cmd.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        ' The direction is written with GetDirection and read back in GetPhoneCalls through
        ' SetDirection.
        cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(cmd)

        Return PhoneCall
    End Function

    ''' <summary>
    ''' Finds the row by call date, line number, phone number and location, the values
    ''' InsertPhoneCall stored, so the caller must pass them unchanged. Duration, name and rings are
    ''' always overwritten. The customer is changed only when IsCustomerUpdate is set and a customer
    ''' is present.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(ByVal PhoneCall As PhoneCallItem, ByVal IsCustomerUpdate As Boolean)
        Dim query As String = String.Empty
        query &= " UPDATE BOT_CallerID_Log "
        query &= " SET CallDuration = ?, "
        query &= "        CallName = ?,  "
        query &= "        Rings = ?  "
        ' The same test appears again when binding @CustID, so the extra "?" marker and its value
        ' are added together or not at all.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            query &= ", CustID = ? "
        End If
        query &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ? AND LocationID = ? "
        Dim cmd As New Odbc.OdbcCommand(query)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        ' The WHERE values are bound after all SET values, in the same order as the columns in the
        ' WHERE clause.
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)

        _DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Returns an item with default values when Customer is Nothing or the query does not return
    ''' exactly one row.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(ByVal Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Result As New CustomerExtendedStatsItem

        If Customer IsNot Nothing Then

            Dim query As String = String.Empty
            ' The customer ID is assigned to a uniqueidentifier variable, so it has to be text
            ' that SQL Server can convert to a GUID.
            query &= " DECLARE @CustomerID uniqueidentifier = '{0}'"
            query &= " SELECT *"
            query &= " FROM ("
            ' BalanceDue is the constant 0, so PastDueBalance is filled with 0.
            query &= " 	SELECT  0 AS BalanceDue"
            ' The three derived tables are joined by commas, with no condition. t1 is one constant
            ' row, and t2 and t3 use aggregates without GROUP BY, so each yields one row and the
            ' result is a single row.
            query &= " ) t1,"
            query &= " ("
            ' Visit dates use DateCompleted, falling back to DateCreated. With orders totaling
            ' 100, 200 and 300, TotalSpent is 600, AverageSpent is 200 and TotalVisits is 3.
            query &= " 	SELECT        MIN(COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated)) AS FirstVisited,"
            query &= " 				  MAX(COALESCE(SrHeader.DateCompleted, SrHeader.DateCreated)) AS LastVisited,		  "
            query &= " 				  SUM(dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)) AS TotalSpent,"
            query &= " 				  AVG(dbo.fnCalOrderTotal(srHeader.CompanyId, srHeader.LocationId, srHeader.SrOrderId)) AS AverageSpent,"
            query &= " 				  COUNT(SrHeader.srOrderID) AS TotalVisits"
            query &= " 	FROM            SrHeader INNER JOIN"
            query &= " 							Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            query &= " 							CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            query &= " 							SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId  "
            query &= " 	WHERE        SrHeader.SrOrderStateId = 90 AND (SrHeader.CompanyId = 1)   AND CustomerMember.UniqueId  = @CustomerID"
            query &= " ) t2,"
            query &= " ("
            ' NextAppointment is the earliest appointment date after the current time among this
            ' customer's state 7 orders that have an AppointmentCalendarXRef entry.
            query &= " 	SELECT      MIN(SrHeader.AppointmentDate) AS NextAppointment"
            query &= " 	FROM            SrHeader INNER JOIN"
            query &= " 							Customer ON Customer.CompanyId = SrHeader.CompanyId AND Customer.CustomerId = SrHeader.CustomerId INNER JOIN"
            query &= " 							CustomerMember ON SrHeader.CompanyId = CustomerMember.CompanyId AND SrHeader.CustomerId = CustomerMember.CustomerId AND "
            query &= " 							SrHeader.CustomerMemberId = CustomerMember.CustomerMemberId INNER JOIN"
            query &= " 							AppointmentCalendarXRef ON SrHeader.CompanyId = AppointmentCalendarXRef.CompanyId AND SrHeader.LocationId = AppointmentCalendarXRef.LocationId AND SrHeader.SrOrderId = AppointmentCalendarXRef.SrOrderId"
            query &= " 	WHERE        (SrHeader.CompanyId = 1)  AND (SrHeader.SrOrderStateId = 7) AND CustomerMember.Uniqueid = @CustomerID"
            query &= " 		AND SrHeader.AppointmentDate > getdate()"
            query &= " ) t3"
            query = String.Format(query, Replace(Customer.CustomerID, "'", "''"))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
            ' For a customer with no matching orders, MIN, MAX, SUM and AVG return NULL while
            ' COUNT returns 0. The fallback values passed to CheckDbNull cover that case.
            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                Result.PastDueBalance = CheckDbNull(dr("BalanceDue"), 0)
                Result.TotalVisits = CheckDbNull(dr("TotalVisits"), 0)
                Result.TotalSpent = CheckDbNull(dr("TotalSpent"), 0)
                Result.AverageSpent = CheckDbNull(dr("AverageSpent"), 0)
                Result.LastVisit = CheckDbNull(dr("LastVisited"), Nothing)
                Result.FirstVisit = CheckDbNull(dr("FirstVisited"), Nothing)
                Result.NextAppointment = CheckDbNull(dr("NextAppointment"), Nothing)
            End If

        End If

        Return Result
    End Function

#End Region

End Class
