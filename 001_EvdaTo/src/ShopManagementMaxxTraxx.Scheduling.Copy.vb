' Reads and writes scheduling data for the shop database over ODBC: appointments, blackout dates,
' recommendations, canned jobs, advanced schedules, cloud-print requests and lube-sticker
' selections. Every method builds SQL and runs it through the shared _DatabaseConnection, using
' Scalar when a new identity is needed, FillDataTable for reads and Execute for everything else.
' Parameterised commands bind their values by position to the ? marks, so each method adds its
' parameters in the same order as the marks appear. Rows written by one method are found again by
' another: InsertRecommendation returns the JobSolds ID that DeleteRecommendation removes, and
' InsertLubeStickerSelection stamps DatePerformed so GetLubeStickerSelection returns the newest
' row.
Imports System.Data.Odbc

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

#Region "Appointment Methods"

    ''' <summary>
    ''' Creates one Schedule row for the appointment's vehicle in a single batch and stores the new
    ''' identity in AppointmentID. When Vehicle is Nothing, no database call is made and the item
    ''' comes back unchanged. The customer, phone and status text are all looked up on the server
    ''' from the vehicle ID, so the caller only supplies vehicle, date, hours and note.
    ''' </summary>
    Public Overrides Function InsertAppointment(ByVal Appointment As AppointmentItem) As AppointmentItem

        If Not Appointment.Vehicle Is Nothing Then

            Dim SQL As String = String.Empty

            ' The four SET ... = ? lines take the command's parameters in order: vehicle ID,
            ' appointment date, scheduled hours, notes.
            SQL &= "              		     DECLARE @VehicleID int"
            SQL &= "                           DECLARE @CategoryID int"
            SQL &= "                           DECLARE @AppointmentDate datetime"
            SQL &= "                           DECLARE @ScheduledHours decimal(9,2)"
            SQL &= "                           DECLARE @ScheduleNotes varchar(300)"
            SQL &= "              		     SET @VehicleID = ? "
            SQL &= "                           SET @AppointmentDate  = ? "
            SQL &= "                           SET @ScheduledHours  = ? "
            SQL &= "                           SET @ScheduleNotes  = ? "
            SQL &= " 				DECLARE @Phone varchar(14)"
            SQL &= " 				DECLARE @Ext varchar(10)"
            ' Takes the customer's default phone, reached through the vehicle's CuID; TOP 1 keeps
            ' a single value if several phones are marked default.
            SQL &= " 				SELECT TOP 1 @Phone = Phones.Phone, @Ext = Phones.Extension"
            SQL &= " 				FROM Phones INNER JOIN"
            SQL &= " 						Customers ON Phones.OwnerID = Customers.ID INNER JOIN"
            SQL &= " 						Vehicles ON Customers.ID = Vehicles.CuID"
            SQL &= " 				WHERE Vehicles.ID = @VehicleID AND Phones.IsDefault = 1"
            ' With no default phone the SELECT assigns nothing, and ISNULL turns the NULL
            ' variables into empty strings so the Phone and Extension columns get '' rather than
            ' NULL.
            SQL &= " 				SET @Phone = ISNULL(@Phone, '')"
            SQL &= " 				SET @Ext = ISNULL(@Ext, '')"
            SQL &= "              			 DECLARE @ItemID int"
            ' The new schedule ItemID comes from the output parameter of this stored procedure,
            ' not from the table's identity.
            SQL &= "              			 EXEC dbo.spGetItemID  @ItemID output"
            SQL &= "                           DECLARE @AppointmentHour int"
            SQL &= "                           SET @AppointmentHour = DATEPART(HOUR, @AppointmentDate)"
            SQL &= "                           DECLARE @ScheduledMinutes int"
            ' Converts hours to minutes, for example 1.5 hours becomes 90 minutes.
            SQL &= "                           SET @ScheduledMinutes = (60 * @ScheduledHours)"
            SQL &= "                           DECLARE @CreateDate int"
            ' Creation date and time are taken from the server clock in the database's own integer
            ' date and time formats, using the same conversion functions used for the appointment
            ' columns below.
            SQL &= "                           SET @CreateDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(GetDate())) "
            SQL &= "                           DECLARE @CreateTime int"
            SQL &= "                           SET @CreateTime = (SELECT dbo.SQLToMaxxTraxxTime(GetDate())) "
            ' The column list and the SELECT list below are matched by position, so adding or
            ' removing a column means changing both lists at the same place.
            SQL &= "               			 INSERT INTO Schedule	(ItemID,"
            SQL &= "                           						StrID, "
            SQL &= "                           						AppointmentTime, "
            SQL &= "                           						AppointmentDate, "
            SQL &= "                           						CustomerName, "
            SQL &= "              									DriverName,"
            SQL &= "                           						Phone, "
            SQL &= "                           						Extension, "
            SQL &= "                           						Phone2, "
            SQL &= "                           						Extension2, "
            SQL &= "              									TechEmpID1,"
            SQL &= "              									TechEmpCode1,"
            SQL &= "              									TechEmpID2,"
            SQL &= "              									TechEmpCode2,"
            SQL &= "              									WriterEmpID,"
            SQL &= "              									WriterEmpCode,"
            SQL &= "                           						Hours, "
            SQL &= "              									Amount,"
            SQL &= "                           						StaID, "
            SQL &= "                           						Status, "
            SQL &= "                           						ShortStatus, "
            SQL &= "              									DatePromised,"
            SQL &= "              									TimePromised,"
            SQL &= "              									InhID,"
            SQL &= "              									InvNum,"
            SQL &= "                           						CuID, "
            SQL &= "                           						VehID, "
            SQL &= "              									Waiting,"
            SQL &= "                           						IsClosed,"
            SQL &= "              									IsVoided, "
            SQL &= "              									RcnID,"
            SQL &= "              									RcnDescription,"
            SQL &= "              									OldParts,"
            SQL &= "              									HatNumber,"
            SQL &= "                           						CreateDate, "
            SQL &= "                           						Notes, "
            SQL &= "                           						CreateTime,"
            SQL &= "              									CreateUser,"
            SQL &= "              									ContactDate,"
            SQL &= "              									ContactTime,"
            SQL &= "              									ContactUser)"
            SQL &= "                                    Select		@ItemID, "
            SQL &= "                           						0, "
            ' Both the appointment time and the appointment date are derived from the single
            ' @AppointmentDate value through the database's time and date conversions.
            SQL &= "                           						[dbo].[SQLToMaxxTraxxTime](@AppointmentDate),"
            SQL &= "                           						[dbo].[BOT_SQLToMaxxTraxxDate](@AppointmentDate), "
            ' A blank or NULL company name falls back to last name, comma, space, first name;
            ' otherwise the company name alone is used.
            SQL &= "                           						CASE  WHEN ISNULL(Customers.CompanyName , '') = '' THEN"
            SQL &= "              										ISNULL(Customers.LastName, '') + ', ' + ISNULL(Customers.FirstName, '')"
            SQL &= "              									ELSE"
            SQL &= "              										ISNULL(Customers.CompanyName , '')"
            SQL &= "              									END,"
            SQL &= "              									Customers.Contact,"
            SQL &= "                           						@Phone,"
            SQL &= "                           						@Ext,"
            SQL &= "              									'',"
            SQL &= "              									'',"
            SQL &= "              									0,"
            SQL &= "              									'',"
            SQL &= "              									0,"
            SQL &= "              									'',"
            SQL &= "              									0,"
            SQL &= "              									'',"
            SQL &= "              									@ScheduledHours, "
            SQL &= "              									0,"
            ' StaID is fixed at 1, and the Status and ShortStatus text come from the Status row
            ' whose ID is 1, joined in the FROM clause.
            SQL &= "              									1,"
            SQL &= "              									[Status].Description,"
            SQL &= "              									[Status].ShortDesc,"
            SQL &= "              									[dbo].[BOT_SQLToMaxxTraxxDate](@AppointmentDate), "
            ' The promised time is built from a fixed 19:00 literal, so every new appointment gets
            ' the same promised time on its appointment date.
            SQL &= "              									[dbo].[SQLToMaxxTraxxTime]('2000-01-01 19:00:00'), "
            SQL &= "              									0,"
            SQL &= "              									'Appt',"
            SQL &= "                           						Customers.ID, "
            SQL &= "                           						Vehicles.ID,"
            SQL &= "              									0,"
            SQL &= "                           						0, "
            SQL &= "              									0,"
            SQL &= "              									0,"
            SQL &= "              									'',"
            SQL &= "              									1,"
            SQL &= "              									'',"
            SQL &= "                                    				@CreateDate, "
            SQL &= "                                    				@ScheduleNotes, "
            SQL &= "                           						@CreateTime,"
            SQL &= "              									-99,"
            SQL &= "              									0,"
            SQL &= "              									0,"
            SQL &= "              									0"
            ' Customers and Vehicles are cross joined with Status and filtered to one vehicle and
            ' status 1. If the vehicle or that status row does not exist, the SELECT yields no
            ' rows, nothing is inserted and SCOPE_IDENTITY yields NULL.
            SQL &= "                                    FROM			Customers INNER JOIN"
            SQL &= "                           						Vehicles ON Customers.ID = Vehicles.CuID ,"
            SQL &= "              									[Status]"
            SQL &= "                                    WHERE			Vehicles.ID = @VehicleID AND"
            SQL &= "              									[Status].ID = 1"
            ' Returns the identity created by the INSERT in this batch; the Scalar call below
            ' assigns it to AppointmentID.
            SQL &= "  SELECT SCOPE_IDENTITY() AS AppointmentID"

            ' The four values must be added in the same order as the ? marks above, because ODBC
            ' binds by position and not by the names given here.
            Dim Command As New OdbcCommand(SQL)
            Command.Parameters.AddWithValue("@VehicleID", Appointment.Vehicle.VehicleID)
            Command.Parameters.AddWithValue("@AppointmentDate", Appointment.AppointmentDate)
            Command.Parameters.AddWithValue("@ScheduledHours", Appointment.Hours)
            Command.Parameters.AddWithValue("@ScheduledNotes", Appointment.Note)
            Appointment.AppointmentID = _DatabaseConnection.Scalar(Command)

        End If

        Return Appointment

    End Function

    ''' <summary>
    ''' Returns every blackout date in ascending order; an empty table gives an empty list.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)

        Dim ReturnList As New List(Of Date)

        Dim SQL As String = "SELECT BlackOutDate FROM [BOT_LSP_BlackOut] ORDER BY BlackOutDate"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows
            ReturnList.Add(Row("BlackOutDate"))
        Next

        Return ReturnList

    End Function

    Public Overrides Sub DeleteBlackOutDate(ByVal BlackOutDate As Date)
        ' The time part is dropped and the date is written as eight invariant-culture digits, year
        ' then month then day, so the text compares the same way whatever the thread's culture.
        ' All rows holding that date are removed together.
        Dim SQL As String = String.Format("DELETE FROM  BOT_LSP_BlackOut WHERE BlackOutDate =  '{0}'  ", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertBlackOutDate(ByVal BlackOutDate As Date)

        ' Uses the same yyyyMMdd format as DeleteBlackOutDate so the two match. There is no
        ' existence check here, so inserting the same date twice stores two rows.
        Dim SQL As String = String.Format("INSERT INTO  [BOT_LSP_BlackOut] (BlackOutDate) VALUES ('{0}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture))
        _DatabaseConnection.Execute(SQL)

    End Sub

#End Region

#Region "Recommendation Methods"

    ''' <summary>
    ''' Adds a recommendation line to JobSolds for the item's vehicle and stores the new row's
    ''' identity in RecommendationID, which DeleteRecommendation later uses. When Vehicle is
    ''' Nothing, nothing is written and the item is returned unchanged.
    ''' </summary>
    Public Overrides Function InsertRecommendation(ByVal Recommendation As RecommendationItem) As RecommendationItem

        If Not Recommendation.Vehicle Is Nothing Then

            Dim SQL As String = String.Empty

            SQL &= " 				DECLARE @VehicleID int"
            SQL &= " 				DECLARE @ShortDescription nvarchar(60)"
            SQL &= " 				DECLARE @DescriptionPrefix nvarchar(50)"
            SQL &= " 				DECLARE @Description nvarchar(2000)"
            SQL &= " 				DECLARE @CategoryID int"
            SQL &= " 				DECLARE @RecommendDate datetime"
            SQL &= " 				SET @ShortDescription = 'Recommendation'"
            SQL &= " 				SET @DescriptionPrefix = 'Recommendation'"
            ' The four ? marks take vehicle ID, description, category ID and recommend date, in
            ' that order.
            SQL &= " 				SET @VehicleID = ?"
            SQL &= " 				SET @Description  =  ?"
            SQL &= " 				SET @CategoryID = ?"
            SQL &= " 				SET @RecommendDate = ?"
            SQL &= "                DECLARE @LineNumber int"
            ' Numbers recommendation lines per vehicle: if that vehicle's highest recommendation
            ' LineNumber is 3, the new line is 4. With no earlier recommendations, MAX is NULL and
            ' ISNULL starts the numbering at 1.
            SQL &= "                SET @LineNumber = ISNULL((SELECT  MAX(LineNumber) + 1 FROM dbo.JobSolds WHERE VehID = @VehicleID AND IsRecommend = 1), 1)"


            'Insert Into Jobs Sold

            SQL &= "                DECLARE @DateRecommended int"
            SQL &= "                DECLARE @TimeRecommended int"
            ' The caller's RecommendDate is converted to the database's integer date format here.
            SQL &= "                SET @DateRecommended = (SELECT [dbo].[BOT_SQLToMaxxTraxxDate](@RecommendDate))"
            SQL &= "                SET @TimeRecommended = (SELECT [dbo].[SQLToMaxxTraxxTime](@RecommendDate))"

            ' The 46 values below line up with the column list by position.
            SQL &= "              INSERT INTO [dbo].[JobSolds]"
            SQL &= "                         ( "
            SQL &= "                          [ItemID]"
            SQL &= "                         ,[LineNumber]"
            SQL &= "                         ,[JobID]"
            SQL &= "                         ,[ShortDescription]"
            SQL &= "                         ,[DescriptionPrefix]"
            SQL &= "                         ,[Description]"
            SQL &= "                         ,[Source]"
            SQL &= "                         ,[CacID]"
            SQL &= "                         ,[VehID]"
            SQL &= "                         ,[IsRecommend]"
            SQL &= "                         ,[DateRecommended]"
            SQL &= "                         ,[TimeRecommended]"
            SQL &= "                         ,[TotalRecommended]"
            SQL &= "                         ,[DateUsed]"
            SQL &= "                         ,[TimeUsed]"
            SQL &= "                         ,[IsKit]"
            SQL &= "                         ,[Make]"
            SQL &= "                         ,[Model]"
            SQL &= "                         ,[SubModel]"
            SQL &= "                         ,[Engine]"
            SQL &= "                         ,[FromYear]"
            SQL &= "                         ,[ToYear]"
            SQL &= "                         ,[AAIA_ID]"
            SQL &= "                         ,[KitName]"
            SQL &= "                         ,[KitDefaultPrice]"
            SQL &= "                         ,[KitSkipOnMassUpdate]"
            SQL &= "                         ,[JobType]"
            SQL &= "                         ,[CorpJbsID]"
            SQL &= "                         ,[CorpReadyToExport]"
            SQL &= "                         ,[IsSubEstimate]"
            SQL &= "                         ,[SubEstimateTotal]"
            SQL &= "                         ,[WriterEmpID]"
            SQL &= "                         ,[WriterEmpCode]"
            SQL &= "                         ,[RecByEmpID]"
            SQL &= "                         ,[RecByEmpCode]"
            SQL &= "                         ,[WriterPayID]"
            SQL &= "                         ,[RecDueDate]"
            SQL &= "                         ,[CreateDate]"
            SQL &= "                         ,[CreateTime]"
            SQL &= "                         ,[CreateUser]"
            SQL &= "                         ,[IsDeclined]"
            SQL &= "                         ,[RrdID]"
            SQL &= "                         ,[ReasonDeclined]"
            SQL &= "                         ,[DeclinedDate]"
            SQL &= "                         ,[DeclinedTime]"
            SQL &= "                         ,[DeclinedUser])"
            SQL &= "                   VALUES ("
            SQL &= "              			0"
            SQL &= "                         ,@LineNumber"
            SQL &= "                         ,0"
            SQL &= "                         ,@ShortDescription"
            SQL &= "                         ,@DescriptionPrefix"
            SQL &= "                         ,@Description"
            SQL &= "                         ,0"
            SQL &= "                         ,@CategoryID"
            SQL &= "                         ,@VehicleID"
            SQL &= "                         ,1"
            ' DateRecommended and TimeRecommended are filled from the server clock, not from
            ' @RecommendDate.
            SQL &= "                         ,[dbo].[BOT_SQLToMaxxTraxxDate](getdate())"
            SQL &= "                         ,[dbo].[SQLToMaxxTraxxTime](getdate())"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,''"
            SQL &= "                         ,''"
            SQL &= "                         ,''"
            SQL &= "              		   ,''"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,''"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,''"
            SQL &= "                         ,-99"
            SQL &= "                         ,'ADMIN'"
            SQL &= "                         ,0"
            ' This position is RecDueDate, so the caller's RecommendDate is stored as the due date
            ' of the recommendation.
            SQL &= "                         ,@DateRecommended"
            SQL &= "                         ,[dbo].[BOT_SQLToMaxxTraxxDate](getdate())"
            SQL &= "                         ,[dbo].[SQLToMaxxTraxxTime](getdate())"
            SQL &= "                         ,-99"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,''"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0)"
            ' Returns the identity of the JobSolds row just inserted; the Scalar call below
            ' assigns it to RecommendationID.
            SQL &= "              SELECT SCOPE_IDENTITY() AS RecommendationID"

            Dim Command As New OdbcCommand(SQL)
            Command.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            Command.Parameters.AddWithValue("@Description", Recommendation.RecommendText)
            ' The category ID is passed through Utilities.ReplaceIf with String.Empty and 0 before
            ' binding to the third ? mark.
            Command.Parameters.AddWithValue("@CategoryID", Utilities.ReplaceIf(Recommendation.CategoryID, String.Empty, 0))
            Command.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)
            Recommendation.RecommendationID = _DatabaseConnection.Scalar(Command)

        End If

        Return Recommendation

    End Function

#End Region

#Region "Vehicle Methods"

    ''' <summary>
    ''' Returns zero in every case, without reading any source.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer

        Return 0

    End Function

#End Region

    ''' <summary>
    ''' Queues one print request row; DateTimeStamp is set from the server clock, and the six values
    ''' are bound in column order.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(ByVal CloudPrint As CloudPrintItem)

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _DatabaseConnection.Execute(Command)

    End Sub

    ''' <summary>
    ''' Deletes by JobSolds ID, the identity that InsertRecommendation stored in RecommendationID.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(ByVal Recommendation As RecommendationItem)

        Dim SQL As String = String.Empty

        SQL &= " DELETE FROM  JobSolds  WHERE ID = ?"

        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@ID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(Command)

    End Sub

#Region "Canned Job Methods"

    ''' <summary>
    ''' Turns rows from either GetCannedJobs query into items, so both queries must return the
    ''' columns ShopJobID, Name, Description, CategoryID and Category. DisplayName joins name and
    ''' description with " - ".
    ''' </summary>
    Private Function ParseCannedJobsDataTable(ByVal Results As DataTable) As List(Of CannedJobItem)

        Dim ReturnList As New List(Of CannedJobItem)

        For Each Row As DataRow In Results.Rows

            Dim CannedJob As New CannedJobItem

            CannedJob.CannedJobID = Row("ShopJobID")
            CannedJob.Name = Row("Name")
            CannedJob.Description = Row("Description")
            ' Category columns come from a LEFT OUTER JOIN and are NULL for a job with no
            ' category, so they go through CheckDbNull with String.Empty.
            CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            CannedJob.DisplayName = CannedJob.Name & " - " & CannedJob.Description
            ReturnList.Add(CannedJob)

        Next

        Return ReturnList

    End Function

    ''' <summary>
    ''' Lists all active jobs with a non-empty description, sorted by short description.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As List(Of CannedJobItem)

        Dim SQL As String = String.Empty

        SQL &= " SELECT			Jobs.ID AS ShopJobID, "
        SQL &= " 				Jobs.ShortDescription AS Name, "
        SQL &= " 				Jobs.Description AS Description, "
        SQL &= " 				CatalogCategory.ID AS CategoryID, "
        SQL &= " 				CatalogCategory.Description AS Category"
        SQL &= " FROM           Jobs LEFT OUTER JOIN"
        SQL &= "                CatalogCategory ON Jobs.CacID = CatalogCategory.ID"
        ' DATALENGTH of a NULL description is NULL, so the comparison is not true and jobs with a
        ' NULL description are left out along with empty ones.
        SQL &= " WHERE			DATALENGTH(Jobs.Description) <> 0"
        SQL &= " 				AND Jobs.IsActive = 1"
        SQL &= " ORDER BY		Jobs.ShortDescription"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    ''' <summary>
    ''' Lists the active jobs sold on one invoice, found by joining InvoiceHeader to JobSolds by
    ''' ItemID and then to Jobs by JobID. A job sold on more than one line of that invoice appears
    ''' once per line.
    ''' </summary>
    Public Overrides Function GetCannedJobs(ByVal WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        Dim SQL As String = String.Empty

        SQL &= " SELECT  	Jobs.ID AS ShopJobID, "
        SQL &= " 				Jobs.ShortDescription AS Name, "
        SQL &= " 				Jobs.Description, "
        SQL &= " 				CatalogCategory.ID AS CategoryID, "
        SQL &= " 				CatalogCategory.Description AS Category"
        SQL &= " FROM            InvoiceHeader INNER JOIN"
        SQL &= " 				JobSolds ON InvoiceHeader.ItemID = JobSolds.ItemID INNER JOIN"
        SQL &= " 				Jobs ON JobSolds.JobID = Jobs.ID LEFT OUTER JOIN"
        SQL &= "                          CatalogCategory ON Jobs.CacID = CatalogCategory.ID"
        SQL &= " WHERE         (DATALENGTH(Jobs.Description) <> 0) AND (Jobs.IsActive = 1) AND"
        SQL &= " 				InvoiceHeader.ID = {0}"
        SQL &= " ORDER BY Name"

        ' WorkOrderID replaces the {0} placeholder in the text of the query.
        SQL = String.Format(SQL, WorkOrder.WorkOrderID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

#End Region

#Region "Advanced Schedule Methods"

    ''' <summary>
    ''' Loads each advanced schedule together with its canned job and category. The INNER JOIN
    ''' leaves out schedules whose job is missing, inactive or has an empty description.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim ReturnList As New List(Of AdvancedScheduleItem)

        Dim SQL As String = String.Empty

        SQL &= " SELECT			BOT_LSP_AdvSched.AdvSchedId, "
        SQL &= " 				Jobs.ID AS ShopJobID, "
        SQL &= " 				Jobs.ShortDescription AS [Name], "
        SQL &= " 				Jobs.Description, "
        SQL &= " 				CatalogCategory.ID AS CategoryId, "
        SQL &= " 				CatalogCategory.Description AS Category, "
        SQL &= " 				BOT_LSP_AdvSched.AutoAddRec, "
        SQL &= "                BOT_LSP_AdvSched.AutoAddAppt, "
        SQL &= " 				BOT_LSP_AdvSched.OdoInterval, "
        SQL &= " 				BOT_LSP_AdvSched.DaysInterval, "
        SQL &= " 				BOT_LSP_AdvSched.RecText, "
        SQL &= " 				BOT_LSP_AdvSched.ApptLaborHrs, "
        SQL &= "                BOT_LSP_AdvSched.DeleteOldRec"
        SQL &= " FROM			Jobs INNER JOIN"
        SQL &= "                BOT_LSP_AdvSched ON Jobs.ID = BOT_LSP_AdvSched.CannedJobId LEFT OUTER JOIN"
        SQL &= " 				CatalogCategory ON Jobs.CacID = CatalogCategory.ID"
        SQL &= " WHERE			DATALENGTH(Jobs.Description) <> 0 "
        SQL &= " 				AND Jobs.IsActive = 1"
        SQL &= " ORDER BY		Jobs.ShortDescription "

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows

            Dim AdvancedSchedule As New AdvancedScheduleItem

            ' The query aliases the column as AdvSchedId; DataRow column lookup falls back to a
            ' case-insensitive match, so "AdvSchedID" still finds it.
            AdvancedSchedule.AdvancedScheduleID = Row("AdvSchedID")
            AdvancedSchedule.AutoAddRecommendation = Row("AutoAddRec")
            AdvancedSchedule.AutoAddAppointment = Row("AutoAddAppt")
            AdvancedSchedule.LaborHours = Row("ApptLaborHrs")
            AdvancedSchedule.Recommendation = Row("RecText")
            AdvancedSchedule.OdometerInterval = Row("OdoInterval")
            AdvancedSchedule.DaysInterval = Row("DaysInterval")
            AdvancedSchedule.CannedJob.CannedJobID = Row("ShopJobID")
            AdvancedSchedule.CannedJob.Name = Row("Name")
            AdvancedSchedule.CannedJob.Description = Row("Description")
            ' A job without a category yields NULL here because of the LEFT OUTER JOIN, handled
            ' the same way as in ParseCannedJobsDataTable.
            AdvancedSchedule.CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            AdvancedSchedule.CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            AdvancedSchedule.CannedJob.DisplayName = AdvancedSchedule.CannedJob.Name & " - " & AdvancedSchedule.CannedJob.Description
            ReturnList.Add(AdvancedSchedule)

        Next

        Return ReturnList

    End Function

    ''' <summary>
    ''' Removes one schedule row by its AdvSchedID.
    ''' </summary>
    Public Overrides Sub DeleteAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)
        Dim Command As New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        Command.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub InsertAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)

        Dim SQL As String = String.Empty

        SQL &= " INSERT INTO [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        ' Rank is one above the current highest, for example 5 when the maximum is 4, and 1 when
        ' the table is empty because MAX is NULL. The seven ? marks follow the column list after
        ' Rank.
        SQL &= " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim Command As New OdbcCommand(SQL)
        ' Parameters must stay in the column order of the INSERT, because ODBC binds them by
        ' position.
        Command.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        Command.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        Command.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        Command.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        Command.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        Command.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        Command.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(Command)

    End Sub

#End Region

#Region "Lube Sticker Methods"

    ''' <summary>
    ''' Returns the most recent lube-sticker selection saved for the vehicle, or Nothing when the
    ''' vehicle is Nothing, its ID is not numeric, or no row exists.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(ByVal Vehicle As VehicleItem) As LubeStickerItem

        Dim ReturnItem As LubeStickerItem = Nothing

        If Not Vehicle Is Nothing Then

            If IsNumeric(Vehicle.VehicleID) Then

                ' Sorting by DatePerformed descending with TOP 1 picks the newest row written by
                ' InsertLubeStickerSelection.
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

                ' TOP 1 returns at most one row, so this test only separates found from not found.
                If Results.Rows.Count = 1 Then

                    ReturnItem = New LubeStickerItem
                    ReturnItem.Interval.AddDays = Results.Rows(0)("AddDays")
                    ReturnItem.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    ReturnItem.Viscosity = Results.Rows(0)("OilViscosity")
                    ' A NULL OilType gives the description "Custom Interval".
                    ReturnItem.Interval.Description = Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")

                End If

            End If

        End If

        Return ReturnItem

    End Function

    ''' <summary>
    ''' Saves the sticker's interval and viscosity for the work order's vehicle. Nothing is written
    ''' unless the work order and its vehicle are present and the vehicle ID is numeric, which is
    ''' the same ID test that GetLubeStickerSelection applies.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(ByVal LubeSticker As LubeStickerItem)

        If Not LubeSticker.WorkOrder Is Nothing Then

            If Not LubeSticker.WorkOrder.Vehicle Is Nothing Then

                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then

                    ' DatePerformed is set from the server clock so the newest insert is the row
                    ' GetLubeStickerSelection returns.
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim Command As New OdbcCommand(SQL)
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

End Class
