Imports System.Data.Odbc

Partial Public Class ShopManagementTireMaster

#Region "Connection"

    ''' <summary>
    ''' Makes sure the credentials this backend writes with have been found before a write runs.
    ''' </summary>
    Private Sub SetAuthentication()
        If _DatabaseConnectionSettings Is Nothing Then GetDatabaseConnectionSettings()
    End Sub

    ''' <summary>
    ''' The statement that registers this computer's store connection; it prefixes writes to
    ''' TireMaster's own tables, as InsertAppointment does inline.
    ''' </summary>
    Private Function GetStoreConnectionSQL() As String
        Return String.Format(" EXECUTE tmsp_TrackStoreConnections({0}) ", SqlInteger(GetLocationID()))
    End Function

    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostComputerName As String = String.Empty
        Try
            HostComputerName = CStr(_DatabaseConnection.Scalar("SELECT PROPERTY('MachineName')"))
        Catch ex As Exception
            'do nothing
        End Try
        Return HostComputerName
    End Function

#End Region

#Region "Database Checks"

    ''' <summary>
    ''' Creates each add-on table that is missing, then applies the version steps.
    ''' </summary>
    Public Overrides Sub CheckDatabaseTables()
        Dim TableList As List(Of String) = _DatabaseConnection.FillList("SELECT table_name FROM SYS.SYSTABLE WHERE table_type = 'BASE'")
        Dim Tables As New Dictionary(Of String, String) From {
            {"SharedSettings", "[Key] nvarchar(255), [Value] long nvarchar, LocationID int, [timestamp] datetime"},
            {"BOT_Text_Transaction", "LocationID int, PhoneNum nvarchar(255), TextMessage nvarchar(2000), TimeSent datetime, Direction nvarchar(20), CustID int, CustLocationID int, MsgGuid nvarchar(255), CustName nvarchar(255)"},
            {"BOT_Text_Template", "TemplateID int DEFAULT AUTOINCREMENT PRIMARY KEY, TemplateName nvarchar(255), TemplateMessage nvarchar(255), TemplateShow int"},
            {"BOT_Mobile_TeamChat", "TeamChatID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, SentFromUserID int, SentFromUserLocationID int, SentToUserID int, SentToUserLocationID int, MessageText nvarchar(2000), ImageUnique uniqueidentifier, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, IsDeleted bit DEFAULT 0"},
            {"BOT_LSP_BlackOut", "BlackOutID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, BlackOutDate datetime"},
            {"BOT_LSP_AutoPrint", "AutoPrintID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int NOT NULL, PrintType int NOT NULL, VehicleID int, CurrentMiles int, SelectedInterval int, ComputerName nvarchar(50), DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, StickerData nvarchar(2000)"},
            {"BOT_LSP_Selection", "SelectionID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, VehicleID int, VehicleLocationID int, AddOdom int, AddDays int, DatePerformed datetime, OilViscosity nvarchar(50), OilType nvarchar(255)"},
            {"BOT_Report_Coupons", "CouponID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, CategoryID nvarchar(50), CouponTitle nvarchar(255), CouponDescription nvarchar(255), CouponDisclaimer nvarchar(255)"},
            {"BOT_Mobile_VehicleImage", "VehicleImageID int DEFAULT AUTOINCREMENT PRIMARY KEY, VehicleID int, VehicleLocationID int, VehicleImage long nvarchar, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, ImageUnique uniqueidentifier"},
            {"BOT_Mobile_LineItemImage", "LineItemImageID int DEFAULT AUTOINCREMENT PRIMARY KEY, LineItemID nvarchar(100), LocationID int, LineItemImage long nvarchar, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, ImageUnique uniqueidentifier"},
            {"BOT_Mobile_MPIImage", "MPIImageID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIDetailID int, LocationID int, MPIImage long nvarchar, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, ImageUnique uniqueidentifier"},
            {"BOT_Mobile_SignatureImage", "SignatureImageID int DEFAULT AUTOINCREMENT PRIMARY KEY, RepairOrderID int, RepairOrderLocationID int, SignatureImage long nvarchar, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP, ImageUnique uniqueidentifier, LocationID int"},
            {"BOT_Mobile_MPI_Header", "MPIID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPITypeID int, RepairNumber int, RepairOrderId int, RepairOrderLocationID int, LocationId int, CustID int, CustLocationID int, VehicleID int, VehicleLocationID int, Odometer int, GreenTotal int, YellowTotal int, RedTotal int, NoneTotal int, TechnicianID int, TechnicianLocationID int, Technician nvarchar(200), DateTimeStamp datetime, ReportTitle nvarchar(200), InspectionStatus nvarchar(200), StartDateTime datetime, EndDateTime datetime, OrderRevisionID int, OrderTotalBeforeInspection money"},
            {"BOT_Mobile_MPI_Detail", "MPIDetailID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIID int, Category nvarchar(255), GroupName nvarchar(255), MonthInterval int, MileInterval int, Description nvarchar(255), LastMiles int, LastDate datetime, MilesPercent int, DatePercent int, FinalPercent int, RecommendText nvarchar(2000), Note nvarchar(1000), Decision int, CalculatedDecision int, RecommendationID int, MPIPointID int, SequenceNo int"},
            {"BOT_MPI_Header", "MPIHeaderID int DEFAULT AUTOINCREMENT PRIMARY KEY, ReportTitle nvarchar(200) NOT NULL, IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_MPI_Group", "MPIGroupID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIHeaderID int NOT NULL, GroupName nvarchar(255) NOT NULL, SequenceNo int NOT NULL, IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_MPI_GroupPoint", "MPIGroupPointID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIGroupID int NOT NULL, MPIPointID int NOT NULL, SequenceNo int DEFAULT 0"},
            {"BOT_MPI_Point", "MPIPointID int DEFAULT AUTOINCREMENT PRIMARY KEY, Description nvarchar(255) NOT NULL, MonthInterval int DEFAULT 0, MileInterval int DEFAULT 0, CategoryID nvarchar(50), IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_MPI_PointCannedItem", "MPIPointCannedItemID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIPointID int NOT NULL, CannedItemType int NOT NULL, Title nvarchar(200) NOT NULL, Description nvarchar(2000) NOT NULL, IsDefaultYellow bit DEFAULT 0, IsDefaultRed bit DEFAULT 0, IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_MPI_PointCannedJob", "MPIPointCannedJobID int DEFAULT AUTOINCREMENT PRIMARY KEY, MPIPointID int NOT NULL, CannedJobId nvarchar(50) NOT NULL"},
            {"BOT_Kiosk_Upsell_Jobs", "ID int DEFAULT AUTOINCREMENT PRIMARY KEY, Title nvarchar(30) NOT NULL, [Key] nvarchar(30) NOT NULL, Description nvarchar(4000)"},
            {"BOT_Text_Queue", "QueueID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, QueueTypeID int, CustID int, CustLocationID int, CustName nvarchar(255), TextMessage nvarchar(2000), IsSent bit DEFAULT 0, IsDeleted bit DEFAULT 0, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_Text_ReviewDetail", "ReviewDetailID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, SourceID int, RatingValue int, Person nvarchar(255), CustomerID int, ReviewText nvarchar(4000), ReviewDate datetime, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_Text_ReviewSummary", "ReviewSummaryID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, SourceID int, AverageRating decimal(9, 2), TotalRatings int NOT NULL, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_Text_ReviewSummaryLog", "ReviewSummaryLogID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, SourceID int, AverageRating decimal(9, 2), TotalRatings int NOT NULL, DateTimeStamp datetime DEFAULT CURRENT TIMESTAMP"},
            {"BOT_CallerID_Log", "LogID int DEFAULT AUTOINCREMENT PRIMARY KEY, LocationID int, CallDate datetime, CallName nvarchar(150), PhoneNum nvarchar(50), CustID int, CustLocationID int, CallType nvarchar(10), CallDuration int, Rings int, LineNumber int"},
            {"BOT_DbVersion", "VersionNumber int"}}

        SetAuthentication()
        BotTables.CreateMissing(Me, TableList, Tables, "ADD MediaUrl nvarchar(500)")
    End Sub

#End Region

#Region "Search"

    ''' <summary>
    ''' Open orders (WINVOICE) and history (HINVOICE) with the same filters; work in progress is
    ''' open orders only. With no filter at all the list is empty.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim Where As String = String.Empty
        Dim Values As New List(Of Object)
        Dim Id As Integer

        If Integer.TryParse(Parameters.WorkOrderId, Id) Then
            Where &= " AND {0}.INVOICE = ?"
            Values.Add(Id)
        End If
        If Integer.TryParse(Parameters.CustomerId, Id) Then
            Where &= " AND {0}.CUCD = ?"
            Values.Add(Id)
            If IsNumeric(Parameters.Customer.LocationID) Then
                Where &= " AND {0}.CUCD_S = ?"
                Values.Add(SqlInteger(Parameters.Customer.LocationID))
            End If
        End If
        If Integer.TryParse(Parameters.VehicleId, Id) Then
            Where &= " AND {0}.VHNO = ?"
            Values.Add(Id)
            If IsNumeric(Parameters.Vehicle.LocationID) Then
                Where &= " AND {0}.VHNO_S = ?"
                Values.Add(SqlInteger(Parameters.Vehicle.LocationID))
            End If
        End If
        If Parameters.StartDateString() <> String.Empty Then
            Where &= " AND {0}.INVDate >= ?"
            Values.Add(Parameters.StartDate.Date)
        End If
        If Parameters.EndDateString() <> String.Empty Then
            Where &= " AND {0}.INVDate < ?"
            Values.Add(Parameters.EndDate.Date.AddDays(1))
        End If
        If Parameters.SearchText <> String.Empty Then
            Where &= " AND (Customer.Name LIKE ? OR CAST({0}.Invoice AS nvarchar(50)) = ?)"
            Values.Add("%" & Parameters.SearchText & "%")
            Values.Add(Parameters.SearchText)
        End If
        If Where = String.Empty AndAlso Not Parameters.WorkInProgress Then Return New List(Of WorkOrderItem)
        If Not Parameters.UseAllLocations Then
            Where &= " AND {0}.SITENO = ?"
            Values.Add(SqlInteger(If(IsNumeric(Parameters.WorkOrderLocationId), Parameters.WorkOrderLocationId, GetLocationID())))
        End If

        Dim OpenOrders As String = "
            SELECT WINVOICE.Invoice AS OrderID, WINVOICE.SITENO AS OrderLocationID, WINVOICE.Invoice AS OrderNumber, WINVOICE.CUCD AS CustomerID, WINVOICE.CUCD_S AS CustomerLocationID, WINVOICE.VHNO AS VehicleID, WINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,
                ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Repair Order' AS OrderType, WINVOICE.INVDate AS OrderDate,
                COALESCE(INMILES, 0) AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes
            FROM WINVOICE LEFT OUTER JOIN
                CUSTOMER ON WINVOICE.CUCD = CUSTOMER.CUCD AND WINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN
                VEHICLE ON WINVOICE.VHNO = VEHICLE.VHNO AND WINVOICE.VHNO_S = VEHICLE.SITENO
            WHERE Deleted = 0 AND TRIM(KEYMOD) IN ('', 'NA') "
        Dim History As String = "
            SELECT HINVOICE.Invoice AS OrderID, HINVOICE.SITENO AS OrderLocationID, HINVOICE.Invoice AS OrderNumber, HINVOICE.CUCD AS CustomerID, HINVOICE.CUCD_S AS CustomerLocationID, HINVOICE.VHNO AS VehicleID, HINVOICE.VHNO_S AS VehicleLocationID, Customer.Name AS CustomerName,
                ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake, ISNULL(Vehicle.Model, '') AS VehicleModel, 'Invoice' AS OrderType, HINVOICE.INVDate AS OrderDate,
                COALESCE(INMILES, 0) AS OdometerIn, COALESCE(OUTMILES, 0) AS OdometerOut, Comments AS OrderNotes
            FROM HINVOICE LEFT OUTER JOIN
                CUSTOMER ON HINVOICE.CUCD = CUSTOMER.CUCD AND HINVOICE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN
                VEHICLE ON HINVOICE.VHNO = VEHICLE.VHNO AND HINVOICE.VHNO_S = VEHICLE.SITENO
            WHERE TRIM(KEYMOD) IN ('', 'NA') "

        Dim Command As New OdbcCommand(OpenOrders & String.Format(Where, "WINVOICE"))
        For Each Value As Object In Values
            Command.Parameters.AddWithValue("@Value", Value)
        Next
        If Not Parameters.WorkInProgress Then
            Command.CommandText &= " UNION ALL " & History & String.Format(Where, "HINVOICE")
            For Each Value As Object In Values
                Command.Parameters.AddWithValue("@Value", Value)
            Next
        End If
        Command.CommandText &= " ORDER BY OrderDate DESC"

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    ''' <summary>
    ''' Every filled field narrows the search; with none filled the list is empty.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim Vehicles As New List(Of VehicleItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty
        Dim Id As Integer

        If Integer.TryParse(Parameters.CustomerId, Id) Then
            Where &= " AND VEHICLE.CUCD = ?"
            Command.Parameters.AddWithValue("@CUCD", Id)
            If IsNumeric(Parameters.Customer.LocationID) Then
                Where &= " AND VEHICLE.CUCD_S = ?"
                Command.Parameters.AddWithValue("@CUCD_S", SqlInteger(Parameters.Customer.LocationID))
            End If
        End If
        If Integer.TryParse(Parameters.VehicleId, Id) Then
            Where &= " AND VEHICLE.VHNO = ?"
            Command.Parameters.AddWithValue("@VHNO", Id)
            If IsNumeric(Parameters.Vehicle.LocationID) Then
                Where &= " AND VEHICLE.SITENO = ?"
                Command.Parameters.AddWithValue("@SITENO", SqlInteger(Parameters.Vehicle.LocationID))
            End If
        End If
        If Not String.IsNullOrEmpty(Parameters.License) Then
            Where &= " AND VEHICLE.LICNO = ?"
            Command.Parameters.AddWithValue("@LICNO", Parameters.License)
        End If
        If Not String.IsNullOrEmpty(Parameters.VIN) Then
            Where &= " AND VEHICLE.VIN = ?"
            Command.Parameters.AddWithValue("@VIN", Parameters.VIN)
        End If
        If Where = String.Empty Then Return Vehicles

        If Not Parameters.UseAllLocations Then
            Where &= " AND VEHICLE.SITENO = ?"
            Command.Parameters.AddWithValue("@LocationID", SqlInteger(GetLocationID()))
        End If
        Command.CommandText = "
            SELECT VEHICLE.VHNO AS VehicleID, VEHICLE.SITENO, VEHICLE.CUCD, VEHICLE.CUCD_S,
                ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(VEHICLE.MAKE, '') AS VehicleMake, ISNULL(VEHICLE.MODEL, '') AS VehicleModel,
                ISNULL(VEHICLE.VEHICLENO, '') AS UnitNo, ISNULL(VEHICLE.LICNO, '') AS License, ISNULL(VEHICLE.VIN, '') AS Vin
            FROM VEHICLE
            WHERE 1 = 1 " & Where

        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Dim Vehicle As New VehicleItem(CStr(Row("VehicleID")), CStr(Row("SITENO")))
            Vehicle.Year = CStr(Row("VehicleYear"))
            Vehicle.Make = CStr(Row("VehicleMake"))
            Vehicle.Model = CStr(Row("VehicleModel"))
            Vehicle.License = CStr(Row("License"))
            Vehicle.VIN = CStr(Row("Vin"))
            Vehicle.UnitNumber = CStr(Row("UnitNo"))
            If Not IsDBNull(Row("CUCD")) Then Vehicle.Customer = New CustomerItem(CStr(Row("CUCD")), CStr(CheckDbNull(Row("CUCD_S"), String.Empty)))
            Vehicles.Add(Vehicle)
        Next
        Return Vehicles
    End Function

    ''' <summary>
    ''' TireMaster keeps one name per customer, so first name, last name and company are each looked
    ''' for within it; the phone is compared as in GetCustomersFromPhone.
    ''' </summary>
    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Dim Customers As New List(Of CustomerItem)
        Dim Command As New OdbcCommand
        Dim Where As String = String.Empty
        Dim Id As Integer

        If Integer.TryParse(Parameters.CustomerId, Id) Then
            Where &= " AND c.CUCD = ?"
            Command.Parameters.AddWithValue("@CUCD", Id)
        End If
        For Each Name As String In {Parameters.LastName, Parameters.FirstName, Parameters.Company}
            If Not String.IsNullOrEmpty(Name) Then
                Where &= " AND c.NAME LIKE ?"
                Command.Parameters.AddWithValue("@Name", "%" & Name & "%")
            End If
        Next
        If Not String.IsNullOrEmpty(Parameters.Email) Then
            Where &= " AND EXISTS (SELECT 1 FROM CustContact WHERE EFLAG = 1 AND CUCD = c.CUCD AND SITENO = c.SITENO AND CNumber LIKE ?)"
            Command.Parameters.AddWithValue("@Email", Parameters.Email & "%")
        End If
        Dim Phone As String = RemoveNonNumeric(Parameters.PhoneNumber)
        If Phone <> String.Empty Then
            Where &= " AND EXISTS (SELECT 1 FROM CustContact WHERE Active = 1 AND CUCD = c.CUCD AND CUCD_S = c.SITENO AND REPLACE(REPLACE(REPLACE(REPLACE(CNumber, '-', ''), '(', ''), ')', ''), ' ', '') = ?)"
            Command.Parameters.AddWithValue("@Phone", Phone)
        End If
        If Where = String.Empty Then Return Customers

        If Not Parameters.UseAllLocations Then
            Where &= " AND c.SITENO = ?"
            Command.Parameters.AddWithValue("@LocationID", SqlInteger(If(IsNumeric(Parameters.Customer.LocationID), Parameters.Customer.LocationID, GetLocationID())))
        End If
        Command.CommandText = "SELECT c.CUCD, c.SITENO FROM CUSTOMER AS c WHERE c.Active = 1 " & Where & " ORDER BY c.NAME"
        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Dim Customer As CustomerItem = GetCustomer(New CustomerItem(CStr(Row("CUCD")), CStr(Row("SITENO"))))
            If Customer IsNot Nothing Then Customers.Add(Customer)
        Next
        Return Customers
    End Function

    ''' <summary>
    ''' A line item gives its own technicians; a work order gives those of each of its lines.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Dim Employees As New List(Of LineItemEmployeeItem)
        If Parameters.LineItem IsNot Nothing AndAlso IsNumeric(Parameters.LineItem.LineItemID) Then
            Employees.AddRange(GetLineItemEmployees(Parameters.LineItem))
        ElseIf Parameters.WorkOrder IsNot Nothing AndAlso IsNumeric(Parameters.WorkOrder.WorkOrderID) AndAlso IsNumeric(Parameters.WorkOrder.LocationID) Then
            Dim Command As New OdbcCommand("SELECT linenum FROM TRANS WHERE INVOICE = ? AND SITENO = ? ORDER BY linenum")
            Command.Parameters.AddWithValue("@INVOICE", SqlInteger(Parameters.WorkOrder.WorkOrderID))
            Command.Parameters.AddWithValue("@SITENO", SqlInteger(Parameters.WorkOrder.LocationID))
            For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
                Employees.AddRange(GetLineItemEmployees(New LineItemItem With {.LineItemID = CStr(Row("linenum")), .WorkOrder = Parameters.WorkOrder}))
            Next
        End If
        Return Employees
    End Function

#End Region

#Region "Appointments"

    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim Appointments As New List(Of AppointmentItem)
        For Each Row As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem
            Appointment.AppointmentID = CStr(Row("AppointmentID"))
            Appointment.AppointmentDate = CDate(Row("AppointmentDate"))
            If Not IsDBNull(Row("AppointmentEndDate")) Then Appointment.Hours = CDec((CDate(Row("AppointmentEndDate")) - Appointment.AppointmentDate).TotalHours)
            Appointment.Note = CStr(CheckDbNull(Row("Note"), String.Empty))
            If Not IsDBNull(Row("CustomerID")) Then
                Appointment.Customer = New CustomerItem(CStr(Row("CustomerID")), CStr(Row("CustomerLocationID")))
                Appointment.Customer.FullName = CStr(CheckDbNull(Row("CustomerName"), String.Empty))
            End If
            If Not IsDBNull(Row("VehicleID")) Then
                Appointment.Vehicle = New VehicleItem(CStr(Row("VehicleID")), CStr(Row("VehicleLocationID")))
                Appointment.Vehicle.Year = CStr(Row("VehicleYear"))
                Appointment.Vehicle.Make = CStr(Row("VehicleMake"))
                Appointment.Vehicle.Model = CStr(Row("VehicleModel"))
            End If
            Appointments.Add(Appointment)
        Next
        Return Appointments
    End Function

    Private Function FindAppointments(Where As String, ParamArray Values() As Object) As List(Of AppointmentItem)
        Dim Command As New OdbcCommand("
            SELECT SCHEDULE.SCHEDULEID AS AppointmentID, SCHEDULE.SCHEDDATE AS AppointmentDate, SCHEDULE.SCHEDENDDATE AS AppointmentEndDate, SCHEDULE.NOTES AS Note,
                SCHEDULE.CUCD AS CustomerID, SCHEDULE.CUCD_S AS CustomerLocationID, CUSTOMER.NAME AS CustomerName,
                SCHEDULE.VHNO AS VehicleID, SCHEDULE.VHNO_S AS VehicleLocationID,
                ISNULL(VEHICLE.YEAR, '') AS VehicleYear, ISNULL(VEHICLE.MAKE, '') AS VehicleMake, ISNULL(VEHICLE.MODEL, '') AS VehicleModel
            FROM SCHEDULE LEFT OUTER JOIN
                CUSTOMER ON SCHEDULE.CUCD = CUSTOMER.CUCD AND SCHEDULE.CUCD_S = CUSTOMER.SITENO LEFT OUTER JOIN
                VEHICLE ON SCHEDULE.VHNO = VEHICLE.VHNO AND SCHEDULE.VHNO_S = VEHICLE.SITENO
            WHERE SCHEDULE.SITENO = ? AND SCHEDULE.SCHEDDATE IS NOT NULL " & Where & "
            ORDER BY SCHEDULE.SCHEDDATE")
        Command.Parameters.AddWithValue("@LocationID", SqlInteger(GetLocationID()))
        For Each Value As Object In Values
            Command.Parameters.AddWithValue("@Value", Value)
        Next
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(Command))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New Date(1970, 1, 1))
    End Function

    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        If Not IsNumeric(Customer.CustomerID) OrElse Not IsNumeric(Customer.LocationID) Then Return New List(Of AppointmentItem)
        Return FindAppointments(" AND SCHEDULE.CUCD = ? AND SCHEDULE.CUCD_S = ? AND SCHEDULE.SCHEDDATE >= ?", SqlInteger(Customer.CustomerID), SqlInteger(Customer.LocationID), StartDate.Date)
    End Function

    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Return FindAppointments(" AND SCHEDULE.SCHEDDATE >= ? AND SCHEDULE.SCHEDDATE < ?", StartDate.Date, EndDate.Date.AddDays(1))
    End Function

    Public Overrides Function GetAppointmentsCountByDate(StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))
        Dim Counts As New List(Of KeyValuePair(Of Date, Integer))
        Dim Command As New OdbcCommand("
            SELECT CAST(SCHEDDATE AS DATE) AS AppointmentDate, COUNT(*) AS AppointmentCount
            FROM SCHEDULE
            WHERE SITENO = ? AND SCHEDDATE >= ?
            GROUP BY CAST(SCHEDDATE AS DATE)
            ORDER BY AppointmentDate")
        Command.Parameters.AddWithValue("@LocationID", SqlInteger(GetLocationID()))
        Command.Parameters.AddWithValue("@StartDate", StartDate.Date)
        For Each Row As DataRow In _DatabaseConnection.FillDataTable(Command).Rows
            Counts.Add(New KeyValuePair(Of Date, Integer)(CDate(Row("AppointmentDate")), CInt(Row("AppointmentCount"))))
        Next
        Return Counts
    End Function

#End Region

#Region "Deletes"

    Public Overrides Sub DeleteTextMessageTemplate(TemplateID As String)
        SetAuthentication()
        Dim Command As New OdbcCommand("DELETE FROM BOT_Text_Template WHERE TemplateID = ?")
        Command.Parameters.AddWithValue("@TemplateID", SqlInteger(TemplateID))
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        SetAuthentication()
        Dim Command As New OdbcCommand("DELETE FROM BOT_LSP_BlackOut WHERE LocationID = ? AND BlackOutDate >= ? AND BlackOutDate < ?")
        Command.Parameters.AddWithValue("@LocationID", SqlInteger(GetLocationID()))
        Command.Parameters.AddWithValue("@From", BlackOutDate.Date)
        Command.Parameters.AddWithValue("@To", BlackOutDate.Date.AddDays(1))
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Removes the service reminder InsertRecommendation wrote for the vehicle.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        If Recommendation.Vehicle Is Nothing OrElse Not IsNumeric(Recommendation.RecommendationID) Then Exit Sub
        SetAuthentication()
        Dim Command As New OdbcCommand("DELETE FROM VEHSVC WHERE ID = ? AND VHNO = ? AND VHNO_S = ?")
        Command.Parameters.AddWithValue("@ID", SqlInteger(Recommendation.RecommendationID))
        Command.Parameters.AddWithValue("@VHNO", Recommendation.Vehicle.VehicleID)
        Command.Parameters.AddWithValue("@VHNO_S", Recommendation.Vehicle.LocationID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' The checklist whose service items InsertRecommendation adds to a vehicle; Nothing when
    ''' TireMaster has none.
    ''' </summary>
    Private Function CheckRecommendationData() As String
        Dim ChecklistID As Object = _DatabaseConnection.Scalar("SELECT TOP 1 CHECKLISTID FROM SVCCHECKLISTTEMPLATE ORDER BY CHECKLISTID")
        If ChecklistID Is Nothing OrElse IsDBNull(ChecklistID) Then Return Nothing
        Return CStr(ChecklistID)
    End Function

#End Region

#Region "Advanced Scheduling"

    ''' <summary>
    ''' TireMaster has no advanced scheduling (its feature set says so and InsertAdvancedSchedule
    ''' stores nothing), so there is nothing to list or delete.
    ''' </summary>
    Public Overrides Function GetAdvancedSchedules() As List(Of AdvancedScheduleItem)
        Return New List(Of AdvancedScheduleItem)
    End Function

    Public Overrides Sub DeleteAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)

    End Sub

#End Region

End Class
