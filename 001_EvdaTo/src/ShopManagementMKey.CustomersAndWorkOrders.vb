Imports DevComponents.DotNetBar
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Management
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Windows.Automation
Imports System.Web


Partial Public Class ShopManagementMKey
	Inherits ShopManagement

	Public Overrides Function GetBotDbVersion() As Integer
		Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM BOT_DbVersion ORDER BY VersionNumber DESC")
	End Function

	Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
		Dim Output As New List(Of WorkOrderItem)

		Dim QueryStr As String = String.Empty
		QueryStr &= "SELECT	wo.PK_ID as OrderID, "
		QueryStr &= "		CASE WHEN wo.[Status] = '9999' THEN CAST(wo.InvoiceNum AS nvarchar(50)) ELSE wo.EST_Num END as OrderNumber, "
		QueryStr &= "		cus.id AS CustomerID, "
		QueryStr &= "		veh.id AS VehicleID, "
		QueryStr &= "		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
		QueryStr &= "		isNull(cus.Cust_FName, '') AS FirstName, "
		QueryStr &= "		isNull(cus.Cust_LName, '') AS LastName, "
		QueryStr &= "		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
		QueryStr &= "		isNull(veh.Make, '') AS VehicleMake, "
		QueryStr &= "		isNull(veh.Model, '') AS VehicleModel, "
		QueryStr &= "		CONVERT(Char(10), wo.rec_date, 126) AS OrderDate, "
		QueryStr &= " 	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
		QueryStr &= " 	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
		QueryStr &= "		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
		QueryStr &= "		CASE WHEN STATUS = '9999' THEN 'Invoice' ELSE 'Estimate'  END AS OrderType  "
		QueryStr &= "FROM wo_main wo "
		QueryStr &= "		INNER JOIN Customer_Table cus "
		QueryStr &= "		ON wo.CUST_ID = cus.Cust_ID "
		QueryStr &= "		INNER JOIN Vehicle veh "
		QueryStr &= "		ON wo.Vehicle_ID = veh.Vehicle_ID "
		QueryStr &= "WHERE (STATUS IN ('PEND', 'WIP', 'QUOTE', 'DONE', 'PARTS', 'PEND') OR (STATUS = '9999' AND close_date > DATEADD(day, -1, getdate())))  "
		QueryStr &= "		and cus.Cust_ID <> '-99999' "
		QueryStr &= "ORDER BY wo.ID DESC "

		Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(QueryStr)
		For Each Row As DataRow In ResultsTable.Rows
			Dim NewWorkOrder As New WorkOrderItem
			NewWorkOrder.WorkOrderID = Row("OrderID")
			NewWorkOrder.WorkOrderNumber = Row("OrderNumber")
			NewWorkOrder.OdometerIn = Row("OdometerIn")
			NewWorkOrder.OdometerOut = Row("OdometerOut")
			Select Case Row("OrderType")
				Case "Estimate" : NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
				Case "Repair Order" : NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
				Case "Invoice" : NewWorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
			End Select

			'Get Customer Details
			If Not String.IsNullOrEmpty(Row("CustomerID")) AndAlso Row("CustomerID") <> "0" Then
				Dim NewCustomer As New CustomerItem
				NewCustomer.CustomerID = Row("CustomerID")
				NewCustomer.Company = Row("Company")
				NewCustomer.FirstName = Row("FirstName")
				NewCustomer.LastName = Row("LastName")
				NewWorkOrder.Customer = NewCustomer
			End If

			'Get Vehicle Details
			If Not String.IsNullOrEmpty(Row("VehicleID")) AndAlso Row("VehicleID") <> "0" Then
				Dim NewVehicle As New VehicleItem
				NewVehicle.VehicleID = Row("VehicleID")
				NewVehicle.Year = Row("VehicleYear")
				NewVehicle.Make = Row("VehicleMake")
				NewVehicle.Model = Row("VehicleModel")
				NewWorkOrder.Vehicle = NewVehicle
			End If

			Output.Add(NewWorkOrder)
		Next

		Return Output

	End Function

	Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)

		Dim Results As New List(Of CustomerItem)
		If SearchText.Length > 0 Then
			Dim QueryStr As String = " DECLARE @SearchText nvarchar(255)"
			QueryStr &= " SET @SearchText = '{0}%'"

			QueryStr &= "SELECT "
			QueryStr &= "	ID As CustomerID, "
			QueryStr &= "	isNull(cust_FName, '') AS FirstName, "
			QueryStr &= "	isNUll(cust_LNAME, '') AS LastName, "
			QueryStr &= "	isNull(Cust_Email, '') AS Email, "
			QueryStr &= "	'' AS Company, "
			QueryStr &= "	isNull([Address], '') AS [Address], "
			QueryStr &= "	isNull(City, '') AS City, "
			QueryStr &= "	isNull([State], '') AS [State], "
			QueryStr &= "	ISnULL(Zip_Code, '') AS Zip "
			QueryStr &= "FROM Customer_Table "
			QueryStr &= "WHERE (CUST_LNAME + ', ' + CUST_FNAME LIKE @Searchtext )"

			Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(QueryStr, Utilities.Parameter(SearchText)))
			For Each Row As DataRow In ResultsTable.Rows
				Dim NewCust As New CustomerItem
				NewCust.CustomerID = Row("CustomerID")
				NewCust.Company = Row("Company")
				NewCust.FirstName = Row("FirstName")
				NewCust.LastName = Row("LastName")
				NewCust.Address = Row("Address")
				NewCust.City = Row("City")
				NewCust.State = Row("State")
				NewCust.Zip = Row("Zip")
				NewCust.Email = Row("Email")
				Results.Add(NewCust)
			Next
		End If

		Return Results
	End Function

	Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
		Dim Output As CustomerItem = Nothing

		If Customer.CustomerID <> String.Empty Then

			Dim QueryStr As String = String.Empty
			QueryStr &= "SELECT "
			QueryStr &= "	ID As CustomerID, "
			QueryStr &= "	isNull(cust_FName, '') AS FirstName, "
			QueryStr &= "	isNUll(cust_LNAME, '') AS LastName, "
			QueryStr &= "	isNull(Cust_Email, '') AS Email, "
			QueryStr &= "	'' AS Company, "
			QueryStr &= "	isNull([Address], '') AS [Address], "
			QueryStr &= "	isNull(City, '') AS City, "
			QueryStr &= "	isNull([State], '') AS [State], "
			QueryStr &= "	ISnULL(Zip_Code, '') AS Zip "
			QueryStr &= "FROM Customer_Table "
			QueryStr &= "WHERE ID = '{0}' "
			QueryStr = String.Format(QueryStr, Replace(Customer.CustomerID, "'", "''"))
			Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(QueryStr)

			If ResultsTable.Rows.Count = 1 Then
				Dim Row As DataRow = ResultsTable.Rows(0)
				Output = New CustomerItem
				Output.CustomerID = Customer.CustomerID
				Output.Company = Row("Company")
				Output.FirstName = Row("FirstName")
				Output.LastName = Row("LastName")
				Output.Address = Row("Address")
				Output.City = Row("City")
				Output.State = Row("State")
				Output.Zip = Row("Zip")
				Output.Email = Row("Email")
			End If
		End If

		Return Output
	End Function

	Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
		Dim Output As VehicleItem = Nothing

		If Vehicle.VehicleID <> String.Empty Then
			Dim QueryStr As String = String.Empty
			QueryStr &= "             SELECT "
			QueryStr &= "             	Vehicle.ID As VehicleID, "
			QueryStr &= "             	isNull(CONVERT(nvarchar(4), Veh_Year), '') AS VehicleYear, "
			QueryStr &= "             	isNull(Make, '') AS VehicleMake, "
			QueryStr &= "             	isNull(Model, '') AS VehicleModel, "
			QueryStr &= "             	isNull(Tag_Number, '') AS License, "
			QueryStr &= "             	isNull(VIN, '') AS VIN, "
			QueryStr &= "             	isNull(ID_Number, '') AS UnitNo,"
			QueryStr &= " 				ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage"
			QueryStr &= "             FROM Vehicle  LEFT OUTER JOIN"
			QueryStr &= " 					 BOT_Mobile_VehicleImage ON Vehicle.ID = BOT_Mobile_VehicleImage.VehicleID"
			QueryStr &= "             WHERE Vehicle.ID = '{0}' "
			QueryStr = String.Format(QueryStr, Replace(Vehicle.VehicleID, "'", "''"))
			Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(QueryStr)

			If ResultsTable.Rows.Count = 1 Then
				Dim Row As DataRow = ResultsTable.Rows(0)
				Output = New VehicleItem
				Output.VehicleID = Vehicle.VehicleID
				Output.Year = Row("VehicleYear")
				Output.Make = Row("VehicleMake")
				Output.Model = Row("VehicleModel")
				Output.License = Row("License")
				Output.VIN = Row("Vin")
				Output.UnitNumber = Row("UnitNo").ToString
				Output.ImageUnique = Row("VehicleImage")
			End If
		End If

		Return Output
	End Function

	'//	Mitchell has a pick work order screen which does not have any way of allowing the end user to select a work order except
	'//	by using the select button.  
	'//	When a work order is selected, we can use this function to get the currently selected work order number for the mobile app.
	Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
		Dim Output As WorkOrderItem = Nothing
		Dim MitchellProcesses As System.Diagnostics.Process() = Process.GetProcessesByName("MKEY")
		If MitchellProcesses.Length = 1 Then
			Dim MitchMainProcess As Process = MitchellProcesses(0)
			If MitchMainProcess IsNot Nothing Then
				Dim MitchMainAutomationElement As System.Windows.Automation.AutomationElement = System.Windows.Automation.AutomationElement.FromHandle(MitchMainProcess.MainWindowHandle)
				Dim MitchMainAutomationCollection As System.Windows.Automation.AutomationElementCollection = MitchMainAutomationElement.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
				'Find Main TabControl
				For Each MitchMainAE As AutomationElement In MitchMainAutomationCollection
					If MitchMainAE.Current.ClassName IsNot Nothing Then
						If MitchMainAE.Current.ClassName = "TabControl" Then
							Dim TabControlAutomationCollection As System.Windows.Automation.AutomationElementCollection = MitchMainAE.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
							For Each TabControlAE As AutomationElement In TabControlAutomationCollection
								If TabControlAE.Current.ClassName IsNot Nothing Then
									If TabControlAE.Current.ClassName = "TabItem" Then
										Dim TabItemSel As System.Windows.Automation.SelectionItemPattern = TabControlAE.GetCurrentPattern(System.Windows.Automation.SelectionItemPattern.Pattern)
										If TabItemSel.Current.IsSelected Then
											Dim ucWorkOrderAutomationCollection As System.Windows.Automation.AutomationElementCollection = TabControlAE.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
											For Each ucWorkOrderAutomationElement As AutomationElement In ucWorkOrderAutomationCollection
												If ucWorkOrderAutomationElement.Current.ClassName IsNot Nothing Then
													If ucWorkOrderAutomationElement.Current.ClassName = "ucWorkOrder" Then
														Dim ExpanderCollection As System.Windows.Automation.AutomationElementCollection = ucWorkOrderAutomationElement.FindAll(System.Windows.Automation.TreeScope.Children, New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
														For Each ExpanderCollectionElement As AutomationElement In ExpanderCollection
															If ExpanderCollectionElement.Current.ClassName IsNot Nothing Then
																If ExpanderCollectionElement.Current.ClassName = "Expander" Then
																	If ExpanderCollectionElement.Current.Name IsNot Nothing Then
																		If ExpanderCollectionElement.Current.Name.StartsWith("Estimate Items") Then
																			Dim OrderNumber As String = ExpanderCollectionElement.Current.Name
																			Dim SearchStr As String = "#: "
																			Dim iSearch As Integer = OrderNumber.IndexOf(SearchStr)
																			If iSearch > 0 Then
																				OrderNumber = OrderNumber.Substring(iSearch + SearchStr.Length)
																				iSearch = OrderNumber.IndexOf(" ")
																				If iSearch > 0 Then
																					OrderNumber = OrderNumber.Substring(0, iSearch)
																					If IsNumeric(OrderNumber) Then
																						OrderNumber = _DatabaseConnection.Scalar(String.Format("SELECT TOP 1 PK_ID FROM wo_main WHERE EST_num = '{0}'", OrderNumber))
																					End If
																					Output = GetWorkOrder(New WorkOrderItem(OrderNumber))
																				End If
																			End If
																		End If
																	End If
																End If
															End If
														Next
													End If
												End If
											Next
										End If
									End If
								End If
							Next
						End If
					End If
				Next
			End If
		End If

		Return Output
	End Function

	Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
		Dim Output As WorkOrderItem = Nothing

		Dim QueryStr As String = String.Empty
		QueryStr &= "SELECT	wo.PK_ID as OrderID, "
		QueryStr &= "		CASE WHEN wo.[Status] = '9999' THEN CAST(wo.InvoiceNum AS nvarchar(50)) ELSE wo.EST_Num END as OrderNumber, "
		QueryStr &= "		cus.ID AS CustomerID, "
		QueryStr &= "		veh.ID AS VehicleID, "
		QueryStr &= "		isNull(CASE WHEN cus.Cust_FName + ' ' + cus.Cust_LName <> cus.Name then cus.Name ELSE '' END, '') AS Company, "
		QueryStr &= "		isNull(cus.Cust_FName, '') AS FirstName, "
		QueryStr &= "		isNull(cus.Cust_LName, '') AS LastName, "
		QueryStr &= "		isNull(CONVERT(nvarchar(4), veh.Veh_Year), '') AS VehicleYear, "
		QueryStr &= "		isNull(veh.Make, '') AS VehicleMake, "
		QueryStr &= "		isNull(veh.Model, '') AS VehicleModel, "
		QueryStr &= "		wo.rec_date AS OrderDate, "
		QueryStr &= " 	  ISNULL(wo.veh_milesIn, 0) AS OdometerIn, "
		QueryStr &= " 	  ISNULL(wo.veh_Miles, 0) AS OdometerOut, "
		QueryStr &= "		isNull(wo.CUR_TOTAL, 0) AS OrderTotal, "
		QueryStr &= "		CASE WHEN STATUS = '9999' THEN 'Invoice'  ELSE 'Estimate'  END AS OrderType  "
		QueryStr &= "FROM wo_main wo "
		QueryStr &= "		INNER JOIN Customer_Table cus "
		QueryStr &= "		ON wo.CUST_ID = cus.Cust_ID "
		QueryStr &= "		INNER JOIN Vehicle veh "
		QueryStr &= "		ON wo.Vehicle_ID = veh.Vehicle_ID "
		QueryStr &= "WHERE "
		QueryStr &= "		  cus.Cust_ID <> '-99999' "
		QueryStr &= "		and wo.PK_ID = '{0}' "
		QueryStr &= "ORDER BY wo.ID DESC "
		QueryStr = String.Format(QueryStr, Replace(WorkOrder.WorkOrderID, "'", "''"))
		Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(QueryStr)
		If ResultsTable.Rows.Count = 1 Then
			Dim Row As DataRow = ResultsTable.Rows(0)
			Output = New WorkOrderItem
			Output.WorkOrderID = Row("OrderID")
			Output.WorkOrderNumber = Row("OrderNumber")
			Output.OdometerIn = Row("OdometerIn")
			Output.OdometerOut = Row("OdometerOut")
			Output.OrderDate = Row("OrderDate")
			Select Case Row("OrderType")
				Case "Estimate" : Output.WorkOrderType = WorkOrderItem.OrderType.Estimate
				Case "Repair Order" : Output.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
				Case "Invoice" : Output.WorkOrderType = WorkOrderItem.OrderType.Invoice
			End Select

			'Get Customer Details
			If Not String.IsNullOrEmpty(Row("CustomerID")) AndAlso Row("CustomerID") <> "0" Then
				Dim NewCustomer As New CustomerItem
				NewCustomer.CustomerID = Row("CustomerID")
				NewCustomer.Company = Row("Company")
				NewCustomer.FirstName = Row("FirstName")
				NewCustomer.LastName = Row("LastName")
				Output.Customer = NewCustomer
			End If

			'Get Vehicle Details
			If Not String.IsNullOrEmpty(Row("VehicleID")) AndAlso Row("VehicleID") <> "0" Then
				Dim NewVehicle As New VehicleItem
				NewVehicle.VehicleID = Row("VehicleID")
				NewVehicle.Year = Row("VehicleYear")
				NewVehicle.Make = Row("VehicleMake")
				NewVehicle.Model = Row("VehicleModel")
				Output.Vehicle = NewVehicle
			End If
		End If

		Return Output

	End Function

	Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
		Dim Output As New List(Of CustomerItem)
		PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
		If PhoneNumber.PhoneNumber.Length = 10 Then
			Dim QueryStr As String = String.Empty
			QueryStr &= "SELECT   ID AS CustomerID "
			QueryStr &= "FROM Customer_Table "
			QueryStr &= "WHERE HOME_PHONE = '{0}' "
			QueryStr &= "	OR WORK_PHONE = '{0}' "
			QueryStr &= "	OR OTHE_PHONE = '{0}' "
			QueryStr &= "	OR MOBI_PHONE = '{0}' "
			QueryStr &= "	OR BEEP_PHONE = '{0}' "
			QueryStr &= "	OR FAX_PHONE = '{0}' "

			Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(QueryStr, Extensions.toParam(PhoneNumber.PhoneNumber)))
			For Each Row As DataRow In ResultsTable.Rows
				Output.Add(GetCustomer(New CustomerItem(Row("CustomerID"))))
				If LimitToFirstFound = True Then
					Exit For
				End If
			Next
		End If
		Return Output
	End Function

	Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
		Dim Output As CustomerItem = Nothing
		If Vehicle IsNot Nothing Then
			Dim QueryStr As String = String.Empty
			QueryStr &= "SELECT CUSTOMER_TABLE.ID AS CustomerID "
			QueryStr &= "FROM Vehicle INNER JOIN CUSTOMER_TABLE ON Vehicle.CUSTOMER_ID = CUSTOMER_TABLE.CUST_ID "
			QueryStr &= "WHERE Vehicle.ID = '{0}' "
			QueryStr = String.Format(QueryStr, Replace(Vehicle.VehicleID, "'", "''"))
			Dim CustomerID As String = _DatabaseConnection.Scalar(QueryStr)
			If CustomerID IsNot Nothing AndAlso CustomerID <> String.Empty Then
				Output = GetCustomer(New CustomerItem(CustomerID))
			End If
		End If
		Return Output
	End Function

	Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
		Dim Output As New List(Of TextMessageItem)
		For Each Row As DataRow In Results.Rows
			Dim NewMsg As New TextMessageItem
			NewMsg.Direction = TextMessageItem.DirectionFromString(CStr(Row("direction")))
			NewMsg.Phone = Row("phonenum")
			NewMsg.Message = Row("textmessage")
			NewMsg.TimeSent = Row("TimeSent")
			NewMsg.Customer = New CustomerItem(If(IsDBNull(Row("CustID")), "", Row("CustID").ToString))
			NewMsg.MessageGuid = If(IsDBNull(Row("msgGuid")), "", Row("msgGuid").ToString)
			NewMsg.ContactName = If(IsDBNull(Row("CustName")), "", Row("CustName").ToString)
			NewMsg.MediaUrl = If(IsDBNull(Row("MediaUrl")), "", Row("MediaUrl").ToString)
			Output.Add(NewMsg)
		Next

		Return Output
	End Function

	Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
		Dim QueryStr As String = "SELECT DISTINCT TOP {0}  *  from BOT_Text_Transaction ORDER BY TimeSent DESC"
		QueryStr = String.Format(QueryStr, NumberOfMessages.ToString)

		Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(QueryStr))
	End Function

	Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
		Dim QueryStr As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
		QueryStr = String.Format(QueryStr, Replace(Customer.CustomerID, "'", "''"))

		Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(QueryStr))
	End Function

	Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
		Dim QueryStr As String = "SELECT DISTINCT  *  from BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
		QueryStr = String.Format(QueryStr, Replace(PhoneNumber.PhoneNumber, "'", "''"))

		Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(QueryStr))
	End Function

End Class
