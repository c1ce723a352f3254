' Writes caller-ID phone call records and builds read-only customer summaries from the shop
' database through _DatabaseConnection. The insert and update methods work on BOT_CallerID_Log
' with positional ODBC parameters. The update finds rows by call date, line number and phone
' number, so those three values must still match what was inserted. The stats and timeline methods
' put the customer ID, parsed as an integer, into a T-SQL batch, run it with FillDataTable, and
' map the rows into result objects using fallbacks for DBNull. Calls that InsertPhoneCall logs
' with a customer ID later appear in GetCustomerTimeLine as type 13 events.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Web
Imports System.Windows.Forms


Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Returns the same object it was given, with no generated key read back. ODBC binds the ?
    ''' markers by position and ignores the parameter names, so the AddWithValue calls must stay in
    ''' the same order as the column list.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim sSQL As String = String.Empty
        sSQL &= " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        sSQL &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"
        Dim dbCmd As New OdbcCommand(sSQL)
        dbCmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        dbCmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        dbCmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' The customer ID is written only when a customer is attached and its ID is non-empty;
        ' otherwise NULL is stored, and GetCustomerTimeLine then never shows this call because it
        ' filters on CustID.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            dbCmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            dbCmd.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        ' The direction value goes into CallType, and GetCustomerTimeLine appends that text to
        ' 'Phone Call ' to build the event title.
        dbCmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        dbCmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        dbCmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        dbCmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(dbCmd)
        Return PhoneCall
    End Function


    ''' <summary>
    ''' Rows are matched on CallDate, LineNumber and PhoneNum rather than on a key. Every row
    ''' sharing that triple is updated, and changing any of the three on the item before calling
    ''' means the original row is not touched.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim sSQL As String = String.Empty
        sSQL &= " UPDATE BOT_CallerID_Log "
        sSQL &= " SET CallDuration = ?, "
        sSQL &= "        CallName = ?,  "
        sSQL &= "        Rings = ?  "
        ' The CustID assignment is added only when IsCustomerUpdate is true and a non-empty ID
        ' exists; otherwise the stored customer ID is left as it was, never cleared.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            sSQL &= ", CustID = ? "
        End If
        sSQL &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"
        Dim dbCmd As New OdbcCommand(sSQL)
        dbCmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        dbCmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        dbCmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' This repeats the condition from the SQL build so the number of placeholders and
        ' parameters stays in step; if they diverged, every later positional value would shift,
        ' for example CallDate would bind to the CustID slot.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            dbCmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        dbCmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        dbCmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        dbCmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(dbCmd)

    End Sub


    ''' <summary>
    ''' Gets the Customer Quick History table for the specified customer.
    ''' </summary>
    ''' <param name="Customer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        ' Returned with default values when no usable customer ID is given or the query does not
        ' return exactly one row.
        Dim oResults As New CustomerExtendedStatsItem
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' The batch cross-joins three subqueries that each yield one row, so it returns one
            ' row. t1 is the RemBalance of the highest-ID disbursement that is not voided or
            ' deleted, or 0 if there is none. t2 aggregates the customer's invoice headers. t3 is
            ' the earliest appointment after the server's current time. With no invoices, COUNT
            ' gives 0 while MIN, MAX, SUM and AVG give NULL.
            Dim sSQL As String = "

                          DECLARE @CustID int
                          SET @CustID = {0}
                          SELECT * 
                          FROM
                          	(			 
                               SELECT COALESCE((
								   SELECT TOP 1 RemBalance AS BalanceDue
								   FROM Disbursements
								   WHERE CusID = @CustID AND IsVoided = 0  AND IsDeleted = 0
								   ORDER BY ID DESC), 0) AS BalanceDue
                          	) t1,
                          	(
                          		SELECT MIN(dbo.MaxxTraxxToSQLDateTime(CreateDate, 0)) AS FirstVisited, 
                          			MAX(dbo.MaxxTraxxToSQLDateTime(CreateDate, 0)) AS LastVisited, 
                          			SUM(GrandTotal) AS TotalSpent, 
                          			AVG(GrandTotal) AS AverageSpent, 
                          			COUNT(ID) AS TotalVisits
                          		FROM InvoiceHeader
                          		WHERE InvoiceHeader.CuID = @CustID
                          	) t2,
                              (
                          		SELECT MIN(dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime)) AS NextAppointment
                                       	FROM Schedule
                                       	WHERE Schedule.CuID = @CustID AND dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime) > getdate()  
                              ) t3


                "
            ' Parsing to Integer means only a number reaches the SQL text. A non-numeric
            ' CustomerID throws a FormatException here instead of returning empty stats.
            sSQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, sSQL, Integer.Parse(Customer.CustomerID, System.Globalization.CultureInfo.InvariantCulture))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
            ' Guards against an empty result before indexing row 0.
            If dt.Rows.Count = 1 Then
                Dim oRow As DataRow = dt.Rows(0)
                ' The second argument to CheckDbNull is the fallback for each column; the numeric
                ' fields get 0, which matters for SUM and AVG when the customer has no invoices.
                oResults.PastDueBalance = Utilities.CheckDbNull(oRow("BalanceDue"), 0)
                oResults.TotalVisits = Utilities.CheckDbNull(oRow("TotalVisits"), 0)
                oResults.TotalSpent = Utilities.CheckDbNull(oRow("TotalSpent"), 0)
                oResults.AverageSpent = Utilities.CheckDbNull(oRow("AverageSpent"), 0)
                ' The date fields get Nothing as their fallback, which covers a customer with no
                ' invoices or no future appointment.
                oResults.LastVisit = Utilities.CheckDbNull(oRow("LastVisited"), Nothing)
                oResults.FirstVisit = Utilities.CheckDbNull(oRow("FirstVisited"), Nothing)
                oResults.NextAppointment = Utilities.CheckDbNull(oRow("NextAppointment"), Nothing)
            End If
        End If
        Return oResults
    End Function

    ''' <summary>
    ''' Returns data suitable for the Customer Timeline form.
    ''' </summary>
    ''' <param name="Customer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)

        ' Stays empty when the customer or its ID is missing.
        Dim oResults As New List(Of TimeLineItem)

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim sSQL As String = String.Empty
            ' {0} is filled in by String.Format further down, and the batch contains no other
            ' braces that Format would reject. The fragments are joined without line breaks, so
            ' each one starts with spaces to keep SQL tokens apart.
            sSQL &= "              DECLARE @CustomerID int"
            sSQL &= "              SET @CustomerID = {0}"
            ' Each INSERT below copies one source into this table variable. TypeID marks the
            ' source (1 to 10, and 13), and the final SELECT reads from here.
            sSQL &= "              DECLARE @EventTimeLine table ("
            sSQL &= "              	TypeID int,"
            sSQL &= "              	ItemID int,"
            sSQL &= "              	VehicleID int,"
            sSQL &= "              	DateTimeStamp datetime,"
            sSQL &= "              	Title nvarchar(255),"
            sSQL &= "              	[Description]  nvarchar(4000),"
            sSQL &= "              	Technician nvarchar(255),"
            sSQL &= "              	Dollars money,"
            sSQL &= "              	ImageGuid nvarchar(200)"
            sSQL &= "              )"
            'Get inspection information
            'Inspection Header Created
            sSQL &= "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' Every inspection header gets a "Created" event, whether or not it has been
            ' started.
            sSQL &= "              SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            ' Every inspection header for the customer produces this event; the Description column
            ' carries ReportTitle.
            sSQL &= "              FROM BOT_Mobile_MPI_Header"
            sSQL &= "              WHERE CustID = @CustomerID"
            'Inspection Started
            sSQL &= "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL &= "              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            sSQL &= "              FROM BOT_Mobile_MPI_Header"
            ' A Started event exists only once StartDateTime is set; Dollars carries the order
            ' total from before the inspection.
            sSQL &= "              WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"
            'Inspection completed
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' This links through RepairOrderId and filters on the invoice's customer rather than
            ' the header's CustID. An inspection with no matching invoice therefore has Created
            ' and Started events but no Completed event. Dollars is the invoice grand total.
            sSQL &= "              SELECT 3, MPIID, BOT_Mobile_MPI_Header.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  InvoiceHeader.GrandTotal"
            sSQL &= "              FROM BOT_Mobile_MPI_Header INNER JOIN"
            sSQL &= "              		InvoiceHeader ON BOT_Mobile_MPI_Header.RepairOrderId = InvoiceHeader.ID"
            sSQL &= "              WHERE InvoiceHeader.CuID = @CustomerID AND EndDateTime IS NOT NULL"
            'Text meassages
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' DISTINCT collapses identical rows. A Direction of 'IN' is titled as received and any
            ' other value as sent. With ItemID and VehicleID NULL, messages are tied to no
            ' vehicle.
            sSQL &= "              SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            sSQL &= "              FROM BOT_Text_Transaction"
            sSQL &= "              WHERE CustID = @CustomerID  "
            'Vehicle images
            sSQL &= "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            ' The customer is found through vehicle ownership; ImageUnique becomes ImageGuid so
            ' the caller can locate the picture.
            sSQL &= "              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, BOT_Mobile_VehicleImage.VehicleID, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            sSQL &= "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            sSQL &= "              		Vehicles ON BOT_Mobile_VehicleImage.VehicleID = Vehicles.ID"
            sSQL &= "              WHERE Vehicles.CuID = @CustomerID "
            'Inspection Captured images
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            ' Inspection images are reached through detail to header, and the detail line's
            ' description labels the picture.
            sSQL &= "              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            sSQL &= "              FROM BOT_Mobile_MPIImage INNER JOIN"
            sSQL &= "              		BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            sSQL &= "              		BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            sSQL &= "              WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "
            'Appointments
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' All appointments are included, past and future, using the combined date and time.
            sSQL &= "              SELECT 7, Schedule.ID, Schedule.VehID, dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime), 'Appointment Scheduled', Schedule.Notes, '', NULL"
            sSQL &= "              FROM Schedule "
            sSQL &= "              WHERE Schedule.CuID = @CustomerID"
            'Created Work Order
            sSQL &= "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' Created uses CreateDate/CreateTime, while Posted below uses InvoiceDate/InvoiceTime
            ' and treats only InvoiceDate > 0 as posted.
            sSQL &= "              SELECT 8, InvoiceHeader.ID, InvoiceHeader.VehID, dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.CreateDate, InvoiceHeader.CreateTime), 'Work Order Created', '', '', NULL"
            sSQL &= "              FROM InvoiceHeader "
            sSQL &= "              WHERE InvoiceHeader.CuID = @CustomerID   "
            'Posted Work Order
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            sSQL &= "              SELECT 9, InvoiceHeader.ID, InvoiceHeader.VehID, dbo.MaxxTraxxToSQLDateTime(InvoiceHeader.InvoiceDate, InvoiceHeader.InvoiceTime), 'Work Order Posted', '', '', InvoiceHeader.GrandTotal"
            sSQL &= "              FROM InvoiceHeader "
            sSQL &= "              WHERE InvoiceHeader.CuID = @CustomerID  AND InvoiceHeader.InvoiceDate > 0"
            'Recommendations
            sSQL &= "              INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' COALESCE picks the timestamp in this order: due date, then creation date, then
            ' recommendation date. Only rows with IsRecommend = 1 and ItemID = 0 qualify.
            sSQL &= " 			 SELECT 10, JobSolds.ID, Vehicles.ID, COALESCE(dbo.MaxxTraxxToSQLDateTime(JobSolds.RecDueDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.CreateDate , 0), dbo.MaxxTraxxToSQLDateTime(JobSolds.DateRecommended , 0)), "
            sSQL &= " 							'Recommendation Created', JobSolds.Description, '', NULL"
            sSQL &= "                   FROM           JobSolds INNER JOIN"
            sSQL &= "                                  Vehicles ON JobSolds.VehID = Vehicles.ID INNER JOIN"
            sSQL &= "                                  Customers ON Vehicles.CuID = Customers.ID"
            sSQL &= "                   WHERE			JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "
            sSQL &= "                   				AND Customers.ID  = @CustomerID"

            'Phone Call
            sSQL &= " 			 INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            ' DISTINCT drops duplicate log rows with the same date and type; the title is built
            ' from the stored CallType.
            sSQL &= "              SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            sSQL &= "              FROM BOT_CallerID_Log"
            sSQL &= "              WHERE BOT_CallerID_Log.CustID = @CustomerID"
            'Get the results
            sSQL &= "              SELECT t.*, Vehicles.Year AS VehicleYear,  Vehicles.Make AS VehicleMake,  Vehicles.Model  AS VehicleModel"
            sSQL &= "              FROM @EventTimeLine t LEFT OUTER JOIN"
            sSQL &= "              		Vehicles ON t.VehicleID = Vehicles.ID"
            sSQL &= "              ORDER BY DateTimeStamp DESC"


            ' Parsing to Integer means only a number reaches the SQL text; a non-numeric ID throws
            ' FormatException here, outside the per-row Try.
            sSQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, sSQL, Integer.Parse(Customer.CustomerID, System.Globalization.CultureInfo.InvariantCulture))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sSQL)
            'now load the time line collection
            For Each oRow As DataRow In dt.Rows
                ' Any failure while mapping a row, such as a value that will not convert, drops
                ' only that row and the rest still load.
                Try
                    Dim oItem As New TimeLineItem
                    ' The integer comes from the TypeID literals written in the batch above.
                    oItem.TypeID = CType(CInt(oRow("TypeID")), TimeLineItem.TimeLineType)
                    ' ItemID is NULL for text messages and phone calls, so those get an empty
                    ' string.
                    oItem.ItemID = Utilities.CheckDbNull(oRow("ItemID"), String.Empty)
                    oItem.DateTimeStamp = oRow("DateTimeStamp")
                    oItem.Title = oRow("Title")
                    oItem.Description = Utilities.CheckDbNull(oRow("Description"), String.Empty)
                    oItem.Dollars = Utilities.CheckDbNull(oRow("Dollars"), Nothing)

                    ' Only the two image sources (types 5 and 6) fill ImageGuid; for all other
                    ' rows it stays NULL.
                    If Not IsDBNull(oRow("ImageGuid")) Then
                        oItem.ImageGuid = oRow("ImageGuid").ToString
                    End If

                    ' Vehicle details are set only when the event names a vehicle; Year, Make and
                    ' Model can still be NULL if the LEFT join found no Vehicles row.
                    If Not IsDBNull(oRow("VehicleID")) Then
                        oItem.Vehicle.VehicleID = oRow("VehicleID")
                        oItem.Vehicle.Year = Utilities.CheckDbNull(oRow("VehicleYear"), String.Empty)
                        oItem.Vehicle.Make = Utilities.CheckDbNull(oRow("VehicleMake"), String.Empty)
                        oItem.Vehicle.Model = Utilities.CheckDbNull(oRow("VehicleModel"), String.Empty)
                    End If
                    ' This is an empty string for most sources and the header's technician for the
                    ' inspection events (types 1 to 3).
                    oItem.Technician.Name = Utilities.CheckDbNull(oRow("Technician"), Nothing)
                    oResults.Add(oItem)
                Catch ex As Exception

                End Try
            Next
        End If

        ' Contains every mapped event, newest first, or is empty.
        Return oResults

    End Function


End Class
