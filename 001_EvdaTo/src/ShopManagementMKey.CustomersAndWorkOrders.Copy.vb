' Reads shop records from a SQL Server database through the _DatabaseConnection member and turns
' the rows into WorkOrderItem, CustomerItem, VehicleItem and TextMessageItem objects. Each query
' is built as a string, with values inserted by String.Format, and then run through FillDataTable
' or Scalar. Work orders come from wo_main inner-joined to Customer_Table and Vehicle. Customer
' lookups by phone or by vehicle first find an ID and then call GetCustomer, so one query shape
' fills every full customer record. GetWorkOrderFromScreen reads an order number from another
' process's window through UI Automation and passes it on to GetWorkOrder.
Imports System.Management
Imports System.Web.Script.Serialization
Imports EvdaTo.WorkOrderItem.LaborItem
Imports EvdaTo.WorkOrderItem.OtherFeeItem
Imports EvdaTo.WorkOrderItem.PartItem
Imports ExtendedTextBoxCode.WinForms
Imports Ionic.Zip
Imports Microsoft.SqlServer.Management.Smo
Imports Newtonsoft.Json

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    ''' <summary>
    ''' Returns the largest VersionNumber in BOT_DbVersion, because the rows are sorted descending
    ''' and only the top one is kept. The Scalar result is converted implicitly to the Integer
    ''' return type.
    ''' </summary>
    Public Overrides Function GetBotDbVersion() As Integer
        Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC")
    End Function

    ''' <summary>
    ''' Lists the open orders, plus invoices closed within the last day, each with a partly filled
    ''' customer and vehicle. The inner joins leave out any order that has no matching customer row
    ''' or no matching vehicle row.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim ReturnList As New List(Of WorkOrderItem)

        '//WIP - work in progress (open) 
        '//PEND - pending 
        '//PARTS - parts required 
        '//QUOTE - in a quote 
        '//DONE - finished 
        Dim sql As String = String.Empty
        sql += "SELECT" & vbTab & "wo.PK_ID as OrderID, "
        ' Invoices (status '9999') show their InvoiceNum and all other statuses show EST_Num, so
        ' OrderNumber has one meaning for the caller whatever the order type.
        sql += vbTab & vbTab & "CASE WHEN wo.[Status] = '9999' THEN CAST(wo.InvoiceNum AS nvarchar(50)) ELSE wo.EST_Num END as OrderNumber, "
        sql += vbTab & vbTab & "cus.id AS CustomerID, "
        sql += vbTab & vbTab & "veh.id AS VehicleID, "
        ' Company is filled only when Name differs from "First Last". For example, Ann, Lee and
        ' "Lee Auto" give "Lee Auto", while "Ann Lee" gives ''. If any of the three values is
        ' NULL, the comparison is not true and the result is ''.
        sql += vbTab & vbTab & "isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sql += vbTab & vbTab & "isNull(cus.Cust_FName, '') AS FirstName, "
        sql += vbTab & vbTab & "isNull(cus.Cust_LName, '') AS LastName, "
        sql += vbTab & vbTab & "isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sql += vbTab & vbTab & "isNull(veh.Make, '') AS VehicleMake, "
        sql += vbTab & vbTab & "isNull(veh.Model, '') AS VehicleModel, "
        sql += vbTab & vbTab & "CONVERT(Char(10), wo.rec_date, 126) AS OrderDate, "
        sql += " " & vbTab & "  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sql += " " & vbTab & "  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sql += vbTab & vbTab & "isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sql += vbTab & vbTab & "CASE WHEN STATUS = '9999' THEN 'Invoice' ELSE 'Estimate'  END AS OrderType  "
        sql += "FROM wo_main wo "
        sql += vbTab & vbTab & "INNER JOIN Customer_Table cus "
        sql += vbTab & vbTab & "ON wo.CUST_ID = cus.Cust_ID "
        sql += vbTab & vbTab & "INNER JOIN Vehicle veh "
        sql += vbTab & vbTab & "ON wo.Vehicle_ID = veh.Vehicle_ID "
        ' Status '9999' rows pass only when close_date is later than 24 hours before now, so an
        ' invoice drops off this list one day after it closes.
        sql += "WHERE (STATUS IN ('PEND', 'WIP', 'QUOTE', 'DONE', 'PARTS', 'PEND') OR (STATUS = '9999' AND close_date > DATEADD(day, -1, getdate())))  "
        ' Orders whose customer Cust_ID is '-99999' are always excluded here and in GetWorkOrder.
        sql += vbTab & vbTab & "and cus.Cust_ID <> '-99999' "
        sql += "ORDER BY wo.ID DESC "


        ' Each row becomes a new WorkOrderItem. The Customer and Vehicle objects get only the ID
        ' and name fields selected above; GetCustomer and GetVehicle fill the rest.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim NewWorkOrder As New WorkOrderItem
            NewWorkOrder.WorkOrderID = dr("OrderID")
            NewWorkOrder.WorkOrderNumber = dr("OrderNumber")
            NewWorkOrder.OdometerIn = dr("OdometerIn")
            NewWorkOrder.OdometerOut = dr("OdometerOut")

            ' The SQL only ever produces 'Estimate' or 'Invoice', so the type is chosen by the
            ' status CASE in the query.
            Select Case dr("OrderType")
                Case "Estimate"
                    NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            ' An empty or "0" ID leaves NewWorkOrder.Customer as Nothing instead of an empty CustomerItem.
            If (Not String.IsNullOrEmpty(dr("CustomerID")) AndAlso dr("CustomerID") <> "0") Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = dr("CustomerID")
                Customer.Company = dr("Company")
                Customer.FirstName = dr("FirstName")
                Customer.LastName = dr("LastName")
                NewWorkOrder.Customer = Customer
            End If

            ' The same rule as for the customer applies: an empty ID or an ID of "0" leaves
            ' Vehicle as Nothing.
            If (Not String.IsNullOrEmpty(dr("VehicleID")) AndAlso dr("VehicleID") <> "0") Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = dr("VehicleID")
                Vehicle.Year = dr("VehicleYear")
                Vehicle.Make = dr("VehicleMake")
                Vehicle.Model = dr("VehicleModel")
                NewWorkOrder.Vehicle = Vehicle
            End If

            ReturnList.Add(NewWorkOrder)
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Finds customers whose "LastName, FirstName" starts with SearchText. For example, "Smi"
    ''' matches "Smith, John" and "Smith, J" matches that same customer. An empty SearchText returns
    ''' an empty list without running a query, and Nothing fails on .Length.
    ''' </summary>
    Public Overrides Function GetCustomers(ByVal SearchText As String) As List(Of EvdaTo.CustomerItem)
        Dim ReturnList As New List(Of EvdaTo.CustomerItem)
        If SearchText.Length > 0 Then
            Dim sql As String = " DECLARE @SearchText nvarchar(255)"
            ' The trailing % makes the LIKE a prefix match. The value is first passed through
            ' Utilities.Parameter and then placed inside the quotes by String.Format.
            sql += " SET @SearchText = '{0}%'"
            sql += "SELECT "
            sql += vbTab & "ID As CustomerID, "
            sql += vbTab & "isNull(cust_FName, '') AS FirstName, "
            sql += vbTab & "isNUll(cust_LNAME, '') AS LastName, "
            sql += vbTab & "isNull(Cust_Email, '') AS Email, "
            ' Company is always returned as '' by this query and by GetCustomer, so customer
            ' records built here never carry a company name.
            sql += vbTab & "'' AS Company, "
            sql += vbTab & "isNull([Address], '') AS [Address], "
            sql += vbTab & "isNull(City, '') AS City, "
            sql += vbTab & "isNull([State], '') AS [State], "
            sql += vbTab & "ISnULL(Zip_Code, '') AS Zip "
            sql += "FROM Customer_Table "
            sql += "WHERE (CUST_LNAME + ', ' + CUST_FNAME LIKE @Searchtext )"
            Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, Utilities.Parameter(SearchText)))
            For Each row As DataRow In ResultsTable.Rows
                Dim Customer As New CustomerItem
                Customer.CustomerID = row("CustomerID")
                Customer.Company = row("Company")
                Customer.FirstName = row("FirstName")
                Customer.LastName = row("LastName")
                Customer.Address = row("Address")
                Customer.City = row("City")
                Customer.State = row("State")
                Customer.Zip = row("Zip")
                Customer.Email = row("Email")
                ReturnList.Add(Customer)
            Next
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Loads the full customer record for Customer.CustomerID. VB treats a Nothing string as equal
    ''' to String.Empty, so an ID that is Nothing or empty returns Nothing without querying.
    ''' </summary>
    Public Overrides Function GetCustomer(ByVal Customer As CustomerItem) As EvdaTo.CustomerItem
        Dim ReturnCustomer As EvdaTo.CustomerItem = Nothing
        If Customer.CustomerID <> String.Empty Then
            Dim sql As String = String.Empty
            sql += "SELECT "
            sql += vbTab & "ID As CustomerID, "
            sql += vbTab & "isNull(cust_FName, '') AS FirstName, "
            sql += vbTab & "isNUll(cust_LNAME, '') AS LastName, "
            sql += vbTab & "isNull(Cust_Email, '') AS Email, "
            sql += vbTab & "'' AS Company, "
            sql += vbTab & "isNull([Address], '') AS [Address], "
            sql += vbTab & "isNull(City, '') AS City, "
            sql += vbTab & "isNull([State], '') AS [State], "
            sql += vbTab & "ISnULL(Zip_Code, '') AS Zip "
            sql += "FROM Customer_Table "
            sql += "WHERE ID = '{0}' "


            ' Single quotes are doubled, so an ID that contains a quote stays inside the SQL
            ' string literal.
            sql = String.Format(sql, Customer.CustomerID.Replace("'", "''"))
            Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(sql)
            ' Exactly one row is required. Zero or several matches both return Nothing, which
            ' callers such as GetCustomersFromPhone receive as is.
            If ResultsTable.Rows.Count = 1 Then
                Dim row As DataRow = ResultsTable.Rows(0)
                ReturnCustomer = New EvdaTo.CustomerItem
                ' CustomerID is copied from the argument rather than read from the row, so the
                ' result carries exactly the text the caller passed.
                ReturnCustomer.CustomerID = Customer.CustomerID
                ReturnCustomer.Company = row("Company")
                ReturnCustomer.FirstName = row("FirstName")
                ReturnCustomer.LastName = row("LastName")
                ReturnCustomer.Address = row("Address")
                ReturnCustomer.City = row("City")
                ReturnCustomer.State = row("State")
                ReturnCustomer.Zip = row("Zip")
                ReturnCustomer.Email = row("Email")
            End If
        End If

        Return ReturnCustomer
    End Function

    ''' <summary>
    ''' Loads full vehicle details for Vehicle.VehicleID and returns Nothing for an empty ID or a
    ''' lookup that does not give exactly one row.
    ''' </summary>
    Public Overrides Function GetVehicle(ByVal Vehicle As VehicleItem) As VehicleItem
        Dim ReturnVehicle As VehicleItem = Nothing
        If Vehicle.VehicleID <> String.Empty Then
            Dim sql As String = String.Empty
            sql += "             SELECT "
            sql += "             " & vbTab & "Vehicle.ID As VehicleID, "
            sql += "             " & vbTab & "isNull(CONVERT(nvarchar(4), Veh_Year), '') AS VehicleYear, "
            sql += "             " & vbTab & "isNull(Make, '') AS VehicleMake, "
            sql += "             " & vbTab & "isNull(Model, '') AS VehicleModel, "
            sql += "             " & vbTab & "isNull(Tag_Number, '') AS License, "
            sql += "             " & vbTab & "isNull(VIN, '') AS VIN, "
            sql += "             " & vbTab & "isNull(ID_Number, '') AS UnitNo,"
            ' ImageUnique is cast to text, and a vehicle with no row in BOT_Mobile_VehicleImage
            ' gets '' because of the outer join.
            sql += " " & vbTab & vbTab & vbTab & vbTab & "ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
            sql += "             FROM Vehicle  LEFT OUTER JOIN"
            ' The LEFT OUTER JOIN keeps vehicles that have no image. If a vehicle has several
            ' image rows, the result has several rows and the Count = 1 check below returns
            ' Nothing.
            sql += " " & vbTab & vbTab & vbTab & vbTab & vbTab & " BOT_Mobile_VehicleImage ON Vehicle.ID = BOT_Mobile_VehicleImage.VehicleID"
            sql += "             WHERE Vehicle.ID = '{0}' "


            sql = String.Format(sql, Vehicle.VehicleID.Replace("'", "''"))
            Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(sql)
            If ResultsTable.Rows.Count = 1 Then
                Dim row As DataRow = ResultsTable.Rows(0)
                ReturnVehicle = New VehicleItem
                ReturnVehicle.VehicleID = Vehicle.VehicleID
                ReturnVehicle.Year = row("VehicleYear")
                ReturnVehicle.Make = row("VehicleMake")
                ReturnVehicle.Model = row("VehicleModel")
                ReturnVehicle.License = row("License")
                ' DataRow lookup by "Vin" finds the VIN column because DataTable column names
                ' match without regard to case when there is no exact match.
                ReturnVehicle.VIN = row("Vin")
                ReturnVehicle.UnitNumber = row("UnitNo").ToString
                ReturnVehicle.ImageUnique = CStr(row("VehicleImage"))
            End If
        End If

        Return ReturnVehicle
    End Function

    ''' <summary>
    ''' Walks the UI Automation tree of the single process found by name and looks for this path:
    ''' main window, enabled "TabControl", the selected "TabItem", "ucWorkOrder", and an "Expander"
    ''' whose Name starts with "Estimate Items". The order number is parsed from that Name and the
    ''' matching order is loaded. The result is Nothing when there are zero or several such
    ''' processes or when no expander matches.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim returnOrder As WorkOrderItem = Nothing

        Dim processes() As Process
        processes = Process.GetProcessesByName("MKEY")
        ' With two or more instances running, the method does not choose between them and returns
        ' Nothing.
        If (processes.Length = 1) Then
            Dim mKeyProcess As Process = processes(0)

            If (mKeyProcess IsNot Nothing) Then
                'need Reference to UIAutomationClient and UIAutomationTypes  
                Dim firstLevel As System.Windows.Automation.AutomationElement = System.Windows.Automation.AutomationElement.FromHandle(mKeyProcess.MainWindowHandle)
                Dim SecondLevl As System.Windows.Automation.AutomationElementCollection = firstLevel.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
                For Each mainMkeyWindow As System.Windows.Automation.AutomationElement In SecondLevl
                    If mainMkeyWindow.Current.ClassName IsNot Nothing AndAlso mainMkeyWindow.Current.ClassName = "TabControl" Then

                        Dim thirdLevel As System.Windows.Automation.AutomationElementCollection = mainMkeyWindow.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
                        For Each tabLevel As System.Windows.Automation.AutomationElement In thirdLevel
                            If (tabLevel.Current.ClassName IsNot Nothing AndAlso tabLevel.Current.ClassName = "TabItem") Then
                                ' GetCurrentPattern throws InvalidOperationException if a TabItem
                                ' does not support SelectionItemPattern, so every tab is assumed
                                ' to expose it.
                                Dim pattern As System.Windows.Automation.SelectionItemPattern = tabLevel.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern)
                                If (pattern.Current.IsSelected = True) Then
                                    Dim fourthLevel As System.Windows.Automation.AutomationElementCollection = tabLevel.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
                                    For Each workOrderPanel As System.Windows.Automation.AutomationElement In fourthLevel

                                        If (workOrderPanel.Current.ClassName IsNot Nothing AndAlso workOrderPanel.Current.ClassName = "ucWorkOrder") Then

                                            Dim fifthLevel As System.Windows.Automation.AutomationElementCollection = workOrderPanel.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
                                            For Each expanderElement As System.Windows.Automation.AutomationElement In fifthLevel
                                                If (expanderElement.Current.ClassName IsNot Nothing AndAlso expanderElement.Current.ClassName = "Expander") Then
                                                    If (expanderElement.Current.Name IsNot Nothing AndAlso expanderElement.Current.Name.StartsWith("Estimate Items")) Then
                                                        ' Worked parse: for the Name "Estimate Items #: 1234
                                                        ' Total", "#: " is found, the text after it is "1234
                                                        ' Total", and the first space is at index 4, so
                                                        ' orderNum becomes "1234".
                                                        Dim orderNum As String = expanderElement.Current.Name
                                                        Dim startsWith = "#: "
                                                        Dim loc = orderNum.IndexOf(startsWith)
                                                        If (loc > 0) Then
                                                            orderNum = orderNum.Substring(loc + startsWith.Length)
                                                            loc = orderNum.IndexOf(" ")
                                                            ' A space must follow the number. A Name ending
                                                            ' right after the digits gives IndexOf = -1 and no
                                                            ' order is loaded.
                                                            If (loc > 0) Then
                                                                orderNum = orderNum.Substring(0, loc)
                                                                ' A numeric estimate number is turned into its
                                                                ' PK_ID, because GetWorkOrder filters on PK_ID and
                                                                ' not on EST_num. Non-numeric text is passed on
                                                                ' unchanged.
                                                                If (IsNumeric(orderNum)) Then
                                                                    'find the PK_ID to use
                                                                    orderNum = _DatabaseConnection.Scalar(String.Format("SELECT TOP 1 PK_ID FROM wo_main WHERE EST_num = '{0}'", orderNum))
                                                                End If
                                                                ' Every matching expander overwrites returnOrder, so
                                                                ' if there are several, the last one in the
                                                                ' collection decides the result.
                                                                returnOrder = Me.GetWorkOrder(New WorkOrderItem(orderNum))
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next

                                        End If

                                    Next
                                End If
                            End If
                        Next

                    End If
                Next

            End If
        End If


        Return returnOrder
    End Function

    ''' <summary>
    ''' Loads one order by WorkOrder.WorkOrderID, which is compared against PK_ID. The query matches
    ''' GetWorkInProgress except that it has no status filter and returns rec_date unformatted so it
    ''' can fill OrderDate.
    ''' </summary>
    Public Overrides Function GetWorkOrder(ByVal WorkOrder As EvdaTo.WorkOrderItem) As EvdaTo.WorkOrderItem
        Dim ReturnOrder As EvdaTo.WorkOrderItem = Nothing

        Dim sql As String = String.Empty
        sql += "SELECT" & vbTab & "wo.PK_ID as OrderID, "
        sql += vbTab & vbTab & "CASE WHEN wo.[Status] = '9999' THEN CAST(wo.InvoiceNum AS nvarchar(50)) ELSE wo.EST_Num END as OrderNumber, "
        sql += vbTab & vbTab & "cus.ID AS CustomerID, "
        sql += vbTab & vbTab & "veh.ID AS VehicleID, "
        sql += vbTab & vbTab & "isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
        sql += vbTab & vbTab & "isNull(cus.Cust_FName, '') AS FirstName, "
        sql += vbTab & vbTab & "isNull(cus.Cust_LName, '') AS LastName, "
        sql += vbTab & vbTab & "isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
        sql += vbTab & vbTab & "isNull(veh.Make, '') AS VehicleMake, "
        sql += vbTab & vbTab & "isNull(veh.Model, '') AS VehicleModel, "
        sql += vbTab & vbTab & "wo.rec_date AS OrderDate, "
        sql += " " & vbTab & "  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
        sql += " " & vbTab & "  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
        sql += vbTab & vbTab & "isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
        sql += vbTab & vbTab & "CASE WHEN STATUS = '9999' THEN 'Invoice'  ELSE 'Estimate'  END AS OrderType  "
        sql += "FROM wo_main wo "
        sql += vbTab & vbTab & "INNER JOIN Customer_Table cus "
        sql += vbTab & vbTab & "ON wo.CUST_ID = cus.Cust_ID "
        sql += vbTab & vbTab & "INNER JOIN Vehicle veh "
        sql += vbTab & vbTab & "ON wo.Vehicle_ID = veh.Vehicle_ID "
        sql += "WHERE "
        sql += vbTab & vbTab & "  cus.Cust_ID <> '-99999' "
        sql += vbTab & vbTab & "and wo.PK_ID = '{0}' "
        sql += "ORDER BY wo.ID DESC "

        ' A Nothing WorkOrderID becomes "" before the quotes are doubled, which avoids a null
        ' reference and simply matches no row.
        sql = String.Format(sql, If(WorkOrder.WorkOrderID, "").Replace("'", "''"))
        Dim ordersTable As DataTable = _DatabaseConnection.FillDataTable(sql)
        ' Only a single matching row builds an order. Otherwise Nothing is returned, including
        ' when the customer or vehicle join drops the row.
        If ordersTable.Rows.Count = 1 Then
            Dim dr As DataRow = ordersTable.Rows(0)
            ReturnOrder = New WorkOrderItem
            ReturnOrder.WorkOrderID = dr("OrderID")
            ReturnOrder.WorkOrderNumber = dr("OrderNumber")
            ReturnOrder.OdometerIn = dr("OdometerIn")
            ReturnOrder.OdometerOut = dr("OdometerOut")
            ' OrderDate takes the raw rec_date value here, unlike the 10-character text in
            ' GetWorkInProgress.
            ReturnOrder.OrderDate = dr("OrderDate")

            Select Case dr("OrderType")
                Case "Estimate"
                    ReturnOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    ReturnOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    ReturnOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            If (Not String.IsNullOrEmpty(dr("CustomerID")) AndAlso dr("CustomerID") <> "0") Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = dr("CustomerID")
                Customer.Company = dr("Company")
                Customer.FirstName = dr("FirstName")
                Customer.LastName = dr("LastName")
                ReturnOrder.Customer = Customer
            End If

            If (Not String.IsNullOrEmpty(dr("VehicleID")) AndAlso dr("VehicleID") <> "0") Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = dr("VehicleID")
                Vehicle.Year = dr("VehicleYear")
                Vehicle.Make = dr("VehicleMake")
                Vehicle.Model = dr("VehicleModel")
                ReturnOrder.Vehicle = Vehicle
            End If

        End If
        Return ReturnOrder
    End Function

    ''' <summary>
    ''' Finds customers who have the number in any of six phone columns. Each matching ID is passed
    ''' to GetCustomer, so each match costs a second query. LimitToFirstFound stops after the first
    ''' row, and the row order is whatever the database returns.
    ''' </summary>
    Public Overrides Function GetCustomersFromPhone(ByVal PhoneNumber As EvdaTo.PhoneNumberItem, ByVal LimitToFirstFound As Boolean) As List(Of EvdaTo.CustomerItem)
        Dim ReturnList As New List(Of EvdaTo.CustomerItem)

        ' The number is normalised with Utilities.RemoveNonNumeric and written back into the
        ' argument's PhoneNumber property. The length test and the query then use that stored
        ' value.
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)

        ' Only a 10-character result is searched. Any other length returns an empty list without a
        ' query.
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim sql As String = String.Empty
            sql += "SELECT   ID AS CustomerID "
            sql += "FROM Customer_Table "
            sql += "WHERE HOME_PHONE = '{0}' "
            sql += vbTab & "OR WORK_PHONE = '{0}' "
            sql += vbTab & "OR OTHE_PHONE = '{0}' "
            sql += vbTab & "OR MOBI_PHONE = '{0}' "
            sql += vbTab & "OR BEEP_PHONE = '{0}' "
            sql += vbTab & "OR FAX_PHONE = '{0}' "

            ' One formatted value fills every {0}, so all six columns are compared with the same
            ' text.
            Dim CustomerTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, PhoneNumber.PhoneNumber.toParam))
            For Each row As DataRow In CustomerTable.Rows
                ' GetCustomer can return Nothing, for example when a Customer_Table ID matches
                ' more than one row, and that Nothing is still added to the list.
                ReturnList.Add(GetCustomer(New CustomerItem(row("CustomerID"))))
                If (LimitToFirstFound) Then
                    Exit For
                End If
            Next
        End If
        Return ReturnList
    End Function


    ''' <summary>
    ''' Finds the customer who owns a vehicle by joining Vehicle.CUSTOMER_ID to
    ''' Customer_Table.CUST_ID, then loads the full record through GetCustomer using the table's ID
    ''' column. A Nothing vehicle, or no match, returns Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(ByVal Vehicle As EvdaTo.VehicleItem) As EvdaTo.CustomerItem
        Dim ReturnCustomer As EvdaTo.CustomerItem = Nothing

        If (Vehicle IsNot Nothing) Then

            Dim sql As String = String.Empty
            sql += "SELECT CUSTOMER_TABLE.ID AS CustomerID "
            sql += "FROM Vehicle INNER JOIN CUSTOMER_TABLE ON Vehicle.CUSTOMER_ID = CUSTOMER_TABLE.CUST_ID "
            sql += "WHERE Vehicle.ID = '{0}' "

            sql = String.Format(sql, If(Vehicle.VehicleID, "").Replace("'", "''"))

            Dim ID As String = _DatabaseConnection.Scalar(sql)
            ' Scalar may give Nothing or an empty string when there is no row, and both skip the
            ' second lookup.
            If ID IsNot Nothing AndAlso ID <> String.Empty Then
                ReturnCustomer = GetCustomer(New CustomerItem(ID))
            End If
        End If

        Return ReturnCustomer
    End Function


    ''' <summary>
    ''' Maps BOT_Text_Transaction rows to TextMessageItem objects in table order. Direction, phone,
    ''' message text and TimeSent are read directly. CustID, msgGuid, CustName and MediaUrl turn
    ''' DBNull into "", so a message with no customer gets a CustomerItem with an empty ID rather
    ''' than Nothing.
    ''' </summary>
    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim Messages As New List(Of TextMessageItem)

        For Each row As DataRow In Results.Rows
            Dim Message As New TextMessageItem
            Message.Direction = TextMessageItem.DirectionFromString(row("direction"))
            Message.Phone = row("phonenum")
            Message.Message = row("textmessage")
            Message.TimeSent = row("TimeSent")
            Message.Customer = New CustomerItem(If(IsDBNull(row("CustID")), "", row("CustID").ToString))
            Message.MessageGuid = If(IsDBNull(row("msgGuid")), "", row("msgGuid").ToString)
            Message.ContactName = If(IsDBNull(row("CustName")), "", row("CustName").ToString)
            Message.MediaUrl = If(IsDBNull(row("MediaUrl")), "", row("MediaUrl").ToString)
            Messages.Add(Message)
        Next
        Return Messages
    End Function

    ''' <summary>
    ''' Returns up to NumberOfMessages rows, newest TimeSent first. The count is formatted as an
    ''' integer into TOP, so for example 50 gives "TOP 50".
    ''' </summary>
    Public Overrides Function GetTextMessages(ByVal NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
        sql = String.Format(sql, NumberOfMessages.ToString)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' Returns every message stored against the customer's ID, oldest first, so a conversation
    ''' reads in sent order. A Nothing ID is treated as "".
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        sql = String.Format(sql, If(Customer.CustomerID, "").Replace("'", "''"))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    ''' <summary>
    ''' Matches PhoneNum exactly against the stored text, oldest first. Unlike
    ''' GetCustomersFromPhone, this method does not strip non-digits first.
    ''' </summary>
    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim sql As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        sql = String.Format(sql, If(PhoneNumber.PhoneNumber, "").Replace("'", "''"))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function


End Class
