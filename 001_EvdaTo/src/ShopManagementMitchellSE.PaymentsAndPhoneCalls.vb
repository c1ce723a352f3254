Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Security.Cryptography


Imports System.Drawing.Printing

Imports System.Windows.Automation

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Get the list of payment types that are allowed 
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim pymtTypes As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL += "  SELECT     SM.AccountClass.AccountClassId AS PaymentTypeID, [Description]"
        SQL += "   FROM         SM.AccountClass INNER JOIN"
        SQL += "                        SM.GLAccounts ON SM.AccountClass.AccountClassId = SM.GLAccounts.AccountClassId"
        ' Only account types starting with C are listed, and the two electronic card descriptions
        ' are left out.
        SQL += "   WHERE AccountType like 'C%'  AND [Description] <> 'Elec - Credit Card' AND [Description] <> 'Elec - Debit Card'"
        SQL += "   ORDER BY [Description]"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row In dt.Rows
            ' PaymentTypeID is the AccountClassId. InsertWorkOrderPayment writes it back as
            ' AccountClassId, and it selects the window's combo entry by Description.
            pymtTypes.Add(New PaymentTypeItem(row.item("PaymentTypeID"), row.item("Description")))
        Next

        Return pymtTypes
    End Function

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        ' The open "Batch Payments" window decides the path. If it is open, its fields are filled
        ' in and nothing is written to the database. If it is closed, the payment is inserted
        ' directly.
        Dim hWnd As IntPtr = Win32Helper.FindWindowByCaption(IntPtr.Zero, "Batch Payments")

        If hWnd <> IntPtr.Zero Then
            Dim TotalSet As Boolean = False
            Dim window As AutomationElement = AutomationElement.FromHandle(hWnd)
            Dim ctrls As AutomationElementCollection = window.FindAll(TreeScope.Children, New PropertyCondition(AutomationElement.IsEnabledProperty, True))
            If ctrls.Count > 0 Then
                Try
                    For Each ctrl As AutomationElement In ctrls
                        Select Case ctrl.Current.AutomationId
                            Case "comboBoxIDC_COMBO_PAYTYPE"
                                Win32Helper.SelectComboboxItem(ctrl, Payment.PaymentType.Description)
                            Case "textBoxIDC_PAYMENTAMT"
                                ' Set only when the amount box is found by AutomationId. If it is
                                ' not found, the class-name search below runs instead.
                                TotalSet = True
                                Win32Helper.SetText(ctrl, CStr(Payment.Amount))
                            Case "textBoxIDC_REFNO"
                                Win32Helper.SetText(ctrl, Payment.TransactionId)
                            Case "textBoxIDC_AUTHORIZATION"
                                Win32Helper.SetText(ctrl, Payment.AuthorizationCode)
                            Case "textBoxIDC_CUST_NUM"
                                ' The customer number is filled in only when both the work order
                                ' and its customer are present.
                                If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
                                    Win32Helper.SetText(ctrl, Payment.WorkOrder.Customer.CustomerID)
                                End If
                        End Select
                    Next
                Catch ex As Exception
                    TotalSet = False
                End Try
            End If

            If Not TotalSet Then ' Try the old way
                Dim editClass As String = "windowsforms10.edit.app.0."
                Dim baseClass As String = "windowsforms10.window.8.app.0."
                Dim comboClass As String = "windowsforms10.window.b.app.0."
                Dim clsName As String = Win32Helper.GetClassName(hWnd)
                clsName = clsName.ToLower
                ' The class-name suffix is taken from the window's own class. For example, a
                ' window class "windowsforms10.window.8.app.0.x1" gives the suffix "x1", so edit
                ' boxes are searched as "windowsforms10.edit.app.0.x1".
                If clsName.Contains(baseClass) Then
                    Dim apptype As String = clsName.Replace(baseClass, String.Empty)
                    baseClass += apptype
                    editClass += apptype
                    comboClass += apptype

                    ' Edit boxes are found in child-window order. The first four are skipped, then
                    ' the 5th gets the amount, the 6th the transaction id and the 7th the
                    ' authorization code. Any change to the field order in the window breaks this
                    ' mapping.
                    Dim fld As IntPtr = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, editClass, Nothing)
                    fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                    fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                    fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                    Try
                        fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                        Win32Helper.SetText(fld, CStr(Payment.Amount))
                        ' Text is set both through the window handle and through UI Automation on
                        ' the same control.
                        Win32Helper.SetText(AutomationElement.FromHandle(fld), CStr(Payment.Amount))
                        fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                        Win32Helper.SetText(fld, Payment.TransactionId)
                        Win32Helper.SetText(AutomationElement.FromHandle(fld), Payment.TransactionId)
                        fld = Win32Helper.FindWindowEx(hWnd, fld, editClass, Nothing)
                        Win32Helper.SetText(fld, Payment.AuthorizationCode)
                        Win32Helper.SetText(AutomationElement.FromHandle(fld), Payment.AuthorizationCode)

                        ' The payment type combo box is the first child of the "window.b" class,
                        ' searched from the start rather than after the edit boxes.
                        Dim cbo As IntPtr = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, comboClass, Nothing)
                        Win32Helper.SelectComboboxItem(AutomationElement.FromHandle(cbo), Payment.PaymentType.Description)
                    Catch ex As Exception
                        Throw
                    End Try
                End If
            End If
        Else
            '----
            ' Save the new way
            '
            If Payment.WorkOrder IsNot Nothing Then
                Dim SQL As String = String.Empty

                SQL += "          DECLARE @RepairOrderID int = ? "
                SQL += "          DECLARE @Amount decimal(8,2) = ? "
                SQL += " " & vbTab & vbTab & " DECLARE @CheckData nvarchar(50) = ?"
                SQL += " " & vbTab & vbTab & " DECLARE @AuthData nvarchar(50) = ?"
                SQL += "          DECLARE @AccountClassID int = ?"
                ' The transaction row is inserted first so that SCOPE_IDENTITY() returns its id,
                ' which the payment row then references.
                SQL += "          INSERT INTO SM.[PaymentTransaction] DEFAULT VALUES;" & vbTab
                SQL += "          DECLARE @PaymentTractionID int = (SELECT SCOPE_IDENTITY())"
                SQL += "          DECLARE @RecordNumberID int = (SELECT TOP 1 RecordNumberID FROM SM.RecordNumber WHERE RepairOrderID = @RepairOrderID)"
                SQL += "          DECLARE @CustID int = (SELECT TOP 1 CustID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
                ' Orders in phase 2 or 3 get invoice status 1. All other phases get 2.
                SQL += "          DECLARE @InvoiceStatusID int = (SELECT TOP 1 CASE WHEN RepairOrderPhaseId IN (2,3) THEN 1 ELSE 2 END FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
                SQL += " " & vbTab & vbTab & " INSERT INTO SM.Payment (RepairOrderId, RecordNumber, CustomerId, PaymentDate,"
                SQL += "          " & vbTab & "CheckData, AuthData, Amount, InvoiceStatusId, IsNSF, IsNSFReversal, IsFeePayment, TotalPayment, DeletionDate, PaymentTransactionId, AccountClassId)"
                SQL += "          SELECT @RepairOrderID, @RecordNumberID, @CustID, getdate(), "
                ' TotalPayment is set to the same value as Amount, and the NSF and fee flags are
                ' always 0.
                SQL += "          " & vbTab & "@CheckData, @AuthData, @Amount, @InvoiceStatusID, 0, 0, 0, @Amount, NULL, @PaymentTractionID, @AccountClassID"

                Dim odbc As New OdbcCommand(SQL)

                ' ODBC binds by position, not by name. These parameters must be added in the same
                ' order as the ? placeholders declared above.
                odbc.Parameters.AddWithValue("@RepairOrderID", Payment.WorkOrder.WorkOrderID)
                odbc.Parameters.AddWithValue("@Amount", Payment.Amount)
                ' Cut to 50 characters to match the nvarchar(50) variables in the batch.
                odbc.Parameters.AddWithValue("@CheckData", Utilities.Truncate(Payment.TransactionId, 50, False))
                odbc.Parameters.AddWithValue("@AuthData", Utilities.Truncate(Payment.AuthorizationCode, 50, False))
                odbc.Parameters.AddWithValue("@AccountClassID ", Payment.PaymentType.PaymentTypeID)
                _DatabaseConnection.Execute(odbc)
            End If
        End If

        Return Payment
    End Function

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return Nothing
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        ' Nothing is saved without a work order id.
        If WorkOrder IsNot Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty Then

            Dim SQL As String = String.Empty
            SQL += "         DECLARE @RepairOrderID  int;"
            SQL += "         DECLARE @SignatureImage nvarchar(max);"
            SQL += "         SET @RepairOrderID = ?;"
            SQL += "         SET @SignatureImage = ?;"

            SQL += "         begin tran"
            ' UPDLOCK with SERIALIZABLE holds the key range until commit. Two saves for the same
            ' order therefore cannot both take the insert branch.
            SQL += "         if exists (select RepairOrderID  from SM.BOT_Mobile_SignatureImage with (updlock,serializable) where RepairOrderID  = @RepairOrderID )"
            SQL += "         begin"
            SQL += "         update SM.BOT_Mobile_SignatureImage set SignatureImage = @SignatureImage"
            SQL += "         where RepairOrderID  = @RepairOrderID"
            SQL += "         end"
            SQL += "         else"
            SQL += "         begin"
            SQL += "         insert into SM.BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage)"
            SQL += "         values (@RepairOrderID , @SignatureImage)"
            SQL += "         end"
            SQL += "         commit tran"

            Dim odbc As New OdbcCommand(SQL)
            odbc.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
            ' A missing signature is stored as an empty string rather than NULL.
            odbc.Parameters.AddWithValue("@SignatureImage", If(Signature.Signature, String.Empty))

            _DatabaseConnection.Execute(odbc)
        End If
    End Sub

    ''' <summary>
    ''' Gets the full list of phone calls (always incoming)
    ''' </summary>
    ''' <returns>Phone calls list</returns>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        ' Zero or a negative value means no practical limit, capped at 99999 rows.
        If MaxCount <= 0 Then MaxCount = 99999

        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty
        ' Only the row limit is formatted in. This happens before the date and customer clauses
        ' are appended, so {0} is the only placeholder String.Format sees. DISTINCT collapses
        ' identical log rows.
        SQL += " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL += " FROM SM.BOT_CallerID_Log"
        ' Lets every optional filter below begin with AND.
        SQL += " WHERE 1 = 1 "

        SQL = String.Format(SQL, MaxCount)

        ' The filter applies only when both dates are set, since #12:00:00 AM# equals an unset
        ' Date. The range covers whole days: from midnight of StartDate up to, but not
        ' including, midnight after EndDate.
        If StartDate <> #12:00:00 AM# AndAlso EndDate <> #12:00:00 AM# Then
            SQL += String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim CustID As Integer = 0
            ' A CustomerID that is not numeric becomes 0, so the filter matches CustID = 0.
            Integer.TryParse(Customer.CustomerID, CustID)
            SQL += String.Format(" AND CustID = {0} ", CustID)
        End If

        SQL += " ORDER BY CallDate DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In dt.Rows
            Dim PhoneCall As New PhoneCallItem()
            PhoneCall.CallDate = CDate(row("CallDate"))
            PhoneCall.CallName = CStr(row("CallName"))
            PhoneCall.PhoneNum = CStr(row("PhoneNum"))

            ' A CustID of 0 or a missing CustID leaves the call without a customer.
            If row.TryGetValue("CustID", 0) <> 0 Then
                PhoneCall.Customer = New CustomerItem(CStr(row("CustID")))
            End If

            PhoneCall.SetDirection(CStr(row.TryGetValue("CallType", String.Empty)))
            PhoneCall.CallDuration = CInt(row.TryGetValue("CallDuration", 0))
            PhoneCall.Rings = CInt(row.TryGetValue("Rings", 0))
            PhoneCall.LineNumber = CInt(row.TryGetValue("LineNumber", 0))

            PhoneCalls.Add(PhoneCall)
        Next

        Return PhoneCalls
    End Function

    ''' <summary>
    ''' Insert a phone call (always incoming)
    ''' </summary>
    ''' <returns>Phone call to insert into database, both argument and return variable should be the same thing</returns>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO SM.BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        SQL += " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        Dim odbc As New OdbcCommand(SQL)
        odbc.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        odbc.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        odbc.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' An absent or empty customer id is stored as NULL.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            odbc.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            odbc.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        odbc.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        odbc.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        odbc.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        odbc.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)

        _DatabaseConnection.Execute(odbc)

        Return PhoneCall
    End Function


    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim SQL As String = String.Empty
        SQL += " UPDATE SM.BOT_CallerID_Log "
        SQL += " SET CallDuration = ?, "
        SQL += "        CallName = ?,  "
        SQL += "        Rings = ?  "
        ' This condition must match the one used when adding parameters. The CustID placeholder
        ' sits between Rings and the WHERE clause, so its parameter goes in that same position.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            SQL += ", CustID = ? "
        End If
        ' CallDate, LineNumber and PhoneNum together identify the row, so these three values are
        ' never changed by this update.
        SQL += " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim odbc As New OdbcCommand(SQL)
        odbc.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        odbc.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        odbc.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            odbc.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        odbc.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        odbc.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        odbc.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

        _DatabaseConnection.Execute(odbc)
    End Sub

    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim CustMore As New CustomerExtendedStatsItem()

        If Customer IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL += " DECLARE @CustID int"
            SQL += " SET @CustID = {0}"
            ' The three subqueries are cross-joined. t2 and t3 are aggregates and always give one
            ' row. If the customer does not exist, t1 gives none, and the whole result is empty.
            SQL += " SELECT * FROM"
            SQL += " (SELECT ISNULL(BalanceDue, 0) AS BalanceDue, LastVisited, FirstVisited"
            SQL += " " & vbTab & "FROM SM.Customers"
            SQL += " " & vbTab & "WHERE CustID = @CustID) t1,"

            SQL += " (SELECT SUM(OrderTotal) AS TotalSpent, AVG(OrderTotal) AS AverageSpent, COUNT(RepairOrderID) AS TotalVisits"
            SQL += " " & vbTab & "FROM SM.RepairOrder"
            ' Only repair orders in phases 6 and 7 count toward spending and visits.
            SQL += " " & vbTab & "WHERE CustID = @CustID AND RepairOrderPhaseId IN (6,7)) t2,"

            SQL += " (SELECT MIN(Schedule.StartDate) AS NextAppointment"
            SQL += " " & vbTab & "FROM SM.Schedule"
            SQL += " " & vbTab & "WHERE CustID = @CustID AND StartDate > getdate()  "
            SQL += " " & vbTab & ") t3"

            Dim CustID As Integer = 0
            Integer.TryParse(Customer.CustomerID, CustID)
            SQL = String.Format(SQL, CustID)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' With no matching row, the stats keep their default values.
            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                CustMore.PastDueBalance = CDec(Utilities.CheckDbNull(dr("BalanceDue"), 0))
                CustMore.TotalVisits = CInt(Utilities.CheckDbNull(dr("TotalVisits"), 0))
                CustMore.TotalSpent = CDec(Utilities.CheckDbNull(dr("TotalSpent"), 0))
                CustMore.AverageSpent = CDec(Utilities.CheckDbNull(dr("AverageSpent"), 0))
                ' A NULL date becomes Date's default value, not an error.
                CustMore.LastVisit = CDate(Utilities.CheckDbNull(dr("LastVisited"), Nothing))
                CustMore.FirstVisit = CDate(Utilities.CheckDbNull(dr("FirstVisited"), Nothing))
                CustMore.NextAppointment = CDate(Utilities.CheckDbNull(dr("NextAppointment"), Nothing))
            End If
        End If

        Return CustMore
    End Function

End Class
