' Reads and writes a shop database for the ShopManagement base class: recommendations, canned
' jobs, advanced schedules, lube sticker selections, appointment counts and confirmation, coupons,
' work order signatures and cloud print rows. Reads build a SQL string, fill a DataTable through
' the inherited _DatabaseConnection and map each row onto an item object. Writes build an
' OdbcCommand with positional ? placeholders and run it through Execute, or through Scalar when a
' new ID must come back. GetDatabaseConnectionSettings probes credential sets once and caches the
' first working one in _DatabaseConnectionSettings, so later calls return it without probing
' again.
Imports Newtonsoft.JSON

Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports EvdaTo.SalesBuilderParts
Imports System.ServiceProcess
Imports AngleSharp.Parser.Html
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Management

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Stays Nothing until GetDatabaseConnectionSettings finds a credential set that connects; from
    ''' then on that same object is returned for the life of this instance.
    ''' </summary>
    Dim _DatabaseConnectionSettings As DatabaseConnectionSettings


#Region "Recommendation"

    ''' <summary>
    ''' Sends one T-SQL batch that declares variables, fills them from four parameters, works out
    ''' the next recommendation line number for the vehicle, inserts a JobSolds row flagged
    ''' IsRecommend = 1 and selects the new identity. The item passed in is returned with
    ''' RecommendationID filled in. When Vehicle is Nothing, no SQL runs and the item comes back
    ''' unchanged.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem



        ' The vehicle ID is the key for both the line number lookup and the VehID column, so
        ' without a vehicle there is nothing to insert.
        If Recommendation.Vehicle IsNot Nothing Then

            Dim SQL As String = String.Empty

            SQL &= " 				DECLARE @VehicleID int"
            SQL &= " 				DECLARE @ShortDescription nvarchar(60)"
            SQL &= " 				DECLARE @DescriptionPrefix nvarchar(50)"
            SQL &= " 				DECLARE @Description nvarchar(2000)"
            SQL &= " 				DECLARE @CategoryID int"
            SQL &= " 				DECLARE @RecommendDate datetime"
            ' ShortDescription and DescriptionPrefix are always the fixed text 'Recommendation'.
            ' The caller's text goes only into Description.
            SQL &= " 				SET @ShortDescription = 'Recommendation'"
            SQL &= " 				SET @DescriptionPrefix = 'Recommendation'"
            ' Under ODBC the ? markers are bound by position, not by name. The four AddWithValue
            ' calls below must therefore stay in the order VehicleID, Description, CategoryID,
            ' RecommendDate.
            SQL &= " 				SET @VehicleID = ?"
            SQL &= " 				SET @Description  =  ?"
            SQL &= " 				SET @CategoryID = ?"
            SQL &= " 				SET @RecommendDate = ?"


            '***********************************************************
            '               LastChanged: 12/15/14
            '               Reason: automatically set recommendation LineNumber
            SQL &= "                DECLARE @LineNumber int"
            SQL &= "                SET @LineNumber = ISNULL((SELECT  MAX(LineNumber) + 1 FROM dbo.JobSolds WHERE VehID = @VehicleID AND IsRecommend = 1), 1)"
            ' -----   END CHANGES (12/15/14)    --------


            '***********************************************************
            '               LastChanged: 2/3/16
            '               Reason: delcare variables to DateRecommened
            '                       and TimeRecommend
            '**********************************************************

            SQL &= "                DECLARE @DateRecommended int"
            SQL &= "                DECLARE @TimeRecommended int"
            ' Converts the caller's RecommendDate into the database's integer date form.
            ' @DateRecommended is later written to the RecDueDate column, not to DateRecommended.
            SQL &= "                SET @DateRecommended = (SELECT [dbo].[BOT_SQLToMaxxTraxxDate](@RecommendDate))"
            SQL &= "                SET @TimeRecommended = (SELECT [dbo].[SQLToMaxxTraxxTime](@RecommendDate))"
            ' ---- END CHANGES (2/3/16) ----


            SQL &= "              INSERT INTO [dbo].[JobSolds]"
            ' Each name in this column list pairs by position with one entry in the VALUES list
            ' below: 46 columns and 46 values. Adding or removing a column needs a matching value
            ' in the same place, or every later value shifts into the wrong column.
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
            ' ItemID 0 and JobID 0 leave the row unattached to an invoice item or job.
            ' GetCoupons(WorkOrder) relies on this, because it picks recommendations with ItemID =
            ' 0 and IsRecommend = 1.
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

            ' DateRecommended and TimeRecommended take the server's current date and time from
            ' getdate(), converted to the integer forms, not the caller's RecommendDate.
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
            ' RecByEmpID gets the fixed -99 and RecByEmpCode gets 'ADMIN'. The same -99 is used
            ' for CreateUser further down.
            SQL &= "                         ,-99"
            SQL &= "                         ,'ADMIN'"
            SQL &= "                         ,0"

            '***********************************************
            '				LastChanged: 2/3/16
            '               Reason: Recommendation not being marked as sent
            SQL &= "                         ,@DateRecommended"
            SQL &= "                         ,[dbo].[BOT_SQLToMaxxTraxxDate](getdate())"
            SQL &= "                         ,[dbo].[SQLToMaxxTraxxTime](getdate())"
            ' ----- END CHANGES (2/3/16)      --------
            SQL &= "                         ,-99"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,''"
            SQL &= "                         ,0"
            SQL &= "                         ,0"
            SQL &= "                         ,0)"
            ' SCOPE_IDENTITY returns the identity produced by the INSERT in this same batch, which
            ' Scalar hands back as the single result.
            SQL &= "              SELECT SCOPE_IDENTITY() AS RecommendationID"

            ' The parameter names given to AddWithValue only serve as labels; the values are
            ' matched to the ? markers in order of addition.
            Dim cmd As New OdbcCommand(SQL)
            cmd.Parameters.AddWithValue("@VehicleID", Recommendation.Vehicle.VehicleID)
            cmd.Parameters.AddWithValue("@Description", Recommendation.RecommendText)
            cmd.Parameters.AddWithValue("@CategoryID", Utilities.ReplaceIf(Recommendation.CategoryID, String.Empty, 0))
            cmd.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate)

            ' The stored ID is the key DeleteRecommendation later uses to remove the same JobSolds
            ' row.
            Recommendation.RecommendationID = _DatabaseConnection.Scalar(cmd)

        End If


        Return Recommendation

    End Function

#End Region


#Region "CloudPrint"

    ''' <summary>
    ''' Always returns 0, so callers get no odometer reading from this class.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Writes one BOT_LSP_AutoPrint row. The six ? markers follow the column order PrintType,
    ''' VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, and the timestamp
    ''' comes from the server's getdate(), not from the item.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim SQL As String = String.Empty

        SQL &= " INSERT INTO  BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())"
        Dim cmd As New OdbcCommand(SQL)

        cmd.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        cmd.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        cmd.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        cmd.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        cmd.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        cmd.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)

        _DatabaseConnection.Execute(cmd)

    End Sub

#End Region

    ''' <summary>
    ''' Deletes by JobSolds.ID alone, with no IsRecommend filter, so any JobSolds row whose ID
    ''' equals RecommendationID is removed.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        Dim SQL As String = String.Empty
        SQL &= " DELETE FROM  JobSolds  WHERE ID = ?"
        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@ID", Recommendation.RecommendationID)
        _DatabaseConnection.Execute(cmd)
    End Sub

#Region "CannedJobs"


    ''' <summary>
    ''' Shared by both GetCannedJobs overloads. Both queries alias their columns to ShopJobID, Name,
    ''' Description, CategoryID and Category, and this method reads exactly those names. An empty
    ''' table yields an empty list.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim ResultsList As List(Of CannedJobItem) = New List(Of CannedJobItem)

        For Each Row As DataRow In Results.Rows

            Dim CannedJob As CannedJobItem = New CannedJobItem

            CannedJob.CannedJobID = Row("ShopJobID")
            CannedJob.Name = Row("Name")
            CannedJob.Description = Row("Description")
            ' Category columns come from a LEFT OUTER JOIN, so a job with no matching category row
            ' brings DBNull here. Name and Description are assigned directly.
            CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            ' For example, Name "Oil Change" and Description "Synthetic" give "Oil Change -
            ' Synthetic".
            CannedJob.DisplayName = CannedJob.Name & " - " & CannedJob.Description
            ResultsList.Add(CannedJob)

        Next Row

        Return ResultsList

    End Function

    ''' <summary>
    ''' Returns every active job whose Description is non-empty, sorted by short description.
    ''' DATALENGTH of an empty string is 0 and DATALENGTH of NULL is NULL, so both empty and NULL
    ''' descriptions fail the filter.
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
        SQL &= " WHERE			DATALENGTH(Jobs.Description) <> 0"
        SQL &= " 				AND Jobs.IsActive = 1"
        SQL &= " ORDER BY		Jobs.ShortDescription"


        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function


    ''' <summary>
    ''' Returns the jobs sold on one work order by following InvoiceHeader to JobSolds on ItemID and
    ''' then to Jobs on JobID, with the same active and non-empty description filters as the
    ''' parameterless overload. There is no DISTINCT, so a job sold twice on the order appears
    ''' twice.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As List(Of CannedJobItem)

        '**************************************
        '           Created: 6/16/2016
        '           Reason: Get CannedJobs for a vehicle (Customer View)
        '**************************************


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

        ' CLng turns WorkOrderID into a number before it is placed into the {0} slot. An ID that
        ' cannot convert throws before any query runs.
        SQL = String.Format(SQL, CLng(WorkOrder.WorkOrderID))



        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))


    End Function

#End Region

#Region "AdvancedSchedules"

    ''' <summary>
    ''' The INNER JOIN keeps only schedules whose canned job exists, is active and has a
    ''' description. The category stays optional through the LEFT OUTER JOIN. Rows are mapped
    ''' straight into AdvancedScheduleItem and its nested CannedJob.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)

        Dim Schedules As List(Of AdvancedScheduleItem) = New List(Of AdvancedScheduleItem)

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

        Dim ResultsTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In ResultsTable.Rows

            Dim Schedule As AdvancedScheduleItem = New AdvancedScheduleItem

            ' The query returns AdvSchedId and CategoryId, but the code reads AdvSchedID and
            ' CategoryID. DataRow lookup by name falls back to case-insensitive matching, so these
            ' still resolve.
            Schedule.AdvancedScheduleID = Row("AdvSchedID")
            Schedule.AutoAddRecommendation = Row("AutoAddRec")
            Schedule.AutoAddAppointment = Row("AutoAddAppt")
            Schedule.LaborHours = Row("ApptLaborHrs")
            Schedule.Recommendation = Row("RecText")
            Schedule.OdometerInterval = Row("OdoInterval")
            Schedule.DaysInterval = Row("DaysInterval")
            Schedule.CannedJob.CannedJobID = Row("ShopJobID")
            Schedule.CannedJob.Name = Row("Name")
            Schedule.CannedJob.Description = Row("Description")
            ' CategoryID and Category can be DBNull when the job's CacID has no CatalogCategory
            ' row, so they go through CheckDbNull.
            Schedule.CannedJob.CategoryID = Utilities.CheckDbNull(Row("CategoryID"), String.Empty)
            Schedule.CannedJob.Category = Utilities.CheckDbNull(Row("Category"), String.Empty)
            Schedule.CannedJob.DisplayName = Schedule.CannedJob.Name & " - " & Schedule.CannedJob.Description
            Schedules.Add(Schedule)

        Next Row

        Return Schedules

    End Function

    ''' <summary>
    ''' Removes only the BOT_LSP_AdvSched row. The canned job in Jobs is left untouched.
    ''' </summary>
    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim cmd As New OdbcCommand("DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?")
        cmd.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' Inserts a schedule at the end of the ranking. The subquery sets Rank to the current maximum
    ''' plus one, or 1 when the table is empty; for example, ranks 1 to 4 give 5.
    ''' </summary>
    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO [BOT_LSP_AdvSched] ([Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        SQL &= " VALUES ((SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"
        Dim cmd As New OdbcCommand(SQL)

        ' Seven positional parameters, added in the same order as the columns after Rank in the
        ' INSERT list.
        cmd.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmd.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmd.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(cmd)

    End Sub
#End Region

#Region "LubeStickers"

    ''' <summary>
    ''' Returns Nothing unless the vehicle is present, its ID is numeric and at least one selection
    ''' row exists. TOP 1 with ORDER BY DatePerformed DESC picks the most recent selection, so Count
    ''' = 1 means a row was found.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim LubeSticker As LubeStickerItem = Nothing
        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                ' The IsNumeric check above runs before the ID is formatted into this quoted
                ' literal.
                Dim SQL As String = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "

                SQL = String.Format(SQL, Vehicle.VehicleID)
                Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
                If Results.Rows.Count = 1 Then
                    LubeSticker = New LubeStickerItem
                    LubeSticker.Interval.AddDays = Results.Rows(0)("AddDays")
                    LubeSticker.Interval.AddOdometer = Results.Rows(0)("AddOdom")
                    LubeSticker.Viscosity = Results.Rows(0)("OilViscosity")
                    ' A NULL OilType is shown as "Custom Interval" instead.
                    LubeSticker.Interval.Description = Utilities.CheckDbNull(Results.Rows(0)("OilType"), "Custom Interval")
                End If
            End If
        End If

        Return LubeSticker

    End Function


    ''' <summary>
    ''' Stores a lube sticker choice in the same table and columns GetLubeStickerSelection reads.
    ''' DatePerformed comes from getdate(), so the newest insert is the one the next read returns.
    ''' Nothing is written, and no error is raised, when the work order or vehicle is Nothing or the
    ''' vehicle ID is not numeric.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)

        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim cmd As New OdbcCommand(SQL)

                    cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(cmd)
                End If
            End If
        End If

    End Sub

#End Region

#Region "Appointments"


    ''' <summary>
    ''' Counts open, non-voided appointments per calendar day from StartDate onward. Schedule keeps
    ''' the date and time in separate columns, which MaxxTraxxToSQLDateTime combines. CONVERT style
    ''' 126 cut to char(10) keeps only the yyyy-MM-dd part, so two appointments at different times
    ''' on one day group into a single row with count 2. Days with no appointments produce no row.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))

        Dim AppointmentsCountList As New List(Of KeyValuePair(Of Date, Integer))
        Dim SQL As String = String.Empty
        SQL &= " SELECT			CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) AS AppointmentDate, "
        SQL &= " 				COUNT(dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime)) AS AppointmentCount"
        SQL &= " FROM            Schedule"
        SQL &= " WHERE			Schedule.IsClosed = 0"
        SQL &= " 				AND Schedule.IsVoided = 0"
        SQL &= " 				AND CAST(CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) AS DATETIME) >= '{0}'"
        SQL &= " GROUP BY		CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126)"
        SQL &= " ORDER BY		CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) ASC"

        ' StartDate is written in the same yyyy-MM-dd form, and the >= comparison includes
        ' StartDate's own day.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows

            ' CDate parses the yyyy-MM-dd text back into a Date at midnight for the key.
            AppointmentsCountList.Add(New KeyValuePair(Of Date, Integer)(CDate(Row("AppointmentDate")), Row("AppointmentCount")))

        Next Row

        Return AppointmentsCountList

    End Function

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

        Dim SQL As String = String.Empty

        SQL &= "          DECLARE @RepairOrderID int = ?"
        SQL &= "          DECLARE @StatusID int"
        SQL &= " 		 DECLARE @ShortDesc nvarchar(10)"
        SQL &= " 		 DECLARE @Description nvarchar(30)"
        SQL &= " 		SELECT			@StatusID = ID, @ShortDesc = ShortDesc, @Description = Description"
        SQL &= " 		FROM            Status"
        SQL &= " 		WHERE			Status.ShortDesc = 'Confirmed' "
        SQL &= " 					AND Status.IsActive = 1"
        SQL &= "          If @StatusID IS NOT NULL"
        SQL &= "              BEGIN"
        SQL &= "                  UPDATE Schedule "
        SQL &= "                  SET Schedule.StaID = @StatusID,"
        SQL &= " 						Schedule.Status = @Description,"
        SQL &= " 						Schedule.ShortStatus = @ShortDesc"
        SQL &= "                  WHERE Schedule.ID = @RepairOrderID"
        SQL &= "          		UPDATE       InvoiceHeader"
        SQL &= "          		SET                InvoiceHeader.StaID = @StatusID,"
        SQL &= " 									InvoiceHeader.Status = @Description,"
        SQL &= " 									InvoiceHeader.ShortStatus = @ShortDesc"
        SQL &= "          		FROM            Schedule INNER JOIN"
        SQL &= "          								 InvoiceHeader ON Schedule.InhID = InvoiceHeader.ID"
        SQL &= "          		WHERE        (Schedule.ID = @RepairOrderID)"
        SQL &= "              END"

        Dim cmd As New OdbcCommand(SQL)
        ' AppointmentID is bound to the single ? in the first DECLARE. Inside the batch it is used
        ' as the Schedule.ID.
        cmd.Parameters.AddWithValue("@RepairOrderID", Appointment.AppointmentID)

        _DatabaseConnection.Execute(cmd)

    End Sub


#End Region

#Region "ReportsPro"

    ''' <summary>
    ''' Returns fixed file names; nothing is read from the database.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim FileNames As ReportProFileNameItem = New ReportProFileNameItem
        FileNames.Data = "DATAMT.BOT"
        FileNames.Est = "ESTMT.BOT"
        FileNames.Options = "OPTIONSMT.BOT"
        FileNames.Reports = "REPORTSMT.XML"
        Return FileNames
    End Function

#End Region

#Region "DatabaseConnection"

    ''' <summary>
    ''' Returns the cached settings when present. Otherwise it tries each credential set against
    ''' Config.DSN in list order and caches and returns the first that IsValidConnection accepts. If
    ''' none connect, a new default DatabaseConnectionSettings is returned without being cached, so
    ''' the next call probes again.
    ''' </summary>
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings

        If _DatabaseConnectionSettings IsNot Nothing Then Return _DatabaseConnectionSettings

        Dim Config As New ConnectionConfig
        Dim DatabaseConnectionManager As DatabaseConnectionManager = Nothing
        Dim Creds As New List(Of DatabaseConnectionSettings)
        ' List order is the order of attempts, so the first entry wins whenever both would
        ' connect.
        Creds.Add(New DatabaseConnectionSettings("sa", "<SA_PASSWORD>", Config.DSN))
        Creds.Add(New DatabaseConnectionSettings("MaxxTraxx", "<MAXXTRAXX_PASSWORD>", Config.DSN))

        For Each ConnectionSettings As DatabaseConnectionSettings In Creds
            DatabaseConnectionManager = New DatabaseConnectionManager(ConnectionSettings)
            If DatabaseConnectionManager.IsValidConnection() Then
                _DatabaseConnectionSettings = ConnectionSettings
                Return ConnectionSettings
            End If
        Next

        Return New DatabaseConnectionSettings

    End Function

#End Region

#Region "WorkOrder"


    ''' <summary>
    ''' Returns a SignatureItem in every case. When no BOT_Mobile_SignatureImage row matches the
    ''' work order, its fields are left as the constructor set them. CLng converts the ID to a
    ''' number before it is appended to the SQL.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        Dim Signature As New SignatureItem
        Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  " & CLng(WorkOrder.WorkOrderID).ToString()
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Results.Rows.Count = 1 Then
            Signature.Signature = Results.Rows(0)("SignatureImage")
            Signature.DateTimeStamp = Results.Rows(0)("DateTimeStamp")
        End If

        Return Signature

    End Function

#End Region

#Region "Coupons"


    ''' <summary>
    ''' Returns coupons whose category matches the job category of any recommendation on this work
    ''' order's vehicle. The JobSolds join is on VehID, not ItemID, so recommendations from any
    ''' visit of that vehicle count. IsRecommend = 1 and ItemID = 0 are the values
    ''' InsertRecommendation writes. DISTINCT collapses repeats when several recommendations share a
    ''' category.
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL &= "                   SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                                           CatalogCategory.Description AS CategoryDescription"
        SQL &= "          		FROM            InvoiceHeader INNER JOIN"
        SQL &= "          						JobSolds ON InvoiceHeader.VehID = JobSolds.VehID INNER JOIN"
        SQL &= "          						Jobs ON JobSolds.JobID = Jobs.ID INNER JOIN"
        SQL &= "          								 CatalogCategory ON Jobs.CacID = CatalogCategory.ID INNER JOIN"
        SQL &= "          								 BOT_Report_Coupons ON CatalogCategory.ID = BOT_Report_Coupons.CategoryID"
        SQL &= "                   WHERE    InvoiceHeader.ID =  {0} AND"
        SQL &= " 							  JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "

        SQL = String.Format(SQL, CLng(WorkOrder.WorkOrderID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next Row

        Return Coupons

    End Function


    ''' <summary>
    ''' Returns every coupon whose CategoryId matches a CatalogCategory row. The INNER JOIN drops
    ''' coupons whose category no longer exists.
    ''' </summary>
    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                          [CatalogCategory].Description AS CategoryDescription"
        SQL &= " FROM            BOT_Report_Coupons INNER JOIN"
        SQL &= "                          [CatalogCategory] ON BOT_Report_Coupons.CategoryId = [CatalogCategory].ID"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Results.Rows
            Coupons.Add(New CouponItem(Row("CouponID"), Row("CouponTitle"), Row("CouponDescription"), Row("CouponDisclaimer"), Row("CategoryID"), Row("CategoryDescription")))
        Next Row

        Return Coupons

    End Function

    ''' <summary>
    ''' Deletes by CouponID only.
    ''' </summary>
    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim cmd As New OdbcCommand("DELETE FROM BOT_Report_Coupons WHERE CouponID = ?")
        cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    ''' <summary>
    ''' CouponID is not in the column list. The four ? markers bind in order to title, description,
    ''' disclaimer and category.
    ''' </summary>
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL &= "   SELECT ?, ?, ?, ?"

        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        cmd.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        cmd.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        cmd.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        _DatabaseConnection.Execute(cmd)
    End Sub

#End Region

End Class
