' Implements the shop-management overrides for text messages, message templates, team chat,
' employees, odometer estimates, appointments and blackout dates, all against one SQL Server
' database reached through _DatabaseConnection. Each method builds one SQL batch and hands it to
' FillDataTable, Execute or Scalar. Values go in either by String.Format after
' Utilities.Parameter, inside quotes already in the SQL, or as positional ODBC ? parameters. Read
' methods turn each DataRow into an item object. Inserts that need a key read it back with
' SCOPE_IDENTITY in the same batch. Apart from the connection and Settings, the methods share no
' state, so no call order is needed.
Imports System.Data.Odbc
Imports System.Text

Partial Public Class ShopManagementMaxxTraxx
	Inherits ShopManagement


	''' <summary>
	''' Returns the Description of every PhoneTypes row, in whatever order the database returns
	''' them, because there is no ORDER BY. An empty table gives an empty list.
	''' </summary>
	Public Overrides Function GetPhoneDescriptions() As List(Of String)
		Dim retVal As New List(Of String)

		Dim sql As String = "SELECT * FROM PhoneTypes"
		Dim Rows As DataTable = _DatabaseConnection.FillDataTable(sql)

		For Each row As DataRow In Rows.Rows
			retVal.Add(row("Description"))
		Next

		Return retVal
	End Function


	Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
		Dim retVal As New List(Of PhoneNumberItem)

		Dim sql As String = String.Empty

		sql &= " SELECT			Phones.ID AS PhoneID, "
		sql &= " 				PhoneTypes.ID AS PhoneTypeID, "
		sql &= " 				Customers.ID AS CustomerID, "
		sql &= " 				Phones.Phone AS PhoneNumber, "
		sql &= " 				ISNULL(Phones.Extension, '') AS Extension,"
		sql &= " 				ISNULL(PhoneTypes.Description, '') AS PhoneType"
		sql &= " FROM           Phones INNER JOIN"
		sql &= "                PhoneTypes ON Phones.PhtID = PhoneTypes.ID INNER JOIN"
		sql &= "                Customers ON Phones.OwnerID = Customers.ID"
		' The INNER JOINs drop any phone whose type or owner row is missing, and phones with a
		' NULL number are excluded. Extension and type come back as empty strings instead of NULL,
		' so the string assignments below always receive text.
		sql &= " WHERE			Customers.ID = '{0}' AND  Phones.Phone IS NOT NULL   "

		' The customer ID fills {0}, which already sits inside quotes in the WHERE clause.
		Dim rows = _DatabaseConnection.FillDataTable(String.Format(sql, Utilities.Parameter(Customer.CustomerID)))

		For Each Row As DataRow In rows.Rows
			Dim Item As New PhoneNumberItem
			Item.PhoneID = Row("PhoneID")
			Item.PhoneType = Row("PhoneType")
			Item.Extension = Row("Extension")
			Item.PhoneNumber = Utilities.RemoveNonNumeric(Row("PhoneNumber"))

			' The phone type text is compared with two configured titles. A match on the first
			' marks the phone as the primary SMS number, and a match on the second marks it as
			' secondary. Because of ElseIf, a type equal to both settings gets only the primary
			' flag, and any other type gets neither.
			If Item.PhoneType = Settings("BOT.MessageManager.sMobileTitle1") Then
				Item.IsPrimarySMS = True
			ElseIf Item.PhoneType = Settings("BOT.MessageManager.sMobileTitle2") Then
				Item.IsSecondarySMS = True
			End If

			retVal.Add(Item)
		Next

		Return retVal
	End Function

	Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
		' A missing customer or an empty ID is replaced, on the caller's TextMessage object, by a
		' CustomerItem whose ID is the text NULL. The next line relies on this to write SQL NULL
		' into CustID.
		If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
			TextMessage.Customer = New CustomerItem("NULL")
		End If

		' Only the exact text NULL stays unquoted. An ID of 42 becomes '42', while a missing
		' customer becomes NULL with no quotes, which is why {4} below has no quotes of its own.
		Dim CustomerIDValue As String = If(TextMessage.Customer.CustomerID = "NULL", "NULL", "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'")

		Dim sql As String = String.Empty
		sql &= " INSERT INTO dbo.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
		sql &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"
		' TimeSent uses the sortable "s" pattern, yyyy-MM-ddTHH:mm:ss, which SQL Server reads the
		' same way under any language or date-order setting. The direction enum is stored as text
		' through TextMessageItem.DirectionToString.
		sql = String.Format(sql, Utilities.Parameter(TextMessage.Phone), Utilities.Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("s"), TextMessageItem.DirectionToString(TextMessage.Direction), CustomerIDValue, TextMessage.MessageGuid, Utilities.Parameter(TextMessage.ContactName), Utilities.Parameter(TextMessage.MediaUrl))

		_DatabaseConnection.Execute(sql)
		' True is returned once Execute comes back. Errors from Execute are not caught here, so a
		' failed insert raises an exception and never returns False.
		Return True
	End Function

	Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
		' The placeholders are numbered out of order: {0} is the ID in the WHERE clause. The same
		' {2} timestamp is passed to two database functions, one for the date column and one for
		' the time column, so both come from a single value.
		Dim sql As String = "UPDATE Schedule SET [Notes] = '{1}', AppointmentDate = dbo.BOT_SQLToMaxxTraxxDate('{2}'), AppointmentTime =  dbo.SQLToMaxxTraxxTime('{2}') WHERE ID = '{0}'"
		' The note is shortened to 297 characters by Utilities.Truncate before it is formatted in.
		sql = String.Format(sql, Utilities.Parameter(Appointment.AppointmentID), Utilities.Parameter(Utilities.Truncate(Appointment.Note, 297)), Appointment.AppointmentDate.ToString("s"))
		_DatabaseConnection.Execute(sql)
	End Sub

	Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
		Dim retVal As New List(Of TitleDescriptionItem)


		Dim sql As String = "SELECT * FROM dbo.BOT_Text_Template  "
		Dim Rows As DataTable = _DatabaseConnection.FillDataTable(sql)

		For Each Row As DataRow In Rows.Rows
			' TemplateID is turned into text with ToString, while the name and message are passed
			' as the raw column values.
			Dim Item As New TitleDescriptionItem(Row("TemplateID").ToString, Row("TemplateName"), Row("TemplateMessage"))
			retVal.Add(Item)
		Next

		Return retVal

	End Function

	''' <summary>
	''' Reads one template by ID. When several rows match, only the first is used, and no match
	''' returns Nothing, so callers must check for it. TemplateID is ByRef but is never assigned
	''' here.
	''' </summary>
	Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
		Dim sql As String = "select * from dbo.BOT_Text_Template where templateid = '" & Utilities.Parameter(TemplateID) & "'"
		Dim Rows As DataTable = _DatabaseConnection.FillDataTable(sql)
		If Rows.Rows.Count > 0 Then
			Return New TitleDescriptionItem(Rows.Rows(0)("TemplateID"), Rows.Rows(0)("TemplateName"), Rows.Rows(0)("TemplateMessage"))
		Else
			Return Nothing
		End If
	End Function



	Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer

		Dim retVal As Integer

		Dim sql As String = String.Empty

		sql &= " INSERT INTO dbo.BOT_Text_Template(TemplateName, TemplateMessage) "
		sql &= " VALUES('{0}', '{1}') "
		' SCOPE_IDENTITY runs in the same batch, so it reports the identity created by this
		' INSERT, not one made by another session or by a trigger.
		sql &= " SELECT SCOPE_IDENTITY(); "
		sql = String.Format(sql, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
		' Scalar's result is converted to Integer on assignment and returned as the new template's
		' ID.
		retVal = _DatabaseConnection.Scalar(sql)

		Return retVal

	End Function

	Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)

		Dim sql As String = String.Empty

		sql &= " UPDATE [dbo].[BOT_Text_Template]"
		sql &= "    SET [TemplateName] = '{1}' "
		sql &= "       ,[TemplateMessage] = '{2}' "
		sql &= "  WHERE [TemplateID] = '{0}'"
		' {0} is the ID in the WHERE clause; {1} and {2} are the name and message. An ID that
		' matches no row updates nothing and raises no error.
		sql = String.Format(sql, Utilities.Parameter(TextTemplate.ID), Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))

		_DatabaseConnection.Execute(sql)

	End Sub

	Public Overrides Sub DeleteTextMessageTemplate(inID As String)

		Dim sql As String = String.Empty

		' ODBC matches ? markers by position, not by name. The name given to AddWithValue below is
		' only a label, and the order in which parameters are added is what counts.
		sql = "DELETE FROM dbo.BOT_Text_Template WHERE TemplateID = ?"

		Dim cmd As New OdbcCommand(sql)
		cmd.Parameters.AddWithValue("@TemplateID", inID)

		_DatabaseConnection.Execute(cmd)

	End Sub

	Public Overrides Function GetTeamChat(CurrentUser As EmployeeItem, ChattingWithEmployee As EmployeeItem) As String

		Dim sql As String = String.Empty

		'-------------------------------------------------------------------------------------------------------------------
		'If ChattingWithEmployee is nothing get the list of messages sent to all from anyone for the week prior.
		'-------------------------------------------------------------------------------------------------------------------

		If ChattingWithEmployee Is Nothing Then

			' This is the broadcast query: it has no placeholders, so String.Format is only
			' applied in the Else branch.
			sql &= "                                            SELECT      ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')   AS SentFromUserName,"
			' A NULL sender ID comes back as the text -1, so TeamChatItem always receives a value
			' for this column.
			sql &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
			sql &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
			sql &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
			' Style 100 gives a display text such as "mon dd yyyy hh:miAM". The raw DateTimeStamp
			' is also returned and used for sorting.
			sql &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
			sql &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
			sql &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
			sql &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
			sql &= " 																		   Customers ON Employees.CusID = Customers.ID"
			' "IsDeleted <> 1" also drops rows where IsDeleted is NULL, because that comparison is
			' unknown. Employees and Customers are both outer-joined, so a message whose sender
			' has no employee-to-customer link is returned with a blank name.
			sql &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE())"
			' Only messages with no recipient are kept, meaning messages sent to everyone. The
			' one-week window is measured from the database server's clock.
			sql &= "                                                        AND SentToUserID IS NULL"
			sql &= "                                            ORDER BY DateTimeStamp"
		Else

			'-------------------------------------------------------------------------------------------------------------------
			'If a user is specified get their chat with the current user. 
			'-------------------------------------------------------------------------------------------------------------------

			sql &= " 			                   DECLARE @CurrentUserID varchar(6)"
			sql &= "                                DECLARE @ChattingWithUserID varchar(6)"
			' The IDs are assigned to varchar(6) variables, so an ID longer than six characters is
			' cut to six characters by the assignment.
			sql &= "                                SET @CurrentUserID = '{0}'"
			sql &= "                                SET @ChattingWithUserID = '{1}'"
			sql &= "                                            SELECT    ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '') AS SentFromUserName,"
			sql &= "                                                ISNULL(CAST(BOT_Mobile_TeamChat.SentFromUserID AS nvarchar(50)), -1) AS SentFromUserID,"
			sql &= "                                                ISNULL(BOT_Mobile_TeamChat.MessageText, '') AS MessageText,"
			sql &= "                                                ISNULL(CONVERT(nvarchar(40), ImageUnique), '') AS ImageUnique,"
			sql &= "                                                CONVERT(nvarchar, BOT_Mobile_TeamChat.DateTimeStamp, 100) AS DateTimeText,"
			sql &= "                                                BOT_Mobile_TeamChat.DateTimeStamp"
			sql &= "                                            FROM            BOT_Mobile_TeamChat LEFT OUTER JOIN"
			sql &= "                                                                        Employees ON BOT_Mobile_TeamChat.SentFromUserID = Employees.ID LEFT OUTER JOIN"
			sql &= " 																		   Customers ON Employees.CusID = Customers.ID"
			sql &= "                                            WHERE BOT_Mobile_TeamChat.IsDeleted <> 1 AND  DateTimeStamp >= DATEADD(WEEK, -1, GETDATE()) "
			sql &= "                                                        AND ("
			' The two bracketed conditions take messages in both directions between the pair, so
			' the rows form the whole conversation in time order.
			sql &= "                                                                (SentFromUserID = @ChattingWithUserID AND SentToUserID = @CurrentUserID)"
			sql &= "                                                                    OR"
			sql &= "                                                                 (SentFromUserID = @CurrentUserID AND SentToUserID = @ChattingWithUserID)"
			sql &= "                                                        )"
			sql &= "                                            ORDER BY DateTimeStamp"


			sql = String.Format(sql, Utilities.Parameter(CurrentUser.EmployeeID), Utilities.Parameter(ChattingWithEmployee.EmployeeID))

		End If

		Dim retVal As New StringBuilder
		' Each row is turned into chat text by TeamChatItem.CreateChatMessage, and the pieces are
		' joined in query order. No rows gives an empty string.
		Dim rows As DataTable = _DatabaseConnection.FillDataTable(sql)

		For Each Row As DataRow In rows.Rows

			Dim TeamChatItem As New TeamChatItem(Row)
			retVal.Append(TeamChatItem.CreateChatMessage)

		Next

		Return retVal.ToString

	End Function

	Public Overrides Function GetTeamChatMostRecent() As TeamChatItem

		Dim retVal As New TeamChatItem
		Dim sql As String = String.Empty

		' Unlike GetTeamChat, this query has no date window and no recipient filter, and it keeps
		' only rows with IsDeleted = 0. It picks the newest non-deleted message of any kind.
		sql &= " SELECT    TOP 1 TeamChatID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp, ISNULL(Customers.FirstName, '') + ' ' +  ISNULL(Customers.LastName, '')  AS SentFromUserName"
		sql &= "   FROM dbo.BOT_Mobile_TeamChat LEFT OUTER JOIN"
		sql &= "        dbo.Employees ON dbo.BOT_Mobile_TeamChat.SentFromUserID = dbo.Employees.ID LEFT OUTER JOIN"
		sql &= " 		 Customers ON Employees.CusID = Customers.ID"
		sql &= "   WHERE BOT_Mobile_TeamChat.IsDeleted = 0  "
		sql &= "   ORDER BY DateTimeStamp DESC"

		Dim Result As DataTable = _DatabaseConnection.FillDataTable(sql)

		' With no rows, the empty TeamChatItem created above is returned rather than Nothing.
		If Result.Rows.Count > 0 Then
			retVal.TeamChatID = Result.Rows(0)("TeamChatID")

			' The sender and recipient are only built when their IDs are not NULL; otherwise they
			' keep the values of a fresh TeamChatItem.
			If Utilities.CheckDbNull(Result.Rows(0)("SentFromUserID"), String.Empty).ToString <> String.Empty Then
				retVal.SentFromUser = New EmployeeItem(Result.Rows(0)("SentFromUserID").ToString)
				retVal.SentFromUser.Name = Utilities.CheckDbNull(Result.Rows(0)("SentFromUserName"), String.Empty)
			End If

			If Utilities.CheckDbNull(Result.Rows(0)("SentToUserID"), String.Empty).ToString <> String.Empty Then
				retVal.SentToUser = New EmployeeItem(Result.Rows(0)("SentToUserID"))
			End If

			retVal.MessageText = Utilities.CheckDbNull(Result.Rows(0)("MessageText"), String.Empty)
			' A NULL timestamp falls back to the local time at the moment of the call.
			retVal.DateTimeStamp = Utilities.CheckDbNull(Result.Rows(0)("DateTimeStamp"), Date.Now)

		End If


		Return retVal

	End Function

	Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
		Dim sql As String = String.Empty

		sql &= " INSERT INTO  BOT_Mobile_TeamChat (SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
		' The three ? markers are filled in the order of the AddWithValue calls below.
		' DateTimeStamp comes from GETDATE on the server, which is the same clock GetTeamChat uses
		' for its one-week window.
		sql &= "      VALUES  (?, ?, ?, GETDATE())"

		Dim cmd As New Odbc.OdbcCommand(sql)
		' SentFromUser must be set, because its EmployeeID is read without a Nothing check.
		cmd.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
		' A missing recipient is stored as NULL, which is exactly what GetTeamChat's broadcast
		' query selects.
		cmd.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
		cmd.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

		_DatabaseConnection.Execute(cmd)
	End Sub

	Public Overrides Function GetEmployees() As List(Of EmployeeItem)
		Dim retVal As New List(Of EmployeeItem)
		Dim sql As String = String.Empty

		sql &= " SELECT			Employees.ID AS EmployeeID, "
		sql &= " 				ISNULL(Employees.JobTitle, '') AS Description, "
		sql &= " 				LTRIM(RTRIM(ISNULL(Customers.LastName, ''))) AS LastName,"
		sql &= " 				LTRIM(RTRIM(ISNULL(Customers.FirstName, ''))) AS FirstName"
		sql &= " FROM            Employees INNER JOIN"
		sql &= "                 Customers ON Employees.CusID = Customers.ID"
		' The INNER JOIN returns only active employees that have a linked Customers row. They are
		' sorted by trimmed last name, then by trimmed first name.
		sql &= " WHERE			Employees.IsActive = 1 "
		sql &= " ORDER BY LTRIM(RTRIM(ISNULL(Customers.LastName, ''))), LTRIM(RTRIM(ISNULL(Customers.FirstName, '')))"

		Dim Result As DataTable = _DatabaseConnection.FillDataTable(sql)

		For Each Row As DataRow In Result.Rows
			Dim Item As New EmployeeItem
			Item.FirstName = Row("FirstName")
			Item.LastName = Row("LastName")
			' The display name is "Last, First": last name X and first name Y give "X, Y", and two
			' blank names give ", ".
			Item.Name = Item.LastName & ", " & Item.FirstName
			Item.EmployeeID = Row("EmployeeID")
			retVal.Add(Item)
		Next

		Return retVal
	End Function

	''' <summary>
	''' Returns the average odometer change per day for this vehicle based on the previous odometer reading.
	''' </summary>
	''' <param name="Vehicle"></param>
	''' <param name="CurrentOdometer"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, CurrentOdometer As Integer) As Integer

		Dim retVal As Integer = 0

		Dim sql As String = String.Empty

		' Each invoice's reading is the larger of Mileage and MileageOut, with NULL counted as 0.
		' Invoices with both readings zero, or with no InvoiceDate, are skipped.
		sql &= " SELECT TOP 1 Odom =	CASE WHEN ISNULL(Mileage, 0) > ISNULL(MileageOut, 0) THEN ISNULL(Mileage, 0) ELSE ISNULL(MileageOut, 0) END,"
		sql &= " 					 dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.CreateDate, 0) AS DatePosted"
		sql &= " FROM				InvoiceHeader"
		sql &= " WHERE				(ISNULL(Mileage, 0) <> 0 OR "
		sql &= " 					ISNULL(MileageOut, 0) <> 0) AND "
		sql &= " 					InvoiceHeader.InvoiceDate IS NOT NULL AND "
		sql &= " 					VehID = '{0}'"
		' The ascending sort on that reading, combined with TOP 1, picks the lowest recorded
		' reading for the vehicle, not the one with the latest date.
		sql &= " ORDER BY CASE WHEN ISNULL(Mileage, 0) > ISNULL(MileageOut, 0) THEN ISNULL(Mileage, 0) ELSE ISNULL(MileageOut, 0) END"

		sql = String.Format(sql, Utilities.Parameter(Vehicle.VehicleID))

		Dim Result As DataTable = _DatabaseConnection.FillDataTable(sql)

		If Result.Rows.Count > 0 Then
			Dim LastOdom As Integer = Result.Rows(0)("Odom")
			Dim LastDate As Date = Result.Rows(0)("DatePosted")
			Dim NewOdom As Integer = CurrentOdometer
			Dim NewDate As Date = Date.Today

			' DateDiff counts calendar-day boundaries. For example, a reading of 30000 taken 100
			' days ago and a current reading of 33000 give 3000 / 100 = 30 per day.
			Dim DaysDifference As Integer = DateDiff(DateInterval.Day, LastDate, NewDate)
			Dim OdomDifference As Integer = NewOdom - LastOdom

			If DaysDifference > 0 Then
				' The division is done in floating point and then rounded to even on assignment,
				' so 1000 / 3 gives 333 and 5 / 2 gives 2. A current reading lower than the stored
				' one gives 0. A stored date of today or later skips the division and also returns
				' 0.
				retVal = (OdomDifference / DaysDifference)
				If retVal < 0 Then
					retVal = 0
				End If
			End If
		End If

		Return retVal
	End Function


	''' <summary>
	''' Creates the Appointment in the database and sets the appointment number on it. 
	''' </summary>
	''' <param name="Appointment">AppointmentItem. Vehicle, AppointmentDate, Hours and Note are required</param>
	''' <returns>AppointmentItem. The same appointment with its AppointmentID set.</returns>
	''' <remarks></remarks>
	Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
		' Without a vehicle, nothing is written, and the appointment comes back with its
		' AppointmentID unchanged.
		If Appointment.Vehicle IsNot Nothing Then
			Dim sql As String = String.Empty


			sql &= "              		     DECLARE @VehicleID int"
			sql &= "                           DECLARE @CategoryID int"
			sql &= "                           DECLARE @AppointmentDate datetime"
			sql &= "                           DECLARE @ScheduledHours decimal(9,2)"
			sql &= "                           DECLARE @ScheduleNotes varchar(300)"
			' Four positional ? markers are filled in the order the parameters are added below:
			' vehicle ID, appointment date, hours, then notes.
			sql &= "              		     SET @VehicleID = ? "
			sql &= "                           SET @AppointmentDate  = ? "
			sql &= "                           SET @ScheduledHours  = ? "
			sql &= "                           SET @ScheduleNotes  = ? "

			sql &= " 				DECLARE @Phone varchar(14)"
			sql &= " 				DECLARE @Ext varchar(10)"
			' The customer's default phone is copied into the schedule row. If there is none,
			' ISNULL turns both the phone and the extension into empty strings rather than NULL.
			sql &= " 				SELECT TOP 1 @Phone = Phones.Phone, @Ext = Phones.Extension"
			sql &= " 				FROM Phones INNER JOIN"
			sql &= " 						Customers ON Phones.OwnerID = Customers.ID INNER JOIN"
			sql &= " 						Vehicles ON Customers.ID = Vehicles.CuID"
			sql &= " 				WHERE Vehicles.ID = @VehicleID AND Phones.IsDefault = 1"
			sql &= " 				SET @Phone = ISNULL(@Phone, '')"
			sql &= " 				SET @Ext = ISNULL(@Ext, '')"


			sql &= "              			 DECLARE @ItemID int"
			' The new row's ItemID comes from the spGetItemID output parameter, not from an
			' identity column.
			sql &= "              			 EXEC dbo.spGetItemID  @ItemID output"

			sql &= "                           DECLARE @AppointmentHour int"
			sql &= "                           SET @AppointmentHour = DATEPART(HOUR, @AppointmentDate)"

			sql &= "                           DECLARE @ScheduledMinutes int"
			sql &= "                           SET @ScheduledMinutes = (60 * @ScheduledHours)"

			sql &= "                           DECLARE @CreateDate int"
			' The create date and time are taken from the server clock and converted by the
			' database's own functions into the forms the Schedule columns store.
			sql &= "                           SET @CreateDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(GetDate())) "
			sql &= "                           DECLARE @CreateTime int"
			sql &= "                           SET @CreateTime = (SELECT dbo.SQLToMaxxTraxxTime(GetDate())) "

			sql &= "               			 INSERT INTO Schedule	(ItemID,"
			sql &= "                           						StrID, "
			sql &= "                           						AppointmentTime, "
			sql &= "                           						AppointmentDate, "
			sql &= "                           						CustomerName, "
			sql &= "              									DriverName,"
			sql &= "                           						Phone, "
			sql &= "                           						Extension, "
			sql &= "                           						Phone2, "
			sql &= "                           						Extension2, "
			sql &= "              									TechEmpID1,"
			sql &= "              									TechEmpCode1,"
			sql &= "              									TechEmpID2,"
			sql &= "              									TechEmpCode2,"
			sql &= "              									WriterEmpID,"
			sql &= "              									WriterEmpCode,"
			sql &= "                           						Hours, "
			sql &= "              									Amount,"
			sql &= "                           						StaID, "
			sql &= "                           						Status, "
			sql &= "                           						ShortStatus, "
			sql &= "              									DatePromised,"
			sql &= "              									TimePromised,"
			sql &= "              									InhID,"
			sql &= "              									InvNum,"
			sql &= "                           						CuID, "
			sql &= "                           						VehID, "
			sql &= "              									Waiting,"
			sql &= "                           						IsClosed,"
			sql &= "              									IsVoided, "
			sql &= "              									RcnID,"
			sql &= "              									RcnDescription,"
			sql &= "              									OldParts,"
			sql &= "              									HatNumber,"
			sql &= "                           						CreateDate, "
			sql &= "                           						Notes, "
			sql &= "                           						CreateTime,"
			sql &= "              									CreateUser,"
			sql &= "              									ContactDate,"
			sql &= "              									ContactTime,"
			sql &= "              									ContactUser)"
			sql &= "                                    Select		@ItemID, "
			sql &= "                           						0, "
			sql &= "                           						[dbo].[SQLToMaxxTraxxTime](@AppointmentDate),"
			sql &= "                           						[dbo].[BOT_SQLToMaxxTraxxDate](@AppointmentDate), "
			' The customer name is the company name when one is set; otherwise it is "Last,
			' First".
			sql &= "                           						CASE  WHEN ISNULL(Customers.CompanyName , '') = '' THEN"
			sql &= "              										ISNULL(Customers.LastName, '') + ', ' + ISNULL(Customers.FirstName, '')"
			sql &= "              									ELSE"
			sql &= "              										ISNULL(Customers.CompanyName , '')"
			sql &= "              									END,"
			sql &= "              									Customers.Contact,"
			sql &= "                           						@Phone,"
			sql &= "                           						@Ext,"
			sql &= "              									'',"
			sql &= "              									'',"
			sql &= "              									0,"
			sql &= "              									'',"
			sql &= "              									0,"
			sql &= "              									'',"
			sql &= "              									0,"
			sql &= "              									'',"
			sql &= "              									@ScheduledHours, "
			sql &= "              									0,"
			sql &= "              									1,"
			sql &= "              									[Status].Description,"
			sql &= "              									[Status].ShortDesc,"
			sql &= "              									[dbo].[BOT_SQLToMaxxTraxxDate](@AppointmentDate), "
			' The promised date is the appointment date, while the promised time is converted from
			' a fixed 19:00 literal.
			sql &= "              									[dbo].[SQLToMaxxTraxxTime]('2000-01-01 19:00:00'), "
			sql &= "              									0,"
			sql &= "              									'Appt',"
			sql &= "                           						Customers.ID, "
			sql &= "                           						Vehicles.ID,"
			sql &= "              									0,"
			sql &= "                           						0, "
			sql &= "              									0,"
			sql &= "              									0,"
			sql &= "              									'',"
			sql &= "              									1,"
			sql &= "              									'',"
			sql &= "                                    									@CreateDate, "
			sql &= "                                    									@ScheduleNotes, "
			sql &= "                           						@CreateTime,"
			sql &= "              									-99,"
			sql &= "              									0,"
			sql &= "              									0,"
			sql &= "              									0"
			sql &= "                                    FROM			Customers INNER JOIN"
			' The comma cross-joins Status, and the filter Status.ID = 1 supplies the status
			' texts. If the vehicle or that status row is missing, the SELECT yields no row and
			' nothing is inserted.
			sql &= "                           						Vehicles ON Customers.ID = Vehicles.CuID ,"
			sql &= "              									[Status]"
			sql &= "                                    WHERE			Vehicles.ID = @VehicleID AND"
			sql &= "              									[Status].ID = 1"

			sql &= "  SELECT SCOPE_IDENTITY() AS AppointmentID"

			Dim cmd As New OdbcCommand(sql)

			cmd.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
			cmd.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate)
			cmd.Parameters.AddWithValue("@ScheduledHours", Appointment.Hours)
			cmd.Parameters.AddWithValue("@ScheduledNotes", Appointment.Note)
			' The identity from the final SELECT is written back onto the same AppointmentItem,
			' which is also what the method returns.
			Appointment.AppointmentID = _DatabaseConnection.Scalar(cmd)

		End If

		Return Appointment

	End Function


	Public Overrides Function GetBlackOutDates() As List(Of Date)

		Dim result As New List(Of Date)

		' Returns every stored blackout date in ascending order, with whatever time part is
		' stored.
		Dim rows As DataTable = _DatabaseConnection.FillDataTable("SELECT BlackOutDate FROM [BOT_LSP_BlackOut] ORDER BY BlackOutDate")

		For Each Day As DataRow In rows.Rows
			result.Add(Day("BlackOutDate"))
		Next

		Return result
	End Function

	Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)

		' The time part is dropped and the day is written as yyyyMMdd, so the value depends on
		' neither the client culture nor the server login's date order. Every row stored for that
		' day is removed.
		_DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_BlackOut WHERE BlackOutDate =  '{0}'  ", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))

	End Sub


	Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)

		' No existence check runs first, so the same day can be stored more than once.
		' DeleteBlackOutDate uses the same yyyyMMdd text, so it removes all of them.
		_DatabaseConnection.Execute(String.Format("INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))

	End Sub

End Class
