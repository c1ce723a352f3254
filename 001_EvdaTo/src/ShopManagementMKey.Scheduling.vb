Imports System.Data.Odbc

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        '   Code ported from RalroVexOnTheFly.pas: line 5008
        Dim VehicleOdr As Integer = 0
        Dim DailyMileage As Integer = 0
        Dim DeltaOdometer As Integer = 0
        Dim DaysDifference As Integer = 0

        Dim InitialOdometer As Integer = 0
        Dim InitialDate As Date = Nothing
        Dim CurrentDate As Date = Nothing

        Dim CMD As String = String.Empty
        CMD &= " SELECT TOP 1 Odom = CASE WHEN ISNULL(Veh_MilesIn, 0) > ISNULL(veh_Miles, 0) THEN ISNULL(Veh_MilesIn, 0) ELSE ISNULL(veh_Miles, 0) END, close_date AS DatePosted"
        CMD &= " FROM WO_MAIN INNER JOIN Vehicle ON WO_MAIN.Vehicle_ID = Vehicle.Vehicle_ID  "
        CMD &= " WHERE (ISNULL(Veh_MilesIn, 0) <> 0 OR ISNULL(veh_Miles, 0) <> 0) AND close_date IS NOT NULL AND vehicle.id = '{0}'"
        CMD &= " ORDER BY CASE WHEN Veh_MilesIn > veh_Miles THEN Veh_MilesIn ELSE veh_Miles END"
        CMD = String.Format(CMD, Utilities.Parameter(Vehicle.VehicleID))

        Dim Result As DataTable = _DatabaseConnection.FillDataTable(CMD)
        If Result.Rows.Count > 0 Then
            InitialOdometer = Result.Rows(0)("Odom")
            InitialDate = Result.Rows(0)("DatePosted")

            VehicleOdr = CurrentOdometer
            CurrentDate = Date.Today
            DaysDifference = DateDiff(DateInterval.Day, InitialDate, CurrentDate)
            DeltaOdometer = VehicleOdr - InitialOdometer

            If DaysDifference > 0 Then
                DailyMileage = Math.Round(DeltaOdometer / DaysDifference)
                If DailyMileage < 0 Then
                    DailyMileage = 0
                End If
            End If
        End If

        Return DailyMileage
    End Function

    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer IsNot Nothing AndAlso Appointment.Vehicle IsNot Nothing Then
            Dim CMD As String = String.Empty
            CMD &= " DECLARE @StartDate datetime"
            CMD &= " DECLARE @StartTime nvarchar(10)"
            CMD &= " DECLARE @ResourceID int"
            CMD &= " SET @StartDate = '{0}'"
            CMD &= " SET @StartTime = '{1}'"
            CMD &= " SET @ResourceID = (SELECT TOP 1 ResourceID FROM Resources WHERE ResourceName = '{2}')"
            CMD &= " SELECT TOP 1 AppointmentID"
            CMD &= " FROM Appointment "
            CMD &= " WHERE Appointment.[Status] = 'Available' AND  (CAST(AppDate AS date) > @StartDate"
            CMD &= " 			OR (CAST(AppDate AS date) = @StartDate AND CAST('1960-01-01 ' + TimeSlot AS datetime) >= CAST('1960-01-01 ' + @StartTime AS datetime))) "
            CMD &= " 			AND Appointment.ResourceID = @ResourceID"
            CMD &= " ORDER BY CAST(CONVERT(char(10), AppDate,126) + ' ' + TimeSlot As datetime)"
            CMD = String.Format(CMD, Appointment.AppointmentDate.ToString("yyyy-MM-dd"), Appointment.AppointmentDate.ToString("hh:mm tt"), Utilities.Parameter(Appointment.CalendarName))

            Dim AppointmentID As Object = _DatabaseConnection.Scalar(CMD)

            If AppointmentID IsNot Nothing AndAlso IsDBNull(AppointmentID) = False Then
                Appointment.AppointmentID = AppointmentID

                CMD = "   DECLARE @AppointmentID int"
                CMD &= "   DECLARE @ServiceID int"
                CMD &= "   DECLARE @CategoryID int"
                CMD &= "   DECLARE @CustomerID int"
                CMD &= "   DECLARE @VehicleID int"
                CMD &= "   DECLARE @ResourceID int"
                CMD &= "   DECLARE @Notes nvarchar(255)"
                CMD &= "   SET @AppointmentID = {0}"
                CMD &= "   SET @CustomerID = '{1}'"
                CMD &= "   SET @VehicleID = '{2}'"
                CMD &= "   SET @Notes = '{3}'"
                CMD &= "   SET @CategoryID = {4}"
                CMD &= "   SET @ServiceID = ("
                CMD &= " 		SELECT ServiceID "
                CMD &= " 		FROM LineClass INNER JOIN"
                CMD &= " 			LineClassCategoryGroupMap ON LineClass.ID = LineClassCategoryGroupMap.CGID INNER JOIN"
                CMD &= " 			CategoryGroup ON LineClassCategoryGroupMap.DefaultClassID = CategoryGroup.DefaultClassID INNER JOIN"
                CMD &= " 			[Services] ON CategoryGroup.CategoryName = [Services].[Description]"
                CMD &= " 		WHERE [Services].IsActive = 1 AND LineClass.ID = @CategoryID "
                CMD &= "   )"
                CMD &= "   IF @ServiceID IS NULL"
                CMD &= " 	BEGIN"
                CMD &= " 		SET @ServiceID = (SELECT ServiceID FROM [Services] WHERE IsActive = 1 AND [Description] = 'Other')"
                CMD &= " 	END"
                CMD &= "    IF @ServiceID IS NOT NULL"
                CMD &= " 		BEGIN"
                CMD &= " 			DECLARE @Customer nvarchar(20)"
                CMD &= " 			DECLARE @Vehicle nvarchar(20)"
                CMD &= " 			SET @Customer = (SELECT TOP 1 CUST_ID FROM customer_table WHERE ID = @CustomerID)"
                CMD &= " 			SET @Vehicle = (SELECT TOP 1 VEHICLE_ID FROM vehicle WHERE ID = @VehicleID)"
                CMD &= " 			UPDATE Appointment"
                CMD &= " 				SET CustomerID = @Customer,"
                CMD &= " 					[Status] = 'Scheduled',"
                CMD &= " 					VehicleID = @Vehicle,"
                CMD &= " 					ServiceID = @ServiceID,"
                CMD &= " 					EstimateID = '',"
                CMD &= " 					Notes = @Notes,"
                CMD &= " 					LastModified = getdate(),"
                CMD &= " 					UserIndicator = ''"
                CMD &= " 			WHERE AppointmentID = @AppointmentID"
                CMD &= " 		END"
                CMD = String.Format(CMD, Appointment.AppointmentID, Utilities.Parameter(Appointment.Customer.CustomerID), Utilities.Parameter(Appointment.Vehicle.VehicleID), Utilities.Parameter(Appointment.Note), Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))
                _DatabaseConnection.Execute(CMD)
            End If
        End If

        Return Appointment
    End Function

#Region "BlackOutDates"

    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim BlackOutDates As New List(Of Date)

        Dim CMD As String = "SELECT BlackOutDate FROM[BOT_LSP_BlackOut] ORDER BY BlackOutDate"
        Dim Result As DataTable = _DatabaseConnection.FillDataTable(CMD)
        For Each Row As DataRow In Result.Rows
            BlackOutDates.Add(Row("BlackOutDate"))
        Next

        Return BlackOutDates
    End Function

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        Dim CMD As String = String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd"))
        _DatabaseConnection.Execute(CMD)
    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        Dim CMD As String = String.Format("INSERT INTO [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        _DatabaseConnection.Execute(CMD)
    End Sub

#End Region

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function


    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim CMD As String = String.Empty
        CMD &= " INSERT INTO BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        CMD &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim cmdInserts As New Odbc.OdbcCommand(CMD)
        cmdInserts.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        cmdInserts.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        cmdInserts.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        cmdInserts.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        cmdInserts.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        cmdInserts.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)

        _DatabaseConnection.Execute(cmdInserts)
    End Sub

    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)
        'This methos is not supported in M-key
        'Marking this into a do nothing
        'Just Like the method above it (InsertRecommendation)
    End Sub

#Region "Canned Job"

    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)
        For Each Row As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            CannedJob.CannedJobID = Row("SalesPackageID")
            CannedJob.Name = Row("SalesPackageName")
            CannedJob.Description = Row("Description")
            CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.Description
            CannedJobs.Add(CannedJob)
        Next

        Return CannedJobs
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim CMD As String = String.Empty
        CMD &= " SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        CMD &= " FROM            SalesPackage sp LEFT OUTER JOIN"
        CMD &= " 				(select  SalesPackageID, ID,  Descr"
        CMD &= " 					from ("
        CMD &= " 						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        CMD &= " 							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        CMD &= " 						FROM LineClass INNER JOIN"
        CMD &= " 								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        CMD &= " 						WHERE SalesPackageItem.LineClass IS NOT NULL"
        CMD &= " 					) temp"
        CMD &= " 					where roworder = 1"
        CMD &= " 					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        CMD &= " ORDER BY sp.SalesPackageName, sp.Description"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)

        Return ParseCannedJobsDataTable(Results)
    End Function

    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim CMD As String = String.Empty
        CMD &= " SELECT   DISTINCT     sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        CMD &= " FROM           wo_item INNER JOIN "
        CMD &= "				SalesPackage sp ON wo_item.SalesPkg = sp.Description LEFT OUTER JOIN"
        CMD &= " 					(select  SalesPackageID, ID,  Descr"
        CMD &= " 						from ("
        CMD &= " 							select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        CMD &= " 								over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        CMD &= " 							FROM LineClass INNER JOIN"
        CMD &= " 									SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        CMD &= " 							WHERE SalesPackageItem.LineClass IS NOT NULL"
        CMD &= " 						) temp"
        CMD &= " 						where roworder = 1"
        CMD &= " 						 ) t1 ON sp.SalesPackageID = t1.SalesPackageID "
        CMD &= " WHERE wo_item.wo_id = '{0}'"
        CMD = String.Format(CMD, Utilities.Parameter(WorkOrder.WorkOrderID))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)

        Return ParseCannedJobsDataTable(Results)
    End Function

    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim AdvancedSchedules As New List(Of AdvancedScheduleItem)
        Dim CMD As String = String.Empty
        CMD &= "  SELECT    BOT_LSP_AdvSched.AdvSchedId, sp.SalesPackageID AS CannedJobId, sp.SalesPackageName AS [Name], sp.Description, t1.ID AS CategoryID, t1.Descr AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        CMD &= "                           BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        CMD &= "                           BOT_LSP_AdvSched.DeleteOldRec  "
        CMD &= "  FROM           BOT_LSP_AdvSched INNER JOIN "
        CMD &= " 				SalesPackage sp ON BOT_LSP_AdvSched.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
        CMD &= "  				(select  SalesPackageID, ID,  Descr"
        CMD &= "  					from ("
        CMD &= "  						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        CMD &= "  							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        CMD &= "  						FROM LineClass INNER JOIN"
        CMD &= "  								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        CMD &= "  						WHERE SalesPackageItem.LineClass IS NOT NULL"
        CMD &= "  					) temp"
        CMD &= "  					where roworder = 1"
        CMD &= "  					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        CMD &= "  ORDER BY sp.SalesPackageName, sp.Description"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)
        For Each Row As DataRow In Results.Rows
            Dim AdvancedSchedule As New AdvancedScheduleItem
            AdvancedSchedule.AdvancedScheduleID = Row("AdvSchedID")
            AdvancedSchedule.AutoAddRecommendation = Row("AutoAddRec")
            AdvancedSchedule.AutoAddAppointment = Row("AutoAddAppt")
            AdvancedSchedule.LaborHours = Row("ApptLaborHrs")
            AdvancedSchedule.Recommendation = Row("RecText")
            AdvancedSchedule.OdometerInterval = Row("OdoInterval")
            AdvancedSchedule.DaysInterval = Row("DaysInterval")
            AdvancedSchedule.CannedJob.CannedJobID = Row("CannedJobID")
            AdvancedSchedule.CannedJob.Name = Row("Name")
            AdvancedSchedule.CannedJob.Description = Row("Description")
            AdvancedSchedule.CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            AdvancedSchedule.CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Description
            AdvancedSchedules.Add(AdvancedSchedule)
        Next

        Return AdvancedSchedules
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim CMD As String = "DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?"
        Dim cmdDelete As New Odbc.OdbcCommand(CMD)
        cmdDelete.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(cmdDelete)
    End Sub

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        '   Code ported from RalroVexOnTheFly.pas: line 5298
        Dim CMD As String = String.Empty
        CMD &= " DECLARE @Rank int"
        CMD &= " SET @Rank = (SELECT ISNULL(MAX([Rank]) + 1, 1) FROM BOT_LSP_AdvSched)"
        CMD &= " INSERT INTO  [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        CMD &= " VALUES (@Rank, ?,?,?,?,?,?,?)"

        Dim cmdInserts As New Odbc.OdbcCommand(CMD)
        cmdInserts.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmdInserts.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        cmdInserts.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmdInserts.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        cmdInserts.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmdInserts.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmdInserts.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(cmdInserts)
    End Sub

#End Region

    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        '   Code ported from RalroVexOnTheFly.pas: line 7033 (ShowLubeStickerPrintForm)
        Dim LubeSticker As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            If Vehicle.VehicleID <> String.Empty Then
                Dim SQL As String = " SELECT TOP 1 * FROM  BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Utilities.Parameter(Vehicle.VehicleID))

                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Results.Rows.Count = 1 Then
                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = Results.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = Utilities.CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)
                    LubeSticker.Interval.Description = Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return LubeSticker
    End Function

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        '   Code ported from RalroVexOnTheFly.pas: line 7033 (ShowLubeStickerPrintForm)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If LubeSticker.WorkOrder.Vehicle.VehicleID <> String.Empty Then
                    Dim SQL As String
                    SQL = "INSERT INTO  BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"

                    Dim cmdInserts As New Odbc.OdbcCommand(SQL)
                    cmdInserts.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    cmdInserts.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    cmdInserts.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    cmdInserts.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    cmdInserts.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)

                    _DatabaseConnection.Execute(cmdInserts)
                End If
            End If
        End If
    End Sub

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Appointments As New List(Of KeyValuePair(Of Date, Integer))

        Dim CMD As String = String.Empty
        CMD &= " SELECT Appointment.AppDate AS AppointmentDate, COUNT(Appointment.AppDate) As AppointmentCount"
        CMD &= " FROM Appointment"
        CMD &= " WHERE Appointment.[Status] = 'Scheduled' AND Appointment.AppDate >= '{0}'"
        CMD &= " GROUP BY Appointment.AppDate"
        CMD &= " ORDER BY Appointment.AppDate ASC"
        CMD = String.Format(CMD, StartDate.ToString("yyyy-MM-dd"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)

        For Each Row As DataRow In Results.Rows
            Appointments.Add(New KeyValuePair(Of Date, Integer)(Row("AppointmentDate"), Row("AppointmentCount")))
        Next

        Return Appointments
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return _DatabaseConnection.FillKeyValuePairList("SELECT ResourceID, ResourceName FROM Resources WHERE Active = 1 ORDER BY ResourceName")
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        '  Not implemented yet.
    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ProFileNames As New ReportProFileNameItem

        ProFileNames.Data = "DATAMKEY.BOT"
        ProFileNames.Est = "ESTMKEY.BOT"
        ProFileNames.Options = "OPTIONSMKEY.BOT"
        ProFileNames.Reports = "REPORTSMKEY.XML"

        Return ProFileNames
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("sa", "<password>")
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        '   Code ported from RalroVexOnTheFly.pas: line 9051 (StartSignature2Batch)
        Dim Signature As New SignatureItem

        Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Utilities.Parameter(WorkOrder.WorkOrderID) & "'"
        Dim Result As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Result.Rows.Count = 1 Then
            Signature.Signature = Result.Rows(0)("SignatureImage")
            Signature.DateTimeStamp = Result.Rows(0)("DateTimeStamp")
        End If

        Return Signature
    End Function

#Region "Coupons"

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)

        Dim CMD As String = String.Empty
        CMD &= "           SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        CMD &= "                                    LineClass.Descr AS CategoryDescription"
        CMD &= "           FROM            BOT_Report_Coupons INNER JOIN"
        CMD &= "                                    LineClass ON BOT_Report_Coupons.CategoryID = LineClass.ID INNER JOIN"
        CMD &= "                                    wo_item ON LineClass.ID = wo_item.LineClass INNER JOIN"
        CMD &= "                                    wo_main ON wo_item.wo_id = wo_main.ID"
        CMD &= " 		WHERE wo_main.pk_ID = '{0}'"
        CMD = String.Format(CMD, Utilities.Parameter(WorkOrder.WorkOrderID))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)

        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next

        Return Coupons
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)

        Dim CMD As String = String.Empty
        CMD &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        CMD &= "                          LineClass.Descr AS CategoryDescription "
        CMD &= " FROM            BOT_Report_Coupons INNER JOIN"
        CMD &= "                          LineClass ON BOT_Report_Coupons.CategoryID = LineClass.ID"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CMD)

        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next

        Return Coupons
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim CMD As String = "DELETE FROM BOT_Report_Coupons WHERE CouponID = ?"
        Dim cmdDelete As New Odbc.OdbcCommand(CMD)
        cmdDelete.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmdDelete)
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim CMD As String = String.Empty
        CMD &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        CMD &= "   SELECT '{0}', '{1}', '{2}', {3}"
        CMD = String.Format(CMD, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Coupon.CategoryID)
        _DatabaseConnection.Execute(CMD)
    End Sub

#End Region

End Class
