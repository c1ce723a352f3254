Imports Newtonsoft
Imports System.Threading
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Automation


Partial Public Class ShopManagementMitchellSE
	Inherits ShopManagement

	Public Overrides Sub UpdateBotDbVersion(Version As Integer)
		_DatabaseConnection.Execute("UPDATE SM.BOT_DbVersion SET VersionNumber = " & Version)
	End Sub

	Public Overrides Function GetBotDbVersion() As Integer
		Return _DatabaseConnection.Scalar("SELECT TOP 1 VersionNumber FROM SM.BOT_DbVersion")
	End Function

	Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)
		Dim Lst As New List(Of CustomerItem)
		Dim SQL As String = " DECLARE @SearchText nvarchar(255)"
		SQL += " SET @SearchText = '{0}%'"
		SQL += " SELECT        SM.Customers.CustId AS CustomerID, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
		SQL += " 				ISNULL(SM.Customers.EmailAddress, '') AS Email, ISNULL(SM.Addresses.Company, '') As Company, "
		SQL += " 				ISNULL(SM.Addresses.Address, '') AS Address, ISNULL(SM.Addresses.City, '') AS City, ISNULL(SM.Addresses.State, '') AS State, "
		SQL += "                          ISNULL(SM.Addresses.ZipCode, '') As Zip,COALESCE(Customers.Remarks, '') AS CustomerNote, COALESCE(Customers.SpouseName, '') AS SpouseName"
		SQL += " FROM            SM.Addresses INNER JOIN"
		SQL += "                          SM.CustomerAddresses ON SM.Addresses.AddressId = SM.CustomerAddresses.AddressId RIGHT OUTER JOIN"
		SQL += "                          SM.Customers ON SM.CustomerAddresses.CustID = SM.Customers.CustId"
		SQL += " WHERE        (Customers.IsDeleted = 0) AND (ISNULL(Addresses.AddressTypeId, 1) = 1)"
		SQL += " 						 AND (Customers.LastName + ', ' + Customers.FirstName LIKE @Searchtext OR Addresses.Company LIKE @Searchtext)"

		Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(SearchText)))
		For Each Row As DataRow In Results.Rows
			Dim Customer As New CustomerItem
			Customer.CustomerID = Row("CustomerID")
			Customer.Company = Row("Company")
			Customer.FirstName = Row("FirstName")
			Customer.LastName = Row("LastName")
			Customer.Address = Row("Address")
			Customer.City = Row("City")
			Customer.State = Row("State")
			Customer.Zip = Row("Zip")
			Customer.Email = Row("Email")
			Customer.Note = Row("CustomerNote")
			Customer.SpouseName = Row("SpouseName")
			Lst.Add(Customer)
		Next

		Return Lst
	End Function

	Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
		Dim RetVal As CustomerItem = Nothing

		If IsNumeric(Customer.CustomerID) Then
			Dim SQL As String = String.Empty
			SQL += " SELECT        SM.Customers.CustId, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
			SQL += " 				ISNULL(SM.Customers.EmailAddress, '') AS Email, ISNULL(SM.Addresses.Company, '') As Company, "
			SQL += " 				ISNULL(SM.Addresses.Address, '') AS Address, ISNULL(SM.Addresses.City, '') AS City, ISNULL(SM.Addresses.State, '') AS State, "
			SQL += "                          ISNULL(SM.Addresses.ZipCode, '') As Zip,COALESCE(Customers.Remarks, '') AS CustomerNote, COALESCE(Customers.SpouseName, '') AS SpouseName"
			SQL += " FROM            SM.Addresses INNER JOIN"
			SQL += "                          SM.CustomerAddresses ON SM.Addresses.AddressId = SM.CustomerAddresses.AddressId RIGHT OUTER JOIN"
			SQL += "                          SM.Customers ON SM.CustomerAddresses.CustID = SM.Customers.CustId"
			SQL += " WHERE ISNULL(Addresses.AddressTypeId, 1) = 1 AND Customers.CustID = {0}"
			SQL = String.Format(SQL, Customer.CustomerID)
			Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

			If Results.Rows.Count = 1 Then
				Dim Row As DataRow = Results.Rows(0)
				RetVal = New CustomerItem
				RetVal.CustomerID = Customer.CustomerID
				RetVal.Company = Row("Company")
				RetVal.FirstName = Row("FirstName")
				RetVal.LastName = Row("LastName")
				RetVal.Address = Row("Address")
				RetVal.City = Row("City")
				RetVal.State = Row("State")
				RetVal.Zip = Row("Zip")
				RetVal.Email = Row("Email")
				RetVal.Note = Row("CustomerNote")
				RetVal.SpouseName = Row("SpouseName")
			End If
		End If

		Return RetVal
	End Function


	Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
		Dim RetVal As WorkOrderItem = Nothing

		DebugHelper.WriteLog("Begin Get Work Order")
		Dim Mitchell1WindowHandle As IntPtr = Win32Helper.FindWindowByCaption(IntPtr.Zero, "Mitchell 1 TeamWorks SE")
		If Mitchell1WindowHandle = IntPtr.Zero Then Mitchell1WindowHandle = Win32Helper.FindWindowByCaption(IntPtr.Zero, "ShopKey Professional SE")

		Dim OldHistoryWindow As IntPtr = Win32Helper.FindWindow(Nothing, "History Detail")
		Dim OldBatchPayWindow As IntPtr = Win32Helper.FindWindow(Nothing, "Batch Payments")

		If Mitchell1WindowHandle = IntPtr.Zero Then
			Try
				Dim LProcessList As List(Of Process) = Process.GetProcesses.ToList
				For Each ProcessItem As Process In LProcessList
					If ProcessItem.ProcessName.ToLower.Contains("shopstream") Then
						DebugHelper.WriteLog("Window Handle Found via running processes... " & ProcessItem.MainWindowHandle.ToString)
						Mitchell1WindowHandle = ProcessItem.MainWindowHandle
						Exit For
					End If
				Next
			Catch ex As Exception

			End Try
		End If

		Dim WindowClassName As String = "windowsforms10.window.8.app.0."
		Dim LabelClassName As String = "windowsforms10.static.app.0."
		Dim EditClassName As String = "windowsforms10.edit.app.0."

		If Mitchell1WindowHandle <> IntPtr.Zero Then
			Dim OrderFromScreen As String = String.Empty
			Dim IsEstimate As Boolean = False
			Dim IsOldHistoryScreen As Boolean = False
			If OldHistoryWindow <> IntPtr.Zero Then
				IsOldHistoryScreen = True
				Dim hWndLabel As IntPtr = Win32Helper.FindWindowEx(OldHistoryWindow, 0, "Static", Nothing)
				If (hWndLabel = IntPtr.Zero) Then
					Dim ClassName As String = Win32Helper.GetClassName(OldHistoryWindow).ToLower
					If (ClassName.Contains(WindowClassName) = True) Then
						Dim Postfix As String = ClassName.Replace(WindowClassName, String.Empty)
						WindowClassName += Postfix
						LabelClassName += Postfix

						OldHistoryWindow = Win32Helper.FindWindowEx(OldHistoryWindow, 0, WindowClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, 0, LabelClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, hWndLabel, LabelClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, hWndLabel, LabelClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, hWndLabel, LabelClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, hWndLabel, LabelClassName, Nothing)
						hWndLabel = Win32Helper.FindWindowEx(OldHistoryWindow, hWndLabel, LabelClassName, Nothing)
					End If
				End If
				OrderFromScreen = Win32Helper.GetTextFromHandle(hWndLabel)
			ElseIf OldBatchPayWindow <> IntPtr.Zero Then
				DebugHelper.WriteLog("Batch Payment Screen Found")
				Dim MainWindow As Windows.Automation.AutomationElement = Windows.Automation.AutomationElement.FromHandle(OldBatchPayWindow)
				Dim OrderTextBoxElement As Windows.Automation.AutomationElementCollection = MainWindow.FindAll(Windows.Automation.TreeScope.Children,
						New Windows.Automation.PropertyCondition(AutomationElement.IsEnabledProperty, True))

				DebugHelper.WriteLog("Batch Handle Count: " & OrderTextBoxElement.Count)
				If OrderTextBoxElement.Count > 0 Then
					' should be CustomerID
					Dim WorkOrderFoundFromLookup As Boolean = False
					Dim WorkOrderFromScreen As New WorkOrderItem()
					Try
						For Each ATI As AutomationElement In OrderTextBoxElement
							Select Case ATI.Current.AutomationId
								Case "textBoxIDC_CUST_NUM"
									Dim CustIDFromScreen As String = Win32Helper.GetTextFromHandle(ATI.Current.NativeWindowHandle)
									If IsNumeric(CustIDFromScreen) = True Then
										WorkOrderFoundFromLookup = True
										WorkOrderFromScreen.Customer = GetCustomer(New CustomerItem(CustIDFromScreen))
									Else
										Return Nothing
									End If
								Case "textBoxIDC_PAYMENTAMT"
									Dim BalDueString As String = Win32Helper.GetTextFromHandle(ATI.Current.NativeWindowHandle)
									If IsNumeric(BalDueString) = True Then
										WorkOrderFromScreen.BalanceDue = BalDueString
										WorkOrderFromScreen.OrderTotal = BalDueString
									End If
							End Select
						Next
					Catch ex As Exception
						DebugHelper.WriteLog("Batch Payment lookup failed: " & ex.Message)
						WorkOrderFoundFromLookup = False
						WorkOrderFromScreen = New WorkOrderItem()
					End Try

					If WorkOrderFoundFromLookup = False Then
						Dim BatchPayClassName As String = Win32Helper.GetClassName(OldBatchPayWindow).ToLower
						If (BatchPayClassName.Contains(WindowClassName) = True) Then
							Dim Postfix As String = BatchPayClassName.Replace(WindowClassName, String.Empty)
							WindowClassName += Postfix
							EditClassName += Postfix

							Dim hWndTextBox As IntPtr = Win32Helper.FindWindowEx(OldBatchPayWindow, 0, EditClassName, Nothing)

							DebugHelper.WriteLog(hWndTextBox)
							Dim PossibleCustID As String = Win32Helper.GetTextFromHandle(hWndTextBox)
							DebugHelper.WriteLog("CustID:" & PossibleCustID)
							If IsNumeric(PossibleCustID) = True Then
								WorkOrderFoundFromLookup = True
								WorkOrderFromScreen.Customer = GetCustomer(New CustomerItem(PossibleCustID))
								hWndTextBox = Win32Helper.FindWindowEx(OldBatchPayWindow, hWndTextBox, EditClassName, Nothing)
								hWndTextBox = Win32Helper.FindWindowEx(OldBatchPayWindow, hWndTextBox, EditClassName, Nothing)
								hWndTextBox = Win32Helper.FindWindowEx(OldBatchPayWindow, hWndTextBox, EditClassName, Nothing)
								hWndTextBox = Win32Helper.FindWindowEx(OldBatchPayWindow, hWndTextBox, EditClassName, Nothing)
								Dim BalanceDueText As String = Win32Helper.GetTextFromHandle(hWndTextBox)
								If IsNumeric(BalanceDueText) = True Then
									WorkOrderFromScreen.BalanceDue = BalanceDueText
									WorkOrderFromScreen.OrderTotal = BalanceDueText
								End If
							End If

						End If
					End If

					If WorkOrderFoundFromLookup = False Then WorkOrderFromScreen = Nothing
					Return WorkOrderFromScreen
				End If

			Else

#Region "Get Order Number"
				Dim hWnd As IntPtr	' Main Panel Handle
				Dim LabelwHandle As IntPtr	' Work Order Label
				Dim epHandle As IntPtr	' Estimate Panel Handle
				Dim ClassName As String = Win32Helper.GetClassName(Mitchell1WindowHandle).ToLower
				DebugHelper.WriteLog("Window Class Name:" & ClassName)
				DebugHelper.WriteLog(Win32Helper.GetLastError())
				If (ClassName.Contains(WindowClassName) = True) Then
					Dim Postfix As String = ClassName.Replace(WindowClassName, String.Empty)
					WindowClassName += Postfix
					LabelClassName += Postfix

					hWnd = Mitchell1WindowHandle
					hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
					hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
					hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
					hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
					hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)

					Dim hWndGroups As IntPtr = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
					hWndGroups = Win32Helper.FindWindowEx(hWnd, hWndGroups, WindowClassName, Nothing)
					hWndGroups = Win32Helper.FindWindowEx(hWnd, hWndGroups, WindowClassName, Nothing)

					hWndGroups = Win32Helper.FindWindowEx(hWndGroups, 0, WindowClassName, Nothing)

					epHandle = Win32Helper.FindWindowEx(hWndGroups, 0, LabelClassName, Nothing)
					LabelwHandle = Win32Helper.FindWindowEx(hWndGroups, epHandle, LabelClassName, Nothing)

					IsEstimate = Win32Helper.FindWindowEx(hWndGroups, 0, LabelClassName, "Estimate # ") <> IntPtr.Zero
				End If

				If LabelwHandle = IntPtr.Zero Then
					Dim Win As Windows.Automation.AutomationElement = Nothing
					Try
						Win = Windows.Automation.AutomationElement.FromHandle(Mitchell1WindowHandle)
					Catch ex As Exception
					End Try
					If Win IsNot Nothing Then
						Dim className_ As String = Win.Current.ClassName
						Dim InternalHandle As IntPtr = Win.Current.NativeWindowHandle

						InternalHandle = Win32Helper.FindWindowEx(InternalHandle, 0, className_, Nothing)
						InternalHandle = Win32Helper.FindWindowEx(InternalHandle, 0, className_, Nothing)
						InternalHandle = Win32Helper.FindWindowEx(InternalHandle, 0, className_, Nothing)
						InternalHandle = Win32Helper.FindWindowEx(InternalHandle, 0, className_, Nothing)

						Dim hWndMainForm As IntPtr = Win32Helper.FindWindowEx(InternalHandle, 0, "AfxFrameOrView90", Nothing)
						Dim PresumedDiagWindow As IntPtr = Win32Helper.FindWindowEx(hWndMainForm, 0, "#32770", Nothing)
						PresumedDiagWindow = Win32Helper.FindWindowEx(hWndMainForm, PresumedDiagWindow, "#32770", Nothing)

						LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Edit", Nothing)

						If LabelwHandle = 0 Then
							LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Static", Nothing)
							LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, LabelwHandle, "Static", Nothing)
						End If

						IsEstimate = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Static", "Estimate # ") <> IntPtr.Zero
					End If
				End If


				OrderFromScreen = Win32Helper.GetTextFromHandle(LabelwHandle)
#End Region

			End If

#Region "OrderFromScreen"
			DebugHelper.WriteLog("Screen Scraped Order #: " & OrderFromScreen)
			OrderFromScreen = Utilities.RemoveNonNumeric(OrderFromScreen)
			If OrderFromScreen <> String.Empty AndAlso IsNumeric(OrderFromScreen) = True Then
				If (IsEstimate = False Or IsOldHistoryScreen = True) Then
					Dim SQL As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderFromScreen
					OrderFromScreen = _DatabaseConnection.Scalar(SQL)
				End If
				If IsNumeric(OrderFromScreen) Then
					RetVal = GetWorkOrder(New WorkOrderItem(OrderFromScreen))
					If IsEstimate = True AndAlso RetVal Is Nothing Then
						' Estimate failure... try it this way.
						Dim SQL As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderFromScreen
						OrderFromScreen = _DatabaseConnection.Scalar(SQL)
						If IsNumeric(OrderFromScreen) Then
							RetVal = GetWorkOrder(New WorkOrderItem(OrderFromScreen))
						End If
					End If
				End If
			Else

				Dim SQL As String = "  SELECT RepairOrderId FROM SM.Lock WHERE ComputerName = '{0}' AND RepairOrderId IS NOT NULL "
				SQL = String.Format(SQL, My.Computer.Name.Replace("'", "''"))
				Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
				If Results.Rows.Count = 1 Then
					RetVal = GetWorkOrder(New WorkOrderItem(Results.Rows(0)("RepairOrderID")))
				End If
			End If
#End Region
		Else
			DebugHelper.WriteLog("Window Handle Not Found!")
		End If
		Return RetVal
	End Function
	Private Function GetWorkOrderFromScreenOld() As WorkOrderItem
		Dim RetVal As WorkOrderItem = Nothing

		Dim hWnd As IntPtr	' Main Panel Handle
		Dim hWndGroups As IntPtr	' Group Handle
		Dim LabelwHandle As IntPtr	' Work Order Label
		Dim epHandle As IntPtr	' Estimate Panel Handle
		Dim hWndMainForm As IntPtr
		Dim PresumedDiagWindow As IntPtr
		Dim IsOldScreen As Boolean = True
		Dim OrderFromScreen As String
		Dim OldHistoryWindow As IntPtr = Win32Helper.FindWindow(Nothing, "History Detail")
		If OldHistoryWindow <> IntPtr.Zero Then
			LabelwHandle = Win32Helper.FindWindowEx(OldHistoryWindow, 0, "Static", Nothing)
		End If

		If LabelwHandle = IntPtr.Zero Then
			IsOldScreen = False
			hWnd = Win32Helper.FindWindow(Nothing, "DemoForm")
			If hWnd <> 0 Then
				hWnd = Win32Helper.FindWindowEx(0, hWnd, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
			Else
				hWnd = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.34f5582", Nothing)
			End If
			hWnd = Win32Helper.FindWindowEx(hWnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
			hWnd = Win32Helper.FindWindowEx(hWnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
			hWnd = Win32Helper.FindWindowEx(hWnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
			hWnd = Win32Helper.FindWindowEx(hWnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)

			If hWnd = 0 Then
				hWnd = Win32Helper.FindWindow(Nothing, "Mitchell 1 TeamWorks SE")
				If hWnd = 0 Then
					hWnd = Win32Helper.FindWindow(Nothing, "ShopKey Professional SE")
				End If
				Dim sbClassName As New System.Text.StringBuilder("", 256)
				Win32Helper.GetClassName(hWnd, sbClassName, 256)
				Dim WindowClassName As String = sbClassName.ToString
				hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
				hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
				hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
				hWnd = Win32Helper.FindWindowEx(hWnd, 0, WindowClassName, Nothing)
			End If

			hWndMainForm = Win32Helper.FindWindowEx(hWnd, 0, "AfxFrameOrView90", Nothing)
			PresumedDiagWindow = Win32Helper.FindWindowEx(hWndMainForm, 0, "#32770", Nothing)
			PresumedDiagWindow = Win32Helper.FindWindowEx(hWndMainForm, PresumedDiagWindow, "#32770", Nothing)

			LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Edit", Nothing)

			If LabelwHandle = 0 Then
				LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Static", Nothing)
				LabelwHandle = Win32Helper.FindWindowEx(PresumedDiagWindow, LabelwHandle, "Static", Nothing)
			End If

		End If

		OrderFromScreen = Win32Helper.GetTextFromHandle(LabelwHandle)
		OrderFromScreen = Utilities.RemoveNonNumeric(OrderFromScreen)
		If OrderFromScreen <> String.Empty AndAlso IsNumeric(OrderFromScreen) = True Then
			Dim IsEstimate As Boolean = Win32Helper.FindWindowEx(PresumedDiagWindow, 0, "Static", "Estimate # ") <> 0
			If IsEstimate = False Or IsOldScreen = True Then
				Dim SQL As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderFromScreen
				OrderFromScreen = _DatabaseConnection.Scalar(SQL)
			End If
			If IsNumeric(OrderFromScreen) Then
				RetVal = GetWorkOrder(New WorkOrderItem(OrderFromScreen))
				If IsEstimate = True AndAlso RetVal Is Nothing Then
					' Estimate failure... try it this way.
					Dim SQL As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderFromScreen
					OrderFromScreen = _DatabaseConnection.Scalar(SQL)
					If IsNumeric(OrderFromScreen) Then
						RetVal = GetWorkOrder(New WorkOrderItem(OrderFromScreen))
					End If
				End If
			End If
		Else

			Dim SQL As String = "  SELECT RepairOrderId FROM SM.Lock WHERE ComputerName = '{0}' AND RepairOrderId IS NOT NULL "
			SQL = String.Format(SQL, My.Computer.Name.Replace("'", "''"))
			Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
			If Results.Rows.Count = 1 Then
				RetVal = GetWorkOrder(New WorkOrderItem(Results.Rows(0)("RepairOrderID")))
			End If
		End If

		Return RetVal
	End Function

	Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
		Dim Lst As New List(Of CustomerItem)
		PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
		If PhoneNumber.PhoneNumber.Length = 10 Then
			Dim SQL As String = String.Empty
			SQL += " SELECT          SM.Customers.CustId"
			SQL += " FROM            SM.PhoneNum INNER JOIN"
			SQL += "                          SM.CustomerPhones INNER JOIN"
			SQL += "                          SM.Customers ON SM.CustomerPhones.CustId = SM.Customers.CustId ON SM.PhoneNum.PhoneId = SM.CustomerPhones.PhoneId"
			SQL += " WHERE        (SM.Customers.IsDeleted <> 1) AND (REPLACE(REPLACE(REPLACE(REPLACE(SM.PhoneNum.PhoneNum, '-', ''), '(', ''), ')', ''), ' ', '') = '{0}')"
			SQL = String.Format(SQL, PhoneNumber.PhoneNumber)
			Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Extensions.toParam(PhoneNumber.PhoneNumber)))
			For Each Row As DataRow In Results.Rows
				Lst.Add(GetCustomer(New CustomerItem(Row("CustId"))))
				If LimitToFirstFound = True Then Exit For
			Next
		End If

		Return Lst
	End Function

	Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
		Dim RetVal As CustomerItem = Nothing
		If Vehicle IsNot Nothing Then
			Dim SQL As String = String.Empty
			SQL += " SELECT        TOP (1) SM.Customers.CustID AS CustomerID"
			SQL += " FROM            SM.Customers INNER JOIN"
			SQL += "                          SM.Vehicle ON SM.Customers.CustId = SM.Vehicle.CustId"
			SQL += " WHERE Vehicle.VehicleID = {0}"
			SQL = String.Format(SQL, Vehicle.VehicleID)
			Dim CustID As String = _DatabaseConnection.Scalar(SQL)
			If CustID IsNot Nothing AndAlso IsNumeric(CustID) = True Then
				RetVal = GetCustomer(New CustomerItem(CustID))
			End If
		End If

		Return RetVal
	End Function

	Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
		Dim Lst As New List(Of TextMessageItem)
		For Each Row As DataRow In Results.Rows
			Dim TextMessage As New TextMessageItem
			TextMessage.Direction = TextMessageItem.DirectionFromString(Row("direction"))
			TextMessage.Phone = Row("phonenum")
			TextMessage.Message = Row("textmessage")
			TextMessage.TimeSent = Row("TimeSent")
			TextMessage.Customer = New CustomerItem(If(IsDBNull(Row("CustID")), "", Row("CustID").ToString))
			TextMessage.MessageGuid = If(IsDBNull(Row("msgGuid")), "", Row("msgGuid").ToString)
			TextMessage.ContactName = If(IsDBNull(Row("CustName")), "", Row("CustName").ToString)
			TextMessage.MediaUrl = If(IsDBNull(Row("MediaUrl")), "", Row("MediaUrl").ToString)
			Lst.Add(TextMessage)
		Next
		Return Lst
	End Function

	Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
		Dim Query As String = "SELECT DISTINCT TOP {0}  *  from SM.BOT_Text_Transaction ORDER BY TimeSent DESC"
		Query = String.Format(Query, NumberOfMessages.ToString)
		Dim results As DataTable = _DatabaseConnection.FillDataTable(Query)

		Return ParseTextMessageDataTable(results)
	End Function

	Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
		Dim Query As String = "SELECT DISTINCT  *  from SM.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
		Query = String.Format(Query, Replace(Customer.CustomerID, "'", "''"))
		Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
		Return ParseTextMessageDataTable(Results)
	End Function

	Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
		Dim Query As String = "SELECT DISTINCT  *  from SM.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
		Query = String.Format(Query, Replace(PhoneNumber.PhoneNumber, "'", "''"))
		Dim results As DataTable = _DatabaseConnection.FillDataTable(Query)

		Return ParseTextMessageDataTable(results)
	End Function


End Class
