' Reads and writes the caller-ID call log, and builds a customer's summary figures and activity
' timeline from shop tables, all through SQL sent to _DatabaseConnection. GetPhoneCalls builds a
' filtered, newest-first query and maps its rows to PhoneCallItem objects. InsertPhoneCall and
' UpdatePhoneCall use positional ODBC parameters, so the order in which values are added must
' match the order of the ? placeholders. GetCustomerExtendedStats folds several per-source
' subqueries into one aggregate row. GetCustomerTimeLine unions event subqueries into one list.
' Both union queries start with a dummy row that fixes the column types and is then filtered out.
Imports System.Data.Odbc

Partial Public Class ShopManagementROWriter
	Inherits ShopManagement


#Region "Caller ID"

	''' <summary>
	''' A MaxCount of zero or less becomes 99999, so the TOP clause always gets a positive number
	''' and a caller can ask for "no limit" with 0.
	''' </summary>
	Public Overrides Function GetPhoneCalls(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Customer As CustomerItem, ByVal MaxCount As Integer) As System.Collections.Generic.List(Of PhoneCallItem)
		If MaxCount <= 0 Then MaxCount = 99999

		Dim Items As New List(Of PhoneCallItem)

		'^^	Build query
		Dim sql As String = String.Empty
		' Only this first part goes through String.Format, so braces inside a customer ID appended
		' later cannot disturb the formatting. DISTINCT merges log rows that match in all eight
		' columns.
		sql &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
		sql &= " FROM BOT_CallerID_Log"
		' The always-true condition lets each optional filter below be appended with a plain AND.
		sql &= " WHERE 1 = 1 "
		sql = String.Format(sql,
						MaxCount)

		' Both dates must be set, or no date filter is applied. The range covers every
		' moment from 0:00 on StartDate through the end of EndDate.
		If StartDate <> Nothing AndAlso EndDate <> Nothing Then
			' For example, a StartDate of the 5th and an EndDate of the 7th give CallDate >= the
			' 5th at 0:00 and < the 8th at 0:00. The invariant culture keeps the yyyy-MM-dd text
			' the same on every machine.
			sql &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), EndDate.AddDays(1).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
		End If

		' A Nothing customer or an empty CustomerID means no customer filter. Single quotes are
		' doubled so the ID stays inside its SQL literal.
		If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
			sql &= String.Format(" AND CustID = '{0}' ", Customer.CustomerID.Replace("'", "''"))
		End If

		' Because TOP is combined with this ordering, the result holds the MaxCount most recent
		' calls rather than an arbitrary subset.
		sql &= " ORDER BY CallDate DESC"

		'^^	Fill the datatable
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

		For Each dr As DataRow In dt.Rows
			Dim PhoneCall As New PhoneCallItem

			' CallDate, CallName and PhoneNum are cast directly, while the columns further down
			' are read with defaults.
			PhoneCall.CallDate = CDate(dr("CallDate"))
			PhoneCall.CallName = CStr(dr("CallName"))
			PhoneCall.PhoneNum = CStr(dr("PhoneNum"))
			' Customer stays unset when CustID is DBNull, empty, or the literal text "NULL".
			If Not IsDBNull(dr("CustID")) Then
				If Not dr("CustID") = String.Empty AndAlso dr("CustID") <> "NULL" Then
					PhoneCall.Customer = New CustomerItem(CStr(dr("CustID")))
				End If
			End If

			' CallType falls back to an empty string, and the numeric columns fall back to 0.
			' SetDirection interprets the CallType text that GetDirection writes in
			' InsertPhoneCall.
			PhoneCall.SetDirection(Extensions.TryGetValue(dr, "CallType", String.Empty))
			PhoneCall.CallDuration = Extensions.TryGetValue(dr, "CallDuration", 0)
			PhoneCall.Rings = Extensions.TryGetValue(dr, "Rings", 0)
			PhoneCall.LineNumber = Extensions.TryGetValue(dr, "LineNumber", 0)

			Items.Add(PhoneCall)
		Next

		Return Items
	End Function
	''' <summary>
	''' ODBC binds ? placeholders by position and not by the @ names, so these AddWithValue calls
	''' must follow the column order. The same object is returned unchanged, and no generated value
	''' is read back.
	''' </summary>
	Public Overrides Function InsertPhoneCall(ByVal PhoneCall As PhoneCallItem) As PhoneCallItem
		Dim sql As String = String.Empty
		sql &= " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
		sql &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

		Dim cmd As New OdbcCommand(sql)
		cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
		cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
		cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
		' A missing customer or an empty ID is stored as DBNull, which GetPhoneCalls reads back as
		' "no customer".
		If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
			cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
		Else
			cmd.Parameters.AddWithValue("@CustID", DBNull.Value)
		End If
		cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
		cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
		cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
		cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)

		_DatabaseConnection.Execute(cmd)

		'Return new phone call
		Return PhoneCall
	End Function
	''' <summary>
	''' A row is identified by CallDate, LineNumber and PhoneNum together, so those three values
	''' cannot be changed through this method. CustID is rewritten only when IsCustomerUpdate is set
	''' and a customer is attached; otherwise the stored CustID is left as it is.
	''' </summary>
	Public Overrides Sub UpdatePhoneCall(ByVal PhoneCall As PhoneCallItem, ByVal IsCustomerUpdate As Boolean)
		Dim sql As String = String.Empty
		sql &= " UPDATE BOT_CallerID_Log "
		sql &= " SET CallDuration = ?, "
		sql &= "        CallName = ?,  "
		sql &= "        Rings = ?  "
		' This condition must stay identical to the one guarding the @CustID parameter. If they
		' differ, the placeholder count and the parameter count no longer match, and every later
		' value binds to the wrong column.
		If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
			sql &= ", CustID = ?"
		End If
		sql &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

		Dim cmd As New OdbcCommand(sql)
		cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
		cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
		cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
		If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
			cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
		End If
		' The key values come last because their placeholders are in the WHERE clause, after all
		' the SET placeholders.
		cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
		cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
		cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

		_DatabaseConnection.Execute(cmd)
	End Sub

#End Region


#Region "Customer"


#Region "Timeline"



	''' <summary>
	''' A Nothing customer returns a stats object with its default values. Each subquery tags its
	''' row with ID 1 and fills only the columns it owns, leaving the rest NULL. The outer MIN, MAX
	''' and SUM skip NULLs, so each result column effectively comes from its own source.
	''' </summary>
	Public Overrides Function GetCustomerExtendedStats(ByVal Customer As CustomerItem) As CustomerExtendedStatsItem
		Dim Stats As New CustomerExtendedStatsItem


		If Customer IsNot Nothing Then

			Dim sql As String = String.Empty
			' MIN over BalanceDue2 picks the single non-null value supplied by the AR subquery.
			sql &= " SELECT MIN(BalanceDue2) AS BalanceDue, "
			sql &= " 		MIN(FirstVisited2) AS FirstVisited, "
			sql &= " 		MAX(LastVisited2) AS LastVisited, "
			sql &= " 		SUM(TotalSpent2) AS TotalSpent, "
			' AverageSpent is weighted by order: 1 open order of 100 and 3 posted orders
			' averaging 200 give 175.
			sql &= " 		IIF(SUM(SpentCount2) = 0, NULL, SUM(TotalSpent2) / SUM(SpentCount2)) AS AverageSpent, "
			sql &= " 		SUM(TotalVisits2) AS TotalVisits, "
			sql &= " 		MIN(NextAppointment2) AS NextAppointment"
			sql &= " FROM"
			sql &= " ("
			' This typed dummy row (a date, the decimal 1.11, ID -1) sets the union's column
			' types; WHERE ID = 1 later drops it. TOP 1 on CUSTOMER makes it exactly one row.
			sql &= " 	SELECT TOP 1 -1 AS ID, 0 AS BalanceDue2, CDATE('2000-01-01') AS FirstVisited2, CDATE('2000-01-01') AS LastVisited2, 1.11 AS TotalSpent2, 0 AS SpentCount2, 0 AS TotalVisits2, CDATE('2000-01-01') AS NextAppointment2"
			sql &= " 	FROM CUSTOMER"

			sql &= " 	UNION ALL"
			' Supplies only the earliest appointment still in the future.
			sql &= " 	SELECT 1, NULL, NULL, NULL, NULL, NULL, NULL, MIN(Appoints.DATE)"
			sql &= " 			FROM Appoints"
			sql &= " 			WHERE CUST_NO = '{0}' AND Appoints.DATE > now()"

			sql &= " 	UNION ALL"
			' Open (RO) and posted (HRO) orders each add their first and last dates and their
			' totals. COUNT(Total) counts only non-null totals and becomes the average's divisor.
			' COUNT(RO_NO) counts orders as visits. For example, 1 open and 3 posted orders give
			' TotalVisits 4.
			sql &= " 	SELECT 1, NULL, MIN(RODATE), MAX(RODATE), SUM(Total), COUNT(Total), COUNT(RO_NO), NULL"
			sql &= " 	FROM RO"
			sql &= " 	WHERE CUST_NO = '{0}'"

			sql &= " 	UNION ALL"
			sql &= " 	SELECT 1, NULL, MIN(RODATE), MAX(RODATE), SUM(Total), COUNT(Total), COUNT(RO_NO), NULL"
			sql &= " 	FROM HRO"
			sql &= " 	WHERE CUST_NO = '{0}'"

			sql &= " 	UNION ALL"
			sql &= " 	SELECT   1, SUM(AR_AMOUNT) AS BalanceDue, NULL, NULL, NULL, NULL, NULL, NULL"
			sql &= " 	FROM AR"
			' The balance is the sum of unpaid AR entries for every bill-to account that appears
			' on this customer's posted orders.
			sql &= " 	WHERE        AR.ARCUSTNO IN (SELECT HRO.BILLTO FROM HRO WHERE HRO.CUST_NO = '{0}') AND ar_paid IS NULL"

			sql &= " )"
			sql &= " WHERE ID = 1"

			' One value fills every {0}; a Nothing CustomerID becomes an empty string.
			sql = String.Format(sql,
			If(Customer.CustomerID, String.Empty).Replace("'", "''"))

			Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

			' An aggregate query without GROUP BY returns one row. CheckDbNull turns missing
			' sources into 0 or Nothing; for example, a customer with no future appointment gets
			' NextAppointment = Nothing.
			If dt.Rows.Count = 1 Then
				Dim dr As DataRow = dt.Rows(0)

				Stats.PastDueBalance = Utilities.CheckDbNull(dr("BalanceDue"), 0)
				Stats.TotalVisits = Utilities.CheckDbNull(dr("TotalVisits"), 0)
				Stats.TotalSpent = Utilities.CheckDbNull(dr("TotalSpent"), 0)
				Stats.AverageSpent = Utilities.CheckDbNull(dr("AverageSpent"), 0)
				Stats.LastVisit = Utilities.CheckDbNull(dr("LastVisited"), Nothing)
				Stats.FirstVisit = Utilities.CheckDbNull(dr("FirstVisited"), Nothing)
				Stats.NextAppointment = Utilities.CheckDbNull(dr("NextAppointment"), Nothing)

			End If

		End If


		Return Stats

	End Function
	''' <summary>
	''' A Nothing customer or an empty ID gives an empty list. Each union branch tags its rows with
	''' a TypeID and a title. Columns line up by position with the fourteen in the dummy row, so any
	''' added branch must supply all fourteen in the same order.
	''' </summary>
	Public Overrides Function GetCustomerTimeLine(ByVal Customer As CustomerItem) As List(Of TimeLineItem)
		Dim Items As New List(Of TimeLineItem)

		If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then

			Dim sql As String = String.Empty
			sql &= "    SELECT * FROM ( "
			' IsData -1 marks this type-fixing row, which the outer WHERE t1.IsData = 1 removes.
			sql &= " 			SELECT TOP 1 -1 AS IsData, -1 AS TypeID, '' AS ItemID, '' AS VehicleID,  CDATE('2000-01-01')  AS DateTimeStamp, '' AS Title, '' AS Description, '' AS Technician, 1.11 AS Dollars, '' AS ImageGuid, '' AS YMM, '' AS VehicleYear, '' AS VehicleMake, '' AS VehicleModel"
			sql &= " 			FROM Customer"
			sql &= " 			UNION ALL "
			sql &= " 			 SELECT 1, 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL, NULL"
			sql &= " 				, Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel "
			sql &= " 			 FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
			sql &= "                            Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VEH_NO"
			sql &= " 			 WHERE CustID = '{0}'"
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
			sql &= "                            Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VEH_NO"
			sql &= "              WHERE CustID = '{0}' AND StartDateTime IS NOT NULL"
			sql &= " 			 UNION ALL "
			' A completed inspection appears only if its RepairOrderId matches a posted order for
			' this customer, and that order's total goes into Dollars.
			sql &= "              SELECT 1, 3, MPIID, HRO.VEH_NO, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  HRO.TOTAL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM Vehicle RIGHT JOIN (HRO INNER JOIN BOT_Mobile_MPI_Header ON HRO.RO_NO = BOT_Mobile_MPI_Header.RepairOrderId) ON Vehicle.VEH_NO = HRO.VEH_NO"
			sql &= "              WHERE HRO.CUST_NO = '{0}' AND EndDateTime IS NOT NULL"

			sql &= " 			 UNION ALL "
			' ImageUnique goes out as text in the ImageGuid column. This branch, like the MPI
			' image branch below, leaves Technician blank.
			sql &= "              SELECT 1, 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VEH_NO, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, CSTR(BOT_Mobile_VehicleImage.ImageUnique) "
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM BOT_Mobile_VehicleImage INNER JOIN"
			sql &= "                            Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VEH_NO"
			sql &= "              WHERE Vehicle.CUST_NO = '{0}'"
			sql &= " 			 UNION ALL "
			' Inspection images take VehicleID from the inspection header but leave the four
			' vehicle description columns empty.
			sql &= " 			 SELECT 1, 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, CSTR(BOT_Mobile_MPIImage.ImageUnique)"
			sql &= " 			 , '', '', '', ''"
			sql &= " 			 FROM BOT_Mobile_MPIImage INNER JOIN (BOT_Mobile_MPI_Detail INNER JOIN BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID) ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
			sql &= " 			 WHERE BOT_Mobile_MPI_Header.CustID = '{0}'"
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 7,  CSTR(Appoints.row_GUID) , Appoints.VEH_NO, Appoints.Date, 'Appointment Scheduled', Appoints.DESC_LINES, '', NULL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM Appoints LEFT OUTER JOIN"
			sql &= " 					VEHICLE ON Appoints.VEH_NO = VEHICLE.VEH_NO"
			sql &= "              WHERE Appoints.CUST_NO = '{0}' "
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 8, RO.RO_NO, RO.VEH_NO, RO.CREATED, 'Work Order Created', '', '', NULL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM RO INNER JOIN"
			sql &= "                            Vehicle ON RO.VEH_NO = Vehicle.VEH_NO"
			sql &= "              WHERE RO.CUST_NO = '{0}'  AND RO.CREATED IS NOT NULL"
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 9, HRO.RO_NO, HRO.VEH_NO, HRO.RODATE, 'Work Order Posted', '', '', HRO.TOTAL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM HRO  INNER JOIN"
			sql &= "                            Vehicle ON HRO.VEH_NO = Vehicle.VEH_NO"
			sql &= "              WHERE HRO.CUST_NO = '{0}'  AND HRO.RODATE IS NOT NULL"
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 10, CSTR(Due.row_GUID), Due.VEH, Due.DUE_DATE, 'Recommendation Created', Due.CHECK_DESC, '', NULL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM Due INNER JOIN"
			sql &= "                            Vehicle ON Due.VEH = Vehicle.VEH_NO"
			sql &= "              WHERE Vehicle.CUST_NO = '{0}'  AND Due.DUE_DATE IS NOT NULL"
			sql &= "              UNION ALL "
			' Phone calls have no ItemID or VehicleID. DISTINCT merges log entries that share a
			' date and a call type. The title is "Phone Call " followed by the CallType text.
			sql &= "              SELECT DISTINCT 1, 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL, NULL"
			sql &= " 					, '', '', '', ''"
			sql &= "              FROM BOT_CallerID_Log"
			sql &= "              WHERE BOT_CallerID_Log.CustID = '{0}'"
			sql &= " 			 UNION ALL "
			' Only labor lines marked FINISHED = 1 appear. A null description still yields the
			' "Labor: " prefix.
			sql &= "              SELECT 1, 14, CSTR(HLabor.row_GUID), HRO.VEH_NO, HLabor.CREATED, 'Line Item Completed', 'Labor: ' + IIF(HLabor.DESC_Lines IS NULL, '', HLabor.DESC_Lines), '', HLabor.Charge, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              	FROM Vehicle RIGHT JOIN (HLabor INNER JOIN HRO ON HLabor.RO_NO = HRO.RO_NO) ON Vehicle.VEH_NO = HRO.VEH_NO"
			sql &= "              						 WHERE HRO.CUST_NO = '{0}' AND HLabor.FINISHED = 1"
			sql &= " 			 UNION ALL "
			sql &= "              SELECT 1, 15, RO.RO_NO, RO.VEH_NO, RO.PAY_DATE, 'Payment', '', '', RO.TOTAL, NULL"
			sql &= " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
			sql &= "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
			sql &= "              FROM RO LEFT OUTER JOIN"
			sql &= " 					Vehicle ON RO.VEH_NO = Vehicle.VEH_NO"
			sql &= "               WHERE RO.CUST_NO = '{0}' AND RO.PAY_DATE is not null"
			sql &= "  ) t1 WHERE t1.IsData = 1 order by DateTimeStamp desc "

			' The same escaped ID fills every {0} in the branches.
			sql = String.Format(sql, Customer.CustomerID.Replace("'", "''"))

			Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
			For Each dr As DataRow In dt.Rows
				' Each row is converted inside its own Try, so a row that fails conversion is
				' skipped and the rest of the timeline is still returned.
				Try
					Dim Item As New TimeLineItem

					Item.TypeID = CInt(dr("TypeID"))
					If Not IsDBNull(dr("ItemID")) Then
						' Braces are removed from GUID text so ItemID has the same shape whether
						' it came from a GUID column or a plain number.
						Item.ItemID = dr("ItemID").ToString.Replace("{", "").Replace("}", "")
					End If
					Item.DateTimeStamp = CDate(dr("DateTimeStamp"))
					Item.Title = CStr(dr("Title"))
					Item.Description = CStr(Utilities.CheckDbNull(dr("Description"), String.Empty))
					' A null Dollars value passes Nothing to CDec, which produces 0.
					Item.Dollars = CDec(Utilities.CheckDbNull(dr("Dollars"), Nothing))
					If Not IsDBNull(dr("ImageGuid")) Then
						Item.ImageGuid = dr("ImageGuid").ToString.Replace("{", "").Replace("}", "")
					End If

					' Vehicle fields are filled only when a VehicleID exists. Phone-call rows, for
					' example, leave Item.Vehicle as the TimeLineItem constructed it.
					If Not IsDBNull(dr("VehicleID")) Then
						Item.Vehicle.VehicleID = CStr(dr("VehicleID"))
						Item.Vehicle.Year = CStr(Utilities.CheckDbNull(dr("VehicleYear"), String.Empty))
						Item.Vehicle.Make = CStr(Utilities.CheckDbNull(dr("VehicleMake"), String.Empty))
						Item.Vehicle.Model = CStr(Utilities.CheckDbNull(dr("VehicleModel"), String.Empty))
					End If
					' A null Technician becomes Nothing here, while branches that supply '' yield
					' an empty name.
					Item.Technician.Name = CStr(Utilities.CheckDbNull(dr("Technician"), Nothing))

					Items.Add(Item)

				Catch ex As Exception

				End Try
			Next


		End If


		Return Items
	End Function

#End Region

#End Region

End Class
