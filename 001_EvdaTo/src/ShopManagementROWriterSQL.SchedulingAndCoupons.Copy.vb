' Reads and writes shop records through the shared _DatabaseConnection. These cover canned labor
' operations, advanced schedules built on them, lube-sticker oil intervals, appointment counts and
' confirmation, repair-order signatures, coupons, odometer readings and inspection templates made
' of groups and points. Reads build SQL text, fill a DataTable and map each row into item objects.
' Writes build an OdbcCommand with positional ? placeholders and pass it to Execute, or to Scalar
' when a new identity value is needed. Connection credentials are chosen once by
' GetDatabaseConnectionSettings and cached in _DatabaseConnectionSettings. Inspection headers and
' groups are soft-deleted through IsDeleted flags, and their reads filter on those flags.
Imports System.Data.Odbc


Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

#Region "Canned Job methods"

    ''' <summary>
    ''' Shared by both GetCannedJobs overloads, so canned jobs are built the same way wherever they
    ''' come from. Name and Description go through CStr directly, so a DBNull in either column
    ''' throws InvalidCastException. The two category columns are passed to CheckDbNull with an
    ''' empty-string fallback.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim CannedJobList As New List(Of CannedJobItem)

        For Each R As DataRow In Results.Rows
            Dim CannedJob As New CannedJobItem
            ' ToString rather than CStr lets a non-string column value such as a GUID convert to
            ' text.
            CannedJob.CannedJobID = R("CannedJobID").ToString
            CannedJob.Name = CStr(R("Name"))
            CannedJob.Description = CStr(R("Description"))
            CannedJob.CategoryID = CStr(CheckDbNull(R("CategoryID"), String.Empty))
            CannedJob.Category = CStr(CheckDbNull(R("Category"), String.Empty))
            ' Category and name are joined with no separator. For example, CategoryID "BR", Name
            ' "100" and Description "Front pads" give "BR100 - Front pads". An empty category
            ' gives "100 - Front pads".
            CannedJob.DisplayName = CannedJob.CategoryID & CannedJob.Name & " - " & CannedJob.Description
            CannedJobList.Add(CannedJob)
        Next

        Return CannedJobList
    End Function


    ''' <summary>
    ''' Returns every labor operation that has a non-empty description. Because of the inner join,
    ''' operations whose category has no Catagory row are left out. Results are sorted by operation
    ''' code, then description.
    ''' </summary>
    Public Overrides Function GetCannedJobs() As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP As [Name], Labor_Op.DESC_LINES AS [Description], Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL += " FROM Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        SQL += " WHERE Labor_Op.DESC_LINES <> ''"
        SQL += " ORDER BY Labor_Op.Labor_OP, Labor_OP.DESC_LINES"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return ParseCannedJobsDataTable(Results)
    End Function


    ''' <summary>
    ''' Returns only the canned jobs used on one work order. The first SELECT matches lines in
    ''' ELABOR and the second matches lines in LABOR, both by RO_NO and both skipping declined
    ''' lines. UNION ALL keeps duplicates, so an operation present on both tables, or on two lines,
    ''' appears more than once. The ORDER BY applies to the combined result, which is why it uses
    ''' the column aliases.
    ''' </summary>
    Public Overrides Function GetCannedJobs(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL += " FROM ELABOR INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON (ELABOR.CATAGORY = Labor_Op.CATAGORY) AND (ELABOR.LABOR_OP = Labor_Op.LABOR_OP)"
        SQL += " WHERE ((Labor_Op.DESC_LINES)<>'') AND ELABOR.RO_NO = '{0}' AND DECLINED <> 1"
        SQL += " UNION ALL"
        SQL += " SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL += " FROM LABOR INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON (LABOR.CATAGORY = Labor_Op.CATAGORY) AND (LABOR.LABOR_OP = Labor_Op.LABOR_OP)"
        SQL += " WHERE ((Labor_Op.DESC_LINES)<>'') AND LABOR.RO_NO = '{0}' AND DECLINED <> 1"
        SQL += "  ORDER BY Name, Description"

        ' Placeholder {0} appears in both halves of the union, and String.Format fills each one
        ' with the same work order ID.
        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))

        Dim Results As DataTable
        Results = _DatabaseConnection.FillDataTable(SQL)

        Return ParseCannedJobsDataTable(Results)
    End Function

#End Region

#Region "Advanced Schedule"

    ''' <summary>
    ''' Removes only the schedule row. The canned job it points to is not touched.
    ''' </summary>
    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = "DELETE FROM BOT_LSP_AdvSched WHERE AdvSchedID = ?"
        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@AdvSchedID", AdvancedSchedule.AdvancedScheduleID)
        _DatabaseConnection.Execute(Cmd)
    End Sub


    ''' <summary>
    ''' Schedules are joined to Labor_Op on CannedJobId = row_GUID. A schedule whose canned job no
    ''' longer exists, or has an empty description, is left out of the list.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As System.Collections.Generic.List(Of AdvancedScheduleItem)
        Dim AdvancedSchedList As New List(Of AdvancedScheduleItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT BOT_LSP_AdvSched.AdvSchedId, Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category, BOT_LSP_AdvSched.AutoAddRec, BOT_LSP_AdvSched.AutoAddAppt, BOT_LSP_AdvSched.OdoInterval, BOT_LSP_AdvSched.DaysInterval, BOT_LSP_AdvSched.RecText, BOT_LSP_AdvSched.ApptLaborHrs, BOT_LSP_AdvSched.DeleteOldRec"
        SQL += " FROM BOT_LSP_AdvSched INNER JOIN (Catagory INNER JOIN Labor_Op ON Catagory.CATAGORY = Labor_Op.CATAGORY) ON BOT_LSP_AdvSched.CannedJobId = Labor_Op.row_GUID"
        SQL += " WHERE (((Labor_Op.DESC_LINES)<>''))"
        SQL += " ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES;"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In Results.Rows
            Dim AdvancedSched As New AdvancedScheduleItem
            AdvancedSched.AdvancedScheduleID = CStr(R("AdvSchedID"))
            ' CBool, CDec and CInt throw on DBNull, so every schedule column read here must be
            ' populated.
            AdvancedSched.AutoAddRecommendation = CBool(R("AutoAddRec"))
            AdvancedSched.AutoAddAppointment = CBool(R("AutoAddAppt"))
            AdvancedSched.LaborHours = CDec(R("ApptLaborHrs"))
            AdvancedSched.Recommendation = CStr(R("RecText"))
            AdvancedSched.OdometerInterval = CInt(R("OdoInterval"))
            AdvancedSched.DaysInterval = CInt(R("DaysInterval"))

            ' This mapping writes into AdvancedSched.CannedJob and needs that object to be
            ' non-null on a new AdvancedScheduleItem. It repeats the field mapping and DisplayName
            ' format of ParseCannedJobsDataTable.
            AdvancedSched.CannedJob.CannedJobID = R("CannedJobID").ToString
            AdvancedSched.CannedJob.Name = CStr(R("Name"))
            AdvancedSched.CannedJob.Description = CStr(R("Description"))
            AdvancedSched.CannedJob.CategoryID = CStr(CheckDbNull(R("CategoryID"), String.Empty))
            AdvancedSched.CannedJob.Category = CStr(CheckDbNull(R("Category"), String.Empty))
            AdvancedSched.CannedJob.DisplayName = AdvancedSched.CannedJob.CategoryID & AdvancedSched.CannedJob.Name & " - " & AdvancedSched.CannedJob.Description
            AdvancedSchedList.Add(AdvancedSched)
        Next

        Return AdvancedSchedList
    End Function


    ''' <summary>
    ''' Rank is always written as 1. ODBC binds ? placeholders by position, not by the @ names, so
    ''' the AddWithValue calls must stay in the same order as the column list.
    ''' </summary>
    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim SQL As String = String.Empty
        SQL += "    INSERT INTO  BOT_LSP_AdvSched (Rank, CannedJobId,AutoAddRec,RecText,AutoAddAppt,ApptLaborHrs,OdoInterval,DaysInterval)"
        SQL += "          VALUES (1, ?,?,?,?,?,?,?)"
        Dim Cmd As New OdbcCommand(SQL)
        ' Guid.Parse throws FormatException unless CannedJobID is a GUID string, such as the value
        ' GetCannedJobs produces from row_GUID.
        Cmd.Parameters.AddWithValue("@CannedJobID", Guid.Parse(AdvancedSchedule.CannedJob.CannedJobID))
        Cmd.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        Cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        Cmd.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        Cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        Cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        Cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(Cmd)
    End Sub

#End Region


#Region "Lube Stickers Printout"
    ''' <summary>
    ''' Returns Nothing when the vehicle is missing, its ID is not numeric, or no selection has been
    ''' stored. Otherwise it returns the most recent selection by DatePerformed.
    ''' </summary>
    Public Overrides Function GetLubeStickerSelection(Vehicle As VehicleItem) As LubeStickerItem
        Dim Returner As LubeStickerItem = Nothing

        If Vehicle IsNot Nothing Then
            If IsNumeric(Vehicle.VehicleID) Then
                Dim SQL As String
                SQL = " SELECT TOP 1 * FROM BOT_LSP_Selection WHERE VehicleID = '{0}' ORDER BY DatePerformed DESC "
                SQL = String.Format(SQL, Parameter(Vehicle.VehicleID))
                Dim LSPData As DataTable = _DatabaseConnection.FillDataTable(SQL)

                ' TOP 1 limits the result to zero or one rows, so this check only separates
                ' "found" from "not found".
                If LSPData.Rows.Count = 1 Then
                    Returner = New LubeStickerItem
                    ' AddDays and AddOdom are cast directly, so null values throw. A null OilType
                    ' is shown as "Custom Interval" and a null viscosity as an empty string.
                    ' Interval must already exist on a new LubeStickerItem.
                    Returner.Interval.AddDays = CInt(LSPData.Rows(0).Item("AddDays"))
                    Returner.Interval.AddOdometer = CInt(LSPData.Rows(0).Item("AddOdom"))
                    Returner.Viscosity = CStr(CheckDbNull(LSPData.Rows(0).Item("OilViscosity"), String.Empty))
                    Returner.Interval.Description = CStr(CheckDbNull(LSPData.Rows(0).Item("OilType"), "Custom Interval"))
                End If
            End If
        End If
        Return Returner
    End Function

    ''' <summary>
    ''' Does nothing unless the work order, its vehicle and a numeric vehicle ID are all present.
    ''' This is the same guard the read side uses, so every stored row can be found again by
    ''' GetLubeStickerSelection.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim Cmd As OdbcCommand
                    Dim SQL As String

                    ' DatePerformed comes from the server's getdate(). It is the column the read
                    ' orders by, so the newest insert for a vehicle is the one returned.
                    SQL = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Cmd = New OdbcCommand(SQL)


                    ' These five values bind by position to the five ? placeholders, in the order
                    ' of the column list.
                    Cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)


                    _DatabaseConnection.Execute(Cmd)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Calendar Appointments"
    ''' <summary>
    ''' Returns one date/count pair per distinct Appoints.DATE value, from StartDate onward, in
    ''' ascending order. Grouping is on the stored value, so the count is per day only if that
    ''' column holds no time part.
    ''' </summary>
    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of DateTime, Integer))
        Dim Returner As New List(Of KeyValuePair(Of DateTime, Integer))

        Dim SQL As String = String.Empty
        SQL += " SELECT Appoints.DATE AS AppointmentDate, COUNT(Date) As AppointmentCount"
        SQL += " FROM Appoints"
        SQL += " WHERE Appoints.Date >= '{0}'"
        SQL += " GROUP BY Appoints.date"
        SQL += " ORDER BY Appoints.DATE ASC"
        ' Formatting with yyyy-MM-dd drops any time portion of StartDate, so the filter starts at
        ' the beginning of that day.
        SQL = String.Format(SQL, StartDate.ToString("yyyy-MM-dd"))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In Results.Rows
            Returner.Add(New KeyValuePair(Of DateTime, Integer)(CDate(R("AppointmentDate")), CInt(R("AppointmentCount"))))
        Next

        Return Returner
    End Function

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Dim Returner As New List(Of KeyValuePair(Of String, String))

        Return Returner
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        Dim SQL As String = "UPDATE Appoints SET [Status] = 'C' WHERE row_GUID = ?"
        Dim Cmd As New OdbcCommand(SQL)
        ' The ID is wrapped in braces before binding, so AppointmentID is expected without braces.
        ' An ID that already has braces would be wrapped twice and match no row.
        Cmd.Parameters.AddWithValue("@row_GUID", "{" & Appointment.AppointmentID & "}")
        _DatabaseConnection.Execute(Cmd)
    End Sub

#End Region

#Region "Report File Names"

    ''' <summary>
    ''' These are fixed file names for this SQL-backed writer. No database lookup is done.
    ''' </summary>
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim Returner As New ReportProFileNameItem

        Returner.Data = "DATAROWSQL.BOT"
        Returner.Est = "ESTROWSQL.BOT"
        Returner.Options = "OPTIONSROWSQL.BOT"
        Returner.Reports = "REPORTSROWSQL.XML"

        Return Returner
    End Function

#End Region

#Region "Connection Settings"
    ''' <summary>
    ''' On the first call, each credential pair is tried in list order and the first one that yields
    ''' a valid connection is cached. Later calls return the cached value without testing again. If
    ''' no pair works, a default settings object is returned but not cached, so the next call tries
    ''' again.
    ''' </summary>
    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        If _DatabaseConnectionSettings IsNot Nothing Then Return _DatabaseConnectionSettings

        ' Both credential pairs use the DSN read from ConnectionConfig; only the user and password
        ' differ.
        Dim ConfigFile As New ConnectionConfig

        Dim Connection As DatabaseConnectionManager
        Connection = Nothing

        Dim ConnectionTestList As New List(Of DatabaseConnectionSettings)
        ConnectionTestList.Add(New DatabaseConnectionSettings("ROW_Support", "YOUR_SUPPORT_PASSWORD", ConfigFile.DSN))
        ConnectionTestList.Add(New DatabaseConnectionSettings("sa", "YOUR_ADMIN_PASSWORD", ConfigFile.DSN))

        For Each Setting As DatabaseConnectionSettings In ConnectionTestList
            Connection = New DatabaseConnectionManager(Setting)
            If Connection.IsValidConnection Then
                _DatabaseConnectionSettings = Setting
                Return Setting
            End If
        Next

        Return New DatabaseConnectionSettings
    End Function

#End Region

#Region "Work Order"
    ''' <summary>
    ''' Returns a SignatureItem with default fields when the work order ID is empty or no signature
    ''' row exists.
    ''' </summary>
    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim Returner As New SignatureItem

        If WorkOrder.WorkOrderID <> String.Empty Then
            Dim SQL As String = "SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Parameter(WorkOrder.WorkOrderID) & "'"
            Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

            If Data.Rows.Count = 1 Then
                ' The image column is read as a string, so the signature is passed on in whatever
                ' text form it is stored.
                Returner.Signature = CStr(Data.Rows(0).Item("SignatureImage"))
                Returner.DateTimeStamp = CDate(Data.Rows(0).Item("DateTimeStamp"))
            End If
        End If

        Return Returner
    End Function
#End Region

#Region "Coupons"

    ''' <summary>
    ''' Returns coupons whose category matches a due operation for the customer and vehicle on the
    ''' given repair order. The category is the operation minus its last three characters: an
    ''' operation of "ABC123" matches category "ABC". A null or empty operation becomes 'n/a', which
    ''' only matches a category literally named that.
    ''' </summary>
    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of CouponItem)
        Dim Returner As New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT DISTINCT BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, "
        SQL += " 				BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, Catagory.Descript AS CategoryDescription"
        SQL += " FROM BOT_Report_Coupons INNER JOIN "
        ' The comma joins the coupon/category pair with the RO/Due pair with no join condition,
        ' and only the WHERE clause links them. DISTINCT collapses the repeats that appear when
        ' several due rows map to the same category.
        SQL += " 		Catagory ON BOT_Report_Coupons.CategoryID = Catagory.CATAGORY, "
        SQL += " 		RO INNER JOIN "
        SQL += " 		Due ON (RO.CUST_NO = Due.CUST) AND (RO.VEH_NO = Due.VEH)"
        SQL += " WHERE  CASE WHEN  Due.Operation IS NOT NULL AND Due.Operation <> '' THEN  "
        SQL += " 			LEFT(Due.Operation, LEN(Due.Operation) - 3)  ELSE 'n/a'  END = Catagory.Catagory AND  RO.RO_NO = '{0}'"

        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In Results.Rows
            ' All six columns go through CStr, so a null in any of them, including the disclaimer,
            ' throws InvalidCastException.
            Returner.Add(New CouponItem(CStr(R("CouponID")), CStr(R("CouponTitle")), CStr(R("CouponDescription")), CStr(R("CouponDisclaimer")), CStr(R("CategoryID")), CStr(R("CategoryDescription"))))
        Next

        Return Returner
    End Function

    ''' <summary>
    ''' Lists every coupon whose CategoryId has a matching Catagory row, in no set order.
    ''' </summary>
    Public Overrides Function GetCoupons() As System.Collections.Generic.List(Of CouponItem)
        Dim Returner As New List(Of CouponItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL += "                          CATAGORY.Descript AS CategoryDescription"
        SQL += " FROM            BOT_Report_Coupons INNER JOIN"
        SQL += "                          CATAGORY ON BOT_Report_Coupons.CategoryId = CATAGORY.CATAGORY"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In Results.Rows
            Returner.Add(New CouponItem(CStr(R("CouponID")), CStr(R("CouponTitle")), CStr(R("CouponDescription")), CStr(R("CouponDisclaimer")), CStr(R("CategoryID")), CStr(R("CategoryDescription"))))
        Next

        Return Returner
    End Function

    ''' <summary>
    ''' Deletes by CouponID alone. Category and other fields are not checked.
    ''' </summary>
    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        Dim SQL As String = "DELETE FROM BOT_Report_Coupons WHERE CouponID = ?"
        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' INSERT ... SELECT uses the four bound values as one row. CouponID is not supplied, and the
    ''' method returns nothing, so the caller gets no ID back for the new coupon.
    ''' </summary>
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        SQL += "   SELECT ?, ?, ?, ?"

        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        Cmd.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        Cmd.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        Cmd.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)

        _DatabaseConnection.Execute(Cmd)
    End Sub

#End Region

#Region "Odometer"
    ''' <summary>
    ''' The work order type selects the table: Estimate updates ERO, RepairOrder updates RO and
    ''' Invoice updates HRO. Any other type leaves SQL empty, and nothing is run.
    ''' </summary>
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = String.Empty

        Select Case WorkOrder.WorkOrderType
            Case WorkOrderItem.OrderType.Estimate
                SQL = "UPDATE ERO SET MileageIn = ?, MILAGE = ? WHERE RO_NO = ?"
            Case WorkOrderItem.OrderType.RepairOrder
                SQL = "UPDATE RO SET MileageIn = ?, MILAGE = ? WHERE RO_NO = ?"
            Case WorkOrderItem.OrderType.Invoice
                SQL = "UPDATE HRO SET MileageIn = ?, MILAGE = ? WHERE RO_NO = ?"

        End Select

        If SQL <> String.Empty Then
            Dim Cmd As New OdbcCommand(SQL)
            ' OdometerIn is written to MileageIn and OdometerOut to MILAGE, in the same positional
            ' order as the SET clause.
            Cmd.Parameters.AddWithValue("@MileageIn", WorkOrder.OdometerIn)
            Cmd.Parameters.AddWithValue("@MILAGE", WorkOrder.OdometerOut)
            Cmd.Parameters.AddWithValue("@RO_NO", WorkOrder.WorkOrderID)
            _DatabaseConnection.Execute(Cmd)
        End If
    End Sub

#End Region

#Region "Inspection"


    ''' <summary>
    ''' Only headers not flagged deleted are listed, sorted by title, so DeleteInspectionTemplate
    ''' hides a template from this list.
    ''' </summary>
    Public Overrides Function GetInspectionTemplates() As System.Collections.Generic.List(Of InspectionItem)
        Dim Returner As New List(Of InspectionItem)

        Dim SQL As String = " SELECT MPIHeaderID, ReportTitle FROM BOT_MPI_Header WHERE IsDeleted = 0 ORDER BY ReportTitle"
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In Results.Rows
            Dim Insp As New InspectionItem
            Insp.MPIHeaderID = CStr(R("MPIHeaderID"))
            Insp.Title = CStr(R("ReportTitle"))
            Returner.Add(Insp)
        Next

        Return Returner
    End Function

    ''' <summary>
    ''' Returns a flat table with one row per point, or one per canned item when a point has
    ''' several, in group then point sequence order. Placeholder {0} carries the shop phone, set
    ''' once as a SQL variable so every row includes it. Placeholder {1} is the header ID. A
    ''' CannedItemType of -1 marks a point with no canned item, and a point without a category gets
    ''' an empty Category.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty
        SQL += " 		              DECLARE  @ShopPhone nvarchar(50) "
        SQL += " 		              SET @ShopPhone = '{0}'"
        SQL += "                       SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        SQL += "                                                ISNULL(dbo.CATAGORY.DESCRIPT, '') AS Category, "
        SQL += "                       						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, "
        SQL += "                       						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        SQL += "                                                ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        SQL += "                       FROM            dbo.BOT_MPI_Header INNER JOIN"
        SQL += "                                                dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL += "                                                dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL += "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        SQL += "                                                dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        SQL += "                                                dbo.Catagory ON dbo.BOT_MPI_Point.CategoryID = dbo.Catagory.CATAGORY"
        ' Deleted canned items are left out in the join above, so a point whose canned items are
        ' all deleted still comes through.
        SQL += "                       WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'"
        SQL += "                       ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        ' GetShop is called on every call so the current phone is used, and it runs before the
        ' query.
        Return _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(GetShop().Phone), Parameter(MPIHeaderID)))
    End Function


    ''' <summary>
    ''' Sets a deleted flag on the header only. Its groups and points stay in place but drop out of
    ''' GetInspectionTemplates.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        Dim Cmd As New OdbcCommand("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = ?")
        Cmd.Parameters.AddWithValue("@MPIHeaderID", MPIHeaderID)
        _DatabaseConnection.Execute(Cmd)
    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        ' The insert and SELECT scope_identity run as one batch, so Scalar returns the identity
        ' created by this insert. CInt converts that numeric result to the new header ID.
        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "

        Return CInt(_DatabaseConnection.Scalar(String.Format(SQL, Parameter(ReportTitle))))
    End Function

    ''' <summary>
    ''' The RIGHT OUTER JOIN keeps groups that have no points, which yield a row with null point
    ''' columns. ISNULL turns such a Description into an empty string, and that is what lets the
    ''' loop create the group without adding a point.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As System.Collections.Generic.List(Of InspectionGroupItem)
        Dim Returner As New List(Of InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL += "                  FROM            BOT_MPI_Point INNER JOIN"
        SQL += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL += "                                           BOT_MPI_Header INNER JOIN"
        SQL += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        ' A group is created for the first row only if this starting item's MPIGroupID differs
        ' from the first real group ID.
        Dim Group As New InspectionGroupItem
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Parameter(MPIHeaderID)))


        For Each R As DataRow In Data.Rows

            ' Rows arrive sorted by group sequence and group ID, then point sequence, so each
            ' group's rows sit together. A new group item starts whenever MPIGroupID changes. If
            ' the ORDER BY changes so one group's rows are split up, that group is added twice.
            If Group.MPIGroupID <> CDbl(R("MPIGroupID").ToString) Then
                Group = New InspectionGroupItem(CInt(R("MPIGroupID")), CStr(R("GroupName")), CInt(R("GroupSequence")))
                Returner.Add(Group)
            End If

            ' An empty description marks a row for a group with no points. A real point whose
            ' description is empty or null is skipped the same way.
            If R("Description") <> String.Empty Then
                Group.Points.Add(New InspectionPointItem(CInt(R("MPIPointID")), Group.MPIGroupID, CStr(R("Description")), CInt(R("PointSequence"))))
            End If
        Next

        Return Returner
    End Function

    ''' <summary>
    ''' Flags the group as deleted instead of removing it. Both template detail reads filter on this
    ''' flag, while its point links stay stored.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim Cmd As New OdbcCommand(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = ?")
        Cmd.Parameters.AddWithValue("@MPIGroupID", Group.MPIGroupID)
        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' Removes only the link between this group and this point. The point row stays, and the same
    ''' point linked to other groups keeps those links.
    ''' </summary>
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim Cmd As New OdbcCommand("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = ? AND MPIPointID = ?")
        Cmd.Parameters.AddWithValue("@MPIGroupID", Point.MPIGroupID)
        Cmd.Parameters.AddWithValue("@MPIPointID", Point.MPIPointID)
        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' Inserts the group and returns its new identity as a string. This uses the same single-batch
    ''' scope_identity pattern as InsertInspectionTemplate, but with bound parameters in the order
    ''' MPIHeaderID, GroupName, SequenceNo.
    ''' </summary>
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL += " VALUES (?, ?, ?)"
        SQL += " SELECT scope_identity() as MPIGroupID "

        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@MPIHeaderID", Group.MPIHeaderID)
        Cmd.Parameters.AddWithValue("@GroupName", Group.GroupName)
        Cmd.Parameters.AddWithValue("@SequenceNo", Group.Sequence)
        Return CStr(_DatabaseConnection.Scalar(Cmd))
    End Function
#End Region
End Class
