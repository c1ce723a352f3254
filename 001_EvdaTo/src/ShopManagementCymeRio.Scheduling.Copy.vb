' Reads and writes a shop's appointments, blackout dates, recommendations, canned jobs, advanced
' schedules, lube sticker selections, coupons and signatures in the shop's SQL database over ODBC,
' through the shared _DatabaseConnection helper. Most methods either build a SQL string and pass
' it to FillDataTable, or build an OdbcCommand with positional ? markers and pass it to Execute or
' Scalar. Multi-step writes run as one batch of T-SQL: values are put into local variables, looked
' up, derived and inserted, and the batch ends with a SELECT of the new key.
' ParseCannedJobsDataTable is shared by both GetCannedJobs overloads, so both queries must return
' the same column names.
Imports System.Data.Odbc
Imports System.Globalization
Partial Public Class ShopManagementCymeRio : Inherits ShopManagement

#Region "Methods"

    ''' <summary>
    ''' The batch inserts one appointment per matching vehicle row, filling customer and car details
    ''' from the Customer and Vehicle tables, and then returns the new identity. ODBC binds the ?
    ''' markers by position and ignores the parameter names, so the six AddWithValue calls below
    ''' must stay in the same order as the SET lines. If no vehicle has the given ID, the
    ''' INSERT...SELECT inserts nothing and SCOPE_IDENTITY yields NULL.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        Dim SqlCmd = " DECLARE @VehicleID int"
        SqlCmd += " DECLARE @CategoryID int"
        SqlCmd += " DECLARE @CategoryText nvarchar(100)"
        SqlCmd += " DECLARE @AppointmentDate datetime"
        SqlCmd += " DECLARE @AppointmentDateText nvarchar(20)"
        SqlCmd += " DECLARE @JobName nvarchar(100)"
        SqlCmd += " DECLARE @ServiceCategory varchar(100)"
        SqlCmd += " DECLARE @ScheduledHours decimal(9,2)"
        ' First positional marker. It is filled by the first parameter added below.
        SqlCmd += " SET @VehicleID = ?"
        SqlCmd += " SET @CategoryID = NULL"

#Region "ODBC DATE BUG"
        'ODBC  has a bug using the CAST or CONVERT functions with a date it drops the last digit of the year making dates
        'dated after 2009 wrong after 2019 It Converts dates like 10/10/2022 to 10/10/202 when having the ODBC driver
        'convert the date to a string the best solution was to pass the values twice to the query and just pass them as
        'dates for the insert (although even that problem could be side stepped by just calling datetime.parse(mydate)
        'in the preceeding code
#End Region
        SqlCmd += " SET @CategoryText = ?"
        SqlCmd += " SET @AppointmentDateText = ?"
        SqlCmd += " SET @AppointmentDate = ?"
        SqlCmd += " SET @JobName = ?"
        SqlCmd += " SET @ScheduledHours = ?"
        SqlCmd += " SET @ServiceCategory = '' "
        ' If no ServiceCategory row has this exact name, the subquery yields NULL and replaces the
        ' empty string set on the line before.
        SqlCmd += " SET @ServiceCategory = (SELECT TOP 1 [Name] FROM ServiceCategory WHERE [Name] = @CategoryText )"
        SqlCmd += " DECLARE @AppointmentHour int"
        SqlCmd += " SET @AppointmentHour = DATEPART(HOUR, @AppointmentDate)"
        SqlCmd += " DECLARE @TimeOfDay nvarchar(20) "
        ' The bucket is picked by hour of the day. For example, 11:59 gives Morning, 14:30 gives
        ' Afternoon, and 18:00 or later gives Evening.
        SqlCmd += " SET @TimeOfDay = CASE   WHEN @AppointmentHour < 12 THEN 'Morning'"
        SqlCmd += " 						WHEN @AppointmentHour >= 18 THEN 'Evening'"
        SqlCmd += " 						ELSE 'Afternoon' END"
        SqlCmd += " DECLARE @ScheduledMinutes int"
        ' Multiplying the hours by 60 and storing the result in an int gives whole minutes. For
        ' example, 1.5 hours becomes 90 and 1.25 hours becomes 75.
        SqlCmd += " SET @ScheduledMinutes = (60 * @ScheduledHours)"
        SqlCmd += " INSERT INTO Appointment (AppointmentDate, TimeOfDay, JobName, CustFirstName, CustLastName, CustPhone, CustEmail, CustAddress, CustCity, CustState, CustZip, CarYear, CarMake, CarModel, CarMileage, ServiceNames, Deleted, [Source], ServiceCategory, CustomerID, VehicleID, ShopID, IsRead, StartTime, EndTime)"
        ' The AppointmentDate column gets the M/d/yyyy text, so it holds only the date. The time
        ' of day lives in TimeOfDay, StartTime and EndTime. When both customer names are NULL,
        ' BusName is used as the last name instead. JobName fills both JobName and ServiceNames.
        SqlCmd += " SELECT     @AppointmentDateText, @TimeOfDay, @JobName, ISNULL(Customer.NameFirst,''), ISNULL(CASE WHEN Customer.NameLast IS NULL AND Customer.NameFirst IS NULL THEN BusName ELSE Customer.NameLast END, ''), Customer.Cell, Customer.Email, Customer.Address1, Customer.City, Customer.State, Customer.Zip, Vehicle.Year, "
        SqlCmd += "                     Vehicle.Make, Vehicle.Model, IsNull(Vehicle.CurrentMileage,0), @JobName, 0, 1, @ServiceCategory,  Vehicle.CustomerID, Vehicle.VehicleID, 1, 0,"
        ' Both times are rounded down to a quarter hour through integer division of the minutes
        ' since day zero. For example, a start at 9:07 with 1.5 hours gives a StartTime of 9:00,
        ' and 10:37 is floored to an EndTime of 10:30.
        SqlCmd += " 					dateadd(minute, datediff(minute,0,@AppointmentDate) / 15 * 15, 0), dateadd(minute, datediff(minute,0,DATEADD(MINUTE, @ScheduledMinutes, @AppointmentDate)) / 15 * 15, 0)"
        SqlCmd += " FROM         Customer INNER JOIN"
        SqlCmd += "                     Vehicle ON Customer.CustomerID = Vehicle.CustomerID"
        SqlCmd += " WHERE   Vehicle.VehicleID = @VehicleID"
        SqlCmd += " SELECT SCOPE_IDENTITY() AS AppointmentID"

        Dim SelectCommand As New OdbcCommand(SqlCmd)
        SelectCommand.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
        SelectCommand.Parameters.AddWithValue("@CategoryText", Appointment.Category)
        ' This text goes only into the AppointmentDate column. The datetime value on the next line
        ' drives the hour bucket and the start and end times.
        SelectCommand.Parameters.AddWithValue("@AppointmentDateText", Appointment.AppointmentDate.ToString("M/d/yyyy"))
        SelectCommand.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate)
        SelectCommand.Parameters.AddWithValue("@JobName", Appointment.Note)
        SelectCommand.Parameters.AddWithValue("@ScheduledHours", Appointment.Hours)
        ' Scalar returns the AppointmentID selected at the end of the batch, and the same object
        ' is handed back with that ID set.
        Appointment.AppointmentID = _DatabaseConnection.Scalar(SelectCommand)
        Return Appointment
    End Function

    ''' <summary>
    ''' Returns every blackout date in ascending order, or an empty list when the table has no rows.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)

        Dim Results As New List(Of Date)

        Dim SqlCmd As String = "SELECT BlackOutDate FROM [BOT_LSP_BlackOut] ORDER BY BlackOutDate"

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

        For Each DataRow As DataRow In DataTable.Rows
            Results.Add(DataRow("BlackOutDate"))
        Next

        Return Results

    End Function

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)

        ' Both sides are cast to DATE, so every row falling on that calendar day is removed,
        ' whatever its stored time of day.
        Dim SqlCmd As String = $"DELETE FROM [BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{BlackOutDate.Date.ToString("yyyy-MM-dd")}' AS DATE)"

        _DatabaseConnection.Execute(SqlCmd)

    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)

        ' Only the date part is written. The invariant yyyyMMdd text is a form that SQL Server
        ' reads the same way whatever the server's language or date format.
        Dim SqlCmd As String = $"INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{BlackOutDate.Date.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}')"

        _DatabaseConnection.Execute(SqlCmd)

    End Sub

    ''' <summary>
    ''' Adds a recommendation row plus one line item carrying the same text, and returns the new
    ''' RecommendationID. The result is an empty string when nothing was inserted.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem

        Dim SqlCmd As String = String.Empty

        SqlCmd += "  DECLARE @VehicleID int"
        SqlCmd += "  DECLARE @RecommendDate datetime"
        SqlCmd += "  DECLARE @RecommendText nvarchar(500)"
        SqlCmd += "  DECLARE @CategoryID int"
        SqlCmd += "  DECLARE @Category nvarchar(100)"
        SqlCmd += "   SET @VehicleID = ?"
        SqlCmd += "   SET @RecommendDate = ?"
        SqlCmd += "   SET @RecommendText = ?"
        SqlCmd += "   SET @CategoryID = ?"
        ' Re-reading the ID from Vehicle turns an unknown vehicle into NULL rather than keeping
        ' the passed value.
        SqlCmd += "  SET @VehicleID = (SELECT TOP 1 VehicleID FROM Vehicle WHERE VehicleID = @VehicleID)"
        SqlCmd += "  SET @Category = (SELECT TOP 1 [Description] FROM Category WHERE CategoryID = @CategoryID)"
        SqlCmd += "  INSERT INTO [Recommendation] ([VehicleID],[Name],[Description],[Category],[UseFixedPrice],[PrintDetail],[Include],[ApplyHazmat],[ApplyShopSupplies],[RecommendedDate],[RecommendedMileage],[CreateFollowup], EstimateAmount)"
        SqlCmd += "  VALUES     (@VehicleID, 'Recommendation', @RecommendText, @CategoryID, 0, 0, 1, 1, 1, @RecommendDate, NULL, 0, 0)"
        SqlCmd += "  DECLARE @RecommendationID int"
        SqlCmd += "  SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
        ' The line item is added only when the recommendation insert produced an identity. Its
        ' LineNumber is fixed at 1, so each recommendation gets a single line.
        SqlCmd += "  IF @RecommendationID IS NOT NULL"
        SqlCmd += "  BEGIN"
        SqlCmd += "  	INSERT INTO [RecLineItem] (RecID, LineType, LineNumber, Notes)"
        SqlCmd += "  	VALUES (@RecommendationID, 111, 1, @RecommendText)"
        SqlCmd += "  END"
        SqlCmd += "    SELECT @RecommendationID AS RecommendationID"

        Dim SelectCommand As New OdbcCommand(SqlCmd)
        SelectCommand.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
        SelectCommand.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)
        ' ODBC ignores this name. The value binds to the third marker, @RecommendText, because it
        ' is added third.
        SelectCommand.Parameters.AddWithValue("@Note", Recommendation.RecommendText)
        SelectCommand.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID)
        ' A NULL RecommendationID from the batch becomes an empty string here.
        Recommendation.RecommendationID = Utilities.CheckDbNull(_DatabaseConnection.Scalar(SelectCommand), String.Empty)

        Return Recommendation

    End Function

    ''' <summary>
    ''' Always returns 0. No odometer value is read in this implementation.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Logs one print request. The timestamp comes from the server clock through getdate(), not
    ''' from the client. The six parameters must follow the order of the column list.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SqlCmd += " VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim SqlCommand As New OdbcCommand(SqlCmd)
        SqlCommand.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        SqlCommand.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        SqlCommand.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        SqlCommand.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        SqlCommand.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        SqlCommand.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(SqlCommand)

    End Sub

    ''' <summary>
    ''' Returns Nothing when the vehicle is Nothing, when no customer is joined to it, or when the
    ''' returned ID is not numeric. Otherwise it loads the full customer record through GetCustomer.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim Result As CustomerItem = Nothing
        If Vehicle IsNot Nothing Then
            Dim SqlCmd As String = String.Empty
            SqlCmd += "              SELECT        TOP (1)  Customer.CustomerId AS CustomerID"
            SqlCmd += "              FROM             Customer INNER JOIN"
            SqlCmd += "                                        Vehicle ON  Customer.CustomerId =  Vehicle.CustomerId"
            SqlCmd += "              WHERE Vehicle.VehicleID = ?"

            Dim SelectCommand As New OdbcCommand(SqlCmd)
            SelectCommand.Parameters.AddWithValue("@VehicleID", Vehicle.VehicleID)

            Dim CustomerID As String = _DatabaseConnection.Scalar(SelectCommand)
            If CustomerID IsNot Nothing AndAlso IsNumeric(CustomerID) Then
                Result = GetCustomer(New CustomerItem(CustomerID))
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Line items are deleted before their recommendation, so no RecLineItem row is left pointing
    ''' at a RecID that no longer exists.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        Dim LineItemCommand As New OdbcCommand("DELETE FROM RecLineItem WHERE RecID = ?")
        LineItemCommand.Parameters.AddWithValue("@RecID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(LineItemCommand)
        Dim RecommendationCommand As New OdbcCommand("DELETE FROM Recommendation WHERE RecID = ?")
        RecommendationCommand.Parameters.AddWithValue("@RecID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(RecommendationCommand)
    End Sub

    ''' <summary>
    ''' Expects the columns ShopJobID, Name, Description, CategoryID and Category. DataRow lookup by
    ''' name ignores case, so the ShopJobId column returned by GetCannedJobs still matches. A NULL
    ''' category from the left join becomes an empty string. DisplayName is the Name alone.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobs As New List(Of CannedJobItem)

        For Each DataRow As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            CannedJob.CannedJobID = DataRow("ShopJobID")
            CannedJob.Name = DataRow("Name")
            CannedJob.Description = DataRow("Description")
            CannedJob.CategoryID = Utilities.CheckDbNull(DataRow("CategoryID"), String.Empty)
            CannedJob.Category = Utilities.CheckDbNull(DataRow("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.Name
            CannedJobs.Add(CannedJob)
        Next

        Return CannedJobs

    End Function

    ''' <summary>
    ''' Lists every shop job that has a non-empty description and has not been deleted, sorted by
    ''' description and then by name.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " 		 SELECT        ShopJob.ShopJobId, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        SqlCmd += "          FROM            ShopJob LEFT OUTER JOIN"
        SqlCmd += "                                   Category ON ShopJob.Category = Category.CategoryId"
        SqlCmd += "          WHERE ISNULL(ShopJob.Description, '') <> '' AND ShopJob.DeletedBy IS NULL"
        SqlCmd += "          ORDER BY ShopJob.Description, ShopJob.Name "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SqlCmd))

    End Function

    ''' <summary>
    ''' Limits the canned jobs to those whose name matches a job with source "Shop Job" on the given
    ''' work order. DISTINCT collapses repeats when the same job name appears on several lines.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " SELECT         DISTINCT    ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        SqlCmd += " FROM            ERC INNER JOIN"
        SqlCmd += "                          Job ON ERC.ERCID = Job.ERCID INNER JOIN"
        SqlCmd += "                          ShopJob ON Job.Name = ShopJob.Name LEFT OUTER JOIN"
        SqlCmd += "                          Category ON ShopJob.Category = Category.CategoryId"
        SqlCmd += " WHERE        (ISNULL(ShopJob.Description, '') <> '') " & " AND ShopJob.DeletedBy IS NULL" & " AND Job.Source = '" & "Shop Job" & "' " & " AND ERC.ERCID = {0}"
        ' CLng forces the work order ID to a whole number, and the invariant culture keeps group
        ' separators out of the text. For example, "1234" is inserted as 1234. A non-numeric ID
        ' throws before any query runs.
        SqlCmd = String.Format(SqlCmd, CLng(WorkOrder.WorkOrderID).ToString(CultureInfo.InvariantCulture))

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SqlCmd))

    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SqlCommand As New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        SqlCommand.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

    ''' <summary>
    ''' The inner join to ShopJob drops any schedule whose canned job is deleted, missing, or has an
    ''' empty description. The category is still optional.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim Results As New List(Of AdvancedScheduleItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " SELECT        BOT_LSP_AdvSched.AdvSchedId, ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category, BOT_LSP_AdvSched.AutoAddRec, "
        SqlCmd += "                                   BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, "
        SqlCmd += "                                   BOT_LSP_AdvSched.DeleteOldRec"
        SqlCmd += " FROM            ShopJob INNER JOIN"
        SqlCmd += "                          BOT_LSP_AdvSched ON ShopJob.ShopJobID = BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        SqlCmd += "                          Category ON ShopJob.Category = Category.CategoryId"
        SqlCmd += " WHERE        (ISNULL(ShopJob.Description, '') <> '') AND ShopJob.DeletedBy IS NULL"
        SqlCmd += " ORDER BY ShopJob.Description, ShopJob.Name"

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

        For Each DataRow As DataRow In DataTable.Rows
            Dim AdvancedSchedule As New AdvancedScheduleItem
            AdvancedSchedule.AdvancedScheduleID = DataRow("AdvSchedID")
            AdvancedSchedule.AutoAddRecommendation = DataRow("AutoAddRec")
            AdvancedSchedule.AutoAddAppointment = DataRow("AutoAddAppt")
            AdvancedSchedule.LaborHours = DataRow("ApptLaborHrs")
            AdvancedSchedule.Recommendation = DataRow("RecText")
            AdvancedSchedule.OdometerInterval = DataRow("OdoInterval")
            AdvancedSchedule.DaysInterval = DataRow("DaysInterval")
            ' Fills the CannedJob object that the new AdvancedScheduleItem already holds, rather
            ' than assigning a new one.
            AdvancedSchedule.CannedJob.CannedJobID = DataRow("ShopJobID")
            AdvancedSchedule.CannedJob.Name = DataRow("Name")
            AdvancedSchedule.CannedJob.Description = DataRow("Description")
            AdvancedSchedule.CannedJob.CategoryID = Utilities.CheckDbNull(DataRow("CategoryID"), String.Empty)
            AdvancedSchedule.CannedJob.Category = Utilities.CheckDbNull(DataRow("Category"), String.Empty)
            ' Unlike ParseCannedJobsDataTable, the display name joins name and description. For
            ' example, Name "A" and Description "B" give "A - B".
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Name & " - " & AdvancedSchedule.CannedJob.Description
            Results.Add(AdvancedSchedule)
        Next

        Return Results

    End Function

    ''' <summary>
    ''' Appends a schedule at the end of the ranking. The seven parameters must follow the column
    ''' order after Rank.
    ''' </summary>
    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " INSERT INTO [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        ' The rank is computed inside the insert. For example, existing ranks 1 to 4 give 5, and
        ' an empty table gives 1, because MAX yields NULL.
        SqlCmd += " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim SqlCommand As New OdbcCommand(SqlCmd)
        SqlCommand.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        SqlCommand.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        SqlCommand.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        SqlCommand.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        SqlCommand.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        SqlCommand.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        SqlCommand.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)
        _DatabaseConnection.Execute(SqlCommand)

    End Sub

    ''' <summary>
    ''' Returns the most recent selection for the vehicle by DatePerformed. It returns Nothing when
    ''' the vehicle is Nothing, its ID is not numeric, or no row exists.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Result As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SqlCmd As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SqlCmd = String.Format(SqlCmd, Vehicle.VehicleID)
                Dim Data As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)
                If Data.Rows.Count = 1 Then
                    Result = New LubeStickerItem
                    Result.Interval.AddDays = Data.Rows(0)("AddDays")
                    Result.Interval.AddOdometer = Data.Rows(0)("AddOdom")
                    Result.Viscosity = Utilities.CheckDbNull(Data.Rows(0)("OilViscosity"), "")
                    ' A NULL oil type is reported as "Custom Interval", and a NULL viscosity as an
                    ' empty string. AddDays and AddOdom are read without a NULL check.
                    Result.Interval.Description = Utilities.CheckDbNull(Data.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Does nothing, without raising an error, unless a work order, its vehicle and a numeric
    ''' vehicle ID are all present. Each call adds a new row. GetLubeStickerSelection then reads the
    ''' newest row, because DatePerformed is stamped by the server.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim SqlCmd As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim SqlCommand As New OdbcCommand(SqlCmd)
                    SqlCommand.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    SqlCommand.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    SqlCommand.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    SqlCommand.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    SqlCommand.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(SqlCommand)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns one pair per calendar day on or after StartDate that has appointments, in ascending
    ''' date order. Days with no appointments are left out. For example, three appointments on one
    ''' day give that day paired with 3.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Results As New List(Of KeyValuePair(Of Date, Integer))
        Dim SqlCmd As String = String.Empty
        SqlCmd += " SELECT CAST(Appointment.AppointmentDate AS DATE) AS AppointmentDate, COUNT(Appointment.AppointmentDate) As AppointmentCount"
        SqlCmd += " FROM Appointment"
        SqlCmd += " WHERE CAST(Appointment.AppointmentDate AS DATE) >= '{0}'"
        SqlCmd += " GROUP BY CAST(Appointment.AppointmentDate AS DATE)"
        SqlCmd += " ORDER BY CAST(Appointment.AppointmentDate AS DATE) ASC"
        SqlCmd = String.Format(SqlCmd, StartDate.ToString("yyyy-MM-dd"))
        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)
        For Each DataRow As DataRow In DataTable.Rows
            Results.Add(New KeyValuePair(Of Date, Integer)(DataRow("AppointmentDate"), DataRow("AppointmentCount")))
        Next
        Return Results
    End Function

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        'can not really do this as the appointments are created from the service scheduler table
    End Sub

    ''' <summary>
    ''' Returns fixed file names for this shop system. Nothing is read from the database.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ProFileNames As New ReportProFileNameItem
        ProFileNames.Data = "DATAALL.BOT"
        ProFileNames.Est = "ESTALL.BOT"
        ProFileNames.Options = "OPTIONSALL.BOT"
        ProFileNames.Reports = "REPORTSALL.XML"
        Return ProFileNames
    End Function

    ''' <summary>
    ''' Supplies a fixed user name and password pair. No configuration is read.
    ''' </summary>
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("sa", "<database-password>")
    End Function

    ''' <summary>
    ''' Returns an empty SignatureItem, not Nothing, when the work order has no stored signature.
    ''' The work order ID is converted to a whole number before it is put into the query.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        Dim Result As New SignatureItem
        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & CLng(WorkOrder.WorkOrderID).ToString(CultureInfo.InvariantCulture))
        If DataTable.Rows.Count = 1 Then
            Result.Signature = DataTable.Rows(0)("SignatureImage")
            Result.DateTimeStamp = DataTable.Rows(0)("DateTimeStamp")
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Finds coupons whose category matches a recommendation on the work order's vehicle. The
    ''' vehicle is looked up in both the open work order table and the history table.
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim Results As New List(Of CouponItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += "          SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SqlCmd += "                                   Category.Description AS CategoryDescription"
        SqlCmd += "          FROM            BOT_Report_Coupons INNER JOIN"
        SqlCmd += "                                   Recommendation ON BOT_Report_Coupons.CategoryID = Recommendation.Category INNER JOIN"
        SqlCmd += "                                   ERC ON Recommendation.VehicleId = ERC.VehicleId INNER JOIN"
        SqlCmd += "                                   Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"
        SqlCmd += "          WHERE     ERC.ERCID =  {0}"
        ' UNION ALL keeps duplicates across the two halves, while each DISTINCT applies only
        ' within its own half. A coupon can therefore appear twice when both tables match.
        SqlCmd += "         UNION ALL"
        SqlCmd += " 	      SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SqlCmd += "                                   Category.Description AS CategoryDescription"
        SqlCmd += "          FROM            BOT_Report_Coupons INNER JOIN"
        SqlCmd += "                                   Recommendation ON BOT_Report_Coupons.CategoryID = Recommendation.Category INNER JOIN"
        SqlCmd += "                                   ERCHistory ON Recommendation.VehicleId = ERCHistory.VehicleId INNER JOIN"
        SqlCmd += "                                   Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"
        SqlCmd += "           WHERE     ERCHistory.ERCID =  {0}"
        SqlCmd = String.Format(SqlCmd, CLng(WorkOrder.WorkOrderID).ToString(CultureInfo.InvariantCulture))

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

        For Each DataRow As DataRow In DataTable.Rows
            Results.Add(New CouponItem(DataRow("CouponID"), DataRow("CouponTitle"), DataRow("CouponDescription"), DataRow("CouponDisclaimer"), DataRow("CategoryID"), DataRow("CategoryDescription")))
        Next

        Return Results

    End Function

    ''' <summary>
    ''' Lists every coupon. The inner join leaves out coupons whose CategoryID has no Category row.
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim Results As New List(Of CouponItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SqlCmd += "                          Category.Description AS CategoryDescription"
        SqlCmd += " FROM            BOT_Report_Coupons INNER JOIN"
        SqlCmd += "                          Category ON BOT_Report_Coupons.CategoryId = Category.CategoryId"

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SqlCmd)

        For Each DataRow As DataRow In DataTable.Rows
            Results.Add(New CouponItem(DataRow("CouponID"), DataRow("CouponTitle"), DataRow("CouponDescription"), DataRow("CouponDisclaimer"), DataRow("CategoryID"), DataRow("CategoryDescription")))
        Next

        Return Results

    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)

        Dim SqlCommand As New OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        SqlCommand.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub

    ''' <summary>
    ''' The four values bind by position to title, description, disclaimer and category, so the
    ''' AddWithValue order must match the column list.
    ''' </summary>
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)

        Dim SqlCmd As String = String.Empty
        SqlCmd += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SqlCmd += "   SELECT ?, ?, ?, ?"

        Dim SqlCommand As New OdbcCommand(SqlCmd)
        SqlCommand.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        SqlCommand.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        SqlCommand.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        SqlCommand.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        _DatabaseConnection.Execute(SqlCommand)
    End Sub


#End Region

End Class
