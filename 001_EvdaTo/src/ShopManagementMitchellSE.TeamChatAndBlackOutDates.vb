' Implements, against an SQL Server database reached through ODBC, the shop's team chat, text
' template deletion, employee list, odometer-per-day estimate, appointment and recommendation
' creation, and scheduler blackout dates. Every method works through the shared
' _DatabaseConnection field, using FillDataTable for reads, Execute for writes and Scalar when an
' insert must hand back its new identity. InsertTeamChat writes the rows that GetTeamChat and
' GetTeamChatMostRecent read back, and a NULL recipient is what marks a message as company-wide in
' all three. InsertAppointment chooses between two storage paths based on the _IsEnhancedScheduler
' flag, and writes the generated key back into the item it was given.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Text

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "Variables - Partial Class"
#End Region

#Region "ShopManagement Class"

#Region "Check Mate"

#Region "Business Objects"

    ''' <summary>
    ''' Deletes a text message template
    ''' </summary>
    ''' <param name="inID">TemplateID of template to be deleted</param>
    Public Overrides Sub DeleteTextMessageTemplate(inID As String)
        Dim SQL As String
        ' ODBC binds "?" markers by position, so the name given to AddWithValue is only a label
        ' and the single value fills the one marker.
        SQL = "DELETE FROM SM.BOT_Text_Template WHERE TemplateID = ?"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@TemplateID", inID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Returns team chat messages
    ''' </summary>
    ''' <param name="CurrentUser">The employee to get the messages for</param>
    ''' <param name="ChattingWithEmployee">The employee that the CurrentUser is chatting with (null value to see chats from everyone (a company wide chat)</param>
    ''' <returns>Chat in a string</returns>
    Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

        ' Both branches build one long statement by concatenation; the leading spaces on each
        ' fragment keep SQL tokens from running together across fragments.
        Dim SQL As String = String.Empty


        ' A Nothing partner selects the company-wide chat, which is the messages whose
        ' SentToUserID is NULL, as InsertTeamChat stores them when no recipient is given; the
        ' sender name is formatted "Last, First" here.
        If ChattingWithEmployee Is Nothing Then
            SQL &= "                         SELECT      ISNULL(SM.Employee.LastName, '') + ', ' + ISNULL(SM.Employee.FirstName, '') AS SentFromUserName,"
            SQL &= "                             ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL &= "                             ISNULL(SM.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                             ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL &= "                             CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                             SM.BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                         FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                     SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
            ' Only non-deleted messages from the last seven days are returned, measured against
            ' the server clock, which is also the clock InsertTeamChat uses for DateTimeStamp.
            SQL &= "                         WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
            SQL &= "                                     AND SentToUserID IS NULL"
            SQL &= "                         ORDER BY DateTimeStamp"
        Else
            ' The private branch declares T-SQL variables and fills them through String.Format
            ' placeholders {0} and {1}, which are replaced further down with the two employee IDs.
            SQL &= " " & vbTab & vbTab & vbTab & "                   DECLARE @CurrentUserID int"
            SQL &= "                                DECLARE @ChattingWithUserID int"
            SQL &= "                                SET @CurrentUserID = {0}"
            SQL &= "                                SET @ChattingWithUserID = {1}"
            ' In the private branch the sender name is formatted "First Last", unlike the "Last,
            ' First" used by the company-wide branch and GetTeamChatMostRecent.
            SQL &= "                         SELECT    ISNULL(SM.Employee.FirstName, '') + ' ' + ISNULL(SM.Employee.LastName, '') AS SentFromUserName,"
            SQL &= "                             ISNULL(BOT_Mobile_TeamChat.SentFromUserID, -1) AS SentFromUserID,"
            SQL &= "                             ISNULL(SM.BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
            SQL &= "                             ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
            SQL &= "                             CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
            SQL &= "                             SM.BOT_Mobile_TeamChat.DateTimeStamp"
            SQL &= "                         FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
            SQL &= "                                                     SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
            SQL &= "                         WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
            ' The OR pair selects both directions of the two-person conversation, e.g. user 5
            ' chatting with 8 gets rows sent 8→5 and 5→8, but never 8's messages to anyone else.
            SQL &= "                                     AND ("
            SQL &= "                                             (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
            SQL &= "                                                 OR"
            SQL &= "                                              (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
            SQL &= "                                     )"
            SQL &= "                         ORDER BY DateTimeStamp"

            ' CInt converts each EmployeeID string before it is inserted into the text, so only
            ' numeric IDs reach the SQL; a non-numeric ID makes CInt throw before any query runs.
            SQL = String.Format(SQL, CInt(CurrentUser.EmployeeID), CInt(ChattingWithEmployee.EmployeeID))

        End If
        ' Rows arrive oldest first, and each is turned into a TeamChatItem whose CreateChatMessage
        ' output is appended in that order, so the returned string reads top to bottom
        ' chronologically; no rows gives an empty string.
        Dim sb As New StringBuilder
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In dt.Rows
            Dim addMessage As New TeamChatItem(row)
            sb.Append(addMessage.CreateChatMessage())
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the last team chat message
    ''' </summary>
    ''' <returns>TeamChatItem record of the most recent message</returns>
    Public Overrides Function GetTeamChatMostRecent() As TeamChatItem
        ' A fresh item is returned unchanged when no message exists, so callers get an object with
        ' default fields rather than Nothing.
        Dim ReturnPM As TeamChatItem = New TeamChatItem
        Dim SQL As String = String.Empty
        ' TOP 1 with ORDER BY DateTimeStamp DESC takes the newest non-deleted message across all
        ' chats, private and company-wide alike, with no one-week limit.
        SQL &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, BOT_Mobile_TeamChat.DateTimeStamp, ISNULL(SM.Employee.LastName, '') + ', ' + ISNULL(SM.Employee.FirstName, '') AS SentFromUserName"
        SQL &= "             FROM            SM.BOT_Mobile_TeamChat LEFT OUTER JOIN"
        SQL &= "                                      SM.Employee ON SM.BOT_Mobile_TeamChat.SentFromUserID = SM.Employee.EmployeeId"
        SQL &= "             WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
        SQL &= "             ORDER BY DateTimeStamp DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count > 0 Then
            With ReturnPM
                .TeamChatID = CInt(dt.Rows(0).Item("TeamChatID"))
                ' The sender is only attached when SentFromUserID is not NULL; otherwise
                ' SentFromUser keeps whatever default TeamChatItem gives it.
                If Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserID"), String.Empty).ToString <> String.Empty Then
                    .SentFromUser = New EmployeeItem(dt.Rows(0).Item("SentFromUserID").ToString)
                    .SentFromUser.Name = CStr(Utilities.CheckDbNull(dt.Rows(0).Item("SentFromUserName"), String.Empty))
                End If
                ' A NULL SentToUserID means a company-wide message, so SentToUser is left unset in
                ' that case.
                If Utilities.CheckDbNull(dt.Rows(0).Item("SentToUserID"), String.Empty).ToString <> String.Empty Then
                    .SentToUser = New EmployeeItem(CStr(dt.Rows(0).Item("SentToUserID")))
                End If
                .MessageText = CStr(Utilities.CheckDbNull(dt.Rows(0).Item("MessageText"), String.Empty))
                ' A NULL timestamp falls back to the local current time instead of failing the
                ' CDate conversion.
                .DateTimeStamp = CDate(Utilities.CheckDbNull(dt.Rows(0).Item("DateTimeStamp"), DateTime.Now))
            End With
        End If
        Return ReturnPM
    End Function

    ''' <summary>
    ''' Inserts a team Chat message into the database
    ''' </summary>
    ''' <param name="TeamChat">TeamChatItem to be inserted into the database</param>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim SQL As String = String.Empty


        ' DateTimeStamp is filled by the server's GETDATE, not by the item, so any DateTimeStamp
        ' already on TeamChat is ignored.
        SQL &= " INSERT INTO  SM.BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        SQL &= "      VALUES  (?, ?, ?, GETDATE())"

        ' The three values must be added in the same order as the three "?" markers, because ODBC
        ' binds them by position.
        Dim cmd As New OdbcCommand(SQL)
        ' SentFromUser must be set, since its EmployeeID is read without a check.
        cmd.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        ' A missing recipient is stored as DBNull, which makes the row a company-wide message
        ' picked up by the first branch of GetTeamChat; CObj gives both arms of If a common Object
        ' type.
        cmd.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser Is Nothing, DBNull.Value, CObj(TeamChat.SentToUser.EmployeeID)))
        cmd.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region


#End Region

#Region "Business Objects"

    ''' <summary>
    ''' Returns a list of employees
    ''' </summary>
    Public Overrides Function GetEmployees() As List(Of EmployeeItem)
        ' Rows that are deleted or inactive are excluded, and a NULL Inactive is treated as
        ' active; names come back already null-replaced by ISNULL, so CStr on them does not meet
        ' DBNull.
        Dim ReturnList As New List(Of EmployeeItem)
        Dim SQL As String = vbCrLf & vbCrLf & vbCrLf &
            "            SELECT        SM.Employee.EmployeeId, Employee.EmployeeTypeId, ISNULL(SM.Employee.LastName, '') As LastName, ISNULL(SM.Employee.FirstName, '') AS FirstName" & vbCrLf &
            "            FROM            SM.Employee  " & vbCrLf &
            "            WHERE        (SM.Employee.Deleted = 0) AND ISNULL(Inactive, 0) = 0 " & vbCrLf &
            "            ORDER BY LastName, FirstName, EmployeeTypeId" & vbCrLf &
            vbCrLf &
            "        "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In dt.Rows
            Dim addEmployee As New EmployeeItem
            addEmployee.FirstName = CStr(Row("FirstName"))
            addEmployee.LastName = CStr(Row("LastName"))
            ' Name is assembled in "Last, First" form to match the sender names used by the
            ' company-wide chat.
            addEmployee.Name = addEmployee.LastName & ", " & addEmployee.FirstName
            addEmployee.EmployeeID = CStr(Row("EmployeeID"))
            ' Only type IDs 1, 2 and 3 are mapped; any other value leaves EmployeeType at its
            ' default.
            Select Case Row("EmployeeTypeId")
                Case "1"
                    addEmployee.EmployeeType = EmployeeItem.EmployeeTypes.Technician
                Case "2"
                    addEmployee.EmployeeType = EmployeeItem.EmployeeTypes.ServiceWriter
                Case "3"
                    addEmployee.EmployeeType = EmployeeItem.EmployeeTypes.Manager
            End Select
            ReturnList.Add(addEmployee)

        Next

        Return ReturnList

    End Function

    ''' <summary>
    ''' Returns the Odometer Per Day Amount
    ''' </summary>
    ''' <param name="Vehicle">Vehicle to find the Odometer Per Day amount</param>
    ''' <returns>Integer value representing the OPD</returns>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer
        ' The result stays 0 when the vehicle is Nothing, it has no posted repair order with a
        ' non-zero odometer, or the reading was posted today.
        Dim OPD As Integer = 0

        If Not Vehicle Is Nothing Then
            Dim SQL As String = String.Empty

            ' For each repair order the larger of OdometerIn and OdometerOut is taken as the
            ' reading, with NULLs counted as 0, and orders with both readings zero or no
            ' DatePosted are skipped.
            SQL &= "   SELECT TOP 1 Odom = CASE WHEN ISNULL(OdometerIn, 0) > ISNULL(OdometerOut, 0) THEN ISNULL(OdometerIn, 0) ELSE ISNULL(OdometerOut, 0) END, DatePosted"
            SQL &= "   FROM SM.RepairOrder WHERE (ISNULL(OdometerIn, 0) <> 0 OR ISNULL(OdometerOut, 0) <> 0) AND DatePosted IS NOT NULL AND VehicleID = {0}"
            SQL &= "   ORDER BY CASE WHEN ISNULL(OdometerIn, 0) > ISNULL(OdometerOut, 0) THEN ISNULL(OdometerIn, 0) ELSE ISNULL(OdometerOut, 0) END"

            ' The vehicle ID is converted with CInt before being placed in the text, so a
            ' non-numeric VehicleID throws here.
            SQL = String.Format(SQL, CInt(Vehicle.VehicleID))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If dt.Rows.Count > 0 Then
                Dim Odometer As Integer = CInt(dt.Rows(0).Item("Odom"))
                Dim OdometerDate As Date = CDate(dt.Rows(0).Item("DatePosted"))
                Dim currentOdom As Integer = CurrentOdometer
                Dim RODate As Date = Date.Today
                'just give us the difference between the two dates
                Dim NumberOfDays As Integer = CInt(DateDiff(DateInterval.Day, OdometerDate, RODate))
                Dim MilesDriven As Integer = currentOdom - Odometer
                If NumberOfDays > 0 Then
                    ' E.g. a reading of 50000 posted 100 days ago and a CurrentOdometer of 53000
                    ' gives 3000 / 100 = 30; CInt rounds the fraction to the nearest integer, with
                    ' halves going to the even value.
                    OPD = CInt(MilesDriven / NumberOfDays)
                    ' A current odometer below the stored reading would give a negative rate, so
                    ' it is clamped to 0.
                    If OPD < 0 Then OPD = 0
                End If
            End If

        End If

        'OdometerPerDay
        Return OPD

    End Function

    ''' <summary>
    ''' Inserts an Appointment record into the database
    ''' </summary>
    ''' <param name="Appointment">AppointmentItem to be inserted into the database</param>
    ''' <returns>AppointmentItem</returns>
    Public Overrides Function InsertAppointment(ByVal Appointment As AppointmentItem) As AppointmentItem
        ' Nothing is inserted unless both Customer and Vehicle are set; in that case the item is
        ' returned as it came in, with AppointmentID unchanged.
        If Not Appointment.Customer Is Nothing AndAlso Not Appointment.Vehicle Is Nothing Then
            ' With the enhanced scheduler the appointment becomes a row in SM.Schedule; otherwise
            ' the branch below creates a scheduled repair order instead.
            If _IsEnhancedScheduler Then
                Dim SQL As String = String.Empty

                SQL &= "   INSERT INTO SM.Schedule (CustID, VehicleID, StatusID, StartDate, EndDate, [Subject], [Notes], PrintOnOrder, AllDayEvent, CategoryId, PromisedDate)"
                ' Status is fixed at 1 and PrintOnOrder and AllDayEvent at 0; the trailing SELECT
                ' SCOPE_IDENTITY returns the new Schedule key from the same batch, which Scalar
                ' reads.
                SQL &= "   VALUES  ( ?, ?, 1, ?, ?, ?, ?, 0, 0, ?, ? )"
                SQL &= "   SELECT SCOPE_IDENTITY() AS AppointmentID"
                ' The end time is the start plus the scheduled hours in minutes, e.g. a 9:00 start
                ' with Hours 1.5 adds 90 minutes and ends at 10:30.
                Dim EndDate As DateTime = DateAdd(DateInterval.Minute, CDbl(Appointment.Hours * 60), Appointment.AppointmentDate)
                Dim cmd As New OdbcCommand(SQL)
                cmd.Parameters.AddWithValue("@CustID", Appointment.Customer.CustomerID)
                cmd.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
                cmd.Parameters.AddWithValue("@StartDate", Appointment.AppointmentDate)
                cmd.Parameters.AddWithValue("@EndDate", EndDate)
                cmd.Parameters.AddWithValue("@Subject", Appointment.Customer.ToString)
                cmd.Parameters.AddWithValue("@Notes", Appointment.Note)
                ' An empty CategoryID is sent as NULL through MakeDbNull rather than as an empty
                ' string.
                cmd.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))
                ' The promised time is always 17:30 on the appointment's day, whatever the start
                ' time.
                cmd.Parameters.AddWithValue("@PromisedDate", Appointment.AppointmentDate.Date + New TimeSpan(17, 30, 0))
                Appointment.AppointmentID = CStr(_DatabaseConnection.Scalar(cmd))

                ' Canned jobs are inserted only after the Schedule row, because each job row needs
                ' the new AppointmentID as its ScheduleID; each job is written with Time 0.
                If Not Appointment.CannedJobs Is Nothing AndAlso Appointment.CannedJobs.Count > 0 Then
                    'SM.ScheduleCannedJob (ScheduleID, CannedJobID, CategoryId, [Name], [Description], [Time])

                    For Each CannedJob As CannedJobItem In Appointment.CannedJobs
                        SQL = "INSERT INTO SM.ScheduleCannedJob (ScheduleID, CannedJobID, CategoryId, [Name], [Description], [Time]) VALUES (?, ?, ?, ?, ?, 0)"

                        Dim jobCmd As New OdbcCommand(SQL)
                        jobCmd.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
                        jobCmd.Parameters.AddWithValue("@CannedJobID", CannedJob.CannedJobID)
                        jobCmd.Parameters.AddWithValue("@CategoryId", Utilities.MakeDbNull(CannedJob.CategoryID, String.Empty))
                        jobCmd.Parameters.AddWithValue("@Name", CannedJob.Name)
                        jobCmd.Parameters.AddWithValue("@Description", CannedJob.Description)
                        _DatabaseConnection.Execute(jobCmd)
                    Next
                End If

            Else

                Dim SQL As String = String.Empty

                ' The batch runs as one statement: it reads the six "?" values into variables,
                ' derives pricing defaults, inserts the repair order, assigns default technicians
                ' and finally selects the new RepairOrderID.
                SQL &= " " & vbTab & vbTab & "DECLARE @CustID int"
                SQL &= " " & vbTab & vbTab & "DECLARE @VehicleID int"
                SQL &= "         DECLARE @PartLevel int"
                SQL &= "         DECLARE @LaborLevel int"
                SQL &= "         DECLARE @TaxExempt bit"
                SQL &= "         DECLARE @PhaseID int"
                SQL &= "         DECLARE @ScheduleDate datetime"
                SQL &= "         DECLARE @IsDefaultHazmat bit"
                SQL &= "         DECLARE @IsDefaultShopSupplies bit"
                SQL &= "         DECLARE @PromiseDate datetime"
                SQL &= " " & vbTab & vbTab & "DECLARE @Notes nvarchar(1000)"
                SQL &= " " & vbTab & vbTab & "DECLARE @HoursScheduled decimal(9,2)"
                SQL &= "        DECLARE @CategoryID int"
                SQL &= " " & vbTab & vbTab & vbTab & "DECLARE @RepairOrderID int"
                ' The six SET lines consume the six parameters in order: vehicle, schedule date,
                ' notes, hours, customer, category.
                SQL &= " " & vbTab & vbTab & "SET @VehicleID = ?"
                SQL &= " " & vbTab & vbTab & "SET @ScheduleDate = ?"
                SQL &= " " & vbTab & vbTab & "SET @Notes = ?"
                SQL &= " " & vbTab & vbTab & "SET @HoursScheduled = ?"
                SQL &= " " & vbTab & vbTab & "SET @CustID =  ?"
                SQL &= " " & vbTab & vbTab & "SET @CategoryID =  ?"
                ' All work is skipped when the customer ID is NULL, and then @RepairOrderID stays
                ' NULL in the final SELECT.
                SQL &= " " & vbTab & vbTab & "IF @CustID IS NOT NULL"
                SQL &= " " & vbTab & vbTab & "BEGIN"
                ' New repair orders start in phase 9, and the promise date is the schedule day at
                ' 5:00 PM, built from the mm/dd/yyyy text of the date.
                SQL &= " " & vbTab & vbTab & vbTab & "SET @PhaseID = 9      "
                SQL &= " " & vbTab & vbTab & vbTab & "SET @PromiseDate = CONVERT(DATETIME, (CONVERT(VARCHAR, @ScheduleDate, 101) + ' 5:00 PM') , 121)"
                ' The part pricing level is taken from the vehicle first, then the customer, then
                ' the part discount marked as default.
                SQL &= " " & vbTab & vbTab & vbTab & "SET @PartLevel = (SELECT TOP 1  PartLevel FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                'part level from customer if nothing found
                SQL &= " " & vbTab & vbTab & vbTab & "IF @PartLevel IS NULL"
                SQL &= " " & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "SET @PartLevel  = (SELECT  TOP 1 PartLevel FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "IF @PartLevel IS NULL"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & "SET @PartLevel  = (SELECT TOP 1 PartDiscountDescriptionID FROM SM.PartDiscountDescription WHERE PartDiscountDefault  = 1)"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "END"
                SQL &= " " & vbTab & vbTab & vbTab & "END"
                'Labor level from vehicle
                SQL &= " " & vbTab & vbTab & vbTab & "SET @LaborLevel  = (SELECT  TOP 1 LaborLevel FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                'if vehicle doesn't have one, set it to the customers
                SQL &= " " & vbTab & vbTab & vbTab & "IF @LaborLevel IS NULL"
                SQL &= " " & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "SET @LaborLevel  = (SELECT  TOP 1 LaborLevel FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "IF @LaborLevel IS NULL"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & "SET @LaborLevel  = (SELECT TOP 1 LaborRateDescriptionID FROM SM.LaborRateDescription WHERE DefaultLaborRate = 1)"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "END"
                SQL &= " " & vbTab & vbTab & vbTab & "END"
                ' Tax exemption comes from the vehicle, falling back to the customer; there is no
                ' shop-wide default, so it can stay NULL.
                SQL &= " " & vbTab & vbTab & vbTab & "SET @TaxExempt  = (SELECT TOP 1 TaxExempt FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
                'Set the Taxexempt value from the Customer value if Vehicle is null
                SQL &= " " & vbTab & vbTab & vbTab & "IF @TaxExempt IS NULL"
                SQL &= " " & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & "SET @TaxExempt  = (SELECT  TOP 1 TaxExempt FROM SM.Customers WHERE CustID = @CustID)"
                SQL &= " " & vbTab & vbTab & vbTab & "END"
                ' Hazardous material and shop supply charges default to on: only a stored setting
                ' value of exactly 'False' turns them off, and a missing setting counts as on.
                SQL &= " " & vbTab & vbTab & vbTab & "SET @IsDefaultHazmat = ISNULL((SELECT TOP 1 CASE WHEN CAST([Value] AS nvarchar(200)) = 'False' THEN 0 ELSE 1 END FROM SM.SharedSettings WHERE [Key] = 'Manager.HazardousMaterials.IsDefault'), 1)"
                SQL &= " " & vbTab & vbTab & vbTab & "SET @IsDefaultShopSupplies = ISNULL((SELECT TOP 1 CASE WHEN CAST([Value] AS nvarchar(200)) = 'False' THEN 0 ELSE 1 END FROM SM.SharedSettings WHERE [Key] = 'Manager.ShopSupplies.IsDefault'), 1)"
                SQL &= " " & vbTab & vbTab & vbTab & "INSERT INTO SM.RepairOrder"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  (RepairOrderPhaseId, CustId, VehicleId, CategoryId, ReasonForVisitId, Location, StatusDescription, ScheduleDate, ScheduledHours, PromiseDate, RoPrinted,"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  InvoicePrinted, TimeIn, TimeOut, Hat, DatePosted, OdometerIn, OdometerOut, ReferenceNumber, CalculateHazWasteCost, CalculateShopSuppliesCost,"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  PrintedDate, PartDiscountDescriptionId, TaxExempt, LaborRateDescriptionId, FromQuickEst, Notes, OrderTotal, HazWasteAmt, ShopSuppliesAmt,"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "  TotalTaxAmt, LaborSale, PartsSale, DiscountAmt, CreatedAsEstimate)"
                ' The SELECT column list must line up one-to-one with the INSERT list; most money
                ' totals start at 0, CreatedAsEstimate is 1 and PrintedDate is the current server
                ' time.
                SQL &= " " & vbTab & vbTab & vbTab & "SELECT @PhaseID, @CustID, @VehicleID, @CategoryID, NULL, NULL,  '', @ScheduleDate, @HoursScheduled, @PromiseDate"
                SQL &= " " & vbTab & vbTab & vbTab & ", 0, 0, NULL, NULL, '', NULL, NULL, NULL, '', @IsDefaultHazmat, @IsDefaultShopSupplies, getdate(), @PartLevel, @TaxExempt, @LaborLevel, 0, @Notes, 0, 0, 0, 0, 0, 0, 0, 1"
                ' SCOPE_IDENTITY is read right after the insert so that the new key belongs to
                ' this repair order and not to rows written by the procedure calls that follow.
                SQL &= " " & vbTab & vbTab & vbTab & "SET @RepairOrderID = (SELECT SCOPE_IDENTITY())"
                '#DEFAULT TECHS!"
                SQL &= " " & vbTab & vbTab & vbTab & "DECLARE @DefaultTechLabor int"
                SQL &= " " & vbTab & vbTab & vbTab & "DECLARE @DefaultTechPart int"
                SQL &= " " & vbTab & vbTab & vbTab & "SET @DefaultTechLabor = (SELECT CAST(CAST([Value] as nvarchar(10)) as int)  FROM SM.SharedSettings WHERE [Key] = 'Manager.DatabaseSettings.TechCodeLabor')"
                SQL &= " " & vbTab & vbTab & vbTab & "SET @DefaultTechPart =  (SELECT CAST(CAST([Value] as nvarchar(10)) as int)  FROM SM.SharedSettings WHERE [Key] = 'Manager.DatabaseSettings.TechCodeParts')"
                ' A default technician is attached only when the shared setting exists and is
                ' non-zero; the labor technician is added with code 2 and the parts technician
                ' with code 3.
                SQL &= " " & vbTab & vbTab & vbTab & "IF @DefaultTechLabor IS NOT NULL AND @DefaultTechLabor <> 0"
                SQL &= " " & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & " EXEC SM.RepairOrderTechsInsert @DefaultTechLabor, @RepairOrderID, 2"
                SQL &= " " & vbTab & vbTab & vbTab & "END"
                SQL &= " " & vbTab & vbTab & vbTab & "IF @DefaultTechPart IS NOT NULL AND @DefaultTechPart <> 0"
                SQL &= " " & vbTab & vbTab & vbTab & "BEGIN"
                SQL &= " " & vbTab & vbTab & vbTab & vbTab & " EXEC SM.RepairOrderTechsInsert @DefaultTechPart, @RepairOrderID, 3"
                SQL &= " " & vbTab & vbTab & vbTab & "END"
                SQL &= " " & vbTab & vbTab & "END"
                SQL &= " SELECT @RepairOrderID AS AppointmentID"

                Dim cmd As New OdbcCommand(SQL)
                cmd.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
                cmd.Parameters.AddWithValue("@ScheduleDate", Appointment.AppointmentDate)
                cmd.Parameters.AddWithValue("@Notes", Appointment.Note)
                cmd.Parameters.AddWithValue("@HoursScheduled", Appointment.Hours)
                ' This value fills the fifth "?" marker, which is @CustID in the batch; the label
                ' "@VehicleID" has no effect because ODBC binds by position.
                cmd.Parameters.AddWithValue("@VehicleID", Appointment.Customer.CustomerID)
                cmd.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Appointment.CategoryID, String.Empty))
                ' The returned ID here is a RepairOrderID, stored in AppointmentID so callers see
                ' the same field for both scheduler paths.
                Appointment.AppointmentID = CStr(_DatabaseConnection.Scalar(cmd))

            End If
        End If

        Return Appointment

    End Function

    ''' <summary>
    ''' Returns a List of Blackout Date values for the scheduler
    ''' </summary>
    ''' <returns>Generic list of DateTime values</returns>
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim ReturnList As List(Of Date) = New List(Of Date)
        ' Dates come back in ascending order exactly as stored, including any time part and any
        ' duplicates.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM [SM].[BOT_LSP_BlackOut] ORDER BY BlackOutDate")
        For Each Row As DataRow In dt.Rows
            ReturnList.Add(CDate(Row.Item("BlackOutDate")))
        Next
        Return ReturnList
    End Function

    ''' <summary>
    ''' Deletes a BlackOutDate from the database
    ''' </summary>
    ''' <param name="BlackOutDate">Date/Time value to be deleted</param>
    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As DateTime)
        ' Both sides are cast to DATE, so every stored row on that calendar day is removed,
        ' whatever its time part and however many rows there are.
        Dim SQL As String = String.Format("DELETE FROM [SM].[BOT_LSP_BlackOut] WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd"))
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Inserts a New BlackOutDate into the Database
    ''' </summary>
    ''' <param name="BlackOutDate">Date/Time value to be inserted</param>
    Public Overrides Sub InsertBlackOutDate(BlackOutDate As DateTime)
        ' The date is written as yyyyMMdd text with the invariant culture, a form SQL Server reads
        ' the same way whatever the session language; no check is made for an existing row on that
        ' day.
        Dim SQL As String = String.Format("INSERT INTO [SM].[BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Inserts a Recommendation record into the database
    ''' </summary>
    ''' <param name="Recommendation">RecommendationItem to be inserted into the database</param>
    ''' <returns>RecommendationItem</returns>
    Public Overrides Function InsertRecommendation(ByVal Recommendation As RecommendationItem) As RecommendationItem
        ' An empty CategoryID skips the insert entirely, and the item is returned without a new
        ' RecommendationID.
        If Not Recommendation.CategoryID = String.Empty Then
            Dim SQL As String = String.Empty

            SQL &= "   DECLARE @RecommendationID int"
            SQL &= "   DECLARE @VehicleID int"
            SQL &= "   DECLARE @RecommendDate datetime"
            SQL &= "   DECLARE @RecommendText nvarchar(2000)"
            SQL &= "   DECLARE @CategoryID int"
            ' The four parameters fill the four SET lines in order: vehicle, date, text, category.
            SQL &= "   SET @VehicleID = ?"
            SQL &= "   SET @RecommendDate = ?"
            SQL &= "   SET @RecommendText = ?"
            SQL &= "   SET @CategoryID = ?"
            ' Re-selecting each ID from its own table turns an unknown vehicle or category into
            ' NULL, so the IF below inserts nothing when either does not exist.
            SQL &= "   SET @VehicleID = (SELECT TOP 1 VehicleID FROM SM.Vehicle WHERE VehicleID = @VehicleID)"
            SQL &= "   SET @CategoryID = (SELECT TOP 1 CategoryID FROM SM.Category WHERE CategoryID = @CategoryID)"
            SQL &= "   IF @VehicleID IS NOT NULL AND @CategoryID IS NOT NULL"
            SQL &= "   BEGIN"
            SQL &= " " & vbTab & vbTab & "INSERT INTO SM.Recommendations (VehicleID, RecommendDate, RecommendText, DateEntered, CategoryID, FollowupDate)"
            ' DateEntered is the server's current time and FollowupDate is fixed at 1970-01-01 for
            ' every new recommendation.
            SQL &= " " & vbTab & vbTab & "SELECT @VehicleID, @RecommendDate, @RecommendText, GETDATE(), @CategoryID, '1970-01-01 00:00:00.000'"
            SQL &= " " & vbTab & vbTab & "SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
            SQL &= "   END"
            SQL &= "   SELECT @RecommendationID AS RecommendationID"
            Dim cmd As New OdbcCommand(SQL)
            ' Recommendation.Vehicle must be set, since its VehicleID is read without a check.
            cmd.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            cmd.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)
            cmd.Parameters.AddWithValue("@Note", Recommendation.RecommendText)
            cmd.Parameters.AddWithValue("@CategoryID", Utilities.MakeDbNull(Recommendation.CategoryID, String.Empty))
            ' The final SELECT returns the new key, or NULL when the vehicle or category lookup
            ' failed and nothing was inserted.
            Recommendation.RecommendationID = CStr(_DatabaseConnection.Scalar(cmd))
        End If

        Return Recommendation

    End Function

#End Region

#End Region

End Class
