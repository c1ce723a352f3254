Imports System.Data.Odbc

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    Public Overrides Function GetTextMessageTemplates() As System.Collections.Generic.List(Of TitleDescriptionItem)
        Dim results As New List(Of TitleDescriptionItem)
        Dim SQL As String = "SELECT * FROM BOT_Text_Template  "
        Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Dim TemplateItem As TitleDescriptionItem
        For Each Row As DataRow In Results_DataTable.Rows
            TemplateItem = New TitleDescriptionItem(Row("TemplateID").ToString(), Row("TemplateName"), Row("TemplateMessage"))
            results.Add(TemplateItem)
        Next
        Return results
    End Function

    Public Overrides Function GetVehicle(ByVal Vehicle As VehicleItem) As VehicleItem
        Dim results As VehicleItem = Nothing
        If IsNumeric(Vehicle.VehicleID) = True Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT "
            SQL &= " 	VEH.VEHID AS VehicleID, "
            SQL &= " 	VEH.MODELYEAR AS VehicleYear, "
            SQL &= " 	CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
            SQL &= " 	coalesce(VEH.MODEL,'') AS VehicleModel, "
            SQL &= " 	coalesce(VEH.VIN,'') AS VIN, "
            SQL &= " 	coalesce(VEH.LICENSENUM,'') AS License, "
            SQL &= " 	coalesce(VEH.FLEETVEHNUM,'') AS UnitNo,"
            SQL &= " 	coalesce(CAST(BOT_Mobile_VehicleImage.ImageUnique AS varchar(50)),'') AS VehicleImage"
            SQL &= " FROM VEH  LEFT OUTER JOIN"
            SQL &= " 		BOT_Mobile_VehicleImage ON VEH.VEHID = BOT_Mobile_VehicleImage.VehicleID"
            SQL &= " WHERE VEH.VEHID = " & Vehicle.VehicleID
            Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Results_DataTable.Rows.Count = 1 Then
                Dim Row As DataRow = Results_DataTable.Rows(0)
                results = New VehicleItem()
                results.VehicleID = Vehicle.VehicleID
                If Not IsDBNull(Row("VehicleYear")) Then
                    results.Year = Row("VehicleYear")
                End If
                results.Make = Row("VehicleMake")
                results.Model = Row("VehicleModel")
                results.License = Row("License")
                results.VIN = Row("Vin")
                results.UnitNumber = Row("UnitNo")
                results.ImageUnique = Row("VehicleImage")
            End If
        End If
        Return results
    End Function

    Public Overrides Function GetWorkInProgress() As System.Collections.Generic.List(Of WorkOrderItem)
        Dim results As New List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT distinct "
        SQL &= "     ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        SQL &= "     ROH.CUSTID as CustomerID, "
        SQL &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        SQL &= "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        SQL &= "     coalesce(c.COMPANY,'') AS Company, "
        SQL &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        SQL &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        SQL &= "     coalesce(VEH.MODEL,'') AS VehicleModel,  "
        SQL &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal "
        SQL &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQL &= "   WHERE ROH.CANCELEDDATE IS null AND ROH.INVOICEDATE IS null AND ROH.ROSTATUS <> 'Canceled' "
        SQL &= "   ORDER BY ROH.ROID; "
        Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results_DataTable.Rows
            Dim Order As New WorkOrderItem()
            Order.WorkOrderID = Row("OrderID")
            Order.WorkOrderNumber = Row("OrderNumber")
            Order.OdometerIn = Row("OdometerIn")
            Order.OdometerOut = Row("OdometerOut")
            Order.OrderTotal = Row("OrderTotal")
            Order.TaxTotal = Row("TaxTotal")
            Select Case Row("OrderType")
                Case "Estimate"
                    Order.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    Order.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    Order.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If Row("CustomerID") >= 0 Then
                Dim result As New CustomerItem()
                result.CustomerID = Row("CustomerID")
                result.Company = Row("Company")
                result.FirstName = Row("FirstName")
                result.LastName = Row("LastName")
                Order.Customer = result
            End If
            If Row("VehicleID") >= 0 Then
                Dim result As New VehicleItem()
                result.VehicleID = Row("VehicleID")
                If Not IsDBNull(Row("VehicleYear")) Then
                    result.Year = Row("VehicleYear")
                End If
                result.Make = Row("VehicleMake")
                result.Model = Row("VehicleModel")
                Order.Vehicle = result
            End If
            results.Add(Order)
        Next
        Return results
    End Function

    Public Overrides Function GetWorkOrder(ByVal WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim results As WorkOrderItem = Nothing
        Dim SQL As String = String.Empty
        SQL &= " SELECT distinct "
        SQL &= "     ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        SQL &= "     ROH.CUSTID as CustomerID, "
        SQL &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        SQL &= "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        SQL &= "     coalesce(c.COMPANY,'') AS Company, "
        SQL &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        SQL &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        SQL &= "     coalesce(VEH.MODEL,'') AS VehicleModel,  "
        SQL &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        SQL &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQL &= "   WHERE ROH.ROID = " & WorkOrder.WorkOrderID
        Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results_DataTable.Rows.Count = 1 Then
            Dim Row As DataRow = Results_DataTable.Rows(0)
            results = New WorkOrderItem()
            results.WorkOrderID = Row("OrderID")
            results.WorkOrderNumber = Row("OrderNumber")
            results.OdometerIn = Row("OdometerIn")
            results.OdometerOut = Row("OdometerOut")
            results.OrderTotal = Row("OrderTotal")
            results.TaxTotal = Row("TaxTotal")

            Select Case Row("OrderType")
                Case "Estimate"
                    results.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    results.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    results.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If Row("CustomerID") >= 0 Then
                Dim Customer As New CustomerItem()
                Customer.CustomerID = Row("CustomerID")
                Customer.Company = Row("Company")
                Customer.FirstName = Row("FirstName")
                Customer.LastName = Row("LastName")
                results.Customer = Customer
            End If
            If Row("VehicleID") >= 0 Then
                Dim Vehicle As New VehicleItem()
                Vehicle.VehicleID = Row("VehicleID")
                If Not IsDBNull(Row("VehicleYear")) Then
                    Vehicle.Year = Row("VehicleYear")
                End If
                Vehicle.Make = Row("VehicleMake")
                Vehicle.Model = Row("VehicleModel")
                results.Vehicle = Vehicle
            End If
        End If
        Return results
    End Function

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim results As WorkOrderItem = Nothing
        Dim WorkOrderID As String = "-1"
        Dim hWnd As IntPtr = Win32Helper.FindWindow("TFrmMain", vbNullString)
        If hWnd <> 0 Then
            Dim sTemp As String = Space(32767) 'just in case window text extends beyond 127 chars
            GetWindowText(hWnd, sTemp, 32767)
            If sTemp.ToUpper.Contains("TRACS") And (sTemp.ToUpper.Contains("ESTIMATE") Or sTemp.ToUpper.Contains("REPAIR ORDER") Or sTemp.ToUpper.Contains("INVOICE")) Then
                'We need to extract the workorder ID.
                Dim index As Integer = sTemp.IndexOf("#") + 1
                sTemp = sTemp.Substring(index)
                index = sTemp.IndexOf(" -")
                If index >= 0 Then sTemp = sTemp.Substring(0, index)
                WorkOrderID = sTemp
            End If
        End If
        If Not String.IsNullOrEmpty(WorkOrderID) AndAlso WorkOrderID <> "-1" AndAlso IsNumeric(WorkOrderID) = True Then
            results = GetWorkOrder(New WorkOrderItem(WorkOrderID))
        End If
        Return results
    End Function

    Protected Overrides Sub InsertOrUpdateSetting(ByVal Key As String, ByVal Value As Object)
        Dim sql As String = "update or insert into SharedSettings (MyKey, MyValue) values ('{0}', '{1}') 	matching (MyKey);"
        _DatabaseConnection.Execute(String.Format(sql, Replace(Key, "'", "''"), Value.ToString().Replace("'", "''")))
    End Sub

    Public Overrides Sub InsertTeamChat(ByVal TeamChat As TeamChatItem)
        Dim SQL As String = " 
                INSERT INTO BOT_Mobile_TeamChat (TEAMCHATID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp )
                VALUES(NEXT VALUE FOR BOT_Mobile_TeamChat_GEN, {0}, {1}, '{2}', CURRENT_TIMESTAMP)
        "
        SQL = String.Format(SQL, TeamChat.SentFromUser.EmployeeID, If(TeamChat.SentToUser Is Nothing, "NULL", TeamChat.SentToUser.EmployeeID),
                             TeamChat.MessageText.toParam)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertTextMessageTemplate(ByVal TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Template(TemplateID,TemplateName,TemplateMessage,TemplateShow) "
        SQL &= " VALUES(GEN_ID(BOT_Text_Template_GEN, 1),'{0}','{1}',1)"
        SQL &= " RETURNING TemplateID;"
        SQL = String.Format(SQL, Parameter(TextTemplate.Title), Parameter(TextTemplate.Description))
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Function InsertTextMessageTransaction(ByVal TextMessage As TextMessageItem) As Boolean
        Dim results As Boolean = False
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        SQL &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"
        SQL = String.Format(SQL, Parameter(TextMessage.Phone), Parameter(TextMessage.Message), TextMessage.TimeSent.ToString(firebirdDateFormat), TextMessageItem.DirectionToString(TextMessage.Direction), TextMessage.Customer.CustomerID, TextMessage.MessageGuid, Parameter(TextMessage.ContactName), Parameter(TextMessage.MediaUrl))
        _DatabaseConnection.Execute(SQL)
        results = True
        Return results
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    Public Overrides Sub UpdateAppointment(ByVal Appointment As AppointmentItem)
        Dim SQL As String = "UPDATE ROH SET  RONOTE = '{1}', SCHEDDATE = '{2}' WHERE roid = {0}"
        SQL = String.Format(SQL, Appointment.AppointmentID, Parameter(Appointment.Note), Appointment.AppointmentDate.ToString(firebirdDateFormat))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateTextMessageTemplate(ByVal TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_Text_Template "
        SQL &= "     SET TemplateName = '{1}', "
        SQL &= "         TemplateMessage = '{2}' "
        SQL &= "   WHERE TemplateID = {0} "
        SQL = String.Format(SQL, TextTemplate.ID, Parameter(TextTemplate.Title), Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim results As Integer = 0
        Dim SQL As String = String.Empty
        SQL &= "  SELECT FIRST 1 COALESCE(IIF(OdometerIn > OdometerOut, OdometerIn, OdometerOut), 0) As Odom,  invoicedate  as dateposted "
        SQL &= "   FROM ROH WHERE  COALESCE(IIF(OdometerIn > OdometerOut, OdometerIn, OdometerOut), 0) > 1 AND invoicedate  IS NOT NULL and vehID = {0}"
        SQL &= "   ORDER BY invoicedate "
        SQL = String.Format(SQL, Vehicle.VehicleID)
        Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results_DataTable.Rows.Count > 0 Then
            Dim Odom As Integer = Results_DataTable.Rows(0).Item("Odom")
            Dim PostedDate As Date = Results_DataTable.Rows(0).Item("DatePosted")
            Dim InitialOdom As Integer = CurrentOdometer
            Dim InitialDate As Date = Date.Today
            Dim DayDifference As Integer = DateDiff(DateInterval.Day, PostedDate, InitialDate)
            Dim DistanceDifference As Integer = (InitialOdom - Odom)
            If DayDifference > 0 Then
                results = CInt(DistanceDifference / DayDifference)
                If results < 0 Then
                    results = 0
                End If
            End If
        End If
        Return results
    End Function

    Public Overrides Function InsertAppointment(ByVal Appointment As AppointmentItem) As AppointmentItem
        Dim SQL As String = "SELECT * FROM INSERT_ROMOB_NEW_ROH ({0}, {1},'{3}','N','','', '{2} 17:00:00','','', 0)"
        SQL = String.Format(SQL, Appointment.Customer.CustomerID, Appointment.Vehicle.VehicleID, Appointment.AppointmentDate.ToString("yyyy-MM-dd"), Parameter(Appointment.Note))
        Appointment.AppointmentID = _DatabaseConnection.Scalar(SQL)
        _DatabaseConnection.Execute(String.Format("UPDATE ROH SET SCHEDDATE = '{0}' WHERE ROID = {1}", Appointment.AppointmentDate.ToString("yyyy-MM-dd HH:mm"), Appointment.AppointmentID))
        Return Appointment
    End Function

    Public Overrides Function GetBlackOutDates() As System.Collections.Generic.List(Of Date)
        Dim results As New List(Of Date)
        Dim Results_DataTable As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM BOT_LSP_BlackOut ORDER BY BlackOutDate")
        For Each Row As DataRow In Results_DataTable.Rows
            results.Add(Row("BlackOutDate"))
        Next
        Return results
    End Function

    Public Overrides Sub DeleteBlackOutDate(ByVal BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_BlackOut WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    Public Overrides Sub InsertBlackOutDate(ByVal BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("INSERT INTO  BOT_LSP_BlackOut (BlackoutID, BlackOutDate) VALUES (NEXT VALUE FOR BOT_LSP_BlackOut_GEN, '{0}')", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    Public Overrides Function InsertRecommendation(ByVal Recommendation As RecommendationItem) As RecommendationItem
        Dim CannedJobID As String = String.Empty
        If Recommendation.CannedJob IsNot Nothing Then
            CannedJobID = Recommendation.CannedJob.CannedJobID
        End If
        If CannedJobID = String.Empty Then
            If Recommendation.WorkOrder IsNot Nothing AndAlso IsNumeric(Recommendation.WorkOrder.WorkOrderID) = True Then
                Dim SQL As String = String.Empty
                SQL &= " SELECT FIRST 1 a.ITEMID "
                SQL &= "   FROM ROITEM a INNER JOIN ITEM b ON b.ITEMID = a.ITEMID "
                SQL &= "  WHERE ROID = {0}   AND b.CATEGORY = '{1}'"
                SQL = String.Format(SQL, Recommendation.WorkOrder.WorkOrderID, Parameter(Recommendation.Category))
                CannedJobID = CheckDbNull(_DatabaseConnection.Scalar(SQL), String.Empty)
            End If
        End If
        If CannedJobID <> String.Empty Then
            Recommendation.RecommendationID = _DatabaseConnection.Scalar("SELECT GEN_ID(RSID_GEN, 1) FROM RDB$DATABASE")
            Dim SQL As String = String.Empty
            SQL = " INSERT INTO RECSERV(RSID, CUSTID, VEHID, ITEMID, MLGINC, DAYINC, MLGDLIN, DAYDLIN, NEXTDAYDLIN, CYCLIC, PERFORMED, NOTE, PROJECTED)"
            SQL &= " VALUES (?,?,?,?,0,0,?,?,?,'N','N',?,'N');"
            Dim RecommendDateText As String = Recommendation.RecommendDate.ToString("yyyy-MM-dd HH:mm:ss")
            Dim DbCommand As New OdbcCommand(SQL)
            DbCommand.Parameters.AddWithValue("@RSID", Recommendation.RecommendationID)
            DbCommand.Parameters.AddWithValue("@CUSTID", Recommendation.Customer.CustomerID)
            DbCommand.Parameters.AddWithValue("@VEHID", Recommendation.Vehicle.VehicleID)
            DbCommand.Parameters.AddWithValue("@ITEMID", CannedJobID)
            DbCommand.Parameters.AddWithValue("@MLGDLIN", Recommendation.RecommendOdometer)
            DbCommand.Parameters.AddWithValue("@DAYDLIN", RecommendDateText)
            DbCommand.Parameters.AddWithValue("@NEXTDAYDLIN", RecommendDateText)
            DbCommand.Parameters.AddWithValue("@NOTE", Recommendation.RecommendText)
            _DatabaseConnection.Execute(DbCommand)
        End If
        Return Recommendation
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Dim hMain As IntPtr = Win32Helper.FindWindow("TFrmMain", vbNullString)
        Dim hMDIClient As IntPtr = Win32Helper.FindWindowEx(hMain, IntPtr.Zero, "MDIClient", vbNullString)
        Dim hFrmWO As IntPtr = Win32Helper.FindWindowEx(hMDIClient, IntPtr.Zero, "TFrmWO", vbNullString)
        Dim hPanel As IntPtr = Win32Helper.FindWindowEx(hFrmWO, IntPtr.Zero, "TPanel", vbNullString)
        Dim htabs As IntPtr = Win32Helper.FindWindowEx(hPanel, IntPtr.Zero, "TExtTabControl", vbNullString)
        Dim hPageControl As IntPtr = Win32Helper.FindWindowEx(htabs, IntPtr.Zero, "TExtPageControl", vbNullString)
        Dim hSheet As IntPtr = Win32Helper.FindWindowEx(hPageControl, IntPtr.Zero, "TTabSheet", vbNullString)
        hSheet = Win32Helper.FindWindowEx(hPageControl, hSheet, "TTabSheet", vbNullString)
        hSheet = Win32Helper.FindWindowEx(hPageControl, hSheet, "TTabSheet", vbNullString)
        hPanel = Win32Helper.FindWindowEx(hSheet, IntPtr.Zero, "TPanel", vbNullString)
        hPanel = Win32Helper.FindWindowEx(hSheet, hPanel, "TPanel", vbNullString)
        hPanel = Win32Helper.FindWindowEx(hPanel, IntPtr.Zero, "TPanel", vbNullString)
        Dim hgroupBox As IntPtr = Win32Helper.FindWindowEx(hPanel, IntPtr.Zero, "TGroupBox", vbNullString)
        Dim hDbEditIn As IntPtr = Win32Helper.FindWindowEx(hgroupBox, IntPtr.Zero, "TwwDBEdit", vbNullString)
        Dim hDbEditOut As IntPtr = Win32Helper.FindWindowEx(hgroupBox, hDbEditIn, "TwwDBEdit", vbNullString)
        Dim TextIn As String = Win32Helper.GetTextFromHandle(hDbEditIn)
        Dim TextOut As String = Win32Helper.GetTextFromHandle(hDbEditOut)
        Dim OdometerIn As Integer = If(IsNumeric(TextIn), CInt(TextIn), 0)
        Dim OdometerOut As Integer = If(IsNumeric(TextOut), CInt(TextOut), 0)
        Return If(OdometerIn > OdometerOut, OdometerIn, OdometerOut)
    End Function

    Public Overrides Sub InsertCloudPrint(ByVal CloudPrint As CloudPrintItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_LSP_AutoPrint (AutoPrintID, PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData)"
        SQL &= " VALUES (GEN_ID(BOT_LSP_AutoPrint_GEN, 1), ?, ?, ?, ?, ?, ?)"
        Dim DbCommand As New OdbcCommand(SQL)
        DbCommand.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        DbCommand.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        DbCommand.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        DbCommand.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        DbCommand.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        DbCommand.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(DbCommand)
    End Sub

    Public Overrides Function GetCustomerFromVehicle(ByVal Vehicle As VehicleItem) As CustomerItem
        Dim results As CustomerItem = Nothing
        If Not Vehicle Is Nothing Then
            Dim SQL As String = String.Empty
            SQL &= "              SELECT        FIRST 1  CUSTOMER.CUSTID AS CustomerID"
            SQL &= "              FROM             CUSTOMER INNER JOIN"
            SQL &= "                                       VEH ON CUSTOMER.CUSTID = VEH.CUSTID"
            SQL &= "              WHERE VEH.VEHID = {0}"
            SQL = String.Format(SQL, Vehicle.VehicleID)
            Dim CustomerID As String = _DatabaseConnection.Scalar(SQL)
            If Not CustomerID Is Nothing AndAlso IsNumeric(CustomerID) Then
                results = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If
        Return results
    End Function

    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)
        Dim DbCommand As New OdbcCommand("DELETE FROM RECSERV WHERE RSID = ?")
        DbCommand.Parameters.AddWithValue("@RSID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(DbCommand)
    End Sub

    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each row As DataRow In Results.Rows
            Dim cannedJob As New CannedJobItem()
            cannedJob.CannedJobID = CStr(row("CannedJobID"))
            cannedJob.Name = CStr(row("Name"))
            cannedJob.Description = CStr(row("Description"))
            cannedJob.CategoryID = CheckDbNull(row("CategoryID"), String.Empty)
            cannedJob.Category = CheckDbNull(row("Category"), String.Empty)
            cannedJob.DisplayName = cannedJob.Name & " - " & cannedJob.Description
            CannedJobs.Add(cannedJob)
        Next
        Return CannedJobs
    End Function

End Class
