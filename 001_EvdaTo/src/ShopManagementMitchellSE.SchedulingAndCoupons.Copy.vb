' Implements the shop-management data operations for one database schema by building SQL text,
' running it through the inherited _DatabaseConnection, and mapping the returned DataTable rows
' onto item objects. Every write goes through an OdbcCommand with positional ? placeholders, so
' the AddWithValue calls must follow the order of the placeholders; the parameter names are never
' matched. Several reads instead format an ID or date straight into the SQL text, after converting
' it with CLng, checking it with IsNumeric, or writing it in a fixed date format. The flags
' _IsEnhancedScheduler and _IsNativeSignatureCapture decide which tables the appointment and
' signature methods read, or whether they act at all. Lube sticker selections are written by one
' method and read back newest first by its partner.
Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region " Cloud Print "

    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        ' The timestamp comes from the database server's getdate(), not the client clock, so rows
        ' from different workstations sort on one clock.
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim Command As New Odbc.OdbcCommand(SQL)
        ' ODBC binds these six values to the ? marks by position, so this order must match the
        ' column list above.
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region " Recommendation "

    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        ' Removes at most the rows carrying this ID; an ID with no match deletes nothing and
        ' raises no error here.
        Dim Command As New Odbc.OdbcCommand("DELETE FROM SM.Recommendations WHERE RecommendationID = ?")
        Command.Parameters.AddWithValue("@RecommendationID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region " Advanced Scheduler "

    ''' <summary>
    ''' Shared mapper for both GetCannedJobs overloads, so both queries must return the same column
    ''' names. Lookups such as "CannedJobID" still find the query's "CannedJobId" because DataTable
    ''' column lookup falls back to a case-insensitive match. Only CategoryID and Category are
    ''' null-guarded, because the LEFT OUTER JOIN leaves them null for jobs without a category.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim ReturnValue As New List(Of CannedJobItem)

        For Each Row As DataRow In Results.Rows
            Dim Job As New CannedJobItem
            Job.CannedJobID = Row("CannedJobID")
            Job.Name = Row("Name")
            Job.Description = Row("Description")
            Job.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            Job.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            ' The display text joins name and description, so Name "A1" with Description "Brakes"
            ' shows as "A1 - Brakes".
            Job.DisplayName = Job.Name & " - " & Job.Description
            ReturnValue.Add(Job)
        Next

        Return ReturnValue
    End Function

    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
        SQL &= " FROM            SM.CannedJob LEFT OUTER JOIN"
        SQL &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        ' Jobs with a null or blank description are skipped, so every job returned has a non-empty
        ' Description for DisplayName.
        SQL &= " WHERE ISNULL(SM.CannedJob.Description, '') <> ''"
        SQL &= " ORDER BY CannedJob.Name, CannedJob.Description "
        Dim Results = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(Results)
    End Function

    ''' <summary>
    ''' Returns only the canned jobs behind line items on the given work order, reached through
    ''' RepairOrderLineItemSequence, with the same filter and ordering as the unfiltered overload.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        ' DISTINCT collapses repeats when several line items on the order come from the same
        ' canned job; without it the job would appear once per line item.
        SQL &= " SELECT      DISTINCT  SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category "
        SQL &= " FROM            SM.LineItem INNER JOIN"
        SQL &= "                          SM.RepairOrder INNER JOIN"
        SQL &= "                          SM.RepairOrderLineItemSequence ON SM.RepairOrder.RepairOrderId = SM.RepairOrderLineItemSequence.RepairOrderId ON SM.LineItem.LineItemId = SM.RepairOrderLineItemSequence.LineItemId INNER JOIN"
        SQL &= "                          SM.CannedJob ON SM.LineItem.CannedJobId = SM.CannedJob.CannedJobId LEFT OUTER JOIN"
        SQL &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        SQL &= " WHERE        (ISNULL(SM.CannedJob.Description, N'') <> '') AND (SM.RepairOrder.RepairOrderId = {0})"
        SQL &= " ORDER BY SM.CannedJob.Name, SM.CannedJob.Description"

        ' CLng throws before any query runs if the work order ID is not numeric, and it leaves
        ' only digits and a sign in the formatted SQL.
        SQL = String.Format(SQL, CLng(WorkOrder.WorkOrderID))

        Dim Results = _DatabaseConnection.FillDataTable(SQL)
        Return ParseCannedJobsDataTable(Results)
    End Function

    ''' <summary>
    ''' The INNER JOIN with BOT_LSP_AdvSched returns only canned jobs that have a schedule, one item
    ''' per schedule row, with the canned job fields filled in the same way as
    ''' ParseCannedJobsDataTable.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim ReturnValue As New List(Of AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        SM.BOT_LSP_AdvSched.AdvSchedId, SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category, SM.BOT_LSP_AdvSched.AutoAddRec, "
        SQL &= "                          SM.BOT_LSP_AdvSched.AutoAddAppt, SM.BOT_LSP_AdvSched.OdoInterval, SM.BOT_LSP_AdvSched.DaysInterval, SM.BOT_LSP_AdvSched.RecText, SM.BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                          SM.BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= " FROM            SM.CannedJob INNER JOIN"
        SQL &= "                          SM.BOT_LSP_AdvSched ON SM.CannedJob.CannedJobId = SM.BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        SQL &= "                          SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        SQL &= " WHERE        (ISNULL(SM.CannedJob.Description, N'') <> '')"
        SQL &= " ORDER BY SM.CannedJob.Name, SM.CannedJob.Description"

        Dim Results = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim item As New AdvancedScheduleItem
            item.AdvancedScheduleID = Row("AdvSchedID")
            ' These schedule columns are assigned without DBNull checks, so a null in any of them
            ' throws an invalid cast here.
            item.AutoAddRecommendation = Row("AutoAddRec")
            item.AutoAddAppointment = Row("AutoAddAppt")
            item.LaborHours = Row("ApptLaborHrs")
            item.Recommendation = Row("RecText")
            item.OdometerInterval = Row("OdoInterval")
            item.DaysInterval = Row("DaysInterval")
            item.CannedJob.CannedJobID = Row("CannedJobID")
            item.CannedJob.Name = Row("Name")
            item.CannedJob.Description = Row("Description")
            item.CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            item.CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            item.CannedJob.DisplayName = item.CannedJob.Name & " - " & item.CannedJob.Description
            ReturnValue.Add(item)
        Next

        Return ReturnValue
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As New Odbc.OdbcCommand("DELETE FROM SM.BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        Command.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Rank is not passed in; it is computed inside the same statement as one above the current
    ''' maximum. With ranks 1 to 4 stored the new row gets 5, and on an empty table MAX is null so
    ''' ISNULL gives 1.
    ''' </summary>
    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO [SM].[BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        SQL &= " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM SM.BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim Command As New Odbc.OdbcCommand(SQL)
        ' Seven values for the seven ? marks, in the column order of the INSERT; Rank has no
        ' placeholder because it comes from the subquery.
        Command.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        Command.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        Command.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        Command.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        Command.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        Command.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        Command.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the vehicle is missing, its ID is not numeric, or no selection has been
    ''' stored; otherwise it returns the newest row for the vehicle.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim ReturnValue As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            ' The IsNumeric check is what keeps arbitrary text out of the formatted query below,
            ' since the ID is inserted as-is between quotes.
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String = " SELECT TOP 1 * FROM SM.BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Results.Rows.Count = 1 Then
                    ReturnValue = New LubeStickerItem
                    ReturnValue.Interval.AddDays = Results.Rows(0)("AddDays")
                    ReturnValue.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    ReturnValue.Viscosity = Utilities.CheckDbNull(Results.Rows(0)("OilViscosity"), String.Empty)
                    ' A null OilType reads back as "Custom Interval", while a null viscosity
                    ' becomes an empty string; AddDays and AddOdom are not null-guarded.
                    ReturnValue.Interval.Description = Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Writes the row that GetLubeStickerSelection reads back. Any missing work order, missing
    ''' vehicle, or non-numeric vehicle ID makes this a silent no-op rather than an error.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    ' DatePerformed is set by the server, and the reader orders by it descending,
                    ' so the last insert for a vehicle is the one returned.
                    Dim SQL As String = "INSERT INTO SM.BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim Command As New Odbc.OdbcCommand(SQL)
                    Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Command)
                End If
            End If
        End If
    End Sub

#End Region

#Region " Appointments "

    ''' <summary>
    ''' Returns one pair per calendar day from StartDate onward, with the number of appointments on
    ''' that day, in ascending date order. Days with no appointments get no entry. Two appointments
    ''' on the same day collapse to one pair with count 2, because the time part is dropped by CAST
    ''' AS DATE before grouping.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim ReturnValue As New List(Of KeyValuePair(Of Date, Integer))

        Dim SQL As String = String.Empty
        ' The enhanced scheduler keeps appointments in SM.Schedule; otherwise they are repair
        ' orders filtered to phase 9 and counted by ScheduleDate.
        If _IsEnhancedScheduler Then
            SQL &= " SELECT CAST(Schedule.StartDate AS DATE) AS AppointmentDate, COUNT(Schedule.StartDate) As AppointmentCount"
            SQL &= " FROM SM.Schedule"
            SQL &= " WHERE CAST(Schedule.StartDate AS DATE) >= '{0}'"
            SQL &= " GROUP BY CAST(Schedule.StartDate AS DATE)"
            SQL &= " ORDER BY CAST(Schedule.StartDate AS DATE) ASC"
        Else
            SQL &= " SELECT CAST(RepairOrder.ScheduleDate AS DATE) AS AppointmentDate, COUNT(RepairOrder.ScheduleDate) As AppointmentCount"
            SQL &= " FROM SM.RepairOrder"
            SQL &= " WHERE RepairOrder.RepairOrderPhaseID = 9 AND CAST(RepairOrder.ScheduleDate AS DATE) >= '{0}'"
            SQL &= " GROUP BY CAST(RepairOrder.ScheduleDate AS DATE)"
            SQL &= " ORDER BY CAST(RepairOrder.ScheduleDate AS DATE) ASC"
        End If

        ' The fixed yyyy-MM-dd form makes the comparison string independent of the client's
        ' regional date format.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim Item = New KeyValuePair(Of Date, Integer)(CDate(Row("AppointmentDate")), CInt(Row("AppointmentCount")))
            ReturnValue.Add(Item)
        Next

        Return ReturnValue
    End Function

#End Region

#Region " Calendar "

    ''' <summary>
    ''' Always returns an empty list, so callers see no calendars for this system.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

#End Region

#Region " Appointments "

    ''' <summary>
    ''' Only acts when the enhanced scheduler is on; otherwise the call does nothing.
    ''' </summary>
    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        If _IsEnhancedScheduler Then
            Dim SQL As String = String.Empty
            ' If no active status named 'Confirmed' exists, @StatusID stays null and the IF skips
            ' the update, so the appointment keeps its old status without an error.
            SQL &= "   DECLARE @StatusID int = (SELECT TOP 1 StatusID FROM SM.ScheduleStatus WHERE Description = 'Confirmed' AND IsActive = 1)"
            SQL &= "   IF @StatusID IS NOT NULL"
            SQL &= " " & vbTab & "BEGIN"
            SQL &= " " & vbTab & vbTab & "UPDATE SM.Schedule SET StatusId = @StatusID WHERE ScheduleID = ?"
            SQL &= " " & vbTab & "END"

            Dim Command As New Odbc.OdbcCommand(SQL)
            ' The single ? in the batch receives the appointment ID as the ScheduleID.
            Command.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
            _DatabaseConnection.Execute(Command)
        End If
    End Sub

#End Region

#Region " Report Profile "

    ''' <summary>
    ''' Returns fixed file names; nothing is read from the database.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ReturnValue As New ReportProFileNameItem
        ReturnValue.Data = "DATA.BOT"
        ReturnValue.Rev = "REV.BOT"
        ReturnValue.Est = "EST.BOT"
        ReturnValue.EstRev = "ESTREV.BOT"
        ReturnValue.Options = "OPTIONS.BOT"
        ReturnValue.Reports = "REPORTS.XML"
        Return ReturnValue
    End Function

#End Region

#Region " Database Connection "

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        ' A new settings object with fixed credentials is built on every call.
        Return New DatabaseConnectionSettings("SMUser", "YOUR_DB_PASSWORD")
    End Function

#End Region

#Region " Signature "

    ''' <summary>
    ''' Picks the signature for a work order from up to two sources, the mobile signature table and,
    ''' when native capture is on, the newest payment with verification data, and keeps the newer
    ''' one. If neither has a row, the returned item is a fresh SignatureItem with no data set.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim ReturnValue As New SignatureItem

        Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM SM.BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & CLng(WorkOrder.WorkOrderID)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Results.Rows.Count = 1 Then
            ReturnValue.Signature = Results.Rows(0)("SignatureImage")
            ReturnValue.DateTimeStamp = Results.Rows(0)("DateTimeStamp")
        End If

        If _IsNativeSignatureCapture Then
            SQL = String.Empty
            SQL &= " SELECT TOP 1 "
            ' The xs:base64Binary cast inside an XML value() call turns the binary
            ' VerificationData column into a base64 varchar, so both sources return the image as
            ' text.
            SQL &= "     cast('' as xml).value("
            SQL &= "         'xs:base64Binary(sql:column(""Payment.VerificationData""))', 'varchar(max)'"
            SQL &= "     ) AS SignatureImage, PaymentDate AS DateTimeStamp "
            SQL &= " FROM SM.Payment "
            SQL &= " WHERE RepairOrderID  = {0} AND VerificationData IS NOT NULL "
            SQL &= " ORDER BY PaymentDate DESC"

            SQL = String.Format(SQL, CLng(WorkOrder.WorkOrderID))
            Dim DataRow As DataRow = _DatabaseConnection.FillDataRow(SQL)
            If DataRow IsNot Nothing Then
                Dim Sig As New SignatureItem
                Sig.Signature = DataRow("SignatureImage")
                Sig.DateTimeStamp = DataRow("DateTimeStamp")

                ' The payment signature wins when the mobile lookup left the signature empty, or
                ' when the payment date is later than the mobile timestamp.
                If ReturnValue.Signature = String.Empty OrElse Sig.DateTimeStamp > ReturnValue.DateTimeStamp Then
                    ReturnValue = Sig
                End If
            End If
        End If

        Return ReturnValue
    End Function

#End Region

#Region " Coupons "

    ''' <summary>
    ''' Finds coupons whose category matches any recommendation on the vehicle of the given work
    ''' order, not only recommendations tied to that order.
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim ReturnValue As New List(Of CouponItem)
        Dim SQL As String = String.Empty
        ' DISTINCT removes the repeats the joins create: two recommendations in one category would
        ' otherwise return that category's coupon twice.
        SQL &= " SELECT    DISTINCT    SM.BOT_Report_Coupons.CouponID, SM.BOT_Report_Coupons.CategoryID, SM.BOT_Report_Coupons.CouponTitle, SM.BOT_Report_Coupons.CouponDescription, SM.BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                          SM.Category.Description AS CategoryDescription"
        SQL &= " FROM            SM.BOT_Report_Coupons INNER JOIN"
        SQL &= "                          SM.Recommendations ON SM.BOT_Report_Coupons.CategoryID = SM.Recommendations.CategoryId INNER JOIN"
        SQL &= "                          SM.RepairOrder ON SM.Recommendations.VehicleId = SM.RepairOrder.VehicleId INNER JOIN"
        SQL &= "                          SM.Category ON SM.BOT_Report_Coupons.CategoryId = SM.Category.CategoryId"
        SQL &= "  WHERE     SM.RepairOrder.RepairOrderID =  " & CLng(WorkOrder.WorkOrderID)

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            ' CStr on a DBNull column throws, so every selected column must be non-null for the
            ' row to load.
            ReturnValue.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns every coupon whose CategoryID matches a row in SM.Category; the INNER JOIN drops
    ''' coupons pointing at a missing category.
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim ReturnValue As New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT   DISTINCT     SM.BOT_Report_Coupons.CouponID, SM.BOT_Report_Coupons.CategoryID, SM.BOT_Report_Coupons.CouponTitle, SM.BOT_Report_Coupons.CouponDescription, SM.BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                          SM.Category.Description AS CategoryDescription"
        SQL &= " FROM            SM.BOT_Report_Coupons INNER JOIN"
        SQL &= "                          SM.Category ON SM.BOT_Report_Coupons.CategoryId = SM.Category.CategoryId"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            ReturnValue.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next

        Return ReturnValue
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim Command As New Odbc.OdbcCommand("DELETE FROM SM.BOT_Report_Coupons WHERE CouponID = ?")
        Command.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' CouponID is not supplied, so the insert relies on the table to assign it; the four values
    ''' bind to the ? marks by position.
    ''' </summary>
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL &= "   INSERT INTO SM.BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL &= "   SELECT ?, ?, ?, ?"

        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        Command.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        Command.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        Command.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region " Work Order "

    ''' <summary>
    ''' Writes the work order's odometer values, and also copies them to the vehicle when this is
    ''' the vehicle's latest posted order. Everything runs as one SQL batch with local variables.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @RepairOrderID int"
        SQL &= " DECLARE @Odometer1 int"
        SQL &= " DECLARE @Odometer2 int"
        ' These three SET lines hold the only ? marks in the batch, so the parameters below must
        ' be added in the order ID, odometer in, odometer out.
        SQL &= " SET @RepairOrderID  = ?"
        SQL &= " SET @Odometer1 = ?"
        SQL &= " SET @Odometer2 = ?"

        SQL &= " DECLARE @MaxPostedRepairOrderID int"
        SQL &= " DECLARE @VehicleID int"
        SQL &= " SET @VehicleID = (SELECT TOP 1 VehicleID FROM SM.RepairOrder WHERE RepairOrderID = @RepairOrderID)"
        ' The latest posted order is the vehicle's newest order by DatePosted among phases 6 and
        ' 7.
        SQL &= " SET @MaxPostedRepairOrderID = (SELECT TOP 1 RepairOrderID FROM SM.RepairOrder WHERE VehicleID = @VehicleID  AND RepairOrder.RepairOrderPhaseId IN (6,7) ORDER BY DatePosted DESC)"

        ' ISNULL with -1 makes the test false when the vehicle has no posted order, so the vehicle
        ' is left alone in that case.
        SQL &= " IF @RepairOrderID = ISNULL(@MaxPostedRepairOrderID, -1)"
        SQL &= " BEGIN"
        SQL &= " " & vbTab & "UPDATE       SM.Vehicle"
        SQL &= " " & vbTab & "SET                SM.Vehicle.Odometer1 = @Odometer1, SM.Vehicle.Odometer2 = @Odometer2"
        SQL &= " " & vbTab & "FROM            SM.Vehicle INNER JOIN"
        SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & " SM.RepairOrder ON SM.Vehicle.VehicleId = SM.RepairOrder.VehicleId AND "
        ' The join only matches when the vehicle still holds this order's old readings, so a
        ' vehicle whose odometer was changed elsewhere is not overwritten.
        SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "SM.Vehicle.Odometer1 = SM.RepairOrder.OdometerIn AND "
        SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "SM.Vehicle.Odometer2 = SM.RepairOrder.OdometerOut"
        SQL &= " " & vbTab & "WHERE RepairOrder.VehicleId IS NOT NULL AND RepairOrder.RepairOrderId = @MaxPostedRepairOrderID"
        SQL &= " END"

        ' The work order itself is updated in every case, whether or not the vehicle update ran.
        SQL &= " UPDATE SM.RepairOrder"
        SQL &= " SET OdometerIn = @Odometer1, OdometerOut = @Odometer2"
        SQL &= " WHERE RepairOrderID = @RepairOrderID"

        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
        Command.Parameters.AddWithValue("@Odometer1", WorkOrder.OdometerIn)
        Command.Parameters.AddWithValue("@Odometer2", WorkOrder.OdometerOut)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region " Inspections "

    ''' <summary>
    ''' Returns one item per non-deleted inspection header, ordered by title, with counts of its
    ''' live groups and points.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim ReturnValue As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        SQL &= "                  " & vbTab & "SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "(SELECT COUNT(DISTINCT SM.BOT_MPI_Group.MPIGroupID)"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "FROM SM.BOT_MPI_Group"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & ") AS TotalGroups,"
        ' Counts distinct points across the header's non-deleted groups, skipping deleted points,
        ' so a point shared by two groups of one header counts once; a header with no groups gets
        ' 0 from COUNT.
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "(SELECT COUNT(DISTINCT SM.BOT_MPI_Point.MPIPointID)"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "FROM SM.BOT_MPI_Group INNER JOIN"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "SM.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                                               SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID "
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & "WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL &= "                  " & vbTab & vbTab & vbTab & vbTab & ") AS TotalPoints"
        SQL &= "                      FROM            SM.BOT_MPI_Header t"
        SQL &= "                      WHERE        (t.IsDeleted = 0) "
        SQL &= "                      ORDER BY t.ReportTitle"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Results.Rows
            Dim Item As New InspectionItem
            Item.MPIHeaderID = Row("MPIHeaderID")
            Item.Title = Row("ReportTitle")
            Item.GroupCount = Row("TotalGroups")
            Item.PointCount = Row("TotalPoints")
            ReturnValue.Add(Item)
        Next

        Return ReturnValue
    End Function

#End Region

End Class
