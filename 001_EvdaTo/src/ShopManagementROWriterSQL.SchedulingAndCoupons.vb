Imports System.Data.Common
Imports System.Web.Script.Serialization
Imports EvdaTo.EstimatePaySchedule
Imports System.Data.Odbc
Imports EvdaTo.EstimatePayLineItem

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    Private _DatabaseConnectionSettings As DatabaseConnectionSettings

    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        ParseCannedJobsDataTable = New List(Of CannedJobItem)

        For Each JobRow As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem()
            CannedJob.CannedJobID = JobRow("CannedJobID").ToString
            CannedJob.Name = JobRow("Name")
            CannedJob.Description = JobRow("Description")
            CannedJob.CategoryID = CheckDbNull(JobRow("CategoryID"), String.Empty)
            CannedJob.Category = CheckDbNull(JobRow("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.CategoryID & CannedJob.Name & " - " & CannedJob.Description
            CannedJobs.Add(CannedJob)
        Next
        Return CannedJobs
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP As [Name], Labor_Op.DESC_LINES AS [Description], Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL = SQL & " FROM Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        SQL = SQL & " WHERE Labor_Op.DESC_LINES <> ''"
        SQL = SQL & " ORDER BY Labor_Op.Labor_OP, Labor_OP.DESC_LINES"

        Dim CannedJobs = _DatabaseConnection.FillDataTable(SQL)

        Return ParseCannedJobsDataTable(CannedJobs)
    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL = SQL & " FROM ELABOR INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON (ELABOR.CATAGORY = Labor_Op.CATAGORY) AND (ELABOR.LABOR_OP = Labor_Op.LABOR_OP)"
        SQL = SQL & " WHERE ((Labor_Op.DESC_LINES)<>'') AND ELABOR.RO_NO = '{0}' AND DECLINED <> 1"
        SQL = SQL & " UNION ALL"
        SQL = SQL & " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL = SQL & " FROM LABOR INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON (LABOR.CATAGORY = Labor_Op.CATAGORY) AND (LABOR.LABOR_OP = Labor_Op.LABOR_OP)"
        SQL = SQL & " WHERE ((Labor_Op.DESC_LINES)<>'') AND LABOR.RO_NO = '{0}' AND DECLINED <> 1"
        SQL = SQL & "  ORDER BY Name, Description"
        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))

        Dim CannedJobs = _DatabaseConnection.FillDataTable(SQL)

        Return ParseCannedJobsDataTable(CannedJobs)
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim DeleteCommand As New Odbc.OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        DeleteCommand.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(DeleteCommand)
    End Sub

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim Results As New List(Of AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT BOT_LSP_AdvSched.AdvSchedId, Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category, BOT_LSP_AdvSched.AutoAddRec, BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, BOT_LSP_AdvSched.DeleteOldRec"
        SQL = SQL & " FROM BOT_LSP_AdvSched INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON BOT_LSP_AdvSched.CannedJobId = Labor_Op.row_GUID"
        SQL = SQL & " WHERE (((Labor_Op.DESC_LINES)<>''))"
        SQL = SQL & " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"

        Dim AdvancedSchedules As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each DbRow As DataRow In AdvancedSchedules.Rows
            Dim Item As New AdvancedScheduleItem()
            Item.AdvancedScheduleID = DbRow("AdvSchedID")
            Item.AutoAddRecommendation = DbRow("AutoAddRec")
            Item.AutoAddAppointment = DbRow("AutoAddAppt")
            Item.LaborHours = DbRow("ApptLaborHrs")

            Item.Recommendation = DbRow("RecText")
            Item.OdometerInterval = DbRow("OdoInterval")
            Item.DaysInterval = DbRow("DaysInterval")

            Item.CannedJob.CannedJobID = DbRow("CannedJobID").ToString
            Item.CannedJob.Name = DbRow("Name")
            Item.CannedJob.Description = DbRow("Description")
            Item.CannedJob.CategoryID = CheckDbNull(DbRow("CategoryID"), String.Empty)
            Item.CannedJob.Category = CheckDbNull(DbRow("Category"), String.Empty)
            Item.CannedJob.DisplayName = Item.CannedJob.CategoryID & Item.CannedJob.Name & " - " & Item.CannedJob.Description

            Results.Add(Item)
        Next
        Return Results
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL = SQL & "    INSERT INTO  BOT_LSP_AdvSched (Rank, CannedJobId,AutoAddRec,RecText,AutoAddAppt,ApptLaborHrs,OdoInterval,DaysInterval)"
        SQL = SQL & "          VALUES (1, ?,?,?,?,?,?,?)"

        Dim SaveCommand As New Odbc.OdbcCommand(SQL)

        SaveCommand.Parameters.AddWithValue("@CannedJobID", Guid.Parse(AdvancedSchedule.CannedJob.CannedJobID))
        SaveCommand.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        SaveCommand.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        SaveCommand.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        SaveCommand.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        SaveCommand.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        SaveCommand.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(SaveCommand)
    End Sub

    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Item As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String
                SQL = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)

                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

                If Results.Rows.Count = 1 Then
                    Item = New LubeStickerItem()

                    Item.Interval.AddDays = Results.Rows(0)("AddDays")
                    Item.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    Item.Viscosity = CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)

                    Item.Interval.Description = CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return Item
    End Function

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim SQL As String
                    SQL = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"

                    Dim SaveCommand As New Odbc.OdbcCommand(SQL)
                    SaveCommand.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    SaveCommand.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    SaveCommand.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    SaveCommand.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    SaveCommand.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)

                    _DatabaseConnection.Execute(SaveCommand)
                End If
            End If
        End If
    End Sub

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Results As New List(Of KeyValuePair(Of Date, Integer))
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT Appoints.DATE AS AppointmentDate, COUNT(Date) As AppointmentCount"
        SQL = SQL & " FROM Appoints"
        SQL = SQL & " WHERE Appoints.Date >= '{0}'"
        SQL = SQL & " GROUP BY Appoints.date"
        SQL = SQL & " ORDER BY Appoints.DATE ASC"
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))

        Dim Appointments As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Appointment As DataRow In Appointments.Rows
            Results.Add(New KeyValuePair(Of Date, Integer)(Appointment("AppointmentDate"), Appointment("AppointmentCount")))
        Next
        Return Results
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        Dim SQL As String
        SQL = "UPDATE Appoints SET [Status] = 'C' WHERE row_GUID = '{" & Parameter(Appointment.AppointmentID) & "}'"
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim Results As New ReportProFileNameItem()

        Results.Data = "DATAROWSQL.BOT"
        Results.Est = "ESTROWSQL.BOT"
        Results.Options = "OPTIONSROWSQL.BOT"
        Results.Reports = "REPORTSROWSQL.XML"

        Return Results
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        If _DatabaseConnectionSettings IsNot Nothing Then
            Return _DatabaseConnectionSettings
        End If

        Dim DatabaseConnectionConfig As New ConnectionConfig()

        Dim DatabaseConnection As DatabaseConnectionManager = Nothing
        Dim DatabaseConnectionsToTry As New List(Of DatabaseConnectionSettings)
        DatabaseConnectionsToTry.Add(New DatabaseConnectionSettings("ROW_Support", "<SUPPORT_DB_PASSWORD>", DatabaseConnectionConfig.DSN))
        DatabaseConnectionsToTry.Add(New DatabaseConnectionSettings("sa", "<ADMIN_DB_PASSWORD>", DatabaseConnectionConfig.DSN))

        For Each DatabaseCredentials As DatabaseConnectionSettings In DatabaseConnectionsToTry
            DatabaseConnection = New DatabaseConnectionManager(DatabaseCredentials)

            If DatabaseConnection.IsValidConnection Then
                _DatabaseConnectionSettings = DatabaseCredentials
                Return DatabaseCredentials
            End If
        Next

        Return New DatabaseConnectionSettings()
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Results As New SignatureItem

        If WorkOrder.WorkOrderID <> String.Empty Then
            Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Parameter(WorkOrder.WorkOrderID) & "'"

            Dim RecentSignatures As DataTable = _DatabaseConnection.FillDataTable(SQL)

            If RecentSignatures.Rows.Count = 1 Then
                Results.Signature = RecentSignatures.Rows(0)("SignatureImage")
                Results.DateTimeStamp = RecentSignatures.Rows(0)("DateTimeStamp")
            End If
        End If

        Return Results
    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Results As New List(Of CouponItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT DISTINCT BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, "
        SQL = SQL & " 				BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, Catagory.Descript AS CategoryDescription"
        SQL = SQL & " FROM BOT_Report_Coupons INNER JOIN "
        SQL = SQL & " 		Catagory ON BOT_Report_Coupons.CategoryID = Catagory.CATAGORY, "
        SQL = SQL & " 		RO INNER JOIN "
        SQL = SQL & " 		Due ON (RO.CUST_NO = Due.CUST) AND (RO.VEH_NO = Due.VEH)"
        SQL = SQL & " WHERE  CASE WHEN  Due.Operation IS NOT NULL AND Due.Operation <> '' THEN  "
        SQL = SQL & " 			LEFT(Due.Operation, LEN(Due.Operation) - 3)  ELSE 'n/a'  END = Catagory.Catagory AND  RO.RO_NO = '{0}'"
        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))

        Dim Coupons As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Coupon As DataRow In Coupons.Rows
            Results.Add(New CouponItem(Coupon("CouponID"), Coupon("CouponTitle"), Coupon("CouponDescription"), Coupon("CouponDisclaimer"), Coupon("CategoryID"), Coupon("CategoryDescription")))
        Next
        Return Results
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Results As New List(Of CouponItem)
        Dim SQL As String = String.Empty
        SQL = SQL & " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL = SQL & "                          CATAGORY.Descript AS CategoryDescription"
        SQL = SQL & " FROM            BOT_Report_Coupons INNER JOIN"
        SQL = SQL & "                          CATAGORY ON BOT_Report_Coupons.CategoryId = CATAGORY.CATAGORY"

        Dim Coupons As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Coupon As DataRow In Coupons.Rows
            Results.Add(New CouponItem(Coupon("CouponID"), Coupon("CouponTitle"), Coupon("CouponDescription"), Coupon("CouponDisclaimer"), Coupon("CategoryID"), Coupon("CategoryDescription")))
        Next
        Return Results
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim DeleteCommand As New Odbc.OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        DeleteCommand.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(DeleteCommand)
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty

        SQL = SQL & "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL = SQL & "   SELECT '{0}', '{1}', '{2}', '{3}'"

        SQL = String.Format(SQL, {Parameter(Coupon.Title), Parameter(Coupon.Description), Parameter(Coupon.Disclaimer), Parameter(Coupon.CategoryID)})

        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = String.Empty

        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                SQL = "UPDATE ERO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.RepairOrder
                SQL = "UPDATE RO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
            Case WorkOrderItem.OrderType.Invoice
                SQL = "UPDATE HRO SET MileageIn = {1}, MILAGE = {2} WHERE RO_NO = '{0}'"
        End Select

        If SQL <> String.Empty Then
            SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID), WorkOrder.OdometerIn, WorkOrder.OdometerOut)

            _DatabaseConnection.Execute(SQL)
        End If

    End Sub

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Results As New List(Of InspectionItem)

        Dim SQL As String = " SELECT MPIHeaderID, ReportTitle FROM BOT_MPI_Header WHERE IsDeleted = 0 ORDER BY ReportTitle"

        Dim Templates As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each TemplateRow As DataRow In Templates.Rows
            Dim Item As New InspectionItem()
            Item.MPIHeaderID = TemplateRow("MPIHeaderID")
            Item.Title = TemplateRow("ReportTitle")

            Results.Add(Item)
        Next
        Return Results
    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty

        SQL = SQL & " 		              DECLARE  @ShopPhone nvarchar(50) "
        SQL = SQL & " 		              SET @ShopPhone = '{0}'"
        SQL = SQL & "                       SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        SQL = SQL & "                                                ISNULL(dbo.CATAGORY.DESCRIPT, '') AS Category, "
        SQL = SQL & "                       						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, "
        SQL = SQL & "                       						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        SQL = SQL & "                                                ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        SQL = SQL & "                       FROM            dbo.BOT_MPI_Header INNER JOIN"
        SQL = SQL & "                                                dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL = SQL & "                                                dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL = SQL & "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        SQL = SQL & "                                                dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        SQL = SQL & "                                                dbo.Catagory ON dbo.BOT_MPI_Point.CategoryID = dbo.Catagory.CATAGORY"
        SQL = SQL & "                       WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'"
        SQL = SQL & "                       ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "
        SQL = String.Format(SQL, Parameter(GetShop.Phone), Parameter(MPIHeaderID))

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        Dim DeleteCommand As New Odbc.OdbcCommand("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = ?")
        DeleteCommand.Parameters.AddWithValue("@MPIHeaderID", MPIHeaderID)

        _DatabaseConnection.Execute(DeleteCommand)

    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim SQL As String

        SQL = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        SQL = String.Format(SQL, Parameter(ReportTitle))
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim Results As New List(Of InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL = SQL & "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL = SQL & "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL = SQL & "                  FROM            BOT_MPI_Point INNER JOIN"
        SQL = SQL & "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL = SQL & "                                           BOT_MPI_Header INNER JOIN"
        SQL = SQL & "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL = SQL & "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL = SQL & "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim Group As New InspectionGroupItem
        For Each PointRow As DataRow In _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(MPIHeaderID))).Rows
            If Group.MPIGroupID <> PointRow("MPIGroupID").ToString Then
                Group = New InspectionGroupItem(PointRow("MPIGroupID"), PointRow("GroupName"), PointRow("GroupSequence"))
                Results.Add(Group)
            End If

            If PointRow("Description") <> String.Empty Then
                Group.Points.Add(New InspectionPointItem(PointRow("MPIPointID"), Group.MPIGroupID, PointRow("Description"), PointRow("PointSequence")))
            End If
        Next
        Return Results
    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim DeleteCommand As New Odbc.OdbcCommand(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = ?")
        DeleteCommand.Parameters.AddWithValue("@MPIGroupID", Group.MPIGroupID)

        _DatabaseConnection.Execute(DeleteCommand)
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim DeleteCommand As New Odbc.OdbcCommand("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = ? AND MPIPointID = ?")
        DeleteCommand.Parameters.AddWithValue("@MPIGroupID", Point.MPIGroupID)
        DeleteCommand.Parameters.AddWithValue("@MPIPointID", Point.MPIPointID)

        _DatabaseConnection.Execute(DeleteCommand)
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty

        SQL = SQL & " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL = SQL & " VALUES (?, ?, ?) SELECT scope_identity() as MPIGroupID "

        Dim SaveCommand As New Odbc.OdbcCommand(SQL)
        SaveCommand.Parameters.AddWithValue("@MPIHeaderID", Group.MPIHeaderID)
        SaveCommand.Parameters.AddWithValue("@GroupName", Group.GroupName)
        SaveCommand.Parameters.AddWithValue("@SequenceNo", Group.Sequence)

        Return _DatabaseConnection.Scalar(SaveCommand)

    End Function


End Class
