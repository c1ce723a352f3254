Imports System.Data.Odbc
Imports Newtonsoft.Json
Partial Public Class ShopManagementMKey
    Inherits ShopManagement

#Region "Appointments"

    Public Overrides Function GetVehicleOdometerPerDay(ByVal Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim AverageOdometerPerDay As Integer = 0

        Dim Query As String = String.Empty
        Query &= " SELECT TOP 1 Odom = CASE WHEN ISNULL(Veh_MilesIn, 0) > ISNULL(veh_Miles, 0) THEN ISNULL(Veh_MilesIn, 0) ELSE ISNULL(veh_Miles, 0) END, close_date AS DatePosted"
        Query &= " FROM WO_MAIN INNER JOIN Vehicle ON WO_MAIN.Vehicle_ID = Vehicle.Vehicle_ID  "
        Query &= " WHERE (ISNULL(Veh_MilesIn, 0) <> 0 OR ISNULL(veh_Miles, 0) <> 0) AND close_date IS NOT NULL AND vehicle.id = '{0}'"
        Query &= " ORDER BY CASE WHEN Veh_MilesIn > veh_Miles THEN Veh_MilesIn ELSE veh_Miles END"
        Query = String.Format(Query, Utilities.Parameter(Vehicle.VehicleID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        If Results.Rows.Count > 0 Then
            Dim Odometer As Integer = CInt(Results.Rows(0)("Odom"))
            Dim DatePerformed As Date = CDate(Results.Rows(0)("DatePosted"))

            Dim CurrentOdom As Integer = CurrentOdometer
            Dim CurrentDate As Date = Date.Today

            Dim Days As Integer = DateDiff(DateInterval.Day, DatePerformed, CurrentDate)
            Dim DeltaOdom As Integer = CurrentOdom - Odometer
            If Days > 0 Then
                AverageOdometerPerDay = DeltaOdom / Days
                If AverageOdometerPerDay < 0 Then AverageOdometerPerDay = 0
            End If
        End If

        Return AverageOdometerPerDay
    End Function

    Public Overrides Function InsertAppointment(ByVal Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer Is Nothing Then Return Appointment
        If Appointment.Vehicle Is Nothing Then Return Appointment

        Dim Query As New System.Text.StringBuilder

        Query.Append(" DECLARE @StartDate datetime")
        Query.Append(" DECLARE @StartTime nvarchar(10)")
        Query.Append(" DECLARE @ResourceID int")
        Query.Append(" SET @StartDate = '{0}'")
        Query.Append(" SET @StartTime = '{1}'")
        Query.Append(" SET @ResourceID = (SELECT TOP 1 ResourceID FROM Resources WHERE ResourceName = '{2}')")

        Query.Append(" SELECT TOP 1 AppointmentID")
        Query.Append(" FROM Appointment ")
        Query.Append(" WHERE Appointment.[Status] = 'Available' AND  AppDate  >= @StartDate")
        Query.Append(" 			AND (CAST(AppDate AS DATE) > CAST(@StartDate AS DATE) OR CAST('1960-01-01 ' + TimeSlot AS datetime) >= CAST('1960-01-01 ' + @StartTime AS datetime)) ")
        Query.Append(" 			AND Appointment.ResourceID = @ResourceID")
        Query.Append(" ORDER BY CAST(CONVERT(char(10), AppDate,126) + ' ' + TimeSlot As datetime)")
        Dim CommandText As String = String.Format(Query.ToString, Appointment.AppointmentDate.ToString("yyyy-MM-dd"), Appointment.AppointmentDate.ToString("hh:mm tt"), Utilities.Parameter(Appointment.CalendarName))

        Dim Result As Object = _DatabaseConnection.Scalar(CommandText)
        If Result Is Nothing Then Return Appointment
        If IsDBNull(Result) Then Return Appointment

        Appointment.AppointmentID = CStr(Result)

        Dim UpdateCommandText As String = String.Empty

        UpdateCommandText &= "   DECLARE @AppointmentID int"
        UpdateCommandText &= "   DECLARE @ServiceID int"
        UpdateCommandText &= "   DECLARE @CategoryID int"
        UpdateCommandText &= "   DECLARE @CustomerID int"
        UpdateCommandText &= "   DECLARE @VehicleID int"
        UpdateCommandText &= "   DECLARE @ResourceID int"
        UpdateCommandText &= "   DECLARE @Notes nvarchar(255)"
        UpdateCommandText &= "   SET @AppointmentID = ?"
        UpdateCommandText &= "   SET @CustomerID = ?"
        UpdateCommandText &= "   SET @VehicleID = ?"
        UpdateCommandText &= "   SET @Notes = ?"
        UpdateCommandText &= "   SET @CategoryID = ?"
        UpdateCommandText &= "   SET @ServiceID = ("
        UpdateCommandText &= " 		SELECT ServiceID "
        UpdateCommandText &= " 		FROM LineClass INNER JOIN"
        UpdateCommandText &= " 			LineClassCategoryGroupMap ON LineClass.ID = LineClassCategoryGroupMap.CGID INNER JOIN"
        UpdateCommandText &= " 			CategoryGroup ON LineClassCategoryGroupMap.DefaultClassID = CategoryGroup.DefaultClassID INNER JOIN"
        UpdateCommandText &= " 			[Services] ON CategoryGroup.CategoryName = [Services].[Description]"
        UpdateCommandText &= " 		WHERE [Services].IsActive = 1 AND LineClass.ID = @CategoryID "
        UpdateCommandText &= "   )"

        UpdateCommandText &= "   IF @ServiceID IS NULL"
        UpdateCommandText &= " 	BEGIN"
        UpdateCommandText &= " 		SET @ServiceID = (SELECT ServiceID FROM [Services] WHERE IsActive = 1 AND [Description] = 'Other')"
        UpdateCommandText &= " 	END"

        UpdateCommandText &= "    IF @ServiceID IS NOT NULL"
        UpdateCommandText &= " 		BEGIN"
        UpdateCommandText &= " 			DECLARE @Customer nvarchar(20)"
        UpdateCommandText &= " 			DECLARE @Vehicle nvarchar(20)"
        UpdateCommandText &= " 			SET @Customer = (SELECT TOP 1 CUST_ID FROM customer_table WHERE ID = @CustomerID)"
        UpdateCommandText &= " 			SET @Vehicle = (SELECT TOP 1 VEHICLE_ID FROM vehicle WHERE ID = @VehicleID)"
        UpdateCommandText &= " 			UPDATE Appointment"
        UpdateCommandText &= " 				SET CustomerID = @Customer,"
        UpdateCommandText &= " 					[Status] = 'Scheduled',"
        UpdateCommandText &= " 					VehicleID = @Vehicle,"
        UpdateCommandText &= " 					ServiceID = @ServiceID,"
        UpdateCommandText &= " 					EstimateID = '',"
        UpdateCommandText &= " 					Notes = @Notes,"
        UpdateCommandText &= " 					LastModified = getdate(),"
        UpdateCommandText &= " 					UserIndicator = ''"
        UpdateCommandText &= " 			WHERE AppointmentID = @AppointmentID"
        UpdateCommandText &= " 		END"


        Dim UpdateCommand As New Odbc.OdbcCommand(UpdateCommandText)
        UpdateCommand.Parameters.AddWithValue("@AppointmentID", Appointment.AppointmentID)
        UpdateCommand.Parameters.AddWithValue("@CustomerID", Appointment.Customer.CustomerID)
        UpdateCommand.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
        UpdateCommand.Parameters.AddWithValue("@Notes", If(Appointment.Note, String.Empty))
        UpdateCommand.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))
        _DatabaseConnection.Execute(UpdateCommand)

        Return Appointment
    End Function
#End Region


#Region "Black Out Dates"
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim Items As New List(Of Date)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM[BOT_LSP_BlackOut] ORDER BY BlackOutDate")
        For Each Row As DataRow In Results.Rows
            Items.Add(CDate(Row("BlackOutDate")))
        Next

        Return Items
    End Function

    Public Overrides Sub DeleteBlackOutDate(ByVal BlackOutDate As Date)
        Dim Command As String = String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd"))
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        Dim Command As String = String.Format("INSERT INTO [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        _DatabaseConnection.Execute(Command)
    End Sub
#End Region

#Region "Recommendations"
    Public Overrides Function InsertRecommendation(ByVal Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function
#End Region

#Region "Printing"

    Public Overrides Sub InsertCloudPrint(ByVal CloudPrint As CloudPrintItem)

        Dim CommandText As String = String.Empty
        CommandText &= " INSERT INTO BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        CommandText &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"


        Dim Command As New Odbc.OdbcCommand(CommandText)
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Canned Jobs"

    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)
    End Sub

    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)
        Dim Items As New List(Of CannedJobItem)
        For Each Row As DataRow In Results.Rows
            Dim Item As New CannedJobItem
            Item.CannedJobID = CStr(Row("SalesPackageID"))
            Item.Name = CStr(Row("SalesPackageName"))
            Item.Description = CStr(Row("Description"))
            Item.CategoryID = CStr(Utilities.CheckDbNull(Row("CategoryID"), String.Empty))
            Item.Category = CStr(Utilities.CheckDbNull(Row("Category"), String.Empty))
            Item.DisplayName = Item.Description
            Items.Add(Item)
        Next

        Return Items
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim Query As String = String.Empty
        Query += " SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        Query += " FROM            SalesPackage sp LEFT OUTER JOIN"
        Query += " 				(select  SalesPackageID, ID,  Descr"
        Query += " 					from ("
        Query += " 						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        Query += " 							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        Query += " 						FROM LineClass INNER JOIN"
        Query += " 								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        Query += " 						WHERE SalesPackageItem.LineClass IS NOT NULL"
        Query += " 					) temp"
        Query += " 					where roworder = 1"
        Query += " 					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        Query += " ORDER BY sp.SalesPackageName, sp.Description"


        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        Return ParseCannedJobsDataTable(Results)
    End Function

    Public Overrides Function GetCannedJobs(ByVal WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim Query As String = String.Empty
        Query += " SELECT   DISTINCT     sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        Query += " FROM           wo_item INNER JOIN "
        Query += "				SalesPackage sp ON wo_item.SalesPkg = sp.Description LEFT OUTER JOIN"
        Query += " 					(select  SalesPackageID, ID,  Descr"
        Query += " 						from ("
        Query += " 							select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        Query += " 								over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        Query += " 							FROM LineClass INNER JOIN"
        Query += " 									SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        Query += " 							WHERE SalesPackageItem.LineClass IS NOT NULL"
        Query += " 						) temp"
        Query += " 						where roworder = 1"
        Query += " 						 ) t1 ON sp.SalesPackageID = t1.SalesPackageID "
        Query += " WHERE wo_item.wo_id = '{0}'"
        Query = String.Format(Query, Utilities.Parameter(WorkOrder.WorkOrderID))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        Return ParseCannedJobsDataTable(Results)
    End Function

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim Query As String = String.Empty
        Query &= "  SELECT    BOT_LSP_AdvSched.AdvSchedId, sp.SalesPackageID AS CannedJobId, sp.SalesPackageName AS [Name], sp.Description, t1.ID AS CategoryID, t1.Descr AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        Query &= "                           BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        Query &= "                           BOT_LSP_AdvSched.DeleteOldRec  "
        Query &= "  FROM           BOT_LSP_AdvSched INNER JOIN "
        Query &= " 				SalesPackage sp ON BOT_LSP_AdvSched.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
        Query &= "  				(select  SalesPackageID, ID,  Descr"
        Query &= "  					from ("
        Query &= "  						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        Query &= "  							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        Query &= "  						FROM LineClass INNER JOIN"
        Query &= "  								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        Query &= "  						WHERE SalesPackageItem.LineClass IS NOT NULL"
        Query &= "  					) temp"
        Query &= "  					where roworder = 1"
        Query &= "  					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        Query &= "  ORDER BY sp.SalesPackageName, sp.Description"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

        Dim AdvancedSchedules As New List(Of AdvancedScheduleItem)
        For Each Row As DataRow In Results.Rows
            Dim AdvancedSchedule As New AdvancedScheduleItem
            AdvancedSchedule.AdvancedScheduleID = CStr(Row("AdvSchedID"))
            AdvancedSchedule.AutoAddRecommendation = CBool(Row("AutoAddRec"))
            AdvancedSchedule.AutoAddAppointment = CBool(Row("AutoAddAppt"))
            AdvancedSchedule.LaborHours = CDec(Row("ApptLaborHrs"))
            AdvancedSchedule.Recommendation = CStr(Row("RecText"))
            AdvancedSchedule.OdometerInterval = CInt(Row("OdoInterval"))
            AdvancedSchedule.DaysInterval = CInt(Row("DaysInterval"))
            AdvancedSchedule.CannedJob.CannedJobID = CStr(Row("CannedJobID"))
            AdvancedSchedule.CannedJob.Name = CStr(Row("Name"))
            AdvancedSchedule.CannedJob.Description = CStr(Row("Description"))
            AdvancedSchedule.CannedJob.CategoryID = CStr(Utilities.CheckDbNull(Row("CategoryID"), String.Empty))
            AdvancedSchedule.CannedJob.Category = CStr(Utilities.CheckDbNull(Row("Category"), String.Empty))
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Description

            AdvancedSchedules.Add(AdvancedSchedule)
        Next

        Return AdvancedSchedules
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As String = "DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?"
        Dim SqlCommand As New Odbc.OdbcCommand(Command)
        SqlCommand.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

    Public Overrides Sub InsertAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As String = String.Empty
        Command &= " DECLARE @Rank int"
        Command &= " SET @Rank = (SELECT ISNULL(MAX([Rank]) + 1, 1) FROM BOT_LSP_AdvSched)"
        Command &= " INSERT INTO  [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        Command &= " VALUES (@Rank, ?,?,?,?,?,?,?)"
        Dim SqlCommand As New Odbc.OdbcCommand(Command)
        SqlCommand.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        SqlCommand.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        SqlCommand.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        SqlCommand.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        SqlCommand.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        SqlCommand.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        SqlCommand.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

#End Region

#Region "Lube Stickers"

    Public Overrides Function GetLubeStickerSelection(ByVal Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing
        If Vehicle Is Nothing Then Return LubeSticker
        If Vehicle.VehicleID = String.Empty Then Return LubeSticker

        Dim Query As String = " SELECT TOP 1 * FROM  BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
        Query = String.Format(Query, Utilities.Parameter(Vehicle.VehicleID))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        If Results.Rows.Count <> 1 Then Return LubeSticker

        LubeSticker = New LubeStickerItem
        LubeSticker.Interval.AddDays = CInt(Results.Rows(0)("AddDays"))
        LubeSticker.Interval.AddOdometer = CInt(Results.Rows(0)("AddOdom"))
        LubeSticker.Viscosity = CStr(Utilities.CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty))
        LubeSticker.Interval.Description = CStr(Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval"))

        Return LubeSticker
    End Function

    Public Overrides Sub InsertLubeStickerSelection(ByVal LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder Is Nothing Then Exit Sub
        If LubeSticker.WorkOrder.Vehicle Is Nothing Then Exit Sub
        If LubeSticker.WorkOrder.Vehicle.VehicleID = String.Empty Then Exit Sub


        Dim Command As String = "INSERT INTO  BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
        Dim SqlCommand As New Odbc.OdbcCommand(Command)
        SqlCommand.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
        SqlCommand.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
        SqlCommand.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
        SqlCommand.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
        SqlCommand.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

#End Region

#Region "Get Appointments Count By Date"
    Public Overrides Function GetAppointmentsCountByDate(ByVal StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Query As String = String.Empty
        Query &= " SELECT Appointment.AppDate AS AppointmentDate, COUNT(Appointment.AppDate) As AppointmentCount"
        Query &= " FROM Appointment"
        Query &= " WHERE Appointment.[Status] = 'Scheduled' AND Appointment.AppDate >= '{0}'"
        Query &= " GROUP BY Appointment.AppDate"
        Query &= " ORDER BY Appointment.AppDate ASC"
        Query = String.Format(Query, StartDate.ToString("yyyy-MM-dd"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

        Dim Items As New List(Of KeyValuePair(Of Date, Integer))
        For Each Row As DataRow In Results.Rows
            Items.Add(New KeyValuePair(Of Date, Integer)(CDate(Row("AppointmentDate")), CInt(Row("AppointmentCount"))))
        Next

        Return Items
    End Function
#End Region

#Region "Get Calendars"
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))

        Return _DatabaseConnection.FillKeyValuePairList("SELECT ResourceID, ResourceName FROM Resources WHERE Active = 1 ORDER BY ResourceName")

    End Function
#End Region

#Region "Update Appointment to Confirmed"
    Public Overrides Sub UpdateAppointmentToConfirmed(ByVal Appointment As AppointmentItem)
    End Sub

#End Region

#Region "Get Report Pro File Names"
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim FileNames As New ReportProFileNameItem

        FileNames.Data = "DATAMKEY.BOT"
        FileNames.Est = "ESTMKEY.BOT"
        FileNames.Options = "OPTIONSMKEY.BOT"
        FileNames.Reports = "REPORTSMKEY.XML"

        Return FileNames
    End Function

#End Region

#Region "Get Database Connection Settings"
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("sa", "YOUR_DB_PASSWORD")

    End Function
#End Region

#Region "Signatures"
    Public Overrides Function GetWorkOrderSignature(ByVal WorkOrder As WorkOrderItem) As SignatureItem
        Dim Signature As New SignatureItem
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Utilities.Parameter(WorkOrder.WorkOrderID) & "'")
        If Results.Rows.Count = 1 Then
            Signature.Signature = CStr(Results.Rows(0)("SignatureImage"))
            Signature.DateTimeStamp = CDate(Results.Rows(0)("DateTimeStamp"))
        End If

        Return Signature
    End Function

#End Region

#Region "Coupons"
    Public Overrides Function GetCoupons(ByVal WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)
        Dim Query As String = String.Empty
        Query &= "           SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        Query &= "                                    LineClass.Descr AS CategoryDescription"
        Query &= "           FROM            BOT_Report_Coupons INNER JOIN"
        Query &= "                                    LineClass ON BOT_Report_Coupons.CategoryID = LineClass.ID INNER JOIN"
        Query &= "                                    wo_item ON LineClass.ID = wo_item.LineClass INNER JOIN"
        Query &= "                                    wo_main ON wo_item.wo_id = wo_main.ID"
        Query &= " 		WHERE wo_main.pk_ID = '{0}'"
        Query = String.Format(Query, Utilities.Parameter(WorkOrder.WorkOrderID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next
        Return Coupons
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)
        Dim Query As String = String.Empty
        Query &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        Query &= "                          LineClass.Descr AS CategoryDescription "
        Query &= " FROM            BOT_Report_Coupons INNER JOIN"
        Query &= "                          LineClass ON BOT_Report_Coupons.CategoryID = LineClass.ID"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next
        Return Coupons
    End Function

    Public Overrides Sub DeleteCoupon(ByVal Coupon As CouponItem)
        Dim SqlCommand As New Odbc.OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        SqlCommand.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

    Public Overrides Sub InsertCoupon(ByVal Coupon As CouponItem)
        Dim Command As String = String.Empty
        Command &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        Command &= "   SELECT '{0}', '{1}', '{2}', '{3}'"
        Command = String.Format(Command, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Utilities.Parameter(Coupon.CategoryID))
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

End Class
