Imports System.Data.Odbc

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

    'Cannned Jobs
#Region "Canned Jobs"

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        SQL &= " FROM ITEM"
        SQL &= " WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> ''"
        SQL &= " ORDER BY Item.Item, Item.Description"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT ITEM.ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        SQL &= " FROM ITEM INNER JOIN"
        SQL &= "         ROITEM ON ITEM.ITEMID = ROITEM.ITEMID"
        SQL &= " WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> '' AND ROITEM.ROID = {0}"
        SQL &= " ORDER BY Item.Item, Item.Description"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

#End Region

    'Advanced Schedule
#Region "Advanced Schedule"

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim cmd As OdbcCommand = New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        cmd.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim ReturnList As List(Of AdvancedScheduleItem) = New List(Of AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT BOT_LSP_ADVSCHED.AdvSchedID, ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY,BOT_LSP_AdvSched.AutoAddRec, "
        SQL &= "                   BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                   BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= "          FROM ITEM INNER JOIN"
        SQL &= "                 BOT_LSP_ADVSCHED ON ITEM.ITEMID = BOT_LSP_ADVSCHED.CannedJobID"
        SQL &= "          WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> ''"
        SQL &= "          ORDER BY Item.Item, Item.Description"

        Dim dtAdvScheds As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each AdvSchedule As DataRow In dtAdvScheds.Rows
            Dim NewAdvancedScheduleItem As New AdvancedScheduleItem
            NewAdvancedScheduleItem.AdvancedScheduleID = AdvSchedule("AdvSchedID")
            NewAdvancedScheduleItem.AutoAddRecommendation = AdvSchedule("AutoAddRec")
            NewAdvancedScheduleItem.AutoAddAppointment = AdvSchedule("AutoAddAppt")
            NewAdvancedScheduleItem.LaborHours = AdvSchedule("ApptLaborHrs")
            NewAdvancedScheduleItem.Recommendation = AdvSchedule("RecText")
            NewAdvancedScheduleItem.OdometerInterval = AdvSchedule("OdoInterval")
            NewAdvancedScheduleItem.DaysInterval = AdvSchedule("DaysInterval")

            NewAdvancedScheduleItem.CannedJob.CannedJobID = AdvSchedule("CannedJobID")
            NewAdvancedScheduleItem.CannedJob.Name = AdvSchedule("Name")
            NewAdvancedScheduleItem.CannedJob.Description = AdvSchedule("Description")
            NewAdvancedScheduleItem.CannedJob.CategoryID = CheckDbNull(AdvSchedule("CategoryID"), String.Empty)
            NewAdvancedScheduleItem.CannedJob.Category = CheckDbNull(AdvSchedule("Category"), String.Empty)
            NewAdvancedScheduleItem.CannedJob.DisplayName = NewAdvancedScheduleItem.CannedJob.Name & " - " & NewAdvancedScheduleItem.CannedJob.Description

            ReturnList.Add(NewAdvancedScheduleItem)
        Next

        Return ReturnList
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_LSP_AdvSched (AdvSchedId, Rank, CannedJobId,AutoAddRec,RecText,AutoAddAppt,ApptLaborHrs,OdoInterval,DaysInterval)"
        SQL &= " VALUES (GEN_ID(BOT_LSP_AdvSched_GEN, 1), 1, ?,?,?,?,?,?,?)"
        Dim cmd As OdbcCommand = New OdbcCommand(SQL)

        cmd.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmd.Parameters.AddWithValue("@AutoAddRec", If(AdvancedSchedule.AutoAddRecommendation, -1, 0))
        cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmd.Parameters.AddWithValue("@AutoAddAppt", If(AdvancedSchedule.AutoAddAppointment, -1, 0))
        cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region

    'Lube Sticker
#Region "Lube Sticker"

    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing
        If Not Vehicle Is Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String = " SELECT FIRST 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If dt.Rows.Count = 1 Then
                    'Found a result
                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = dt.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = dt.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = dt.Rows(0)("OilViscosity")
                    LubeSticker.Interval.Description = CheckDbNull(dt.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return LubeSticker
    End Function

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If Not LubeSticker.WorkOrder Is Nothing Then
            If Not LubeSticker.WorkOrder.Vehicle Is Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (SelectionID, VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (GEN_ID(BOT_LSP_Selection_GEN, 1), ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)"
                    Dim cmd As OdbcCommand = New OdbcCommand(SQL)
                    cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(cmd)
                End If
            End If
        End If
    End Sub

#End Region

    'Online Scheduler
#Region "Online Scheduler"

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim ReturnAppointments As List(Of KeyValuePair(Of Date, Integer)) = New List(Of KeyValuePair(Of Date, Integer))

        Dim SQL As String = String.Empty
        SQL &= "          SELECT CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE) AS AppointmentDate, COUNT(SCHEDDATE) As AppointmentCount"
        SQL &= "          FROM ROH"
        SQL &= "          WHERE CANCELEDDATE IS NULL AND CAST(SCHEDDATE AS DATE) >= '{0}'"
        SQL &= "          GROUP BY CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE)"
        SQL &= "          ORDER BY CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE) ASC"
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            ReturnAppointments.Add(New KeyValuePair(Of Date, Integer)(r("AppointmentDate"), r("AppointmentCount")))
        Next

        Return ReturnAppointments
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
    End Sub

#End Region

    'Report Pro
#Region "Report Pro"

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ReturnReportPro As New ReportProFileNameItem
        ReturnReportPro.Data = "DATANAPA.BOT"
        ReturnReportPro.Est = "ESTNAPA.BOT"
        ReturnReportPro.Rev = "REVNAPA.BOT"
        ReturnReportPro.EstRev = "ESTREVNAPA.BOT"
        ReturnReportPro.Options = "OPTIONSNAPA.BOT"
        ReturnReportPro.Reports = "REPORTSNAPA.XML"

        Return ReturnReportPro
    End Function

#End Region

    'Settings
#Region "Settings"

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("TRACS", "<database-password>")
    End Function

#End Region

    'Signatures
#Region "E-Signatures"

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        Dim ReturnSignature As New SignatureItem

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT FIRST 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & WorkOrder.WorkOrderID)
        If dt.Rows.Count = 1 Then
            ReturnSignature.Signature = System.Text.Encoding.UTF8.GetString(CType(dt.Rows(0)("SignatureImage"), Byte()))
            ReturnSignature.DateTimeStamp = dt.Rows(0)("DateTimeStamp")
        End If

        Return ReturnSignature
    End Function

#End Region

    'Coupons
#Region "Coupons"

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim ReturnList As New List(Of CouponItem)
        Dim SQL As String

        SQL = String.Empty
        SQL &= "  SELECT    DISTINCT  BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                           ITEM.CATEGORY AS CategoryDescription "
        SQL &= "  FROM          ROH INNER JOIN"
        SQL &= "                RECSERV ON ROH.VEHID = RECSERV.VEHID INNER JOIN"
        SQL &= "                ITEM ON RECSERV.ITEMID = ITEM.ITEMID INNER JOIN"
        SQL &= "                BOT_Report_Coupons ON ITEM.CATEGORY = BOT_Report_Coupons.CATEGORYID"
        SQL &= "  WHERE     ROH.ROID =  {0}"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            ReturnList.Add(New CouponItem(r("CouponID"), r("CouponTitle"), r("CouponDescription"), r("CouponDisclaimer"), r("CategoryID"), r("CategoryDescription")))
        Next

        Return ReturnList
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim ReturnList As New List(Of CouponItem)
        Dim SQL As String

        SQL = String.Empty
        SQL &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                          BOT_Report_Coupons.CategoryID AS CategoryDescription"
        SQL &= " FROM            BOT_Report_Coupons "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            ReturnList.Add(New CouponItem(r("CouponID"), r("CouponTitle"), r("CouponDescription"), r("CouponDisclaimer"), r("CategoryID"), r("CategoryDescription")))
        Next

        Return ReturnList
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim cmd As OdbcCommand = New OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)

        Dim SQL As String = String.Empty
        SQL &= "   INSERT INTO BOT_Report_Coupons (CouponID, CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL &= "   VALUES ( NEXT VALUE FOR BOT_Report_Coupons_GEN, ?, ?, ?, ? )"
        Dim cmd As OdbcCommand = New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@CouponTitle", If(Coupon.Title, String.Empty))
        cmd.Parameters.AddWithValue("@CouponDescription", If(Coupon.Description, String.Empty))
        cmd.Parameters.AddWithValue("@CouponDisclaimer", If(Coupon.Disclaimer, String.Empty))
        cmd.Parameters.AddWithValue("@CategoryID", If(Coupon.CategoryID, String.Empty))

        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region

    'WorkOrders
#Region "WorkOrders RepairOrders Estimates Invoices"

    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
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
        SQL &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.CREATEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        SQL &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQL &= "   WHERE ROSTATUS <> 'Canceled' AND ROH.CUSTID = " & Customer.CustomerID
        SQL = String.Format(SQL, Customer.CustomerID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(dt)
    End Function

    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT distinct "
        SQL &= "              ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        SQL &= "              ROH.CUSTID as CustomerID, "
        SQL &= "              case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        SQL &= "              coalesce(c.FIRSTNAME,'') AS FirstName, "
        SQL &= "              coalesce(c.COMPANY,'') AS Company, "
        SQL &= "              ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        SQL &= "              CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        SQL &= "              coalesce(VEH.MODEL,'') AS VehicleModel,  "
        SQL &= "              coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.CREATEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        SQL &= "            FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQL &= "            WHERE ROSTATUS <> 'Canceled' AND ( CAST(RONUM AS varchar(50)) LIKE '%{0}%' OR COMPANY  LIKE '%{0}%'  OR LASTNAME  LIKE '%{0}%'   )"
        SQL = String.Format(SQL, Parameter(SearchText))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(dt)
    End Function

    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As System.Collections.Generic.List(Of WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT distinct "
        SQL &= "              ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        SQL &= "              ROH.CUSTID as CustomerID, "
        SQL &= "              case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        SQL &= "              coalesce(c.FIRSTNAME,'') AS FirstName, "
        SQL &= "              coalesce(c.COMPANY,'') AS Company, "
        SQL &= "              ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        SQL &= "              CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        SQL &= "              coalesce(VEH.MODEL,'') AS VehicleModel,  "
        SQL &= "              coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.COMPLETEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        SQL &= "            FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        SQL &= "            WHERE ROSTATUS <> 'Canceled' AND   ROH.COMPLETEDATE >= '{0} 0:0' AND ROH.COMPLETEDATE < '{1} 0:0'   "
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.Date.AddDays(1).ToString("yyyy-MM-dd"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        Return ParseWorkOrdersDataTable(dt)
    End Function

    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim ReturnWorkOrders As New List(Of WorkOrderItem)

        For Each Row As DataRow In Results.Rows

            Dim newWO As New WorkOrderItem
            newWO.WorkOrderID = Row("OrderID")
            newWO.WorkOrderNumber = Row("OrderNumber")
            newWO.OdometerIn = Row("OdometerIn")
            newWO.OdometerOut = Row("OdometerOut")
            newWO.OrderDate = CheckDbNull(Row("OrderDate"), Nothing)
            newWO.OrderTotal = Row("OrderTotal")
            newWO.TaxTotal = Row("TaxTotal")

            Select Case Row("OrderType")
                Case "Estimate"
                    newWO.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    newWO.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    newWO.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            If Row("CustomerID") >= 0 Then
                Dim newC As New CustomerItem
                newC.CustomerID = Row("CustomerID")
                newC.Company = Row("Company")
                newC.FirstName = Row("FirstName")
                newC.LastName = Row("LastName")
                newWO.Customer = newC
            End If

            If Row("VehicleID") >= 0 Then
                Dim newV As New VehicleItem
                newV.VehicleID = Row("VehicleID")
                If Not IsDBNull(Row("VehicleYear")) Then newV.Year = Row("VehicleYear")
                newV.Make = Row("VehicleMake")
                newV.Model = Row("VehicleModel")
                newWO.Vehicle = newV
            End If

            ReturnWorkOrders.Add(newWO)

        Next

        Return ReturnWorkOrders
    End Function

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim cmd As OdbcCommand = New OdbcCommand(" UPDATE ROH SET ODOMETERIN = ?, ODOMETEROUT = ? WHERE ROID = ? ")
        cmd.Parameters.AddWithValue("@OdometerIn", WorkOrder.OdometerIn)
        cmd.Parameters.AddWithValue("@OdometerOut", WorkOrder.OdometerOut)
        cmd.Parameters.AddWithValue("@ROID", WorkOrder.WorkOrderID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim RetrunList As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        SQL &= "                   " & vbTab & "SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL &= "                                 (SELECT COUNT(DISTINCT BOT_MPI_Group.MPIGroupID)"
        SQL &= "                                 FROM BOT_MPI_Group"
        SQL &= "                                 WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL &= "                                 ) AS TotalGroups,"
        SQL &= "                                 (SELECT COUNT(DISTINCT BOT_MPI_Point.MPIPointID)"
        SQL &= "                                 FROM BOT_MPI_Group INNER JOIN"
        SQL &= "                                         BOT_MPI_GroupPoint INNER JOIN"
        SQL &= "                                               BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID"
        SQL &= "                                 WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL &= "                                 ) AS TotalPoints"
        SQL &= "                      FROM            BOT_MPI_Header t"
        SQL &= "                      WHERE        (t.IsDeleted = 0) "
        SQL &= "                      ORDER BY t.ReportTitle"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            Dim i As InspectionItem = New InspectionItem
            i.MPIHeaderID = r("MPIHeaderID")
            i.Title = r("ReportTitle")
            i.GroupCount = r("TotalGroups")
            i.PointCount = r("TotalPoints")
            RetrunList.Add(i)
        Next

        Return RetrunList
    End Function

#End Region

End Class
