Imports System.Text
Imports System.Xml.XPath
Imports System.Windows


Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE SM.BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Function GetBotDbVersion() As Integer
        Dim Sql As String
        Sql = "SELECT TOP 1 VersionNumber FROM SM.BOT_DbVersion"
        Return _DatabaseConnection.Scalar(Sql)
    End Function

    Public Overrides Function GetCustomers(SearchText As String) As List(Of CustomerItem)

        Dim ReturnCustomers As New List(Of CustomerItem)

        Dim Sql As String
        Sql = " DECLARE @SearchText nvarchar(255)"
        Sql = Sql & " SET @SearchText = '{0}%'"
        Sql = Sql & " SELECT        SM.Customers.CustId AS CustomerID, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
        Sql = Sql & " 				ISNULL(SM.Customers.EmailAddress, '') AS Email, ISNULL(SM.Addresses.Company, '') As Company, "
        Sql = Sql & " 				ISNULL(SM.Addresses.Address, '') AS Address, ISNULL(SM.Addresses.City, '') AS City, ISNULL(SM.Addresses.State, '') AS State, "
        Sql = Sql & "                          ISNULL(SM.Addresses.ZipCode, '') As Zip,COALESCE(Customers.Remarks, '') AS CustomerNote, COALESCE(Customers.SpouseName, '') AS SpouseName"
        Sql = Sql & " FROM            SM.Addresses INNER JOIN"
        Sql = Sql & "                          SM.CustomerAddresses ON SM.Addresses.AddressId = SM.CustomerAddresses.AddressId RIGHT OUTER JOIN"
        Sql = Sql & "                          SM.Customers ON SM.CustomerAddresses.CustID = SM.Customers.CustId"
        Sql = Sql & " WHERE        (Customers.IsDeleted = 0) AND (ISNULL(Addresses.AddressTypeId, 1) = 1)"
        Sql = Sql & " 						 AND (Customers.LastName + ', ' + Customers.FirstName LIKE @Searchtext OR Addresses.Company LIKE @Searchtext)"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, Utilities.Parameter(SearchText)))
        For Each DBR As DataRow In Results.Rows
            Dim CI As New CustomerItem
            CI.CustomerID = DBR("CustomerID")
            CI.Company = DBR("Company")
            CI.FirstName = DBR("FirstName")
            CI.LastName = DBR("LastName")
            CI.Address = DBR("Address")
            CI.City = DBR("City")
            CI.State = DBR("State")
            CI.Zip = DBR("Zip")
            CI.Email = DBR("Email")
            CI.Note = DBR("CustomerNote")
            CI.SpouseName = DBR("SpouseName")
            ReturnCustomers.Add(CI)
        Next

        Return ReturnCustomers
    End Function

    Public Overrides Function GetCustomer(Customer As CustomerItem) As CustomerItem
        Dim RC As CustomerItem = Nothing
        If IsNumeric(Customer.CustomerID) Then

            Dim Sql As String = "
                             SELECT        SM.Customers.CustId, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, 
             				                ISNULL(SM.Customers.EmailAddress, '') AS Email, ISNULL(SM.Addresses.Company, '') As Company, 
             				                ISNULL(SM.Addresses.Address, '') AS Address, ISNULL(SM.Addresses.City, '') AS City, ISNULL(SM.Addresses.State, '') AS State, 
                                                      ISNULL(SM.Addresses.ZipCode, '') As Zip,COALESCE(Customers.Remarks, '') AS CustomerNote, COALESCE(Customers.SpouseName, '') AS SpouseName
                             FROM            SM.Customers LEFT OUTER JOIN
							                 SM.CustomerAddresses ON SM.Customers.CustId = SM.CustomerAddresses.CustID LEFT OUTER JOIN
							                 SM.Addresses ON CustomerAddresses.AddressId = Addresses.AddressId AND AddressTypeId = 1
			                 WHERE Customers.CustID = {0}

                "
            Sql = String.Format(Sql, Customer.CustomerID)
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)

            If Results.Rows.Count = 1 Then
                Dim DBR As DataRow = Results.Rows(0)
                RC = New CustomerItem
                RC.CustomerID = Customer.CustomerID
                RC.Company = DBR("Company")
                RC.FirstName = DBR("FirstName")
                RC.LastName = DBR("LastName")
                RC.Address = DBR("Address")
                RC.City = DBR("City")
                RC.State = DBR("State")
                RC.Zip = DBR("Zip")
                RC.Email = DBR("Email")
                RC.Note = DBR("CustomerNote")
                RC.SpouseName = DBR("SpouseName")
            End If
        End If
        Return RC
    End Function

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        DebugHelper.WriteLog("Begin Get Work Order")
        Dim RC As WorkOrderItem = Nothing

        Dim h As IntPtr = Win32Helper.FindWindowByCaption(IntPtr.Zero, "Mitchell 1 TeamWorks SE")
        If h = IntPtr.Zero Then
            h = Win32Helper.FindWindowByCaption(IntPtr.Zero, "ShopKey Professional SE")
        End If


        Dim HesHandle As IntPtr = Win32Helper.FindWindow(Nothing, "History Detail")
        Dim batchPaymentHandle As IntPtr = Win32Helper.FindWindow(Nothing, "Batch Payments")
        If h = IntPtr.Zero Then

            'Try To find handle via running processes
            Try
                Dim AllProcesses As List(Of System.Diagnostics.Process) = System.Diagnostics.Process.GetProcesses().ToList()
                For Each P As System.Diagnostics.Process In AllProcesses
                    If P.ProcessName.ToLower.Contains("shopstream") Then
                        DebugHelper.WriteLog("Window Handle Found via running processes... " & P.MainWindowHandle.ToString)
                        h = P.MainWindowHandle
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        Dim WindowClassName As String = "windowsforms10.window.8.app.0."
        Dim LabelClassName As String = "windowsforms10.static.app.0."
        Dim EditClassName As String = "windowsforms10.edit.app.0."

        If Not h = IntPtr.Zero Then
            Dim OrderNumber As String = String.Empty
            Dim IsEstimate As Boolean = False
            Dim HesScreen As Boolean = False
            If HesHandle <> IntPtr.Zero Then
                HesScreen = True
                Dim OrderNumHandle As IntPtr = Win32Helper.FindWindowEx(HesHandle, 0, "Static", Nothing)
                Dim HandleText As String
                If OrderNumHandle = IntPtr.Zero Then

                    HandleText = Win32Helper.GetClassName(HesHandle).ToLower
                    If HandleText.Contains(WindowClassName) Then
                        Dim AddValue = HandleText.Replace(WindowClassName, String.Empty)
                        WindowClassName = WindowClassName & AddValue
                        LabelClassName = LabelClassName & AddValue
                        HesHandle = Win32Helper.FindWindowEx(HesHandle, 0, WindowClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, 0, LabelClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, OrderNumHandle, LabelClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, OrderNumHandle, LabelClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, OrderNumHandle, LabelClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, OrderNumHandle, LabelClassName, Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(HesHandle, OrderNumHandle, LabelClassName, Nothing)
                    End If

                End If
                OrderNumber = Win32Helper.GetTextFromHandle(OrderNumHandle)

            ElseIf batchPaymentHandle <> IntPtr.Zero Then

                Dim batchWindow As System.Windows.Automation.AutomationElement = Nothing
                Dim batchWindowChildren As System.Windows.Automation.AutomationElementCollection = Nothing
                Try

                    batchWindow = System.Windows.Automation.AutomationElement.FromHandle(batchPaymentHandle)
                    If batchWindow IsNot Nothing Then
                        batchWindowChildren = batchWindow.FindAll(System.Windows.Automation.TreeScope.Children _
                                , New System.Windows.Automation.PropertyCondition(System.Windows.Automation.AutomationElement.IsEnabledProperty, True))
                    End If
                Catch ex As Exception

                End Try

                If batchWindowChildren IsNot Nothing Then
                    If batchWindowChildren.Count > 0 Then
                        Dim Success As Boolean = False
                        Dim wo As New WorkOrderItem
                        Try
                            For Each window As System.Windows.Automation.AutomationElement In batchWindowChildren
                                Dim currentWindowId As String = window.Current.AutomationId
                                If currentWindowId = "textBoxIDC_CUST_NUM" Then
                                    Dim custId As String = Win32Helper.GetTextFromHandle(CType(window.Current.NativeWindowHandle, IntPtr))
                                    If IsNumeric(custId) Then
                                        Success = True
                                        wo.Customer = GetCustomer(New CustomerItem(custId))
                                    Else Return Nothing 'not sure if we should return nothing or just let it continue. will probably just swallow errors anyway, just wanted to clearly call out front that its safe to call this from the screen without checking if we're in a window with a customer loaded 
                                    End If
                                ElseIf currentWindowId = "textBoxIDC_PAYMENTAMT" Then
                                    Dim amount As String = Win32Helper.GetTextFromHandle(CType(window.Current.NativeWindowHandle, IntPtr))
                                    If IsNumeric(amount) Then
                                        wo.BalanceDue = amount
                                        wo.OrderTotal = amount
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                            Success = False
                            wo = New WorkOrderItem
                        End Try
                        If Not Success Then 'Try again in the laziest workaround yet identified...
                            Dim batchPaymentClass As String = Win32Helper.GetClassName(batchPaymentHandle).ToLower

                            If batchPaymentClass.Contains(WindowClassName) Then
                                Dim AddValue = batchPaymentClass.Replace(WindowClassName, String.Empty)
                                WindowClassName = WindowClassName & AddValue
                                EditClassName = EditClassName & AddValue
                                Dim textBoxHandle As IntPtr = Win32Helper.FindWindowEx(batchPaymentHandle, 0, EditClassName, Nothing)
                                DebugHelper.WriteLog(textBoxHandle)
                                Dim custId As String = Win32Helper.GetTextFromHandle(textBoxHandle)
                                DebugHelper.WriteLog("CustID:" & custId)
                                If IsNumeric(custId) Then
                                    Success = True
                                    wo.Customer = GetCustomer(New CustomerItem(custId))
                                    textBoxHandle = Win32Helper.FindWindowEx(batchPaymentHandle, textBoxHandle, EditClassName, Nothing)
                                    textBoxHandle = Win32Helper.FindWindowEx(batchPaymentHandle, textBoxHandle, EditClassName, Nothing)
                                    textBoxHandle = Win32Helper.FindWindowEx(batchPaymentHandle, textBoxHandle, EditClassName, Nothing)
                                    textBoxHandle = Win32Helper.FindWindowEx(batchPaymentHandle, textBoxHandle, EditClassName, Nothing)
                                    Dim amount As String = Win32Helper.GetTextFromHandle(textBoxHandle)
                                    If IsNumeric(amount) Then
                                        wo.BalanceDue = amount
                                        wo.OrderTotal = amount
                                    End If
                                End If
                            End If
                        End If
                        If Not Success Then
                            wo = Nothing
                        End If

                        Return wo
                    End If
                End If
            Else
                Dim ClassName As String
                Dim IntermediateHandle1 As IntPtr
                Dim IntermediateHandle2 As IntPtr
                Dim IntermediateHandle3 As IntPtr
                Dim OrderNumHandle As IntPtr

                ClassName = Win32Helper.GetClassName(h).ToLower
                DebugHelper.WriteLog("Window Class Name:" & ClassName)
                DebugHelper.WriteLog(Win32Helper.GetLastError)
                If ClassName.Contains(WindowClassName) Then
                    Dim AddValue = ClassName.Replace(WindowClassName, String.Empty)
                    WindowClassName = WindowClassName & AddValue
                    LabelClassName = LabelClassName & AddValue


                    IntermediateHandle1 = h
                    IntermediateHandle1 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)
                    IntermediateHandle1 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)
                    IntermediateHandle1 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)
                    IntermediateHandle1 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)
                    IntermediateHandle1 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)


                    IntermediateHandle2 = Win32Helper.FindWindowEx(IntermediateHandle1, 0, WindowClassName, Nothing)
                    IntermediateHandle2 = Win32Helper.FindWindowEx(IntermediateHandle1, IntermediateHandle2, WindowClassName, Nothing)
                    IntermediateHandle2 = Win32Helper.FindWindowEx(IntermediateHandle1, IntermediateHandle2, WindowClassName, Nothing)

                    IntermediateHandle2 = Win32Helper.FindWindowEx(IntermediateHandle2, 0, WindowClassName, Nothing)

                    IntermediateHandle3 = Win32Helper.FindWindowEx(IntermediateHandle2, 0, LabelClassName, Nothing)
                    OrderNumHandle = Win32Helper.FindWindowEx(IntermediateHandle2, IntermediateHandle3, LabelClassName, Nothing)
                    IsEstimate = Win32Helper.FindWindowEx(IntermediateHandle2, 0, LabelClassName, "Estimate # ") <> IntPtr.Zero

                End If

                If OrderNumHandle = IntPtr.Zero Then
                    Dim ExtendedWindow As System.Windows.Automation.AutomationElement = Nothing
                    Try
                        ExtendedWindow = System.Windows.Automation.AutomationElement.FromHandle(h)
                    Catch ex As Exception

                    End Try
                    If ExtendedWindow IsNot Nothing Then
                        Dim s As String = ExtendedWindow.Current.ClassName
                        Dim i As IntPtr = ExtendedWindow.Current.NativeWindowHandle
                        i = Win32Helper.FindWindowEx(i, IntPtr.Zero, s, Nothing)
                        i = Win32Helper.FindWindowEx(i, IntPtr.Zero, s, Nothing)
                        i = Win32Helper.FindWindowEx(i, IntPtr.Zero, s, Nothing)
                        i = Win32Helper.FindWindowEx(i, IntPtr.Zero, s, Nothing)


                        Dim AfxFrameOrView90 As IntPtr = Win32Helper.FindWindowEx(i, IntPtr.Zero, "AfxFrameOrView90", Nothing)
                        Dim j As IntPtr = Win32Helper.FindWindowEx(AfxFrameOrView90, IntPtr.Zero, "#32770", Nothing)
                        j = Win32Helper.FindWindowEx(AfxFrameOrView90, j, "#32770", Nothing)
                        OrderNumHandle = Win32Helper.FindWindowEx(j, IntPtr.Zero, "Edit", Nothing)
                        If OrderNumHandle = IntPtr.Zero Then
                            OrderNumHandle = Win32Helper.FindWindowEx(j, IntPtr.Zero, "Static", Nothing)
                            OrderNumHandle = Win32Helper.FindWindowEx(j, OrderNumHandle, "Static", Nothing)
                        End If


                        IsEstimate = Win32Helper.FindWindowEx(j, IntPtr.Zero, "Static", "Estimate # ") <> IntPtr.Zero
                    End If
                End If
                OrderNumber = Win32Helper.GetTextFromHandle(OrderNumHandle)
            End If
            DebugHelper.WriteLog("Screen Scraped Order #: " & OrderNumber)
            OrderNumber = Utilities.RemoveNonNumeric(OrderNumber)
            If OrderNumber <> String.Empty AndAlso IsNumeric(OrderNumber) Then
                If IsEstimate = False Or HesScreen Then
                    Dim Sql As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderNumber
                    OrderNumber = _DatabaseConnection.Scalar(Sql)
                End If
                If IsNumeric(OrderNumber) Then
                    RC = GetWorkOrder(New WorkOrderItem(OrderNumber))

                    'There is a potential error case where the has worked on WO and saved, exited, and on the main screen, then re-opened the WO after an estimate was posted
                    'In this case, the WO#  is gotten with the 'IsEstimate = False' and the record number may or not may not be the same as the WO #
                    'Re-checking against Estimate# (should not be the same as the WO#)
                    'If this happens, the WO will be picked up first regardless, so second check for the Estimate if the first try fails
                    If IsEstimate AndAlso RC Is Nothing Then
                        Dim Sql As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderNumber
                        OrderNumber = _DatabaseConnection.Scalar(Sql)
                        If IsNumeric(OrderNumber) Then
                            RC = GetWorkOrder(New WorkOrderItem(OrderNumber))
                        End If
                    End If
                End If
            Else
                Dim Sql As String = "  SELECT RepairOrderId FROM SM.Lock WHERE ComputerName = '{0}' AND RepairOrderId IS NOT NULL "
                Sql = String.Format(Sql, My.Computer.Name.Replace("'", "''"))
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)
                If Results.Rows.Count = 1 Then
                    RC = GetWorkOrder(New WorkOrderItem(Results.Rows(0)("RepairOrderID")))
                End If
            End If
        Else
            DebugHelper.WriteLog("Window Handle Not Found!")
        End If
        Return RC
    End Function

    Private Function GetWorkOrderFromScreenOld() As WorkOrderItem
        Dim RC As WorkOrderItem = Nothing
        Dim IsOldScreen As Boolean = True
        Dim p As IntPtr = Win32Helper.FindWindow(Nothing, "History Detail")

        Dim s As IntPtr
        Dim i As IntPtr
        If p <> IntPtr.Zero Then
            s = Win32Helper.FindWindowEx(p, 0, "Static", Nothing)
        End If
        If s = IntPtr.Zero Then
            IsOldScreen = False
            Dim h As IntPtr = Win32Helper.FindWindow(Nothing, "DemoForm")
            If h <> 0 Then
                h = Win32Helper.FindWindowEx(0, h, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
            Else
                h = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.34f5582", Nothing)
            End If


            h = Win32Helper.FindWindowEx(h, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
            h = Win32Helper.FindWindowEx(h, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
            h = Win32Helper.FindWindowEx(h, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
            h = Win32Helper.FindWindowEx(h, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
            If h = 0 Then
                h = Win32Helper.FindWindow(Nothing, "Mitchell 1 TeamWorks SE")
                If h = 0 Then
                    'Version 3.0.0 Release 3 or prior
                    h = Win32Helper.FindWindow(Nothing, "ShopKey Professional SE")
                End If
                Dim ClassNameBuilder = New StringBuilder("", 256)
                Win32Helper.GetClassName(h, ClassNameBuilder, 256)
                Dim WindowClassName = ClassNameBuilder.ToString
                h = Win32Helper.FindWindowEx(h, 0, WindowClassName, Nothing)
                h = Win32Helper.FindWindowEx(h, 0, WindowClassName, Nothing)
                h = Win32Helper.FindWindowEx(h, 0, WindowClassName, Nothing)
                h = Win32Helper.FindWindowEx(h, 0, WindowClassName, Nothing)
            End If
            Dim reportFrame As IntPtr = Win32Helper.FindWindowEx(h, 0, "AfxFrameOrView90", Nothing)
            i = Win32Helper.FindWindowEx(reportFrame, 0, "#32770", Nothing)
            i = Win32Helper.FindWindowEx(reportFrame, i, "#32770", Nothing)
            s = Win32Helper.FindWindowEx(i, 0, "Edit", Nothing)
            If s = 0 Then
                s = Win32Helper.FindWindowEx(i, 0, "Static", Nothing)
                s = Win32Helper.FindWindowEx(i, s, "Static", Nothing)
            End If
        End If
        Dim OrderNumber As String = Utilities.RemoveNonNumeric(Win32Helper.GetTextFromHandle(s))
        If OrderNumber <> String.Empty AndAlso IsNumeric(OrderNumber) Then
            Dim IsEstimate As Boolean = Win32Helper.FindWindowEx(i, 0, "Static", "Estimate # ") <> 0
            If IsEstimate = False Or IsOldScreen = True Then
                Dim Sql As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderNumber
                OrderNumber = _DatabaseConnection.Scalar(Sql)
            End If
            If IsNumeric(OrderNumber) Then
                RC = GetWorkOrder(New WorkOrderItem(OrderNumber))

                'There is a potential error case where the has worked on WO and saved, exited, and on the main screen, then re-opened the WO after an estimate was posted
                'In this case, the WO#  is gotten with the 'IsEstimate = False' and the record number may or not may not be the same as the WO #
                'Re-checking against Estimate# (should not be the same as the WO#)
                'If this happens, the WO will be picked up first regardless, so second check for the Estimate if the first try fails
                If IsEstimate AndAlso RC Is Nothing Then
                    Dim Sql As String = "SELECT RepairOrderID FROM SM.RecordNumber WHERE RecordNumberID = " & OrderNumber
                    OrderNumber = _DatabaseConnection.Scalar(Sql)
                    If IsNumeric(OrderNumber) Then
                        RC = GetWorkOrder(New WorkOrderItem(OrderNumber))
                    End If
                End If
            End If
        Else
            Dim Sql As String = "  SELECT RepairOrderId FROM SM.Lock WHERE ComputerName = '{0}' AND RepairOrderId IS NOT NULL "
            Sql = String.Format(Sql, My.Computer.Name.Replace("'", "''"))
            Dim Results As DataTable = _DatabaseConnection.FillDataTable(Sql)
            If Results.Rows.Count = 1 Then
                RC = GetWorkOrder(New WorkOrderItem(Results.Rows(0)("RepairOrderID")))
            End If
        End If
        Return RC
    End Function


    Public Overrides Function GetCustomersFromPhone(PhoneNumber As PhoneNumberItem, LimitToFirstFound As Boolean) As List(Of CustomerItem)
        Dim CustList As New List(Of CustomerItem)
        PhoneNumber.PhoneNumber = Utilities.RemoveNonNumeric(PhoneNumber.PhoneNumber)
        If PhoneNumber.PhoneNumber.Length = 10 Then
            Dim _Sql As String = String.Empty
            _Sql &= " SELECT          SM.Customers.CustId"
            _Sql &= " FROM            SM.PhoneNum INNER JOIN"
            _Sql &= "                          SM.CustomerPhones INNER JOIN"
            _Sql &= "                          SM.Customers ON SM.CustomerPhones.CustId = SM.Customers.CustId ON SM.PhoneNum.PhoneId = SM.CustomerPhones.PhoneId"
            _Sql &= " WHERE        (SM.Customers.IsDeleted <> 1) AND (REPLACE(REPLACE(REPLACE(REPLACE(SM.PhoneNum.PhoneNum, '-', ''), '(', ''), ')', ''), ' ', '') = '{0}')"
            _Sql = String.Format(_Sql, PhoneNumber.PhoneNumber)
            Dim Results = _DatabaseConnection.FillDataTable(String.Format(_Sql, Extensions.toParam(PhoneNumber.PhoneNumber)))
            For Each dbr As DataRow In Results.Rows
                CustList.Add(GetCustomer(New CustomerItem(dbr("CustId"))))
                If LimitToFirstFound Then Exit For
            Next
        End If
        Return CustList
    End Function

    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim RC As CustomerItem = Nothing
        Dim CustId As String
        If Vehicle IsNot Nothing Then
            Dim Sql As String
            Sql = String.Empty
            Sql &= " SELECT        TOP (1) SM.Customers.CustID AS CustomerID"
            Sql &= " FROM            SM.Customers INNER JOIN"
            Sql &= "                          SM.Vehicle ON SM.Customers.CustId = SM.Vehicle.CustId"
            Sql &= " WHERE Vehicle.VehicleID = '{0}'"
            Sql = String.Format(Sql, (Vehicle.VehicleID & "").Replace("'", "''"))
            CustId = _DatabaseConnection.Scalar(Sql)
            If CustId IsNot Nothing AndAlso IsNumeric(CustId) Then
                RC = GetCustomer(New CustomerItem(CustId))
            End If
        End If
        Return RC
    End Function


    Private Function ParseTextMessageDataTable(Results As DataTable) As List(Of TextMessageItem)
        Dim tmList As New List(Of TextMessageItem)
        For Each row As DataRow In Results.Rows
            Dim tm As New TextMessageItem
            tm.Direction = TextMessageItem.DirectionFromString(row("direction"))
            tm.Phone = row("phonenum")
            tm.Message = row("textmessage")
            tm.TimeSent = CDate(row("TimeSent"))
            tm.Customer = New CustomerItem(If(IsDBNull(row("CustID")), "", row("CustID").ToString))
            tm.MessageGuid = If(IsDBNull(row("msgGuid")), "", row("msgGuid").ToString)
            tm.ContactName = If(IsDBNull(row("CustName")), "", row("CustName").ToString)
            tm.MediaUrl = If(IsDBNull(row("MediaUrl")), "", row("MediaUrl").ToString)
            tmList.Add(tm)
        Next
        Return tmList
    End Function

    Public Overrides Function GetTextMessages(NumberOfMessages As Integer) As List(Of TextMessageItem)
        Dim Sql As String = "SELECT DISTINCT TOP {0}  *  from SM.BOT_Text_Transaction ORDER BY TimeSent DESC"
        Sql = String.Format(Sql, NumberOfMessages.ToString)
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Sql))
    End Function

    Public Overrides Function GetTextMessagesByCustomer(Customer As CustomerItem) As List(Of TextMessageItem)
        Dim Sql As String = "SELECT DISTINCT  *  from SM.BOT_Text_Transaction Where CustID = '{0}' ORDER BY TimeSent ASC"
        Sql = String.Format(Sql, (Customer.CustomerID & "").Replace("'", "''"))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Sql))
    End Function

    Public Overrides Function GetTextMessagesByCustomerPhone(PhoneNumber As PhoneNumberItem) As List(Of TextMessageItem)
        Dim Sql As String = "SELECT DISTINCT  *  from SM.BOT_Text_Transaction Where PhoneNum = '{0}' ORDER BY TimeSent ASC"
        Sql = String.Format(Sql, (PhoneNumber.PhoneNumber & "").Replace("'", "''"))
        Return ParseTextMessageDataTable(_DatabaseConnection.FillDataTable(Sql))
    End Function

End Class
