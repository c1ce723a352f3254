' Reads and writes caller-ID log rows, lists a customer's vehicles, totals a customer's spending
' and visits, and builds a merged event timeline, all through the inherited _DatabaseConnection.
' Each method builds SQL text, runs it with FillDataTable or Execute, and maps the returned rows
' onto item objects. Read queries put CustomerID straight into the SQL text, and the customer
' filters only do that after an IsNumeric check. Writes use positional ODBC "?" placeholders, so
' parameters must be added in placeholder order. UpdatePhoneCall finds rows by CallDate,
' LineNumber and PhoneNum, so those values must match what InsertPhoneCall stored.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports EvdaTo.Utilities

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

#Region "PhoneCallerId"

    ''' <summary>
    ''' Returns the newest calls first. A MaxCount of zero or less becomes 99999, which acts as "no
    ''' limit" for the Firebird FIRST clause. The date and customer filters are optional and add to
    ''' the always-true "1 = 1" base condition.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999
        Dim Output As New List(Of PhoneCallItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT  FIRST {0} DISTINCT CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        SQL &= " FROM BOT_CallerID_Log"
        SQL &= " WHERE 1 = 1 "
        ' Formatting happens here, before the date and customer conditions are appended, so {0} is
        ' only the row limit.
        SQL = String.Format(SQL, MaxCount)
        ' The date filter is used only when both dates are set. A Date compared to Nothing is its
        ' default value, so one missing date turns the whole range off.
        If StartDate <> Nothing AndAlso EndDate <> Nothing Then
            ' The end bound is midnight after EndDate with a strict "<", which includes the whole
            ' end day. For example, a range from the 5th to the 7th becomes CallDate >= the 5th at
            ' 0:00 and < the 8th at 0:00.
            SQL &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' A non-numeric ID returns an empty list without querying, because the ID is written
            ' directly into the SQL text.
            If Not IsNumeric(Customer.CustomerID) Then Return Output
            SQL &= String.Format(" AND CustID = {0} ", Customer.CustomerID)
        End If
        SQL &= " ORDER BY CallDate DESC"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Dim Phone As New PhoneCallItem
            Phone.CallDate = Row("CallDate")
            Phone.CallName = CStr(Row("CallName"))
            Phone.PhoneNum = CStr(Row("PhoneNum"))
            ' A CustID of 0 leaves Phone.Customer unset, so such calls read back as having no
            ' customer.
            If Row.TryGetValue("CustID", 0) <> 0 Then Phone.Customer = New CustomerItem(CStr(Row("CustID")))
            ' The stored CallType text is turned back into a direction by SetDirection.
            ' InsertPhoneCall writes it with GetDirection.
            Phone.SetDirection(Row.TryGetValue("CallType", String.Empty))
            Phone.CallDuration = Row.TryGetValue("CallDuration", 0)
            Phone.Rings = Row.TryGetValue("Rings", 0)
            Phone.LineNumber = Row.TryGetValue("LineNumber", 0)
            Output.Add(Phone)
        Next
        Return Output
    End Function

    ''' <summary>
    ''' LogID comes from the BOT_CallerID_Log_GEN generator, which is incremented by one on each
    ''' insert. The "@" names are only labels, because ODBC binds by position and the order must
    ''' follow the column list. The same object is returned, and the generated LogID is not read
    ''' back into it.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_CallerID_Log (LogID, CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        SQL &= " VALUES(GEN_ID(BOT_CallerID_Log_GEN, 1), ?, ?, ?, ?, ?, ?, ?, ?)"
        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty CustomerID stores NULL in CustID.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            Command.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        Command.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(Command)
        Return PhoneCall
    End Function

    ''' <summary>
    ''' Always updates CallDuration, CallName and Rings. CustID is changed only when
    ''' IsCustomerUpdate is true and the call has a non-empty CustomerID, so an update never clears
    ''' an existing CustID. Every row matching the CallDate, LineNumber and PhoneNum key is updated.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_CallerID_Log "
        SQL &= " SET CallDuration = ?, "
        SQL &= "        CallName = ?,  "
        SQL &= "        Rings = ?  "
        ' This condition must stay identical to the one used when adding parameters below. If they
        ' differ, the placeholder count no longer matches the parameter count.
        If IsCustomerUpdate Then
            If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
                SQL &= ", CustID = ? "
            End If
        End If

        SQL &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' This mirrors the check that added ", CustID = ?" so the fourth parameter exists only
        ' when its placeholder does.
        If IsCustomerUpdate Then
            If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
                Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
            End If
        End If
        ' The key parameters come last because their placeholders are in the WHERE clause, after
        ' all SET placeholders.
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

        _DatabaseConnection.Execute(Command)
    End Sub

#End Region

#Region "Vehicles"

    ''' <summary>
    ''' Returns an empty list for a non-numeric CustomerID. Customer itself must not be Nothing,
    ''' since it is dereferenced without a check.
    ''' </summary>
    Public Overrides Function GetVehicles(Customer As CustomerItem) As List(Of VehicleItem)
        Dim Output As New List(Of VehicleItem)
        If IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL &= " SELECT "
            SQL &= " 	VEH.VEHID AS VehicleID, "
            SQL &= " 	VEH.MODELYEAR AS VehicleYear, "
            ' For VEHID 0 the make is taken from the VEHICLE column instead of MAKE. The same rule
            ' is repeated in every timeline branch.
            SQL &= " 	CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
            SQL &= " 	coalesce(VEH.MODEL,'') AS VehicleModel, "
            SQL &= " 	coalesce(VEH.VIN,'') AS VIN, "
            SQL &= " 	coalesce(VEH.LICENSENUM,'') AS License, "
            SQL &= " 	coalesce(VEH.FLEETVEHNUM,'') AS UnitNo,"
            ' ImageUnique is cast to varchar so COALESCE can return '' for vehicles without an
            ' image. Because of the LEFT JOIN, a vehicle with several image rows is returned once
            ' per image.
            SQL &= " 	coalesce(CAST(BOT_Mobile_VehicleImage.ImageUnique AS varchar(50)),'') AS VehicleImage"
            SQL &= " FROM VEH  LEFT OUTER JOIN"
            SQL &= " 		BOT_Mobile_VehicleImage ON VEH.VEHID = BOT_Mobile_VehicleImage.VehicleID"
            SQL &= " WHERE VEH.CUSTID =  {0}"
            SQL = String.Format(SQL, Customer.CustomerID)
            Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
            If Table.Rows.Count > 0 Then
                For Each Row As DataRow In Table.Rows
                    Dim Vehicle As New VehicleItem
                    Vehicle.VehicleID = Row("VehicleID")
                    ' Year is the only column not coalesced in SQL, so a NULL model year leaves
                    ' Vehicle.Year unset. The other CStr calls always receive text.
                    If Not IsDBNull(Row.Item("VehicleYear")) Then Vehicle.Year = CStr(Row.Item("VehicleYear"))
                    Vehicle.Make = CStr(Row.Item("VehicleMake"))
                    Vehicle.Model = CStr(Row.Item("VehicleModel"))
                    Vehicle.License = CStr(Row.Item("License"))
                    Vehicle.VIN = CStr(Row.Item("Vin"))
                    Vehicle.UnitNumber = CStr(Row.Item("UnitNo"))
                    Vehicle.ImageUnique = CStr(Row.Item("VehicleImage"))
                    Output.Add(Vehicle)
                Next
            End If
        End If
        Return Output
    End Function

#End Region

#Region "Customer Extended Stats"

    ''' <summary>
    ''' Returns a default CustomerExtendedStatsItem when Customer is Nothing or its ID is not
    ''' numeric.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Output As New CustomerExtendedStatsItem
        If Customer IsNot Nothing AndAlso IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            ' The three derived tables each use aggregates without GROUP BY, so each returns
            ' exactly one row. Their comma join therefore also yields one row, even for a customer
            ' with no data.
            SQL &= "     SELECT * FROM "
            SQL &= "     ("
            ' The balance is the sum of every ACCTTRX amount for the customer, with no date or
            ' status filter.
            SQL &= "         SELECT SUM(TRXAMT)  AS BalanceDue"
            SQL &= "         FROM ACCTTRX "
            SQL &= "         WHERE CustID = {0}"
            SQL &= "     ) t1,"
            SQL &= "     ("
            ' Visit statistics count only repair orders whose ROSTATUS is 'Invoice'.
            SQL &= "         SELECT MIN(CREATEDATE) AS FirstVisited, "
            SQL &= "             MAX(CREATEDATE) AS LastVisited, "
            SQL &= "             SUM(Total) AS TotalSpent, "
            SQL &= "             AVG(Total) AS AverageSpent, "
            SQL &= "             COUNT(ROID) AS TotalVisits"
            SQL &= "         FROM ROH"
            SQL &= "         WHERE CUSTID = {0}"
            SQL &= "             AND ROSTATUS = 'Invoice'"
            SQL &= "     ) t2,"
            SQL &= "     ("
            ' The next appointment is the earliest future SCHEDDATE on an order that is neither
            ' canceled nor invoiced.
            SQL &= "         SELECT MIN(SCHEDDATE) AS NextAppointment "
            SQL &= "         FROM ROH"
            SQL &= "         WHERE  ROH.SCHEDDATE > CURRENT_TIMESTAMP AND "
            SQL &= "                 ROH.ROSTATUS <> 'Canceled' AND "
            SQL &= "                 ROH.ROSTATUS <> 'Invoice' AND "
            SQL &= "                 CUSTID = {0}  "
            SQL &= "     ) t3"
            SQL = String.Format(SQL, Customer.CustomerID)
            Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
            ' With no matching rows, SUM, AVG, MIN and MAX return NULL, while COUNT returns 0.
            ' Each NULL falls back to 0 or Nothing through CheckDbNull.
            If Table.Rows.Count = 1 Then
                Dim Row As DataRow = Table.Rows(0)
                Output.PastDueBalance = Utilities.CheckDbNull(Row("BalanceDue"), 0)
                Output.TotalVisits = Utilities.CheckDbNull(Row("TotalVisits"), 0)
                Output.TotalSpent = Utilities.CheckDbNull(Row("TotalSpent"), 0)
                Output.AverageSpent = Utilities.CheckDbNull(Row("AverageSpent"), 0)
                Output.LastVisit = Utilities.CheckDbNull(Row("LastVisited"), Nothing)
                Output.FirstVisit = Utilities.CheckDbNull(Row("FirstVisited"), Nothing)
                Output.NextAppointment = Utilities.CheckDbNull(Row("NextAppointment"), Nothing)
            End If
        End If
        Return Output
    End Function

#End Region

#Region "Customer Timeline"

    ''' <summary>
    ''' Merges customer events from several tables into one list with UNION ALL. Every branch must
    ''' return the same thirteen columns in the same order. The numeric TypeID in the first column
    ''' selects the TimeLineType. There is no ORDER BY, so callers get rows in database order.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim Output As New List(Of TimeLineItem)
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty AndAlso IsNumeric(Customer.CustomerID) Then
            Dim SQL As String = String.Empty
            SQL &= "             SELECT 1 AS TypeID, MPIID AS ItemID, VehicleID AS VehicleID, DateTimeStamp, 'Inspection Created' AS Title, ReportTitle AS Description, Technician, NULL AS Dollars, NULL AS ImageGuid"
            SQL &= " 			, COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
            SQL &= " 					VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID				"
            ' Type 1 reports and is filtered on DateTimeStamp, unlike type 2. A created entry
            ' therefore appears even before the inspection has started.
            SQL &= "              WHERE CustID = {0} AND BOT_Mobile_MPI_Header.DateTimeStamp IS NOT NULL"
            SQL &= "              UNION ALL"
            ' Type 2 uses StartDateTime as its timestamp, and its Dollars value is the order total
            ' before the inspection.
            SQL &= "              SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection, NULL"
            SQL &= " 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
            SQL &= " 					VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID	"
            SQL &= "              WHERE CustID = {0} AND StartDateTime IS NOT NULL"
            SQL &= " 			UNION ALL"
            ' The INNER JOIN to ROH leaves out completed inspections without a matching repair
            ' order. Dollars here is the current ROH.TOTAL.
            SQL &= "              SELECT 3, MPIID, BOT_Mobile_MPI_Header.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  ROH.TOTAL, NULL"
            SQL &= " 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM BOT_Mobile_MPI_Header INNER JOIN"
            SQL &= "                            ROH ON BOT_Mobile_MPI_Header.RepairOrderId = ROH.ROID LEFT OUTER JOIN"
            SQL &= " 						   VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID	"
            SQL &= "              WHERE BOT_Mobile_MPI_Header.CustID = {0} AND EndDateTime IS NOT NULL"
            SQL &= " 			UNION ALL"
            ' Text messages have no item or vehicle, so the last six columns are padded with NULL.
            ' DISTINCT drops identical message rows, and Direction 'IN' gives the received title
            ' while any other value gives sent.
            SQL &= " 			 SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' || CASE  Direction WHEN 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL, NULL, NULL, NULL, NULL, NULL"
            SQL &= "              FROM BOT_Text_Transaction"
            SQL &= "              WHERE CustID = {0}"
            SQL &= " 			UNION ALL	 "
            ' Vehicle images are found through VEH.CUSTID rather than a customer column on the
            ' image table, so they follow the vehicle's current CUSTID.
            SQL &= "              SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, BOT_Mobile_VehicleImage.VehicleID, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            SQL &= " 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            SQL &= "                            VEH ON BOT_Mobile_VehicleImage.VehicleID = VEH.VEHID"
            SQL &= "              WHERE   VEH.CUSTID = {0} "
            SQL &= " 			UNION ALL	"
            ' Inspection images take the description of the inspection detail line they are
            ' attached to. They reach the customer through detail, then header.
            SQL &= "              SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            SQL &= " 					, COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= " 			 FROM BOT_Mobile_MPIImage INNER JOIN"
            SQL &= "                            BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            SQL &= "                            BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID LEFT OUTER JOIN"
            SQL &= " 						   VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID"
            SQL &= "              WHERE BOT_Mobile_MPI_Header.CustID = {0} "
            SQL &= " 			 UNION ALL"
            ' Types 8 and 9 use an INNER JOIN to VEH, so repair orders whose VEHID has no vehicle
            ' row do not appear.
            SQL &= "              SELECT 8, ROH.ROID, ROH.VEHID, ROH.CREATEDATE, 'Work Order Created', '', '', NULL, NULL"
            SQL &= " 			 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM ROH INNER JOIN"
            SQL &= " 					VEH ON ROH.VEHID = VEH.VEHID"
            SQL &= "              WHERE ROH.CUSTID = {0}  AND ROH.CREATEDATE IS NOT NULL"
            SQL &= " 			 UNION ALL"
            SQL &= "              SELECT 9, ROH.ROID, ROH.VEHID, ROH.INVOICEDATE, 'Work Order Posted', '', '', Total, NULL"
            SQL &= " 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM ROH INNER JOIN"
            SQL &= " 					VEH ON ROH.VEHID = VEH.VEHID"
            SQL &= "              WHERE ROH.CUSTID = {0}  AND ROH.INVOICEDATE IS NOT NULL AND ROH.ROSTATUS = 'Invoice'"
            SQL &= " 			 UNION ALL"
            ' The timestamp is the later of DAYDLIN and MDAYDLIN, with NULL treated as 1970-01-01
            ' for the comparison. If DAYDLIN is NULL and MDAYDLIN is set, MDAYDLIN wins. If both
            ' are NULL, the equal dates pick DAYDLIN, which is NULL. Only recommendations with
            ' PERFORMED = 'N' are listed.
            SQL &= " 			 SELECT 10, NULL, RECSERV.VEHID,  CASE WHEN COALESCE(DAYDLIN, CAST('1970-01-01' AS DATE)) >= COALESCE(MDAYDLIN, CAST('1970-01-01' AS DATE)) THEN DAYDLIN ELSE MDAYDLIN END, 'Recommendation Created', RECSERV.NOTE, '', NULL, NULL"
            SQL &= " 			 , COALESCE(VEH.MODELYEAR, '') || ' ' || CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END || ' ' ||  coalesce(VEH.MODEL,'')  AS YMM,"
            SQL &= " 				VEH.MODELYEAR AS VehicleYear, CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, coalesce(VEH.MODEL,'') AS VehicleModel"
            SQL &= "              FROM RECSERV INNER JOIN"
            SQL &= " 					VEH ON RECSERV.VEHID = VEH.VEHID"
            SQL &= "              WHERE RECSERV.CUSTID = {0}  AND PERFORMED = 'N' "
            SQL &= " 			 UNION ALL"
            ' The title is 'Phone Call ' followed by the stored CallType. A NULL CallType makes
            ' the whole concatenation NULL in SQL.
            SQL &= " 			 SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' || CallType, '', '', NULL, NULL, NULL, NULL, NULL, NULL"
            SQL &= "              FROM BOT_CallerID_Log			 "
            SQL &= "              WHERE BOT_CallerID_Log.CustID = {0}"

            ' Replaces every {0} placeholder with the same numeric customer ID.
            SQL = String.Format(SQL, Customer.CustomerID)
            Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each Row As DataRow In Table.Rows
                ' Each row is converted inside its own Try, so a row that fails (for example a
                ' NULL DateTimeStamp or Title) is skipped silently and the rest are still
                ' returned.
                Try
                    Dim Item As New TimeLineItem
                    Item.TypeID = CType(CInt(Row("TypeID")), TimeLineItem.TimeLineType)
                    Item.ItemID = CStr(CheckDbNull(Row("ItemID"), String.Empty))
                    Item.DateTimeStamp = CDate(Row("DateTimeStamp"))
                    Item.Title = CStr(Row("Title"))
                    Item.Description = CStr(CheckDbNull(Row("Description"), String.Empty))
                    ' CDec(Nothing) is 0, so events without an amount report zero Dollars rather
                    ' than no value.
                    Item.Dollars = CDec(CheckDbNull(Row("Dollars"), Nothing))
                    If Not IsDBNull(Row("ImageGuid")) Then Item.ImageGuid = Row("ImageGuid").ToString
                    ' Vehicle fields are filled only when VehicleID is present. Text messages and
                    ' phone calls select NULL here.
                    If Not IsDBNull(Row("VehicleID")) Then
                        Item.Vehicle.VehicleID = CStr(Row("VehicleID"))
                        Item.Vehicle.Year = CStr(CheckDbNull(Row("VehicleYear"), String.Empty))
                        Item.Vehicle.Make = CStr(CheckDbNull(Row("VehicleMake"), String.Empty))
                        Item.Vehicle.Model = CStr(CheckDbNull(Row("VehicleModel"), String.Empty))
                    End If
                    Item.Technician.Name = CStr(CheckDbNull(Row("Technician"), Nothing))
                    Output.Add(Item)
                Catch ex As Exception
                End Try
            Next
        End If
        Return Output
    End Function

#End Region


End Class
