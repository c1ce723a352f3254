' Implements the shop-management overrides for one back end. Most methods build SQL against the SM
' schema and run it through the shared _DatabaseConnection with FillDataTable, Execute or Scalar.
' They cover team chat, employees, text templates, black-out dates, appointments, recommendations
' and odometer figures, and share no state beyond that connection and the _IsEnhancedScheduler
' flag. Inserts that need the new row's key read it back in the same batch with SCOPE_IDENTITY.
' Chat writes and reads meet on SentToUserID, where NULL marks a message to the whole team. One
' method reads the odometer from another desktop program's windows instead of the database.
Imports Ionic.Zip
Imports System.Data.Odbc

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement


    ''' <summary>
    ''' Removes one template by its ID. The ODBC "?" placeholder is bound by position, so the
    ''' parameter name given to AddWithValue plays no part in matching.
    ''' </summary>
    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim SQL As String = "DELETE FROM SM.BOT_Text_Template WHERE TemplateID = ?"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@TemplateID", inID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Builds one string of rendered chat messages from the last seven days, oldest first.
    ''' TeamChatItem.CreateChatMessage renders each row.
    ''' </summary>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String
        'CurrentUser - is the employee that is currently logged on. (device user)
        'ChatttingWidthEmployee - is the employee that the device user is currently chatting with.ChattingWithEmployee = Nothing is ISTeamChat WHERE SentTooUserID IS NULL

        Dim SQL As String = String.Empty
        ' With no partner this reads the team thread: rows whose SentToUserID is NULL, as written
        ' by InsertTeamChat when SentToUser is Nothing. The sender is shown as "Last, First" here
        ' but as "First Last" in the direct branch.
        If ChattingWithEmployee Is Nothing Then
            SQL &= "                         SELECT      ISNULL(SM.Employee.LastName, '') + ', ' + ISNULL(SM.Employee.FirstName, '') AS SentFromUserName,"
            ' A message whose sender has no ID still comes back, with SentFromUserID reported as
            ' -1 and, through the LEFT OUTER JOIN, an empty name built from the ISNULL defaults.
            SQL &= "                             ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL &= "                             ISNULL(SM.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                             ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            ' CONVERT style 100 gives SQL Server's "mon dd yyyy hh:miAM" text. The raw
            ' DateTimeStamp is selected too, so the ORDER BY and the item keep the real value.
            SQL &= "                             CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                             SM.BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                         FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                     SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
            ' DATEADD(WEEK, -1, GETDATE()) uses the server clock, the same clock InsertTeamChat
            ' stamps with. Anything older than seven days is dropped. Rows with IsDeleted NULL
            ' also fail "<> 1" and are excluded.
            SQL &= "                         WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SQL &= "                                     AND SentToUserID IS NULL"
            SQL &= "                         ORDER BY DateTimeStamp"
        Else
            ' The direct branch fills {0} and {1} by String.Format rather than ODBC parameters.
            ' Both IDs go through Convert.ToInt32 first, so only integer text lands in the script.
            SQL &= " 			                   DECLARE @CurrentUserID int"
            SQL &= "                                DECLARE @ChattingWithUserID int"
            SQL &= "                                SET @CurrentUserID = {0}"
            SQL &= "                                SET @ChattingWithUserID = {1}"
            SQL &= "                         SELECT    ISNULL(SM.Employee.FirstName, '') + ' ' + ISNULL(SM.Employee.LastName, '') AS SentFromUserName,"
            SQL &= "                             ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL &= "                             ISNULL(SM.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                             ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL &= "                             CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                             SM.BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                         FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                     SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
            SQL &= "                         WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            SQL &= "                                     AND ("
            ' Matches both directions of the conversation, so messages the current user sent and
            ' received with that partner interleave in time order.
            SQL &= "                                             (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SQL &= "                                                 OR"
            SQL &= "                                              (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SQL &= "                                     )"
            SQL &= "                         ORDER BY DateTimeStamp"
            ' CurrentUser and ChattingWithEmployee must both be set here. A non-numeric EmployeeID
            ' makes Convert.ToInt32 throw before any query runs.
            SQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, SQL, Convert.ToInt32(CurrentUser.EmployeeID), Convert.ToInt32(ChattingWithEmployee.EmployeeID))
        End If
        Dim builder As New System.Text.StringBuilder
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In dt.Rows

            Dim ChatMessage As New TeamChatItem(Row)
            builder.Append(ChatMessage.CreateChatMessage)
        Next

        Return builder.ToString

    End Function

    ''' <summary>
    ''' Returns the single newest non-deleted message of any kind, team or direct. With no rows it
    ''' returns a fresh TeamChatItem with its default values.
    ''' </summary>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        Dim TeamChat As New TeamChatItem
        Dim SQL As String = String.Empty

        SQL &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(SM.Employee.LastName, '') + ', ' + ISNULL(SM.Employee.FirstName, '') AS SentFromUserName"
        SQL &= "             FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL &= "                                      SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
        SQL &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SQL &= "             ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count > 0 Then
            TeamChat.TeamChatID = dt.Rows(0).Item("TeamChatID")
            'Sent From User
            If Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                TeamChat.SentFromUser = New EmployeeItem(dt.Rows(0).Item("SentFromUserID").ToString())
                TeamChat.SentFromUser.Name = Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserName"), String.Empty)
            End If
            If Utilities.CheckDbNull(dt.Rows(0).Item("SentToUserID"), String.Empty).ToString <> String.Empty Then
                TeamChat.SentToUser = New EmployeeItem(CStr(dt.Rows(0).Item("SentToUserID")))
            End If
            TeamChat.MessageText = Utilities.CheckDbNull(dt.Rows(0).Item("MessageText"), String.Empty)
            ' A NULL timestamp falls back to the local Date.Now, not the server time.
            TeamChat.DateTimeStamp = Utilities.CheckDbNull(dt.Rows(0).Item("DateTimeStamp"), Date.Now)
        End If

        Return TeamChat

    End Function

    ''' <summary>
    ''' Writes one message. SentFromUser must be set because its EmployeeID is read without a check.
    ''' The timestamp comes from GETDATE() on the server, which keeps it consistent with
    ''' GetTeamChat's one-week filter.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  SM.BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL &= "      VALUES  (?, ?, ?, GETDATE())"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        ' A missing recipient is stored as NULL, which is exactly what GetTeamChat's team branch
        ' selects on.
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser Is Nothing, DBNull.Value, TeamChat.SentToUser.EmployeeID))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Lists employees that are not deleted and whose Inactive flag is 0 or NULL. The INNER JOIN
    ''' leaves out any employee without a matching EmployeeType row. The list is sorted by last
    ''' name, first name, then type description.
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        Dim Employees As New List(Of EmployeeItem)
        Dim SQL As String = String.Empty
        SQL &= "             SELECT        SM.Employee.EmployeeId, ISNULL(SM.EmployeeType.Description, '') AS Description, ISNULL(SM.Employee.LastName, '') As LastName, ISNULL(SM.Employee.FirstName, '') AS FirstName"
        SQL &= "             FROM            SM.Employee INNER JOIN"
        SQL &= "                                      SM.EmployeeType ON SM.Employee.EmployeeTypeId = SM.EmployeeType.EmployeeTypeId"
        SQL &= "             WHERE        (SM.Employee.Deleted = 0) AND ISNULL(Inactive, 0) = 0 "
        SQL &= "             ORDER BY LastName, FirstName, Description"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In dt.Rows
            Dim employee As New EmployeeItem
            employee.FirstName = Row("FirstName")
            employee.LastName = Row("LastName")
            ' Builds the same "Last, First" form that the team-chat queries produce for sender
            ' names.
            employee.Name = employee.LastName & ", " & employee.FirstName
            employee.EmployeeID = Row("EmployeeID")
            Employees.Add(employee)

        Next
        Return Employees

    End Function


    ''' <summary>
    ''' Gets the average # miles per day for a vehicle from its repair orders in the database
    ''' </summary>
    ''' <param name="Vehicle">the vehicle to retrieve the # of miles per day for</param>
    ''' <param name="CurrentOdometer">the vehicle's current odometer reading</param>
    ''' <returns>the average # of miles per day, or 0 if no data can be found</returns>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        Dim AverageOdometer As Integer = 0
        Dim SQL As String = String.Empty

        ' Each repair order's reading is the larger of OdometerIn and OdometerOut, with NULL
        ' counted as 0. Orders with both readings zero or no DatePosted are skipped.
        SQL &= "   SELECT TOP 1 Odom = CASE WHEN ISNULL(OdometerIn, 0) > ISNULL(OdometerOut, 0) THEN ISNULL(OdometerIn, 0) ELSE ISNULL(OdometerOut, 0) END, DatePosted"
        SQL &= "   FROM SM.RepairOrder WHERE (ISNULL(OdometerIn, 0) <> 0 OR ISNULL(OdometerOut, 0) <> 0) AND DatePosted IS NOT NULL AND VehicleID = {0}"
        ' The ascending sort makes TOP 1 return the lowest recorded reading for the vehicle,
        ' together with that order's posted date.
        SQL &= "   ORDER BY CASE WHEN ISNULL(OdometerIn, 0) > ISNULL(OdometerOut, 0) THEN ISNULL(OdometerIn, 0) ELSE ISNULL(OdometerOut, 0) END"


        ' VehicleID is converted to Int32 before it is formatted into the {0} placeholder, so a
        ' non-numeric ID throws here.
        SQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, SQL, Convert.ToInt32(Vehicle.VehicleID))

        Dim ds As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If ds.Rows.Count > 0 Then
            Dim Odometer As Integer = ds.Rows(0).Item("Odom")
            Dim PostedDate As Date = ds.Rows(0).Item("DatePosted")
            Dim iOdometer As Integer = CurrentOdometer
            Dim iPostedDate As Date = Date.Today
            ' For a Day interval the week arguments do not change the result, so this is the count
            ' of whole calendar days from the posted date to today.
            Dim NumDaysBetween As Integer = DateDiff(DateInterval.Day, PostedDate, iPostedDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Dim AccruedOdometer As Integer = iOdometer - Odometer


            ' Same-day or future-dated readings give zero or negative days, and the method then
            ' returns 0 instead of dividing. For example, a lowest reading of 40000 posted 100
            ' days ago and a current reading of 43050 give 3050 / 100 = 30.5. CInt rounds that
            ' half to the even value, 30.
            If NumDaysBetween > 0 Then
                AverageOdometer = CInt(AccruedOdometer / NumDaysBetween)
                ' A current reading below the stored one gives a negative rate, which is clamped
                ' to 0.
                If AverageOdometer < 0 Then
                    AverageOdometer = 0
                End If
            End If

        End If
        Return AverageOdometer

    End Function

    ''' <summary>
    ''' Creates either a Schedule entry or a repair order, depending on _IsEnhancedScheduler, and
    ''' stores the new key in AppointmentID. Without both a Customer and a Vehicle nothing is
    ''' written and the item comes back unchanged.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer IsNot Nothing AndAlso Appointment.Vehicle IsNot Nothing Then
            If _IsEnhancedScheduler = True Then
                Dim SQL As String = String.Empty
                SQL = String.Empty
                SQL &= "   INSERT INTO SM.Schedule (CustID, VehicleID, StatusID, StartDate, EndDate, [Subject], [Notes], PrintOnOrder, AllDayEvent, CategoryId, PromisedDate)"
                ' StatusID 1, PrintOnOrder 0 and AllDayEvent 0 are fixed for every new entry. The
                ' trailing SELECT SCOPE_IDENTITY() runs in the same batch, so Scalar returns the
                ' Schedule key just inserted.
                SQL &= "   VALUES  ( ?, ?, 1, ?, ?, ?, ?, 0, 0, ?, ? )"
                SQL &= "   SELECT SCOPE_IDENTITY() AS AppointmentID"

                ' The end time is the start plus the booked hours in minutes. For example, 1.5
                ' hours from 09:00 gives 90 minutes and an end at 10:30.
                Dim EndDate As Date = DateAdd(DateInterval.Minute, Appointment.Hours * 60, Appointment.AppointmentDate)

                ' The parameters must be added in the same order as the "?" marks in the VALUES
                ' list, because ODBC binds them by position.
                Dim Command As New OdbcCommand(SQL)
                Command.Parameters.AddWithValue("@CustID", Appointment.Customer.CustomerID)
                Command.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
                Command.Parameters.AddWithValue("@StartDate", Appointment.AppointmentDate)
                Command.Parameters.AddWithValue("@EndDate", EndDate)
                Command.Parameters.AddWithValue("@Subject", Appointment.Customer.ToString)
                Command.Parameters.AddWithValue("@Notes", Appointment.Note)
                Command.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))
                ' The promised time is 17:30 on the appointment day, whatever the start time is.
                Command.Parameters.AddWithValue("@PromisedDate", Appointment.AppointmentDate.Date + (New TimeSpan(17, 30, 0)))
                Appointment.AppointmentID = _DatabaseConnection.Scalar(Command)

                ' Every canned job is linked to the new Schedule key with Time 0, one INSERT per
                ' job. This needs AppointmentID to be set first, which is why it follows the
                ' Scalar call.
                If Appointment.CannedJobs IsNot Nothing AndAlso Appointment.CannedJobs.Count > 0 Then
                    For Each CannedJob As CannedJobItem In Appointment.CannedJobs
                        SQL = "INSERT INTO SM.ScheduleCannedJob (ScheduleID, CannedJobID, CategoryId, [Name], [Description], [Time]) VALUES (?, ?, ?, ?, ?, 0)"
                        Dim CommandSchedule As New OdbcCommand(SQL)
                        CommandSchedule.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
                        CommandSchedule.Parameters.AddWithValue("@CannedJobID", CannedJob.CannedJobID)
                        CommandSchedule.Parameters.AddWithValue("@CategoryId", Utilities.MakeDbNull(CannedJob.CategoryID, String.Empty))
                        CommandSchedule.Parameters.AddWithValue("@Name", CannedJob.Name)
                        CommandSchedule.Parameters.AddWithValue("@Description", CannedJob.Description)
                        _DatabaseConnection.Execute(CommandSchedule)
                    Next

                End If
            Else
                ' The classic path builds a repair order in a single script. Its six "?" marks are
                ' the SET statements below, in order.
                Dim SQL As String = String.Empty
                SQL &= " 		DECLARE @CustID int"
                SQL &= " 		DECLARE @VehicleID int"
                SQL &= "         DECLARE @PartLevel int"
                SQL &= "         DECLARE @LaborLevel int"
                SQL &= "         DECLARE @TaxExempt bit"
                SQL &= "         DECLARE @PhaseID int"
                SQL &= "         DECLARE @ScheduleDate datetime"
                SQL &= "         DECLARE @IsDefaultHazmat bit"
                SQL &= "         DECLARE @IsDefaultShopSupplies bit"
                SQL &= "         DECLARE @PromiseDate datetime"
                SQL &= " 		DECLARE @Notes nvarchar(1000)"
                SQL &= " 		DECLARE @HoursScheduled decimal(9,2)"
                SQL &= "        DECLARE @CategoryID int"
                SQL &= " 			DECLARE @RepairOrderID int"
                SQL &= " 		SET @VehicleID = ?"
                SQL &= " 		SET @ScheduleDate = ?"
                SQL &= " 		SET @Notes = ?"
                SQL &= " 		SET @HoursScheduled = ?"
                SQL &= " 		SET @CustID =  ?"
                SQL &= " 		SET @CategoryID =  ?"
                ' When the customer value is NULL the whole block is skipped. @RepairOrderID stays
                ' NULL and that NULL is what the final SELECT returns.
                SQL &= " 		IF @CustID IS NOT NULL"
                SQL &= " 		BEGIN"
                SQL &= " 			SET @PhaseID = 9      "
                ' The promise date is the schedule day at 5:00 PM. The enhanced branch uses 17:30
                ' instead.
                SQL &= " 			SET @PromiseDate = CONVERT(DATETIME, (CONVERT(VARCHAR, @ScheduleDate, 101) + ' 5:00 PM') , 121)"
                ' Part level, labor level and tax exemption each come from the vehicle first and
                ' then from the customer. Part and labor level also fall back to the row flagged
                ' as default. Tax exemption has no third fallback and may remain NULL.
                SQL &= " 			SET @PartLevel = (SELECT TOP 1  PartLevel FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                SQL &= " 			IF @PartLevel IS NULL"
                SQL &= " 			BEGIN"
                SQL &= " 				SET @PartLevel  = (SELECT  TOP 1 PartLevel FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " 				IF @PartLevel IS NULL"
                SQL &= " 				BEGIN"
                SQL &= " 					SET @PartLevel  = (SELECT TOP 1 PartDiscountDescriptionID FROM SM.PartDiscountDescription WHERE PartDiscountDefault  = 1)"
                SQL &= " 				END"
                SQL &= " 			END"
                SQL &= " 			SET @LaborLevel  = (SELECT  TOP 1 LaborLevel FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                SQL &= " 			IF @LaborLevel IS NULL"
                SQL &= " 			BEGIN"
                SQL &= " 				SET @LaborLevel  = (SELECT  TOP 1 LaborLevel FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " 				IF @LaborLevel IS NULL"
                SQL &= " 				BEGIN"
                SQL &= " 					SET @LaborLevel  = (SELECT TOP 1 LaborRateDescriptionID FROM SM.LaborRateDescription WHERE DefaultLaborRate = 1)"
                SQL &= " 				END"
                SQL &= " 			END"
                SQL &= " 			SET @TaxExempt  = (SELECT TOP 1 TaxExempt FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                SQL &= " 			IF @TaxExempt IS NULL"
                SQL &= " 			BEGIN"
                SQL &= " 				SET @TaxExempt  = (SELECT  TOP 1 TaxExempt FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " 			END"
                ' Both cost flags default to 1. They become 0 only when the shared setting exists
                ' and its value is exactly 'False'.
                SQL &= " 			SET @IsDefaultHazmat = ISNULL((SELECT TOP 1 CASE WHEN CAST([Value] AS nvarchar(200)) = 'False' THEN 0 ELSE 1 END FROM SM.SharedSettings WHERE [Key] = 'Manager.HazardousMaterials.IsDefault'), 1)"
                SQL &= " 			SET @IsDefaultShopSupplies = ISNULL((SELECT TOP 1 CASE WHEN CAST([Value] AS nvarchar(200)) = 'False' THEN 0 ELSE 1 END FROM SM.SharedSettings WHERE [Key] = 'Manager.ShopSupplies.IsDefault'), 1)"
                SQL &= " 			INSERT INTO SM.RepairOrder"
                SQL &= " 							  (RepairOrderPhaseId, CustId, VehicleId, CategoryId, ReasonForVisitId, Location, StatusDescription, ScheduleDate, ScheduledHours, PromiseDate, RoPrinted,"
                SQL &= " 							  InvoicePrinted, TimeIn, TimeOut, Hat, DatePosted, OdometerIn, OdometerOut, ReferenceNumber, CalculateHazWasteCost, CalculateShopSuppliesCost,"
                SQL &= " 							  PrintedDate, PartDiscountDescriptionId, TaxExempt, LaborRateDescriptionId, FromQuickEst, Notes, OrderTotal, HazWasteAmt, ShopSuppliesAmt,"
                SQL &= " 							  TotalTaxAmt, LaborSale, PartsSale, DiscountAmt, CreatedAsEstimate)"
                SQL &= " 			SELECT @PhaseID, @CustID, @VehicleID, @CategoryID, NULL, NULL,  '', @ScheduleDate, @HoursScheduled, @PromiseDate"
                SQL &= " 			, 0, 0, NULL, NULL, '', NULL, NULL, NULL, '', @IsDefaultHazmat, @IsDefaultShopSupplies, getdate(), @PartLevel, @TaxExempt, @LaborLevel, 0, @Notes, 0, 0, 0, 0, 0, 0, 0, 1"
                ' The new repair order's key is captured straight after the INSERT, before the
                ' procedure calls below can run inserts of their own.
                SQL &= " 			SET @RepairOrderID = (SELECT SCOPE_IDENTITY())"
                SQL &= " 			DECLARE @DefaultTechLabor int"
                SQL &= " 			DECLARE @DefaultTechPart int"
                SQL &= " 			SET @DefaultTechLabor = (SELECT CAST(CAST([Value] as nvarchar(10)) as int)  FROM SM.SharedSettings WHERE [Key] = 'Manager.DatabaseSettings.TechCodeLabor')"
                SQL &= " 			SET @DefaultTechPart =  (SELECT CAST(CAST([Value] as nvarchar(10)) as int)  FROM SM.SharedSettings WHERE [Key] = 'Manager.DatabaseSettings.TechCodeParts')"
                ' Default technicians are attached only when the shared setting is present and
                ' nonzero, with one call each for the labor and the parts code.
                SQL &= " 			IF @DefaultTechLabor IS NOT NULL AND @DefaultTechLabor <> 0"
                SQL &= " 			BEGIN"
                SQL &= " 				 EXEC SM.RepairOrderTechsInsert @DefaultTechLabor, @RepairOrderID, 2"
                SQL &= " 			END"
                SQL &= " 			IF @DefaultTechPart IS NOT NULL AND @DefaultTechPart <> 0"
                SQL &= " 			BEGIN"
                SQL &= " 				 EXEC SM.RepairOrderTechsInsert @DefaultTechPart, @RepairOrderID, 3"
                SQL &= " 			END"
                SQL &= " 		END"
                SQL &= " SELECT @RepairOrderID AS AppointmentID"


                Dim Command As New OdbcCommand(SQL)
                Command.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
                Command.Parameters.AddWithValue("@ScheduleDate", Appointment.AppointmentDate)
                Command.Parameters.AddWithValue("@Notes", Appointment.Note)
                Command.Parameters.AddWithValue("@HoursScheduled", Appointment.Hours)
                ' This is the fifth positional value, so it fills "SET @CustID = ?" regardless of
                ' the name passed here.
                Command.Parameters.AddWithValue("@VehicleID", Appointment.Customer.CustomerID)
                Command.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))

                ' The key returned is the repair order ID, or the NULL returned when the block was
                ' skipped.
                Appointment.AppointmentID = _DatabaseConnection.Scalar(Command)
            End If
        End If

        Return Appointment
    End Function

    ''' <summary>
    ''' Returns every stored black-out date in ascending order, as Date values read directly from
    ''' each row.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim SQL As String = "SELECT BlackOutDate FROM [SM].[BOT_LSP_BlackOut] ORDER BY BlackOutDate"
        Dim BlackOutDates As New List(Of Date)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In dt.Rows
            BlackOutDates.Add(Row("BlackOutDate"))
        Next

        Return BlackOutDates
    End Function

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        ' Compares on the date part only, so any stored time of day is ignored. Every row on that
        ' day is removed, including repeats left by InsertBlackOutDate, which does not check for
        ' an existing entry.
        Dim SQL As String = String.Format("DELETE FROM [SM].[BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd"))

        _DatabaseConnection.Execute(SQL)


    End Sub

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        ' Only the date part is stored. Sending it as yyyyMMdd keeps it independent of the
        ' client's date format and the server login's date order.
        Dim SQL As String = String.Format("INSERT INTO [SM].[BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture))

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Inserts a recommendation only when CategoryID is non-empty. Otherwise the item is returned
    ''' untouched and RecommendationID keeps its previous value.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        If Recommendation.CategoryID <> String.Empty Then
            Dim SQL As String = String.Empty
            SQL &= "   DECLARE @RecommendationID int"
            SQL &= "   DECLARE @VehicleID int"
            SQL &= "   DECLARE @RecommendDate datetime"
            SQL &= "   DECLARE @RecommendText nvarchar(2000)"
            SQL &= "   DECLARE @CategoryID int"
            SQL &= "   SET @VehicleID = ?"
            SQL &= "   SET @RecommendDate = ?"
            SQL &= "   SET @RecommendText = ?"
            SQL &= "   SET @CategoryID = ?"
            ' The vehicle and category IDs are re-read from their tables, so an unknown ID becomes
            ' NULL. The INSERT is then skipped and the batch returns a NULL RecommendationID.
            SQL &= "   SET @VehicleID = (SELECT TOP 1 VehicleID FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
            SQL &= "   SET @CategoryID = (SELECT TOP 1 CategoryID FROM SM.Category WHERE CategoryID = @CategoryID)"
            SQL &= "   IF @VehicleID IS NOT NULL AND @CategoryID IS NOT NULL"
            SQL &= "   BEGIN"
            SQL &= " 		INSERT INTO SM.Recommendations (VehicleID, RecommendDate, RecommendText, DateEntered, CategoryID, FollowupDate)"
            ' DateEntered comes from the server clock, and FollowupDate is always stored as
            ' 1970-01-01.
            SQL &= " 		SELECT @VehicleID, @RecommendDate, @RecommendText, GETDATE(), @CategoryID, '1970-01-01 00:00:00.000'"
            SQL &= " 		SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
            SQL &= "   END"
            SQL &= "   SELECT @RecommendationID AS RecommendationID"

            Dim Command As New OdbcCommand(SQL)
            ' Recommendation.Vehicle must be set. The four values are bound by position to the
            ' four "?" marks, so the name "@Note" still fills @RecommendText.
            Command.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            Command.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)
            Command.Parameters.AddWithValue("@Note", Recommendation.RecommendText)
            Command.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Recommendation.CategoryID, String.Empty))

            Recommendation.RecommendationID = _DatabaseConnection.Scalar(Command)
        End If
        Return Recommendation
    End Function

    ''' <summary>
    ''' Reads an odometer figure from the edit boxes of another running program's window tree
    ''' through Win32 window lookups. It returns 0 whenever no usable number is found.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        '"ShopKey Professional", use the pattern below to read data
        'https://www.codeproject.com/Articles/17014/Batch-Reading-of-Windows-Application-Fields

        Dim hwnd As IntPtr


        hwnd = Win32Helper.FindWindow(Nothing, "DemoForm")

        If hwnd <> IntPtr.Zero Then
            hwnd = Win32Helper.FindWindowEx(0, hwnd, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        Else
            hwnd = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.34f5582", Nothing)
        End If

        ' Each call takes the first child of the current window with the same class, walking four
        ' levels down.
        hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)
        hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.34f5582", Nothing)


        ' If the first class chain gives no window, the same four-level walk is repeated for a
        ' second class name.
        If hwnd = IntPtr.Zero Then
            hwnd = Win32Helper.FindWindow("WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, "WindowsForms10.Window.8.app.0.1ca0192", Nothing)
        End If


        ' The last fallback finds the main window by one of two titles. It then reads that
        ' window's own class name and uses it for a four-level walk through children of that
        ' class.
        If hwnd = IntPtr.Zero Then
            hwnd = Win32Helper.FindWindow(Nothing, "Mitchell 1 TeamWorks SE")
            If hwnd = IntPtr.Zero Then
                hwnd = Win32Helper.FindWindow(Nothing, "ShopKey Professional SE")
            End If

            'Okey, get window's class name
            Dim sb = New Text.StringBuilder("", 256)
            Win32Helper.GetClassName(hwnd, sb, 256)
            Dim sClass As String = sb.ToString()
            'Found
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, sClass, Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, sClass, Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, sClass, Nothing)
            hwnd = Win32Helper.FindWindowEx(hwnd, 0, sClass, Nothing)


        End If


        If hwnd <> IntPtr.Zero Then


            Dim hwndDialog As IntPtr
            Dim hwndView As IntPtr

            ' Inside the found window: first the view child, then the second dialog child of that
            ' view, then the first dialog nested within it.
            hwndView = Win32Helper.FindWindowEx(hwnd, 0, "AfxFrameOrView90", Nothing)

            hwndDialog = Win32Helper.FindWindowEx(hwndView, 0, "#32770", Nothing)
            hwndDialog = Win32Helper.FindWindowEx(hwndView, hwndDialog, "#32770", Nothing)
            hwndDialog = Win32Helper.FindWindowEx(hwndDialog, 0, "#32770", Nothing)

            Dim Odo1 As IntPtr
            Dim Odo2 As IntPtr

            ' The first two Edit controls of that dialog are taken as the two odometer fields, in
            ' window order.
            Odo1 = Win32Helper.FindWindowEx(hwndDialog, 0, "Edit", Nothing)
            Odo2 = Win32Helper.FindWindowEx(hwndDialog, Odo1, "Edit", Nothing)

            Dim sOdo1 As String
            Dim sOdo2 As String

            Try
                sOdo1 = Win32Helper.GetTextFromHandle(Odo1)
                sOdo2 = Win32Helper.GetTextFromHandle(Odo2)

                ' If only one field is numeric, that one is used. If both are, the larger wins and
                ' a tie returns the first. For example, "45210" with "" gives 45210, and "45210"
                ' with "45300" gives 45300.
                If IsNumeric(sOdo1) = False And IsNumeric(sOdo2) = False Then
                    Return 0
                ElseIf IsNumeric(sOdo1) = False Then
                    Return CInt(sOdo2)
                ElseIf IsNumeric(sOdo2) = False Then
                    Return CInt(sOdo1)
                Else
                    If CDbl(sOdo1) >= CDbl(sOdo2) Then
                        Return CInt(sOdo1)
                    ElseIf CDbl(sOdo1) < CDbl(sOdo2) Then
                        Return CInt(sOdo2)
                    End If
                End If

            Catch
                ' Any failure reading the text or converting it, such as a value too large for
                ' Integer, gives 0 instead of an exception.
                Return 0
            End Try
        End If

        Return 0

    End Function

End Class
