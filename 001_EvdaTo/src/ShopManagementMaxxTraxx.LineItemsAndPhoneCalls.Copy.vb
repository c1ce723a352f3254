' Reads and writes a shop-management database for one vendor's schema through the shared
' _DatabaseConnection, overriding the ShopManagement base. Work-order line items come from a
' labor-and-parts UNION, and the labor rows' IDs are fed back into GetLineItemEmployees. Phone
' calls are read, inserted and updated in a caller-ID log table. Payments, payment types and
' customer statistics are also handled here, and several overrides do nothing. Most queries are
' built as text, with integer inputs passed through ToSqlInteger, while the phone-call writes use
' positional ODBC parameters.
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports Newtonsoft

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Builds one list of labor lines and part lines for a work order, already ordered by the SQL,
    ''' so callers get parts listed under the labor line they belong to.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim Records As New List(Of LineItemItem)

        ' The first SELECT yields labor rows (part_labor 1, qty 1, hours from
        ' LaborSolds.Quantity). The second yields part rows (part_labor 0, hours 0). LineItemID
        ' gets an "L-" or "P-" prefix on the source row ID so IDs from the two tables cannot
        ' collide. Sequence packs job, labor and part line numbers: job 2, labor 3 gives 20300 for
        ' the labor row and part 4 under it gives 20304. Parts reach the invoice only through a
        ' labor line because of the INNER JOINs, and category and manufacturer come through LEFT
        ' JOINs, so those columns may be NULL.
        Dim SQL As String = "          
         
        DECLARE @RepairOrderID int
         SET @RepairOrderID = {0}

             SELECT        
                            InvoiceHeader.ID AS RepairOrderID, 
         				  'L-' + CAST(LaborSolds.ID AS nvarchar(20)) AS LineItemID,
         				  (JobSolds.LineNumber * 10000) + (LaborSolds.LineNumber * 100)  AS Sequence,
         					CASE WHEN LaborSolds.ShortDescription = '' THEN LaborCode ELSE LaborSolds.ShortDescription END AS Description,
         					LaborSolds.Extension AS Sale,
         					0 AS Sublet,
                             1 AS qty,
                             LaborSolds.Quantity AS HoursCharged,
         					'' AS PartNo,
         					LaborSolds.Description AS WorkPerformed, 
         					1 AS part_labor, 
         					'' AS Symptom, 
         					0 AS PartCommited,
         					'' AS Technician,
         					0 AS TireFee,
         					0 AS ParentLineItemID,
         					LaborSolds.Price, 
         					LaborSolds.Cost,
         					CatalogCategory.ID AS CategoryID,
         					CatalogCategory.Description AS Category,
                            0 As IsTire,
							'' AS Vendor,
							'' AS Manufacturer
             FROM            InvoiceHeader INNER JOIN
                                         JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN
                                         LaborSolds ON JobSolds.ID = LaborSolds.JbsID LEFT OUTER JOIN
         								CatalogCategory ON JobSolds.CacID = CatalogCategory.ID
             WHERE        (InvoiceHeader.ID = @RepairOrderID)
             UNION ALL
             SELECT        InvoiceHeader.ID AS RepairOrderID, 

                          'P-' + CAST(PartSolds.ID AS nvarchar(20)) AS LineItemID,
         				  (JobSolds.LineNumber * 10000) + (LaborSolds.LineNumber * 100) + PartSolds.LineNumber  AS Sequence,
         					PartSolds.Description ,
         					PartSolds.Extension AS Sale,
         					0 AS Sublet,
                             PartSolds.Quantity AS qty,
                             0 AS HoursCharged,
         					PartSolds.PartNumber AS PartNo,
         					'' AS WorkPerformed, 
         					0 AS part_labor, 
         					'' AS Symptom, 
         					0 AS PartCommited,
         					'' AS Technician,
         					0 AS TireFee,
         					0 AS ParentLineItemID,
         					PartSolds.Price, 
         					PartSolds.Cost,
         					CatalogCategory.ID AS CategoryID,
         					CatalogCategory.Description AS Category,
                            PartSolds.IsTire,
							PartSolds.Vendor,
							MfgCust.CompanyName AS Manufacturer
             FROM            InvoiceHeader INNER JOIN
                                JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN
                                LaborSolds ON JobSolds.ID = LaborSolds.JbsID INNER JOIN
                                PartSolds ON LaborSolds.ID = PartSolds.LsID LEFT OUTER JOIN
         						CatalogCategory ON JobSolds.CacID = CatalogCategory.ID LEFT OUTER JOIN
								Parts ON PartSolds.ParID = Parts.ID LEFT OUTER JOIN
								Manufacturers ON Parts.MfgID = Manufacturers.ID LEFT OUTER JOIN
								Customers AS MfgCust ON Manufacturers.CusID = MfgCust.ID
             WHERE        (InvoiceHeader.ID = @RepairOrderID)
         	 ORDER BY Sequence


            "

        ' ToSqlInteger throws ArgumentException if WorkOrderID is not an integer, so a bad ID
        ' fails here before any query runs.
        SQL = String.Format(SQL, ToSqlInteger(WorkOrder.WorkOrderID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows
            Dim item As New LineItemItem
            ' Maps the numeric part_labor column to the line type; the union emits 0 for parts and
            ' 1 for labor.
            Select Case Row("part_labor")
                Case 0 : item.LineType = LineItemItem.LineItemType.Part
                Case 1 : item.LineType = LineItemItem.LineItemType.Labor
                Case 4 : item.LineType = LineItemItem.LineItemType.Sublet
                Case 5 : item.LineType = LineItemItem.LineItemType.Note
            End Select
            item.LineItemID = Row("LineItemID").ToString
            ' Each line gets a new WorkOrderItem carrying only the ID, not the caller's instance.
            item.WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
            ' CheckDbNull supplies the fallback for NULLs, which the LEFT JOINs produce for
            ' Category, CategoryID and Manufacturer when no matching row exists.
            item.Description = Utilities.CheckDbNull(Row("description"), String.Empty)
            item.WorkPerformed = Utilities.CheckDbNull(Row("WorkPerformed"), String.Empty)
            item.Quantity = Utilities.CheckDbNull(Row("qty"), 0)
            item.Cost = Utilities.CheckDbNull(Row("Cost"), 0)
            item.PartNumber = Utilities.CheckDbNull(Row("partno"), String.Empty)
            item.Hours = Utilities.CheckDbNull(Row("HoursCharged"), 0)
            item.TotalSale = Utilities.CheckDbNull(Row("Sale"), 0)
            item.UnitSale = Utilities.CheckDbNull(Row("Price"), 0)
            item.Manufacturer = Utilities.CheckDbNull(Row("Manufacturer"), String.Empty)
            item.Vendor = Utilities.CheckDbNull(Row("Vendor"), String.Empty)
            item.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            item.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            item.IsTire = Utilities.CheckDbNull(Row("IsTire"), False)
            item.SequenceNumber = Utilities.CheckDbNull(Row("Sequence"), False)
            Records.Add(item)
        Next


        Return Records
    End Function
    ''' <summary>
    ''' Returns technicians assigned to a labor line; any other line type, or an ID that is not
    ''' numeric after cleanup, gives an empty list rather than Nothing.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim Employees As New List(Of LineItemEmployeeItem)
        If LineItem.LineType = LineItemItem.LineItemType.Labor Then
            ' Labor IDs come from GetLineItems as "L-" plus the LaborSolds ID, e.g. "L-123".
            ' Stripping non-digits is relied on to leave "123", and the IsNumeric check guards the
            ' value before it is put into the SQL text.
            Dim LineIemID As String = Utilities.RemoveNonNumeric(LineItem.LineItemID)

            If IsNumeric(LineIemID) Then
                ' The joins go from the labor row through its assignments and employees to the
                ' Customers table for names. ISNULL turns missing names into empty strings, so the
                ' direct assignments below do not meet DBNull there.
                Dim SQL As String = "
                    SELECT LaborAssign.ID AS LineItemEmployeeID, LaborAssign.FlatRateHours AS AssignedHours,
		                    Employees.ID AS EmployeeID, ISNULL(Customers.FirstName, '') As FirstName, ISNULL(Customers.LastName, '') As LastName
                    FROM            LaborSolds   INNER JOIN
					                    LaborAssign ON LaborSolds.ID = LaborAssign.LbsID INNER JOIN
					                    Employees ON LaborAssign.EmpID = Employees.ID INNER JOIN
					                    Customers ON Employees.CusID = Customers.ID
                    WHERE LaborSolds.ID = {0}
                "
                SQL = String.Format(SQL, LineIemID)

                Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)
                For Each ResultRow As DataRow In Result.Rows
                    Dim NewEmployee As New LineItemEmployeeItem()
                    With NewEmployee
                        .LineItemEmployeeID = ResultRow("LineItemEmployeeID")
                        .Employee = New EmployeeItem() With {
                            .EmployeeID = ResultRow("EmployeeId").ToString,
                            .FirstName = ResultRow("FirstName"),
                            .LastName = ResultRow("LastName")
                        }
                        ' Only assigned hours are read from the database; actual hours and labor
                        ' cost are always reported as zero.
                        .ActualHours = 0
                        .AssignedHours = ResultRow("AssignedHours")
                        .LaborCost = 0
                    End With
                    Employees.Add(NewEmployee)
                Next
            End If
        End If

        Return Employees
    End Function
    ''' <summary>
    ''' No-op override: rewards points are not written to this database.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

    End Sub
    ''' <summary>
    ''' No-op override; the daily call does nothing for this backend.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub

    ''' <summary>
    ''' Lists active payment methods filtered on a fixed BaseType value, sorted by description for
    ''' display.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim Records As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty

        SQL &= " SELECT ID AS PaymentTypeID, Description	"
        SQL &= " FROM [dbo].[PaymentMethods]"
        SQL &= " WHERE IsActive = 1  AND BaseType = 3"
        SQL &= " ORDER BY Description"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row In Results.Rows
            Records.Add(New PaymentTypeItem(Row.item("PaymentTypeID"), Row.item("Description")))
        Next

        Return Records
    End Function

    ''' <summary>
    ''' Writes one payment row tied to the work order and its customer. If either is missing,
    ''' nothing is written and the payment comes back unchanged. No generated ID is read back into
    ''' the returned object.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim sql As String = String.Empty

            sql = " INSERT INTO Payment (CustomerID, ERCID, PaymentType, CCType, CCExperation, Amount, RefNumber, AuthNumber, PaymentDate, Notes,CreditMemoApplied,DepositAmount)"
            ' PaymentType is stored as the fixed value 104 while the card-type column receives the
            ' payment type's description. The date comes from the server clock via GETDATE().
            sql &= " SELECT {0},{1},104,'{2}',NULL,{3},'{4}','{5}',GETDATE(),NULL,0,0"

            ' InvariantCulture keeps Amount's decimal point a period, so 12.5 is written as 12.5
            ' even under a culture that would format it as 12,5. Text values have single quotes
            ' doubled so they stay inside their SQL literals.
            sql = String.Format(System.Globalization.CultureInfo.InvariantCulture, sql,
                ToSqlInteger(Payment.WorkOrder.Customer.CustomerID),
                ToSqlInteger(Payment.WorkOrder.WorkOrderID),
                Payment.PaymentType.Description.Replace("'", "''"),
                Payment.Amount,
                Replace(Payment.TransactionId, "'", "''"),
                Replace(Payment.AuthorizationCode, "'", "''")
            )
            _DatabaseConnection.Execute(sql)

        End If
        Return Payment
    End Function

    ''' <summary>
    ''' No-op override: signatures are not stored.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub
    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        ' Callers get an empty list, never Nothing.
        'Not documented functionality, return nothing
        Return New List(Of PaymentItem)
    End Function

    ''' <summary>
    ''' Reads caller-ID log entries, newest first, optionally limited to a date range and a
    ''' customer.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' Zero or a negative count means "no real limit", e.g. MaxCount 0 becomes TOP 99999.
        If MaxCount <= 0 Then MaxCount = 99999

        Dim Records As New List(Of PhoneCallItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE 1 = 1 "
        ' The format runs before the optional filters are appended, so {0} here only ever refers
        ' to the TOP count. The filters carry their own placeholders and are formatted separately.
        SQL = String.Format(SQL, MaxCount)

        ' A Date equal to Nothing is Date.MinValue, so the range filter applies only when both
        ' ends are set. The end bound is midnight of the day after EndDate with a strict
        ' less-than, so calls on EndDate itself are included.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            SQL &= String.Format(" AND CustID = {0} ", ToSqlInteger(Customer.CustomerID))
        End If

        SQL &= " ORDER BY CallDate DESC"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim PhoneCall As New PhoneCallItem
            PhoneCall.CallDate = Row("CallDate")
            PhoneCall.CallName = Row("CallName")
            PhoneCall.PhoneNum = Row("PhoneNum")
            ' A missing or zero CustID leaves Customer as Nothing instead of pointing the call at
            ' customer 0.
            If Row.TryGetValue("CustID", 0) <> 0 Then
                PhoneCall.Customer = New CustomerItem(Row("CustID"))
            End If

            PhoneCall.SetDirection(Row.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = Row.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = Row.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = Row.TryGetValue("LineNumber", 0)

            Records.Add(PhoneCall)
        Next


        Return Records
    End Function

    ''' <summary>
    ''' Inserts one caller-ID row and returns the same object. No identity value is read back.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        SQL &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        ' ODBC binds "?" placeholders by position and ignores the parameter names, so the
        ' AddWithValue calls must stay in the same order as the column list.
        Dim Command As New Odbc.OdbcCommand(SQL)

        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty CustomerID is stored as NULL, which GetPhoneCalls later
        ' reads back as no customer.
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
    ''' Updates duration, caller name and rings of an existing log row, and the customer link only
    ''' when asked to and a customer ID is present.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_CallerID_Log "
        SQL &= " SET CallDuration = ?, "
        SQL &= "        CallName = ?,  "
        SQL &= "        Rings = ?  "
        ' This condition and the one guarding the CustID parameter must stay identical. Otherwise
        ' the count of "?" placeholders and bound values would differ and the positional binding
        ' would shift.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            SQL &= ", CustID = ? "
        End If
        ' CallDate, LineNumber and PhoneNum together identify the row, since the table is
        ' addressed without an ID. Every row sharing those three values is updated.
        SQL &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim Command As New Odbc.OdbcCommand(SQL)

        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

        _DatabaseConnection.Execute(Command)

    End Sub
    ''' <summary>
    ''' Computes a customer's balance, visit history, spending and next appointment in one query. A
    ''' Nothing customer yields a default, empty stats object.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim CustomerStats As New CustomerExtendedStatsItem()
        If Customer IsNot Nothing Then
            Dim SQL As String = String.Empty
            ' Fragments are joined with no line breaks, so each one starts with spaces to keep SQL
            ' tokens separated.
            SQL += "              DECLARE @CustID int"
            SQL += "              SET @CustID = {0}"
            SQL += "              SELECT * "
            SQL += "              FROM"
            SQL += "              	(			 "
            ' BalanceDue is grand total minus the sum of the five payment columns, summed over
            ' invoices with StaID -2. For example, 150 with 100 paid gives 50. ISNULL wraps the
            ' whole sum, so a NULL in any one payment column counts the entire payment as 0 for
            ' that invoice.
            SQL += "              	SELECT        SUM(ROUND(CONVERT(money, GrandTotal - ISNULL(CashPayment + CheckPayment + CreditCardPayment + ARPayment + CreditUsedPayment, 0)), 2)) AS BalanceDue"
            SQL += "              	FROM            InvoiceHeader"
            SQL += "              	WHERE        InvoiceHeader.CuID = @CustID  AND StaID = -2"
            SQL += "              	) t1,"
            SQL += "              	("
            ' The database function dbo.MaxxTraxxToSQLDateTime is applied to CreateDate before MIN
            ' and MAX, so first and last visits are compared as SQL datetimes.
            SQL += "              		SELECT MIN(dbo.MaxxTraxxToSQLDateTime(CreateDate, 0)) AS FirstVisited, "
            SQL += "              			MAX(dbo.MaxxTraxxToSQLDateTime(CreateDate, 0)) AS LastVisited, "
            SQL += "              			SUM(GrandTotal) AS TotalSpent, "
            SQL += "              			AVG(GrandTotal) AS AverageSpent, "
            SQL += "              			COUNT(ID) AS TotalVisits"
            SQL += "              		FROM InvoiceHeader"
            SQL += "              		WHERE InvoiceHeader.CuID = @CustID"
            SQL += "              	) t2,"
            SQL += "                  ("
            ' NextAppointment is the earliest appointment after the server's current time, built
            ' from separate date and time columns.
            SQL += "              		SELECT MIN(dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime)) AS NextAppointment"
            SQL += "                           	FROM Schedule"
            SQL += "                           	WHERE Schedule.CuID = @CustID AND dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) > getdate()  "
            SQL += "                  ) t3"

            ' Each derived table is an aggregate with no GROUP BY, so each returns exactly one
            ' row. Their cross join therefore gives one row even for a customer with no invoices,
            ' and then every aggregate is NULL.
            SQL = String.Format(SQL, ToSqlInteger(Customer.CustomerID))

            Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' When the aggregates are NULL, CheckDbNull turns numbers into 0 and dates into
            ' Nothing.
            If DataTable.Rows.Count = 1 Then
                Dim DataRow As DataRow = DataTable.Rows(0)
                CustomerStats.PastDueBalance = Utilities.CheckDbNull(DataRow("BalanceDue"), 0)
                CustomerStats.TotalVisits = Utilities.CheckDbNull(DataRow("TotalVisits"), 0)
                CustomerStats.TotalSpent = Utilities.CheckDbNull(DataRow("TotalSpent"), 0)
                CustomerStats.AverageSpent = Utilities.CheckDbNull(DataRow("AverageSpent"), 0)
                CustomerStats.LastVisit = Utilities.CheckDbNull(DataRow("LastVisited"), Nothing)
                CustomerStats.FirstVisit = Utilities.CheckDbNull(DataRow("FirstVisited"), Nothing)
                CustomerStats.NextAppointment = Utilities.CheckDbNull(DataRow("NextAppointment"), Nothing)
            End If

        End If

        Return CustomerStats
    End Function

    ''' <summary>
    ''' Accepts anything whose text parses as a 64-bit integer, such as 42 or " 42 ", and returns
    ''' its invariant digits, e.g. "42". The output only ever contains digits and an optional minus
    ''' sign, which is what lets callers splice it into SQL text. Nothing, "12a" or values out of
    ''' Long range throw ArgumentException.
    ''' </summary>
    Private Shared Function ToSqlInteger(Value As Object) As String
        Dim Number As Long
        If Value Is Nothing OrElse Not Long.TryParse(Value.ToString(), Number) Then
            Throw New ArgumentException("Value is not an integer.")
        End If
        Return Number.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
