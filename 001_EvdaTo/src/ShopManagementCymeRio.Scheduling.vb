' Reads and writes a shop's scheduling data in a SQL Server database over ODBC. This covers
' appointments, blackout dates, recommendations, canned jobs, advanced schedules, lube sticker
' selections, signatures and coupons. Each override builds a T-SQL batch and passes it to the
' shared _DatabaseConnection, which runs it through Execute, Scalar or FillDataTable. Values go in
' either as positional ? markers bound on an OdbcCommand, or as numbers and dates that were parsed
' or formatted first and then placed into the text. Read methods map DataTable rows onto item
' objects. Some insert methods copy the new identity back onto the item they were given.
Imports System.Data.Common
Imports System.Data.Odbc
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Writes one appointment row built from the customer and vehicle already stored for
    ''' Appointment.Vehicle.VehicleID, then puts the new identity on Appointment.AppointmentID and
    ''' returns the same object.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem

        ' The batch declares T-SQL variables and fills them from the ODBC markers. Later
        ' statements can then reuse values such as @AppointmentDate and @JobName several times
        ' while each is bound only once.
        Dim CommandText As String = " DECLARE @VehicleID int"
        CommandText &= " DECLARE @CategoryID int"
        CommandText &= " DECLARE @CategoryText nvarchar(100)"
        CommandText &= " DECLARE @AppointmentDate datetime"
        CommandText &= " DECLARE @AppointmentDateText nvarchar(20)"
        CommandText &= " DECLARE @JobName nvarchar(100)"
        CommandText &= " DECLARE @ServiceCategory varchar(100)"
        CommandText &= " DECLARE @ScheduledHours decimal(9,2)"
        ' The ? markers are bound by position, not by name, so these SET lines must stay in the
        ' same order as the AddWithValue calls below.
        CommandText &= " SET @VehicleID = ?"
        CommandText &= " SET @CategoryID = NULL"
        CommandText &= " SET @CategoryText = ?"
        CommandText &= " SET @AppointmentDateText = ?"
        CommandText &= " SET @AppointmentDate = ?"
        CommandText &= " SET @JobName = ?"
        CommandText &= " SET @ScheduledHours = ?"
        CommandText &= " SET @ServiceCategory = '' "
        ' When no ServiceCategory row has a name equal to the category text, the subquery returns
        ' no row and @ServiceCategory becomes NULL rather than the empty string set just above.
        CommandText &= " SET @ServiceCategory = (SELECT TOP 1 [Name] FROM ServiceCategory WHERE [Name] = @CategoryText )"

        'det time of day
        CommandText &= " DECLARE @AppointmentHour int"
        ' The hour decides the label. For example, 9 gives Morning, 14 gives Afternoon, and 18 or
        ' later gives Evening.
        CommandText &= " SET @AppointmentHour = DATEPART(HOUR, @AppointmentDate)"
        CommandText &= " DECLARE @TimeOfDay nvarchar(20) "
        CommandText &= " SET @TimeOfDay = CASE   WHEN @AppointmentHour < 12 THEN 'Morning'"
        CommandText &= " 						WHEN @AppointmentHour >= 18 THEN 'Evening'"
        CommandText &= " 						ELSE 'Afternoon' END"
        'det scheduled time
        CommandText &= " DECLARE @ScheduledMinutes int"
        ' Converts the labor hours to whole minutes for the end-time calculation. For example, 1.5
        ' hours gives 90 minutes.
        CommandText &= " SET @ScheduledMinutes = (60 * @ScheduledHours)"

        CommandText &= " INSERT INTO Appointment (AppointmentDate, TimeOfDay, JobName, CustFirstName, CustLastName, CustPhone, CustEmail, CustAddress, CustCity, CustState, CustZip, CarYear, CarMake, CarModel, CarMileage, ServiceNames, Deleted, [Source], ServiceCategory, CustomerID, VehicleID, ShopID, IsRead, StartTime, EndTime)"
        ' The row is filled by INSERT ... SELECT from the Customer/Vehicle join rather than
        ' VALUES. The AppointmentDate column gets the M/d/yyyy text, not the datetime. When both
        ' customer name parts are NULL, the business name is used as the last name, and ISNULL
        ' turns any remaining NULL names into empty strings.
        CommandText &= " SELECT     @AppointmentDateText, @TimeOfDay, @JobName, ISNULL(Customer.NameFirst,''), ISNULL(CASE WHEN Customer.NameLast IS NULL AND Customer.NameFirst IS NULL THEN BusName ELSE Customer.NameLast END, ''), Customer.Cell, Customer.Email, Customer.Address1, Customer.City, Customer.State, Customer.Zip, Vehicle.Year, "
        ' The note is written to both JobName and ServiceNames. Mileage defaults to 0 when the
        ' vehicle has none.
        CommandText &= "                     Vehicle.Make, Vehicle.Model, IsNull(Vehicle.CurrentMileage,0), @JobName, 0, 1, @ServiceCategory, " & " Vehicle.CustomerID, Vehicle.VehicleID, 1, 0,"
        ' Start and end times are rounded down to a quarter hour, because integer division of the
        ' minute count by 15 drops the remainder. For example, a 10:07 start with 1.5 hours gives
        ' StartTime 10:00, and the raw end of 11:37 gives EndTime 11:30.
        CommandText &= " 					dateadd(minute, datediff(minute,0,@AppointmentDate) / 15 * 15, 0), dateadd(minute, datediff(minute,0,DATEADD(MINUTE, @ScheduledMinutes, @AppointmentDate)) / 15 * 15, 0)"
        CommandText &= " FROM         Customer INNER JOIN"
        CommandText &= "                     Vehicle ON Customer.CustomerID = Vehicle.CustomerID"
        ' If no vehicle has this ID, the SELECT yields no rows and nothing is inserted.
        CommandText &= " WHERE   Vehicle.VehicleID = @VehicleID"
        ' Returns the identity made by the insert in this batch. It is NULL when the insert added
        ' no row.
        CommandText &= " SELECT SCOPE_IDENTITY() AS AppointmentID"

        Dim Command As New OdbcCommand(CommandText)
        ' Parameter names are ignored by ODBC; only the order of these six calls has to match the
        ' six ? markers above.
        Command.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID) 'vehicleId
        Command.Parameters.AddWithValue("@CategoryText", Appointment.Category) 'category text
        ' The date is bound twice: once as M/d/yyyy text for the stored AppointmentDate column,
        ' and once as a datetime for the time-of-day and start/end calculations.
        Command.Parameters.AddWithValue("@AppointmentDateText", Appointment.AppointmentDate.ToString("M/d/yyyy")) 'date text
        Command.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate) 'date time
        Command.Parameters.AddWithValue("@JobName", Appointment.Note) 'note
        Command.Parameters.AddWithValue("@ScheduledHours", Appointment.Hours)
        ' The scalar from SCOPE_IDENTITY becomes the appointment's ID, and the caller gets back
        ' the same object it passed in.
        Appointment.AppointmentID = _DatabaseConnection.Scalar(Command)
        Return Appointment
    End Function

    ''' <summary>
    ''' Returns every blackout date in ascending order, read straight from the table with no
    ''' filtering.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of DateTime)
        Dim BlackOutDates As New List(Of DateTime)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] ORDER BY BlackOutDate")
        For Each Row As DataRow In Results.Rows
            BlackOutDates.Add(Row("BlackOutDate"))
        Next
        Return BlackOutDates
    End Function

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        ' Compares date parts only, so every row falling on that day is removed whatever its time,
        ' duplicates included.
        _DatabaseConnection.Execute(String.Format("DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        ' The yyyyMMdd form is built with the invariant culture. SQL Server reads that unseparated
        ' format the same way under any language or date setting. Inserting a date that already
        ' exists adds another row.
        _DatabaseConnection.Execute(String.Format("INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))
    End Sub


    ''' <summary>
    ''' Creates a recommendation plus its first line item in one batch, then stores the new ID, or
    ''' an empty string, on the item and returns it.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Dim CommandText As String = String.Empty
        CommandText &= "  DECLARE @VehicleID int"
        CommandText &= "  DECLARE @RecommendDate datetime"
        CommandText &= "  DECLARE @RecommendText nvarchar(500)"
        CommandText &= "  DECLARE @CategoryID int"
        CommandText &= "  DECLARE @Category nvarchar(100)"
        ' Four markers are filled here in order: vehicle, date, text and category ID. They match
        ' the four AddWithValue calls below.
        CommandText &= "   SET @VehicleID = ?"
        CommandText &= "   SET @RecommendDate = ?"
        CommandText &= "   SET @RecommendText = ?"
        CommandText &= "   SET @CategoryID = ?"

        ' Re-reads the vehicle ID from the Vehicle table, so an ID that does not exist becomes
        ' NULL before the insert.
        CommandText &= "  SET @VehicleID = (SELECT TOP 1 VehicleID FROM Vehicle WHERE VehicleID = @VehicleID)"
        CommandText &= "  SET @Category = (SELECT TOP 1 [Description] FROM Category WHERE CategoryID = @CategoryID)"

        CommandText &= "  INSERT INTO [Recommendation] ([VehicleID],[Name],[Description],[Category],[UseFixedPrice],[PrintDetail],[Include],[ApplyHazmat],[ApplyShopSupplies],[RecommendedDate],[RecommendedMileage],[CreateFollowup], EstimateAmount)"
        ' The Category column receives the numeric @CategoryID. The other columns are given fixed
        ' flag and amount values for every recommendation created here.
        CommandText &= "  VALUES     (@VehicleID, 'Recommendation', @RecommendText, @CategoryID, 0, 0, 1, 1, 1, @RecommendDate, NULL, 0, 0)"
        CommandText &= "  DECLARE @RecommendationID int"
        CommandText &= "  SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
        ' The line item is added only when the insert produced an identity, and it carries the
        ' same text as the recommendation.
        CommandText &= "  IF @RecommendationID IS NOT NULL"
        CommandText &= "  BEGIN"
        CommandText &= "  	INSERT INTO [RecLineItem] (RecID, LineType, LineNumber, Notes)"
        CommandText &= "  	VALUES (@RecommendationID, 111, 1, @RecommendText)"
        CommandText &= "  END"
        CommandText &= "    SELECT @RecommendationID AS RecommendationID"
        Dim Command As New OdbcCommand(CommandText)
        Command.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID) 'vehicleId
        Command.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)  'Recommendation Date
        ' This name differs from the SQL variable, but ODBC binds by position, so it still fills
        ' @RecommendText as the third marker.
        Command.Parameters.AddWithValue("@Note", Recommendation.RecommendText) 'rec text
        Command.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID) 'category id
        ' A NULL identity from the batch comes back as a database null, which CheckDbNull turns
        ' into an empty string.
        Recommendation.RecommendationID = Utilities.CheckDbNull(_DatabaseConnection.Scalar(Command), String.Empty)
        Return Recommendation

    End Function

    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        ' Nothing converts to 0 for an Integer, so this always returns 0.
        Return Nothing
    End Function

    ''' <summary>
    ''' Queues one print row. The timestamp comes from the database server's getdate(), not the
    ''' client clock.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim CommandText As String = String.Empty
        CommandText &= " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        CommandText &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"
        Dim Command As New OdbcCommand(CommandText)
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(Command)

    End Sub

    ''' <summary>
    ''' Looks up the owning customer ID through the vehicle and loads the full customer with
    ''' GetCustomer. Returns Nothing when the vehicle is Nothing, no row matches, or the ID is not
    ''' numeric.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Customer As CustomerItem = Nothing
        If Vehicle IsNot Nothing Then

            Dim CommandText As String = String.Empty
            CommandText &= "              SELECT        TOP (1)  Customer.CustomerId AS CustomerID"
            CommandText &= "              FROM             Customer INNER JOIN"
            CommandText &= "                                        Vehicle ON  Customer.CustomerId =  Vehicle.CustomerId"
            CommandText &= "              WHERE Vehicle.VehicleID = ?"
            Dim Command As New OdbcCommand(CommandText)
            Command.Parameters.AddWithValue("@VehicleID", Vehicle.VehicleID)
            Dim CustomerID As String = _DatabaseConnection.Scalar(Command)
            ' Scalar may give back nothing or a non-numeric value when the vehicle has no
            ' customer, and GetCustomer is called only with a numeric ID.
            If CustomerID IsNot Nothing AndAlso IsNumeric(CustomerID) Then
                Customer = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If
        Return Customer
    End Function

    ''' <summary>
    ''' Deletes the recommendation's line items before the recommendation itself, so no RecLineItem
    ''' rows are left pointing at a removed RecID.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        Dim Command As New OdbcCommand("DELETE FROM RecLineItem WHERE RecID = ?")
        Command.Parameters.AddWithValue("@RecID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(Command)
        Command = New OdbcCommand("DELETE FROM Recommendation WHERE RecID = ?")
        Command.Parameters.AddWithValue("@RecID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(Command)
    End Sub


    ''' <summary>
    ''' Maps canned job rows in the order the query returned them. NULL category columns become
    ''' empty strings, and the display name is the job name alone.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)

        Dim UnsortedCannedJobs As New List(Of CannedJobItem)
        For Each Row As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            CannedJob.CannedJobID = Row("ShopJobID")
            CannedJob.Name = Row("Name")
            CannedJob.Description = Row("Description")
            CannedJob.CategoryID = CheckDbNull(Row("CategoryID"), String.Empty)
            CannedJob.Category = CheckDbNull(Row("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.Name
            UnsortedCannedJobs.Add(CannedJob)
        Next
        Return UnsortedCannedJobs
    End Function

    ''' <summary>
    ''' Returns all canned jobs that have a non-empty description and are not marked deleted. They
    ''' are sorted by description, then name.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)
        Dim CommandText As String = String.Empty

        ' The LEFT join keeps jobs that have no category; their CategoryId and Category come back
        ' NULL and the parser turns them into empty strings.
        CommandText &= " 		 SELECT        ShopJob.ShopJobId, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        CommandText &= "          FROM            ShopJob LEFT OUTER JOIN"
        CommandText &= "                                   Category ON ShopJob.Category = Category.CategoryId"
        CommandText &= "          WHERE ISNULL(ShopJob.Description, '') <> '' AND ShopJob.DeletedBy IS NULL"
        CommandText &= "          ORDER BY ShopJob.Description, ShopJob.Name "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(CommandText))
    End Function

    ''' <summary>
    ''' Returns the canned jobs whose names match shop-job lines on the given work order. A work
    ''' order ID that does not parse as a whole number returns an empty list without querying.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)
        Dim CommandText As String = String.Empty
        CommandText &= " SELECT         DISTINCT    ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        CommandText &= " FROM            ERC INNER JOIN"
        CommandText &= "                          Job ON ERC.ERCID = Job.ERCID INNER JOIN"
        ' Jobs are tied to canned jobs by name, not by ID. DISTINCT collapses repeats when the
        ' same canned job appears on several lines of the order.
        CommandText &= "                          ShopJob ON Job.Name = ShopJob.Name LEFT OUTER JOIN"
        CommandText &= "                          Category ON ShopJob.Category = Category.CategoryId"
        CommandText &= " WHERE        (ISNULL(ShopJob.Description, '') <> '')  AND ShopJob.DeletedBy IS NULL AND Job.Source = 'Shop Job'  AND ERC.ERCID = {0}"
        Dim WorkOrderID As Long
        If Not Long.TryParse(WorkOrder.WorkOrderID, WorkOrderID) Then
            Return New List(Of CannedJobItem)
        End If
        ' Only the parsed Long is formatted into the text, so the {0} slot can hold nothing but
        ' digits and an optional minus sign.
        CommandText = String.Format(CommandText, WorkOrderID)
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(CommandText))
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        Command.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Joins each advanced schedule to its canned job and category, skipping canned jobs with an
    ''' empty description or marked deleted. It builds one item per row in description, name order.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Dim AdvancedSchedules As New List(Of AdvancedScheduleItem)
        Dim CommandText As String = String.Empty
        CommandText &= " SELECT        BOT_LSP_AdvSched.AdvSchedId, ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        CommandText &= "                                   BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        CommandText &= "                                   BOT_LSP_AdvSched.DeleteOldRec"
        CommandText &= " FROM            ShopJob INNER JOIN"
        CommandText &= "                          BOT_LSP_AdvSched ON ShopJob.ShopJobID = BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        CommandText &= "                          Category ON ShopJob.Category = Category.CategoryId"
        CommandText &= " WHERE        (ISNULL(ShopJob.Description, '') <> '') AND ShopJob.DeletedBy IS NULL"
        CommandText &= " ORDER BY ShopJob.Description, ShopJob.Name"

        For Each Row As DataRow In _DatabaseConnection.FillDataTable(CommandText).Rows
            Dim AdvancedSchedule As New AdvancedScheduleItem
            AdvancedSchedule.AdvancedScheduleID = Row("AdvSchedID")
            AdvancedSchedule.AutoAddRecommendation = Row("AutoAddRec")
            AdvancedSchedule.AutoAddAppointment = Row("AutoAddAppt")
            ' These columns are read without a null check, so a NULL in any of them raises an
            ' error during the conversion.
            AdvancedSchedule.LaborHours = Row("ApptLaborHrs")
            AdvancedSchedule.Recommendation = Row("RecText")
            AdvancedSchedule.OdometerInterval = Row("OdoInterval")
            AdvancedSchedule.DaysInterval = Row("DaysInterval")
            AdvancedSchedule.CannedJob.CannedJobID = Row("ShopJobID")
            AdvancedSchedule.CannedJob.Name = Row("Name")
            AdvancedSchedule.CannedJob.Description = Row("Description")
            AdvancedSchedule.CannedJob.CategoryID = CheckDbNull(Row("CategoryID"), String.Empty)
            AdvancedSchedule.CannedJob.Category = CheckDbNull(Row("Category"), String.Empty)
            ' Unlike ParseCannedJobsDataTable, the display name here is "Name - Description".
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Name & " - " & AdvancedSchedule.CannedJob.Description
            AdvancedSchedules.Add(AdvancedSchedule)
        Next
        Return AdvancedSchedules
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim CommandText As String = String.Empty
        CommandText &= " INSERT INTO [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        ' The new Rank is one more than the current highest, or 1 when the table is empty, because
        ' MAX returns NULL there and ISNULL replaces it. For example, ranks 1 to 4 give 5. The
        ' seven markers follow the column list after Rank.
        CommandText &= " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"
        Dim Command As New OdbcCommand(CommandText)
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
    ''' Returns the newest lube sticker selection saved for the vehicle, ordered by DatePerformed.
    ''' Returns Nothing when the vehicle is Nothing, its ID is not numeric, or no selection exists.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                ' The ID is placed in the text only after the IsNumeric check above.
                Dim CommandText As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                CommandText = String.Format(CommandText, Vehicle.VehicleID)
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(CommandText)
                ' TOP 1 yields zero or one row, so this test separates "found" from "none saved".
                If Results.Rows.Count = 1 Then
                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = Results.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = CheckDbNull(Results.Rows(0)("OilViscosity"), "")
                    ' A NULL viscosity becomes an empty string, and a NULL oil type is shown as
                    ' "Custom Interval".
                    LubeSticker.Interval.Description = CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return LubeSticker
    End Function

    ''' <summary>
    ''' Saves the chosen interval against the work order's vehicle with a server timestamp. It
    ''' silently does nothing when the work order or vehicle is missing or the vehicle ID is not
    ''' numeric, so GetLubeStickerSelection will return the newest row.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim CommandText As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim Command As New OdbcCommand(CommandText)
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

    ''' <summary>
    ''' Counts appointments per calendar day from StartDate onward, including StartDate, in
    ''' ascending day order. Days with no appointments are simply absent, so three appointments on
    ''' one day and one on the next yield exactly two pairs, (day, 3) and (next day, 1).
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Results As New List(Of KeyValuePair(Of Date, Integer))
        Dim CommandText As String = String.Empty
        CommandText &= " SELECT CAST(Appointment.AppointmentDate AS DATE) AS AppointmentDate, COUNT(Appointment.AppointmentDate) As AppointmentCount"
        CommandText &= " FROM Appointment"
        CommandText &= " WHERE CAST(Appointment.AppointmentDate AS DATE) >= '{0}'"
        CommandText &= " GROUP BY CAST(Appointment.AppointmentDate AS DATE)"
        CommandText &= " ORDER BY CAST(Appointment.AppointmentDate AS DATE) ASC"
        ' StartDate is reduced to yyyy-MM-dd text, so its time part plays no role in the filter.
        CommandText = String.Format(CommandText, StartDate.ToString("yyyy-MM-dd"))

        For Each Row As DataRow In _DatabaseConnection.FillDataTable(CommandText).Rows
            Results.Add(New KeyValuePair(Of Date, Integer)(Row("AppointmentDate"), Row("AppointmentCount")))
        Next

        Return Results
    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        ' Returns an empty list; no calendars are read for this shop system.
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

    End Sub

    ''' <summary>
    ''' Returns fixed file names; nothing is read from the database.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim FileNames As New ReportProFileNameItem
        FileNames.Data = "DATAALL.BOT"
        FileNames.Est = "ESTALL.BOT"
        FileNames.Options = "OPTIONSALL.BOT"
        FileNames.Reports = "REPORTSALL.XML"
        Return FileNames
    End Function


    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        ' Supplies the fixed user name and password string handed to DatabaseConnectionSettings.
        Return New DatabaseConnectionSettings("sa", "YOUR_DATABASE_PASSWORD")
    End Function

#Region " Signatures "

    ''' <summary>
    ''' Loads the stored signature image and its timestamp for a work order. It returns an empty
    ''' SignatureItem when the ID is not a whole number or no signature row exists.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Signature As New SignatureItem
        Dim WorkOrderID As Long
        If Not Long.TryParse(WorkOrder.WorkOrderID, WorkOrderID) Then
            Return Signature
        End If
        ' The parsed Long is appended to the text, so only digits reach the WHERE clause.
        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & WorkOrderID.ToString())
        If Results.Rows.Count = 1 Then
            Signature.Signature = Results.Rows(0)("SignatureImage")
            Signature.DateTimeStamp = Results.Rows(0)("DateTimeStamp")
        End If
        Return Signature
    End Function
#End Region


#Region " Bot Coupons "

    ''' <summary>
    ''' Finds coupons whose category matches a recommendation on the vehicle of the work order. The
    ''' work order is searched both among current orders in ERC and in ERCHistory.
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)
        Dim CommandText As String = String.Empty
        CommandText &= "          SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        CommandText &= "                                   Category.Description AS CategoryDescription"
        CommandText &= "          FROM            BOT_Report_Coupons INNER JOIN"
        CommandText &= "                                   Recommendation ON BOT_Report_Coupons.CategoryID = Recommendation.Category INNER JOIN"
        CommandText &= "                                   ERC ON Recommendation.VehicleId = ERC.VehicleId INNER JOIN"
        CommandText &= "                                   Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"
        CommandText &= "          WHERE     ERC.ERCID =  {0}"

        ' UNION ALL keeps rows from both halves. DISTINCT only removes repeats within each half,
        ' so a coupon found through both ERC and ERCHistory appears twice.
        CommandText &= "         UNION ALL"
        CommandText &= " 	      SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        CommandText &= "                                   Category.Description AS CategoryDescription"
        CommandText &= "          FROM            BOT_Report_Coupons INNER JOIN"
        CommandText &= "                                   Recommendation ON BOT_Report_Coupons.CategoryID = Recommendation.Category INNER JOIN"
        CommandText &= "                                   ERCHistory ON Recommendation.VehicleId = ERCHistory.VehicleId INNER JOIN"
        CommandText &= "                                   Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"
        CommandText &= "           WHERE     ERCHistory.ERCID =  {0}"

        Dim WorkOrderID As Long
        ' A non-numeric work order ID returns the empty list before any query runs. Both {0} slots
        ' are then filled with the same parsed number.
        If Not Long.TryParse(WorkOrder.WorkOrderID, WorkOrderID) Then
            Return Coupons
        End If
        CommandText = String.Format(CommandText, WorkOrderID)
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CommandText)
        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next
        Return Coupons
    End Function


    ''' <summary>
    ''' Returns every coupon joined to its category. The inner join leaves out coupons whose
    ''' CategoryId has no matching Category row.
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Coupons As New List(Of CouponItem)

        Dim CommandText As String = String.Empty
        CommandText &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        CommandText &= "                          Category.Description AS CategoryDescription"
        CommandText &= " FROM            BOT_Report_Coupons INNER JOIN"
        CommandText &= "                          Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(CommandText)
        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next
        Return Coupons
    End Function

    ''' <summary>
    ''' Removes one coupon by its ID.
    ''' </summary>
    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim Command As New OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        Command.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(Command)
    End Sub
    ''' <summary>
    ''' INSERT ... SELECT with four positional markers. The bind order below must match the column
    ''' order title, description, disclaimer, category.
    ''' </summary>
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim CommandText As String = String.Empty
        CommandText &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        CommandText &= "   SELECT ?, ?, ?, ?"
        Dim Command As New OdbcCommand(CommandText)
        Command.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        Command.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        Command.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        Command.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

End Class
