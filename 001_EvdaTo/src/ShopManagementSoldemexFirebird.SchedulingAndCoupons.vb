Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement


#Region "Canned Jobs"


    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim sql As String = String.Empty
        sql &= " SELECT ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        sql &= " FROM ITEM"
        sql &= " WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> ''"
        sql &= " ORDER BY Item.Item, Item.Description"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim sql As String = String.Empty
        sql &= " SELECT ITEM.ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY"
        sql &= " FROM ITEM INNER JOIN"
        sql &= "         ROITEM ON ITEM.ITEMID = ROITEM.ITEMID"
        sql &= " WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> '' AND ROITEM.ROID = {0}"
        sql &= " ORDER BY Item.Item, Item.Description"
        sql = String.Format(sql, WorkOrder.WorkOrderID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function


#End Region


#Region "Advanced Schedules"

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim cmd As New Odbc.OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        cmd.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Gets all advanced schedule jobs
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim Schedules As New List(Of AdvancedScheduleItem)

        Dim sql As String = String.Empty
        sql &= "          SELECT BOT_LSP_ADVSCHED.AdvSchedID, ItemID AS CannedJobID, ITEM.ITEM AS Name, ITEM.DESCRIPTION AS Description, Item.CATEGORY AS CategoryID, Item.CATEGORY AS CATEGORY,BOT_LSP_AdvSched.AutoAddRec, "
        sql &= "                   BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        sql &= "                   BOT_LSP_AdvSched.DeleteOldRec"
        sql &= "          FROM ITEM INNER JOIN"
        sql &= "                 BOT_LSP_ADVSCHED ON ITEM.ITEMID = BOT_LSP_ADVSCHED.CannedJobID"
        sql &= "          WHERE ITEMTYPE = 'Labor' AND COALESCE(ITEM.DESCRIPTION, '') <> ''"
        sql &= "          ORDER BY Item.Item, Item.Description"

        For Each row As DataRow In _DatabaseConnection.FillDataTable(sql).Rows

            Dim obj As New AdvancedScheduleItem
            obj.AdvancedScheduleID = row("AdvSchedID")
            obj.AutoAddRecommendation = row("AutoAddRec")
            obj.AutoAddAppointment = row("AutoAddAppt")
            obj.LaborHours = row("ApptLaborHrs")
            obj.Recommendation = row("RecText")
            obj.OdometerInterval = row("OdoInterval")
            obj.DaysInterval = row("DaysInterval")
            obj.CannedJob.CannedJobID = row("CannedJobID")
            obj.CannedJob.Name = row("Name")
            obj.CannedJob.Description = row("Description")
            obj.CannedJob.CategoryID = CheckDbNull(row("CategoryID"), "")
            obj.CannedJob.Category = CheckDbNull(row("Category"), "")
            obj.CannedJob.DisplayName = obj.CannedJob.Name & " - " & obj.CannedJob.Description
            Schedules.Add(obj)

        Next

        Return Schedules
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim sql As String = String.Empty
        sql &= " INSERT INTO BOT_LSP_AdvSched (AdvSchedId, Rank, CannedJobId,AutoAddRec,RecText,AutoAddAppt,ApptLaborHrs,OdoInterval,DaysInterval)"
        sql &= " VALUES (GEN_ID(BOT_LSP_AdvSched_GEN, 1), 1, ?,?,?,?,?,?,?)"
        Dim cmd As New Odbc.OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmd.Parameters.AddWithValue("@AutoAddRec", CInt(AdvancedSchedule.AutoAddRecommendation))
        cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmd.Parameters.AddWithValue("@AutoAddAppt", CInt(AdvancedSchedule.AutoAddAppointment))
        cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region


#Region "Lube Sticker"

    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem

        Dim LubeSticker As LubeStickerItem = Nothing

        If Not Vehicle Is Nothing Then

            If IsNumeric(Vehicle.VehicleID) Then

                Dim sql As String = " SELECT FIRST 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                sql = String.Format(sql, Vehicle.VehicleID)

                Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)

                If data.Rows.Count = 1 Then

                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = data.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = data.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = data.Rows(0)("OilViscosity")
                    LubeSticker.Interval.Description = CheckDbNull(data.Rows(0)("OilType"), "Custom Interval")

                End If

            End If

        End If

        Return LubeSticker

    End Function

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)

        If LubeSticker.WorkOrder IsNot Nothing Then

            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then

                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then

                    Dim sql As String = "INSERT INTO BOT_LSP_Selection (SelectionID, VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (GEN_ID(BOT_LSP_Selection_GEN, 1), ?, ?, ?, ?, ?, CURRENT_TIMESTAMP)"
                    Dim Cmd As New Odbc.OdbcCommand(sql)
                    Cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Cmd)

                End If

            End If

        End If

    End Sub

#End Region


#Region "Calendars and Appointments"


    ''' <summary>
    ''' Returns a list of appointment times and counts from a start date on
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))

        Dim list As New List(Of KeyValuePair(Of Date, Integer))

        Dim sql As String = String.Empty
        sql &= "          SELECT CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE) AS AppointmentDate, COUNT(SCHEDDATE) As AppointmentCount"
        sql &= "          FROM ROH"
        sql &= "          WHERE CANCELEDDATE IS NULL AND CAST(SCHEDDATE AS DATE) >= '{0}'"
        sql &= "          GROUP BY CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE)"
        sql &= "          ORDER BY CAST(extract(year from SCHEDDATE) || '-' || extract(month from SCHEDDATE) || '-' || extract(day from SCHEDDATE) || ' 0:0:0' AS DATE) ASC"
        sql = String.Format(sql, StartDate.ToString("yyyy-MM-dd"))

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each row As DataRow In data.Rows

            list.Add(New KeyValuePair(Of Date, Integer)(CDate(row("AppointmentDate")), CInt(row("AppointmentCount"))))

        Next

        Return list

    End Function

    ''' <summary>
    ''' Gets a list of calendar ids and names, required to insert appointments
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

#End Region


#Region "Reports"


    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim FileNames As New ReportProFileNameItem
        FileNames.Data = "DATANAPA.BOT"
        FileNames.Est = "ESTNAPA.BOT"
        FileNames.Rev = "REVNAPA.BOT"
        FileNames.EstRev = "ESTREVNAPA.BOT"
        FileNames.Options = "OPTIONSNAPA.BOT"
        FileNames.Reports = "REPORTSNAPA.XML"

        Return FileNames
    End Function

#End Region


#Region "ConnectionSettings"


    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("TRACS", "ccfhmm")
    End Function


#End Region

#Region "Signatures"

    ''' <summary>
    ''' Returns the signature for the given work order id
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        Dim sig As New SignatureItem
        Dim data As DataTable = _DatabaseConnection.FillDataTable("SELECT FIRST 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & WorkOrder.WorkOrderID)
        If data.Rows.Count = 1 Then
            sig.Signature = System.Text.Encoding.UTF8.GetString(data.Rows(0)("SignatureImage"))
            sig.DateTimeStamp = data.Rows(0)("DateTimeStamp")
        End If

        Return sig

    End Function

#End Region


#Region "Coupons"


    ''' <summary>
    ''' Gets a list of coupons that should be printed based on the inputted work order
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim list As New List(Of CouponItem)

        Dim sql As String = String.Empty
        sql &= "  SELECT    DISTINCT  BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        sql &= "                           ITEM.CATEGORY AS CategoryDescription "
        sql &= "  FROM          ROH INNER JOIN"
        sql &= "                RECSERV ON ROH.VEHID = RECSERV.VEHID INNER JOIN"
        sql &= "                ITEM ON RECSERV.ITEMID = ITEM.ITEMID INNER JOIN"
        sql &= "                BOT_Report_Coupons ON ITEM.CATEGORY = BOT_Report_Coupons.CATEGORYID"
        sql &= "  WHERE     ROH.ROID =  {0}"
        sql = String.Format(sql, WorkOrder.WorkOrderID)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each row As DataRow In data.Rows

            list.Add(New CouponItem(row("CouponID"),
                                    row("CouponTitle"),
                                    row("CouponDescription"),
                                    row("CouponDisclaimer"),
                                    row("CategoryID"),
                                    row("CategoryDescription")))

        Next

        Return list

    End Function

    ''' <summary>
    ''' Returns a list of all coupons
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim list As New List(Of CouponItem)

        Dim sql As String = String.Empty
        sql &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        sql &= "                          BOT_Report_Coupons.CategoryID AS CategoryDescription"
        sql &= " FROM            BOT_Report_Coupons "

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each row As DataRow In data.Rows

            list.Add(New CouponItem(row("CouponID"),
                                    row("CouponTitle"),
                                    row("CouponDescription"),
                                    row("CouponDisclaimer"),
                                    row("CategoryID"),
                                    row("CategoryDescription")))

        Next

        Return list

    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim cmd As New Odbc.OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim sql As String = String.Empty
        sql &= "   INSERT INTO BOT_Report_Coupons (CouponID, CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        sql &= "   VALUES ( NEXT VALUE FOR BOT_Report_Coupons_GEN, '{0}', '{1}', '{2}', '{3}' )"
        sql = String.Format(sql, Parameter(Coupon.Title), Parameter(Coupon.Description), Parameter(Coupon.Disclaimer), Parameter(Coupon.CategoryID))
        _DatabaseConnection.Execute(sql)

    End Sub


#End Region

#Region "Appointments and Calendars"

#End Region


#Region "Work Orders"


    ''' <summary>
    ''' Returns all options work orders for the given customer
    ''' </summary>
    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= " SELECT distinct "
        sql &= "     ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        sql &= "     ROH.CUSTID as CustomerID, "
        sql &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        sql &= "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        sql &= "     coalesce(c.COMPANY,'') AS Company, "
        sql &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        sql &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        sql &= "     coalesce(VEH.MODEL,'') AS VehicleModel,  "
        sql &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.CREATEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        sql &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        sql &= "   WHERE ROSTATUS <> 'Canceled' AND ROH.CUSTID = " & Customer.CustomerID
        sql = String.Format(sql, Customer.CustomerID)

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))
    End Function


    ''' <summary>
    ''' Returns all work orders where the work order number, company or last name has the given search text
    ''' </summary>
    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= "          SELECT distinct "
        sql &= "              ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        sql &= "              ROH.CUSTID as CustomerID, "
        sql &= "              case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        sql &= "              coalesce(c.FIRSTNAME,'') AS FirstName, "
        sql &= "              coalesce(c.COMPANY,'') AS Company, "
        sql &= "              ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        sql &= "              CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        sql &= "              coalesce(VEH.MODEL,'') AS VehicleModel,  "
        sql &= "              coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.CREATEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        sql &= "            FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        sql &= "            WHERE ROSTATUS <> 'Canceled' AND ( CAST(RONUM AS varchar(50)) LIKE '%{0}%' OR COMPANY  LIKE '%{0}%'  OR LASTNAME  LIKE '%{0}%'   )"
        sql = String.Format(sql, Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function


    Public Overrides Function GetWorkOrders(StartDate As Date, EndDate As Date) As List(Of WorkOrderItem)
        Dim sql As String = String.Empty
        sql &= "          SELECT distinct "
        sql &= "              ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        sql &= "              ROH.CUSTID as CustomerID, "
        sql &= "              case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        sql &= "              coalesce(c.FIRSTNAME,'') AS FirstName, "
        sql &= "              coalesce(c.COMPANY,'') AS Company, "
        sql &= "              ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        sql &= "              CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        sql &= "              coalesce(VEH.MODEL,'') AS VehicleModel,  "
        sql &= "              coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, ROH.COMPLETEDATE AS OrderDate, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        sql &= "            FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        sql &= "            WHERE ROSTATUS <> 'Canceled' AND   ROH.COMPLETEDATE >= '{0} 0:0' AND ROH.COMPLETEDATE < '{1} 0:0'   "
        sql = String.Format(sql, StartDate.ToString("yyyy-MM-dd"), EndDate.Date.AddDays(1).ToString("yyyy-MM-dd"))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function

    Private Function ParseWorkOrdersDataTable(Results As DataTable) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)
        For Each row As DataRow In Results.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = row("OrderID")
            WorkOrder.WorkOrderNumber = row("OrderNumber")
            WorkOrder.OdometerIn = row("OdometerIn")
            WorkOrder.OdometerOut = row("OdometerOut")
            WorkOrder.OrderDate = CheckDbNull(row("OrderDate"), Nothing)
            WorkOrder.OrderTotal = row("OrderTotal")
            WorkOrder.TaxTotal = row("TaxTotal")

            Select Case row("OrderType")
                Case "Estimate"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select

            If row("CustomerID") >= 0 Then
                Dim customer As New CustomerItem
                customer.CustomerID = row("CustomerID")
                customer.Company = row("Company")
                customer.FirstName = row("FirstName")
                customer.LastName = row("LastName")
                WorkOrder.Customer = customer
            End If

            If row("VehicleID") >= 0 Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = row("VehicleID")
                If Not IsDBNull(row("VehicleYear")) Then
                    Vehicle.Year = row("VehicleYear")
                End If

                Vehicle.Make = row("VehicleMake")
                Vehicle.Model = row("VehicleModel")
                WorkOrder.Vehicle = Vehicle
            End If
            WorkOrders.Add(WorkOrder)

        Next
        Return WorkOrders
    End Function


    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim cmd As New Odbc.OdbcCommand(" UPDATE ROH SET ODOMETERIN = ?, ODOMETEROUT = ? WHERE ROID = ? ")
        cmd.Parameters.AddWithValue("@OdometerIn", WorkOrder.OdometerIn)
        cmd.Parameters.AddWithValue("@OdometerOut", WorkOrder.OdometerOut)
        cmd.Parameters.AddWithValue("@ROID", WorkOrder.WorkOrderID)
        _DatabaseConnection.Execute(cmd)
    End Sub


#End Region

#Region "Inspections"

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)

        Dim list As New List(Of InspectionItem)

        Dim sql As String = String.Empty
        sql &= "                   " & vbTab & "SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        sql &= "                                 (SELECT COUNT(DISTINCT BOT_MPI_Group.MPIGroupID)"
        sql &= "                                 FROM BOT_MPI_Group"
        sql &= "                                 WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        sql &= "                                 ) AS TotalGroups,"
        sql &= "                                 (SELECT COUNT(DISTINCT BOT_MPI_Point.MPIPointID)"
        sql &= "                                 FROM BOT_MPI_Group INNER JOIN"
        sql &= "                                         BOT_MPI_GroupPoint INNER JOIN"
        sql &= "                                               BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID"
        sql &= "                                 WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        sql &= "                                 ) AS TotalPoints"
        sql &= "                      FROM            BOT_MPI_Header t"
        sql &= "                      WHERE        (t.IsDeleted = 0) "
        sql &= "                      ORDER BY t.ReportTitle"
        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each row As DataRow In data.Rows

            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = row("MPIHeaderID")
            Inspection.Title = row("ReportTitle")
            Inspection.GroupCount = row("TotalGroups")
            Inspection.PointCount = row("TotalPoints")

            list.Add(Inspection)

        Next

        Return list

    End Function

#End Region


End Class
