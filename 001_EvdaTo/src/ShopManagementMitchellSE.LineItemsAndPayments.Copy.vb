' Reads queued text messages, recent repair-order status changes, line items with their assigned
' technicians, and payment types from the SM tables of the shop database, and writes payments and
' reward-point credits back to it. Most reads build a SQL string, fill a DataTable through
' _DatabaseConnection and map each row onto an item object. Writes use an OdbcCommand whose ?
' placeholders are filled by position. GetStatusTrackerItems keeps state between calls in a saved
' setting that holds the newest status stamp it has returned. InsertWorkOrderPayment first looks
' for an open Batch Payments window, and when it finds one it types the payment into that window's
' controls instead of writing to the database.
Imports System.Data.Odbc
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Windows.Automation

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Returns every queued text that is neither sent nor deleted, newest first. Nothing here marks
    ''' a row as sent, so the same rows come back on each call until IsSent or IsDeleted changes
    ''' elsewhere.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim list As New List(Of TextMessageQueueItem)
        Dim SQL = "Select * FROM SM.BOT_Text_Queue WHERE IsSent = 0 And IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim dt = _DatabaseConnection.FillDataTable(SQL)
        For Each dr As DataRow In dt.Rows
            Dim item As New TextMessageQueueItem
            ' These columns are assigned without DBNull checks, so every queued row needs a
            ' CustID, CustName, TextMessage and QueueID. The one CustName value fills both the
            ' customer's FullName and the ContactName.
            item.Customer = New CustomerItem(dr.Item("CustID"))
            item.Customer.FullName = dr.Item("CustName")
            item.ContactName = dr.Item("CustName")
            item.Message = dr.Item("TextMessage")
            item.QueueID = dr.Item("QueueID")

            list.Add(item)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Returns status changes newer than the saved mark, limited to the last two days. It advances
    ''' the mark to the newest stamp returned, so each change is handed out once across successive
    ''' calls.
    ''' </summary>
    Public Overrides Function GetStatusTrackerItems() As List(Of WorkOrderStatusItem)
        Dim list As New List(Of WorkOrderStatusItem)
        Dim LastDateTime As Date
        ' The setting must hold a value CDate can parse. Otherwise the call throws before any
        ' query runs.
        LastDateTime = CDate(Settings.Item("BOT.MessageManager.StatusTrackerLastDate"))
        ' The shop phone is read once and copied onto every returned item.
        Dim ShopPhone = GetShop().Phone
        Dim SQL As String = String.Empty
        SQL &= " Declare @LastDate datetime"
        ' The saved mark keeps milliseconds, and one millisecond is added so the row it came from
        ' is left out of the next run while later rows in the same second are still read. A row
        ' stamped 10:15:30.400 is saved as 10:15:30.400, and the next query asks only for stamps
        ' after 10:15:30.401.
        SQL &= " Set @LastDate = DATEADD(millisecond, 1, '{0}')"
        ' The LEFT OUTER JOIN keeps orders that have no RecordNumber row. For those orders the
        ' COALESCE uses the RepairOrderID as the displayed number, so an order 512 with record
        ' number 20871 shows as "Order #20871", and without one it shows as "Order #512".
        SQL &= " SELECT  SM.RepairOrder.RepairOrderID, COALESCE(SM.RecordNUmber.RecordNumberID, SM.RepairOrder.RepairOrderID) AS WorkOrderNumber, BOT_RepairOrderStatus.StatusDescription, "
        SQL &= " 			BOT_RepairOrderStatus.DateTimeStamp"
        SQL &= " FROM  SM.BOT_RepairOrderStatus INNER JOIN"
        SQL &= " 		SM.RepairOrder ON BOT_RepairOrderStatus.RepairOrderID = RepairORder.RepairOrderId LEFT OUTER JOIN"
        SQL &= " 		SM.RecordNumber ON RepairOrder.RepairOrderId = RecordNumber.RepairOrderId"
        SQL &= " WHERE SM.BOT_RepairOrderStatus.DateTimeStamp > COALESCE(@LastDate, DATEADD(day, -1, getdate())) AND"
        ' This second bound also caps how far back the query looks. If the saved mark is five days
        ' old, only changes from the last 48 hours are returned, and older changes after the mark
        ' are never reported.
        SQL &= " 			SM.BOT_RepairOrderStatus.DateTimeStamp > DATEADD(day, -2, getdate())"
        ' Newest-first order is what lets the loop save the stamp of row 0 as the next mark.
        SQL &= " ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))

        Dim dt = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count > 0 Then
            For idx As Integer = 0 To dt.Rows.Count - 1
                Dim dr = dt.Rows(idx)
                Dim status As New WorkOrderStatusItem
                status.WorkOrderId = dr("RepairOrderID")
                status.WorkOrderNumber = "Order #" & dr("WorkOrderNumber")
                status.StatusText = dr("StatusDescription")
                status.DateTimeStamp = dr("DateTimeStamp")
                status.ShopPhone = ShopPhone
                list.Add(status)
                ' Only the first row's stamp is saved, and that row is the newest. When no rows
                ' come back the setting is left alone, so the next run asks from the same mark
                ' again.
                If idx = 0 Then Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastDate", status.DateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            Next

        End If

        Return list
    End Function

    ''' <summary>
    ''' Lists the part, labor, sublet and note lines of one work order in their sequence order, with
    ''' descriptive fields filled from outer joins.
    ''' </summary>
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Dim list As New List(Of LineItemItem)
        ' The CASE gives code 0 for a part, 1 for labor, 4 for a sublet and 5 for a note, tested
        ' in that order. A line that matches none of these gets NULL and is dropped by the outer
        ' WHERE. A description of '<None>' or blank is replaced by the note text, and then by ''
        ' if that is also missing. UnitSale falls back to the line's Sale, so a labor line selling
        ' for 120 reports both TotalSale and UnitSale as 120.
        Dim SQL As String = "SELECT * FROM (
                SELECT SM.LineItem.LineItemId, 
                (CASE WHEN SM.PartItem.PartItemID IS NOT NULL THEN 0 WHEN SM.LaborItem.LaborItemID IS NOT NULL THEN 1 WHEN SM.SubletItem.SubletItemID IS NOT NULL THEN 4 WHEN SM.NoteItem.NoteItemID IS NOT NULL THEN 5 END) AS part_labor,
                ISNULL(CASE WHEN LineItem.Description = '<None>' OR ISNULL(LineItem.Description, '') = '' THEN NoteItem.NoteText ELSE LineItem.Description END, '') AS Description, 
                SM.RepairOrderLineItemSequence.RepairOrderId, 
                SM.LaborItem.WorkPerformed, 
                SM.PartItem.Quantity, 
                SM.LineItem.Cost, 
                SM.LineItem.Sale AS TotalSale, 
                COALESCE(SM.PartItem.UnitSale, LineItem.Sale ) AS UnitSale,
                HoursCharged, 
                PartNo, 
			    Size,
                SM.RepairOrderLineItemSequence.Sequence,
                COALESCE(SM.Category.Description, '') AS Category, 
                SM.Category.CategoryID, 
                COALESCE(SM.Vendor.Name, '') AS Vendor, 
                COALESCE(SM.PartManufacturer.Name, '') AS Manufacturer,
	            SM.PartItem.IsTire as IsTire,
	            SM.PartItem.PartNo as PartCode,
	            COALESCE(SM.AccountClass.AccountType, '') AS Account
                FROM SM.RepairOrderLineItemSequence 
                INNER JOIN SM.RepairOrder ON SM.RepairOrderLineItemSequence.RepairOrderId = SM.RepairOrder.RepairOrderId 
                INNER JOIN SM.LineItem ON SM.RepairOrderLineItemSequence.LineItemId = SM.LineItem.LineItemId
                LEFT OUTER JOIN SM.PartItem ON SM.LineItem.LineItemId = SM.PartItem.LineItemId 
                LEFT OUTER JOIN SM.SubletItem ON SM.LineItem.LineItemId = SM.SubletItem.LineItemId 
                LEFT OUTER JOIN SM.NoteItem ON SM.LineItem.LineItemId = SM.NoteItem.LineItemId 
                LEFT OUTER JOIN SM.LaborItem ON SM.LineItem.LineItemId = SM.LaborItem.LineItemId 
                LEFT OUTER JOIN SM.Category ON SM.LineItem.CategoryId = Category.CategoryId 
                LEFT OUTER JOIN SM.Vendor ON SM.PartItem.VendorId = Vendor.VendorId 
                LEFT OUTER JOIN SM.PartManufacturer ON SM.PartItem.ManufacturerId = PartManufacturer.ManufacturerId
	            LEFT OUTER JOIN SM.AccountClass ON SM.LineItem.AcctClassId = SM.AccountClass.AccountClassId
                WHERE RepairOrder.RepairOrderID = {0}
            ) t1
        WHERE part_labor IS NOT NULL 
        ORDER BY Sequence"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID)


        Dim dt = _DatabaseConnection.FillDataTable(SQL)


        For Each dr As DataRow In dt.Rows
            Dim item As New LineItemItem

            With item
                ' Only the four codes kept by the query can reach this point, so every row gets a
                ' LineType.
                Select Case dr("part_labor")
                    Case 0
                        .LineType = LineItemItem.LineItemType.Part
                    Case 1
                        .LineType = LineItemItem.LineItemType.Labor
                    Case 4
                        .LineType = LineItemItem.LineItemType.Sublet
                    Case 5
                        .LineType = LineItemItem.LineItemType.Note
                End Select
                ' Each line gets a new WorkOrderItem that carries only the ID, not the caller's
                ' WorkOrder object.
                .WorkOrder = New WorkOrderItem(WorkOrder.WorkOrderID)
                .LineItemID = dr.Item("LineItemId")
                ' Columns from the outer joins are NULL when the line is not of that kind.
                ' CheckDbNull turns them into defaults, so a labor line reports a Quantity of 0
                ' and an empty PartNumber.
                .Description = Utilities.CheckDbNull(dr.Item("description"), String.Empty)
                .WorkPerformed = Utilities.CheckDbNull(dr.Item("WorkPerformed"), String.Empty)
                .Quantity = Utilities.CheckDbNull(dr.Item("Quantity"), 0)
                .Cost = Utilities.CheckDbNull(dr.Item("Cost"), 0)
                .PartNumber = Utilities.CheckDbNull(dr.Item("partno"), String.Empty)
                .Hours = Utilities.CheckDbNull(dr.Item("HoursCharged"), 0)
                .TotalSale = Utilities.CheckDbNull(dr.Item("TotalSale"), 0)
                .UnitSale = Utilities.CheckDbNull(dr.Item("UnitSale"), 0)
                .Manufacturer = Utilities.CheckDbNull(dr.Item("Manufacturer"), String.Empty)
                .Vendor = Utilities.CheckDbNull(dr.Item("Vendor"), String.Empty)
                .Category = Utilities.CheckDbNull(dr.Item("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(dr.Item("CategoryID"), String.Empty)
                .IsTire = Utilities.CheckDbNull(dr.Item("IsTire"), False)
                .Size = Utilities.CheckDbNull(dr.Item("Size"), String.Empty)
                .SequenceNumber = Utilities.CheckDbNull(dr.Item("Sequence"), 0)
            End With
            list.Add(item)
        Next

        Return list
    End Function

    ''' <summary>
    ''' Lists the technicians assigned to one line item, with their paid hours, their actual hours
    ''' and a computed labor cost.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Dim list As New List(Of LineItemEmployeeItem)
        ' For pay type 1 the labor cost is wage times paid hours. For pay type 2 it is wage / (52
        ' × PayPeriodHours) × paid hours, and the > 0 check avoids a division by zero. Any other
        ' case gives 0. Commission is added in every case. Example: wage 52000 with 40 period
        ' hours gives an hourly rate of 25; 2 paid hours give 50, and a commission of 10 makes 60.
        ' The INNER JOIN on Employee drops assignments whose employee row is missing.
        Dim SQL As String = "SELECT          SM.LineItemTechs.LineItemTechsID,
                            ISNULL(SM.Employee.EmployeeID, '') AS EmployeeID,
				            ISNULL(SM.Employee.FirstName, '') AS FirstName,
				            ISNULL(SM.Employee.LastName, '') AS LastName,
				            COALESCE (SM.LineItemTechs.HoursActual, 0) AS ActualHours,
				            CASE 
				            WHEN  Employee.PayTypeId = 1 THEN COALESCE (SM.Employee.WageAmount, 0) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				            WHEN  Employee.PayTypeId = 2 AND COALESCE(PayPeriodHours, 0) > 0 THEN (COALESCE (SM.Employee.WageAmount, 0) /  (52 * PayPeriodHours)) * COALESCE (SM.LineItemTechs.HoursPay, 0) 
				            ELSE 0 END + COALESCE(LineItemTechs.Commission, 0) AS LaborCost, 
				            COALESCE (SM.LineItemTechs.HoursPay, 0) AS AssignedHours
            FROM            SM.LineItemTechs INNER JOIN
                                     SM.LineItem ON SM.LineItem.LineItemId = SM.LineItemTechs.LineItemId INNER JOIN
                                     SM.Employee ON SM.Employee.EmployeeId = SM.LineItemTechs.EmployeeId  
            WHERE   SM.LineItem.LineItemId = {0} 
            "
        SQL = String.Format(SQL, LineItem.LineItemID)

        Dim dt = _DatabaseConnection.FillDataTable(SQL)

        For Each dr As DataRow In dt.Rows
            Dim item As New LineItemEmployeeItem

            With item
                .LineItemEmployeeID = dr.Item("LineItemTechsID")
                ' The query wraps the ID and name columns in ISNULL, so they can be read directly
                ' here.
                .Employee = New EmployeeItem With {.EmployeeID = dr("EmployeeId"), .FirstName = dr.Item("FirstName"), .LastName = dr("LastName")}
                .AssignedHours = Utilities.CheckDbNull(dr.Item("AssignedHours"), 0)
                .ActualHours = Utilities.CheckDbNull(dr.Item("ActualHours"), 0)
                .LaborCost = Utilities.CheckDbNull(dr.Item("LaborCost"), 0)
            End With

            list.Add(item)
        Next
        Return list

    End Function

    ''' <summary>
    ''' Records the dollar value of redeemed reward points as a payment on the work order. It first
    ''' finds the 'Reward Points' account class, and creates it if it is missing.
    ''' </summary>
    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)
        Dim SQL As String = String.Empty
        ' ODBC fills each ? by position, so the parameters below must be added in the order of
        ' these DECLAREs.
        SQL &= " DECLARE @RepairOrderID int = ? "
        SQL &= " DECLARE @Amount decimal(8,2) = ? "
        SQL &= " DECLARE @AccountClassID int"
        SQL &= " SET @AccountClassID = ("
        SQL &= "     SELECT TOP 1    SM.AccountClass.AccountClassId"
        SQL &= "     FROM         SM.AccountClass INNER JOIN"
        SQL &= "           				SM.GLAccounts ON SM.AccountClass.AccountClassId = SM.GLAccounts.AccountClassId"
        SQL &= "     WHERE AccountType like 'C%'  AND [Description] = 'Reward Points'"
        SQL &= "     ORDER BY [Description]"
        SQL &= " )"
        SQL &= " IF @AccountClassID IS NULL"
        SQL &= " BEGIN			"
        ' The new class gets AccountType 'C3'. That matches the 'C%' lookup above, so later calls
        ' reuse it instead of creating another, and GetPaymentTypes lists it too.
        SQL &= "     INSERT INTO SM.AccountClass (AccountType) VALUES ('C3')"
        SQL &= "     SET @AccountClassID = (SELECT SCOPE_IDENTITY())"
        SQL &= "     INSERT INTO SM.GLAccounts(AccountClassId, GLCode, [Description], EntryTypeId)"
        SQL &= "     VALUES (@AccountClassID, 'Rewards', 'Reward Points', 1)"
        SQL &= " END"

        ' Each payment gets its own PaymentTransaction row, and that row's identity is stored as
        ' the payment's PaymentTransactionId.
        SQL &= " INSERT INTO SM.[PaymentTransaction] DEFAULT VALUES;	"
        SQL &= " DECLARE @PaymentTractionID int = (SELECT SCOPE_IDENTITY())"
        SQL &= " DECLARE @RecordNumberID int = (SELECT TOP 1 RecordNumberID FROM SM.RecordNumber WHERE RepairOrderID = @RepairOrderID)"
        SQL &= " DECLARE @CustID int = (SELECT TOP 1 CustID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
        ' The status becomes 1 when the order's phase is 2 or 3, and 2 in every other case.
        SQL &= " DECLARE @InvoiceStatusID int = (SELECT TOP 1 CASE WHEN RepairOrderPhaseId IN (2,3) THEN 1 ELSE 2 END FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
        SQL &= " INSERT INTO SM.Payment (RepairOrderId, RecordNumber, CustomerId, PaymentDate,"
        SQL &= " 	CheckData, AuthData, Amount, InvoiceStatusId, IsNSF, IsNSFReversal, IsFeePayment, TotalPayment, DeletionDate, PaymentTransactionId, AccountClassId)"
        SQL &= " SELECT @RepairOrderID, @RecordNumberID, @CustID, getdate(), "
        ' Reward payments carry empty check and authorization data. The same amount is written to
        ' both Amount and TotalPayment.
        SQL &= " 	'', '', @Amount, @InvoiceStatusID, 0, 0, 0, @Amount, NULL, @PaymentTractionID, @AccountClassID"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@RepairOrderID", ShopManagementWorkOrder.WorkOrderID)
        Command.Parameters.AddWithValue("@Amount", RewardsTransaction.transaction.rewards.point_dollar)
        ' All of the statements above run as a single batch. The account class is created before
        ' the payment row that references it.
        _DatabaseConnection.Execute(Command)

        SQL = " DECLARE @LineItemID int"
        SQL &= " 										INSERT INTO [SM].[LineItem] ([AcctClassId], [CategoryId], [Description], [Cost], [Sale], [TaxExempt], [NoCommission], [FixedCommission], [CannedJobId], [OrderRevisionId])"
        SQL &= " 										VALUES		(NULL, NULL, '{1}', 0,0,0,0,0,NULL,NULL);"
        SQL &= " 										SET @LineItemID = (SELECT SCOPE_IDENTITY())"
        SQL &= " 										EXEC [SM].[NoteItemInsert] '{1}', @NoteText,1"
        SQL &= " 										INSERT INTO SM.RepairOrderLineItemSequence (LineItemId, Sequence, RepairOrderId)"
        SQL &= " 										VALUES		(@LineItemID, -999, {0})"

    End Sub

    ''' <summary>
    ''' Returns account classes whose AccountType starts with C as payment types, excluding the two
    ''' electronic card descriptions. The join yields one row per GL account, so a class with
    ''' several GL accounts is listed once for each.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim list As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL &= "  SELECT     SM.AccountClass.AccountClassId AS PaymentTypeID, [Description]"
        SQL &= "   FROM         SM.AccountClass INNER JOIN"
        SQL &= "                        SM.GLAccounts ON SM.AccountClass.AccountClassId = SM.GLAccounts.AccountClassId"
        SQL &= "   WHERE AccountType like 'C%'  AND [Description] <> 'Elec - Credit Card' AND [Description] <> 'Elec - Debit Card'"
        SQL &= "   ORDER BY [Description]"
        Dim dt = _DatabaseConnection.FillDataTable(SQL)
        For Each dr In dt.Rows
            list.Add(New PaymentTypeItem(dr.item("PaymentTypeID"), dr.item("Description")))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Has two paths. If a Batch Payments window is open, the payment is typed into that window and
    ''' nothing is written to the database. Otherwise a payment row is inserted directly. The same
    ''' PaymentItem is returned in both cases.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        Dim hWnd As IntPtr
        ' The window is matched by its exact caption. A zero handle means no such window exists.
        hWnd = Win32Helper.FindWindowByCaption(IntPtr.Zero, "Batch Payments")
        If hWnd <> 0 Then
            Dim TotalSet As Boolean = False
            Dim root As AutomationElement = AutomationElement.FromHandle(hWnd)
            ' Only the enabled direct children are searched. Controls nested inside panels, or
            ' controls that are disabled, are not found on this path.
            Dim automationControls As AutomationElementCollection = root.FindAll(TreeScope.Children, New PropertyCondition(AutomationElement.IsEnabledProperty, True))

            If automationControls.Count > 0 Then
                Try
                    For Each element As AutomationElement In automationControls
                        ' Controls are matched by automation ID, and any control without one of
                        ' these IDs is ignored. TotalSet records whether the amount field was
                        ' reached.
                        Select Case element.Current.AutomationId
                            Case "comboBoxIDC_COMBO_PAYTYPE"
                                Win32Helper.SelectComboboxItem(element, Payment.PaymentType.Description)
                            Case "textBoxIDC_PAYMENTAMT"
                                TotalSet = True
                                Win32Helper.SetText(element, Payment.Amount)
                            Case "textBoxIDC_REFNO"
                                Win32Helper.SetText(element, Payment.TransactionId)
                            Case "textBoxIDC_AUTHORIZATION"
                                Win32Helper.SetText(element, Payment.AuthorizationCode)
                            Case "textBoxIDC_CUST_NUM"
                                If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
                                    Win32Helper.SetText(element, Payment.WorkOrder.Customer.CustomerID)
                                End If
                        End Select
                    Next
                Catch ex As Exception
                    ' Any failure part way through falls back to the handle-based path below.
                    ' Fields already filled before the failure keep their values.
                    TotalSet = False
                End Try
            End If

            ' The fallback runs when the amount field was not found by automation ID, or when the
            ' loop above threw.
            If Not TotalSet Then
                Dim baseClass = "windowsforms10.window.8.app.0."
                Dim editClass = "windowsforms10.edit.app.0."
                Dim comboClass = "windowsforms10.window.b.app.0."

                ' WinForms class names end in a suffix after "app.0." that this code treats as
                ' shared by the form and its controls. For "windowsforms10.window.8.app.0.abc" the
                ' suffix "abc" gives the edit class "windowsforms10.edit.app.0.abc". If the
                ' window's class lacks the base prefix, nothing is filled.
                Dim currentWindow = Win32Helper.GetClassName(hWnd).ToLower
                If currentWindow.Contains(baseClass) Then
                    Dim toReplace = currentWindow.Replace(baseClass, String.Empty)
                    baseClass = baseClass & toReplace
                    editClass = editClass & toReplace
                    comboClass = comboClass & toReplace
                    ' FindWindowEx returns the next matching child after the handle it is given.
                    ' These four calls step past the first four edit controls, so the fifth, sixth
                    ' and seventh are taken as amount, reference and authorization. This depends
                    ' on the form keeping that child order.
                    Dim elementAmount As IntPtr = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, editClass, Nothing)
                    elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                    elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                    elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                    Try
                        elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                        ' Each value is set through both the raw handle and UI Automation, so that
                        ' either method can take effect.
                        Win32Helper.SetText(elementAmount, Payment.Amount)
                        Win32Helper.SetText(AutomationElement.FromHandle(elementAmount), Payment.Amount)

                        elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                        Win32Helper.SetText(elementAmount, Payment.TransactionId)
                        Win32Helper.SetText(AutomationElement.FromHandle(elementAmount), Payment.TransactionId)

                        elementAmount = Win32Helper.FindWindowEx(hWnd, elementAmount, editClass, Nothing)
                        Win32Helper.SetText(elementAmount, Payment.AuthorizationCode)
                        Win32Helper.SetText(AutomationElement.FromHandle(elementAmount), Payment.AuthorizationCode)

                        ' The search starts again from IntPtr.Zero, so the first combo box of that
                        ' class is used as the payment type.
                        Dim cbo As IntPtr = Win32Helper.FindWindowEx(hWnd, IntPtr.Zero, comboClass, Nothing)
                        Win32Helper.SelectComboboxItem(AutomationElement.FromHandle(cbo), Payment.PaymentType.Description)

                    Catch ex As Exception
                        ' Errors on the fallback path go up to the caller, unlike errors in the
                        ' automation loop above.
                        Throw
                    End Try
                End If
            End If
        Else


            ' With no work order attached, neither path does anything and the payment is returned
            ' unchanged.
            If Payment.WorkOrder IsNot Nothing Then
                Dim SQL As String = String.Empty
                SQL &= "          DECLARE @RepairOrderID int = ? "
                SQL &= "          DECLARE @Amount decimal(8,2) = ? "
                SQL &= " 		 DECLARE @CheckData nvarchar(50) = ?"
                SQL &= " 		 DECLARE @AuthData nvarchar(50) = ?"
                ' The account class comes from PaymentTypeID, which GetPaymentTypes fills from
                ' AccountClassId.
                SQL &= "          DECLARE @AccountClassID int = ?"
                SQL &= "          INSERT INTO SM.[PaymentTransaction] DEFAULT VALUES;	"
                SQL &= "          DECLARE @PaymentTractionID int = (SELECT SCOPE_IDENTITY())"
                SQL &= "          DECLARE @RecordNumberID int = (SELECT TOP 1 RecordNumberID FROM SM.RecordNumber WHERE RepairOrderID = @RepairOrderID)"
                SQL &= "          DECLARE @CustID int = (SELECT TOP 1 CustID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
                SQL &= "          DECLARE @InvoiceStatusID int = (SELECT TOP 1 CASE WHEN RepairOrderPhaseId IN (2,3) THEN 1 ELSE 2 END FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
                SQL &= " 		 INSERT INTO SM.Payment (RepairOrderId, RecordNumber, CustomerId, PaymentDate,"
                SQL &= "          	CheckData, AuthData, Amount, InvoiceStatusId, IsNSF, IsNSFReversal, IsFeePayment, TotalPayment, DeletionDate, PaymentTransactionId, AccountClassId)"
                SQL &= "          SELECT @RepairOrderID, @RecordNumberID, @CustID, getdate(), "
                SQL &= "          	@CheckData, @AuthData, @Amount, @InvoiceStatusID, 0, 0, 0, @Amount, NULL, @PaymentTractionID, @AccountClassID"
                Dim Command As New OdbcCommand(SQL)
                ' ODBC ignores parameter names and binds by position, so these five must stay in
                ' the order of the DECLAREs above.
                Command.Parameters.AddWithValue("@RepairOrderID", Payment.WorkOrder.WorkOrderID)
                Command.Parameters.AddWithValue("@Amount", Payment.Amount)
                ' Both values are cut to 50 characters to fit the nvarchar(50) variables they
                ' fill.
                Command.Parameters.AddWithValue("@CheckData", Utilities.Truncate(Payment.TransactionId, 50, False))
                Command.Parameters.AddWithValue("@AuthData", Utilities.Truncate(Payment.AuthorizationCode, 50, False))
                Command.Parameters.AddWithValue("@AccountClassID ", Payment.PaymentType.PaymentTypeID)
                _DatabaseConnection.Execute(Command)

            End If

        End If

        Return Payment
    End Function

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)

    End Function

End Class
