' Stores caller ID log entries and reads customer summaries and activity history, all through the
' shared _DatabaseConnection. InsertPhoneCall and UpdatePhoneCall send parameterised ODBC commands
' whose values bind by position, so each AddWithValue order must follow the order of the ? marks
' in the SQL. GetCustomerExtendedStats and GetCustomerTimeLine instead put the escaped customer ID
' into UNION ALL queries with String.Format. Each of those queries starts with a typed placeholder
' row that an outer WHERE drops. Both readers return an empty result object or list when no
' customer is given.
Imports System.Data.Odbc

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

    ''' <summary>
    ''' Writes one log row and hands back the same PhoneCall it was given; no generated key is read
    ''' back, so the returned object carries nothing new.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim _SQL As String = String.Empty
        _SQL += " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        _SQL += " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        ' ODBC ignores the @ names and binds by position, so these eight AddWithValue calls must
        ' stay in the column order of the INSERT.
        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        _Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        _Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty CustomerID stores NULL in CustID rather than an empty
        ' string, so such calls never match the CustID filter in GetCustomerTimeLine.
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            _Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            _Command.Parameters.AddWithValue("@CustID", DBNull.Value)
        End If
        ' CallType holds whatever GetDirection returns; GetCustomerTimeLine later appends it to
        ' the title "Phone Call ".
        _Command.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        _Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        _Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        _Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(_Command)

        Return PhoneCall
    End Function

    ''' <summary>
    ''' Rewrites duration, name and rings of the log row with the same CallDate, LineNumber and
    ''' PhoneNum, which together act as the row key; CustID changes only when IsCustomerUpdate is
    ''' True and a customer is attached.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim _SQL As String = String.Empty
        _SQL += " UPDATE BOT_CallerID_Log "
        _SQL += " SET CallDuration = ?, "
        _SQL += "        CallName = ?,  "
        _SQL += "        Rings = ?  "
        ' This condition must stay identical to the one before the CustID parameter below; if only
        ' one side changed, every later positional value would shift by one slot.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            _SQL += ", CustID = ?"
        End If
        _SQL += " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"


        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        _Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        _Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        ' Unlike InsertPhoneCall, an empty CustomerID is written here as an empty string, not as
        ' NULL.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            _Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        ' The three key values come last because the WHERE clause follows SET; CallDate must equal
        ' the stored value exactly for any row to change.
        _Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        _Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(_Command)

    End Sub

    ''' <summary>
    ''' Builds one summary for the customer from future appointments, open and posted orders and
    ''' unpaid receivables; a null customer gets a fresh CustomerExtendedStatsItem without any
    ''' query.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim _Return As New CustomerExtendedStatsItem

        If Customer IsNot Nothing Then
            Dim _SQL As String = String.Empty
            ' The outer query folds the branch rows into one: MIN of BalanceDue takes the single
            ' AR sum, MIN and MAX of the visit dates compare the RO and HRO ranges, and SUM adds
            ' their totals and counts, so HRO dates starting a year before the RO dates make
            ' FirstVisited come from HRO.
            _SQL += " SELECT MIN(BalanceDue2) AS BalanceDue, "
            _SQL += " 		MIN(FirstVisited2) AS FirstVisited, "
            _SQL += " 		MAX(LastVisited2) AS LastVisited, "
            _SQL += " 		SUM(TotalSpent2) AS TotalSpent, "
            ' IIF yields NULL instead of dividing by zero when neither RO nor HRO has a non-null
            ' Total for this customer.
            _SQL += " 		IIF(SUM(SpentCount2) = 0, NULL, SUM(TotalSpent2) / SUM(SpentCount2)) AS AverageSpent, "
            _SQL += " 		SUM(TotalVisits2) AS TotalVisits, "
            _SQL += " 		MIN(NextAppointment2) AS NextAppointment"
            _SQL += " FROM"
            _SQL += " ("
            ' As the first UNION branch this placeholder names the columns and gives them typed
            ' values (CDATE dates, a fractional total); its ID of -1 lets WHERE ID = 1 drop it
            ' before aggregation, and it appears only if CUSTOMER has at least one row.
            _SQL += " 	SELECT TOP 1 -1 AS ID, 0 AS BalanceDue2, CDATE('2000-01-01') AS FirstVisited2, CDATE('2000-01-01') AS LastVisited2, 1.11 AS TotalSpent2, 0 AS SpentCount2, 0 AS TotalVisits2, CDATE('2000-01-01') AS NextAppointment2"
            _SQL += " 	FROM CUSTOMER"
            _SQL += " 	UNION ALL"
            ' Each branch below is an aggregate with no GROUP BY, so it yields exactly one row
            ' even when nothing matches. The outer MIN, MAX and SUM skip the NULLs of the
            ' other branches.
            _SQL += " 	SELECT 1, NULL, NULL, NULL, NULL, NULL, NULL, MIN(Appoints.DATE)"
            _SQL += " 			FROM Appoints"
            ' Only appointments later than the database's current time count, so NextAppointment
            ' is the earliest upcoming one.
            _SQL += " 			WHERE CUST_NO = '{0}' AND Appoints.DATE > now()"
            _SQL += " 	UNION ALL"
            ' COUNT(Total) skips NULL totals and feeds the average, while COUNT(RO_NO) counts
            ' orders as visits.
            _SQL += " 	SELECT 1, NULL, MIN(RODATE), MAX(RODATE), SUM(Total), COUNT(Total), COUNT(RO_NO), NULL"
            _SQL += " 	FROM RO"
            _SQL += " 	WHERE CUST_NO = '{0}'"
            _SQL += " 	UNION ALL"
            ' AverageSpent is weighted by order: with an RO average of 100 over 1 order and an
            ' HRO average of 300 over 3 orders, the result is 250.
            _SQL += " 	SELECT 1, NULL, MIN(RODATE), MAX(RODATE), SUM(Total), COUNT(Total), COUNT(RO_NO), NULL"
            _SQL += " 	FROM HRO"
            _SQL += " 	WHERE CUST_NO = '{0}'"
            _SQL += " 	UNION ALL"
            ' Sums unpaid AR amounts (ar_paid IS NULL) for each bill-to account that appears on
            ' this customer's posted orders in HRO.
            _SQL += " 	SELECT   1, SUM(AR_AMOUNT) AS BalanceDue, NULL, NULL, NULL, NULL, NULL, NULL"
            _SQL += " 	FROM AR"
            _SQL += " 	WHERE        AR.ARCUSTNO IN (SELECT HRO.BILLTO FROM Customer INNER JOIN HRO ON Customer.CUST_NO = HRO.CUST_NO WHERE Customer.CUST_NO = '{0}') AND ar_paid IS NULL"
            _SQL += " )"
            _SQL += " WHERE ID = 1"

            ' Every {0} receives the same ID with single quotes doubled, so ab'c becomes ab''c
            ' inside the literals; a Nothing ID becomes an empty string. Any literal brace added
            ' to this SQL must be written as {{ or }}, or String.Format throws.
            _SQL = String.Format(_SQL, If(Customer.CustomerID, String.Empty).Replace("'", "''"))
            Dim _Data As DataTable = _DatabaseConnection.FillDataTable(_SQL)
            ' The aggregate outer query has no GROUP BY, so it normally returns exactly one row;
            ' any other count leaves every field at its default.
            If _Data.Rows.Count = 1 Then
                Dim _Row As DataRow = _Data.Rows(0)
                _Return.PastDueBalance = CDec(Utilities.CheckDbNull(_Row("BalanceDue"), 0))
                _Return.TotalVisits = CInt(Utilities.CheckDbNull(_Row("TotalVisits"), 0))
                _Return.TotalSpent = CDec(Utilities.CheckDbNull(_Row("TotalSpent"), 0))
                _Return.AverageSpent = CDec(Utilities.CheckDbNull(_Row("AverageSpent"), 0))
                ' If CheckDbNull yields Nothing for a NULL date, CDate turns it into
                ' DateTime.MinValue rather than failing.
                _Return.LastVisit = CDate(Utilities.CheckDbNull(_Row("LastVisited"), Nothing))
                _Return.FirstVisit = CDate(Utilities.CheckDbNull(_Row("FirstVisited"), Nothing))
                _Return.NextAppointment = CDate(Utilities.CheckDbNull(_Row("NextAppointment"), Nothing))
            End If
        End If

        Return _Return
    End Function

    ''' <summary>
    ''' Merges inspections, images, appointments, orders, recommendations, calls, labor lines and
    ''' payments into one list sorted newest first; a null customer or empty CustomerID returns an
    ''' empty list without querying.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim _Return As New List(Of TimeLineItem)

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Dim _SQL As String = String.Empty
            _SQL += "    SELECT * FROM ( "
            ' Placeholder row with IsData -1: it names the fourteen columns that every branch must
            ' supply in this order and gives them typed values; the outer WHERE t1.IsData = 1
            ' removes it.
            _SQL += " 			SELECT TOP 1 -1 AS IsData, -1 AS TypeID, '' AS ItemID, '' AS VehicleID,  CDATE('2000-01-01')  AS DateTimeStamp, '' AS Title, '' AS Description, '' AS Technician, 1.11 AS Dollars, '' AS ImageGuid, '' AS YMM, '' AS VehicleYear, '' AS VehicleMake, '' AS VehicleModel"
            _SQL += " 			FROM Customer"
            _SQL += " 			UNION ALL "
            ' The second column becomes the TimeLineType in the loop below; each branch uses its
            ' own number, such as 9 for posted orders and 15 for payments.
            _SQL += " 			 SELECT 1, 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL, NULL"
            _SQL += " 				, Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel "
            ' LEFT OUTER JOIN keeps inspections whose vehicle is missing and leaves the vehicle
            ' columns NULL, as the RIGHT JOIN branches do from the other side; the INNER JOIN
            ' branches drop such rows.
            _SQL += " 			 FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
            _SQL += "                            Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VEH_NO"
            _SQL += " 			 WHERE CustID = '{0}'"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM BOT_Mobile_MPI_Header LEFT OUTER JOIN"
            _SQL += "                            Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VEH_NO"
            _SQL += "              WHERE CustID = '{0}' AND StartDateTime IS NOT NULL"
            _SQL += " 			 UNION ALL "
            ' Completed inspections reach the customer through the posted HRO order linked by
            ' RepairOrderId, not through the header's CustID, and show that order's total.
            _SQL += "              SELECT 1, 3, MPIID, HRO.VEH_NO, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  HRO.TOTAL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM Vehicle RIGHT JOIN (HRO INNER JOIN BOT_Mobile_MPI_Header ON HRO.RO_NO = BOT_Mobile_MPI_Header.RepairOrderId) ON Vehicle.VEH_NO = HRO.VEH_NO"
            _SQL += "              WHERE HRO.CUST_NO = '{0}' AND EndDateTime IS NOT NULL"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VEH_NO, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, CSTR(BOT_Mobile_VehicleImage.ImageUnique) "
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM BOT_Mobile_VehicleImage INNER JOIN"
            _SQL += "                            Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VEH_NO"
            _SQL += "              WHERE Vehicle.CUST_NO = '{0}'"
            _SQL += " 			 UNION ALL "
            ' Inspection images take the detail line's description and fill the vehicle text
            ' columns with empty strings because no Vehicle table is joined; VehicleID still comes
            ' from the header.
            _SQL += " 			 SELECT 1, 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, CSTR(BOT_Mobile_MPIImage.ImageUnique)"
            _SQL += " 			 , '', '', '', ''"
            _SQL += " 			 FROM BOT_Mobile_MPIImage INNER JOIN (BOT_Mobile_MPI_Detail INNER JOIN BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID) ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
            _SQL += " 			 WHERE BOT_Mobile_MPI_Header.CustID = '{0}'"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 7,  CSTR(Appoints.row_GUID) , Appoints.VEH_NO, Appoints.Date, 'Appointment Scheduled', Appoints.DESC_LINES, '', NULL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM Appoints LEFT OUTER JOIN"
            _SQL += " 					VEHICLE ON Appoints.VEH_NO = VEHICLE.VEH_NO"
            _SQL += "              WHERE Appoints.CUST_NO = '{0}' "
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 8, RO.RO_NO, RO.VEH_NO, RO.CREATED, 'Work Order Created', '', '', NULL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM RO INNER JOIN"
            _SQL += "                            Vehicle ON RO.VEH_NO = Vehicle.VEH_NO"
            _SQL += "              WHERE RO.CUST_NO = '{0}'  AND RO.CREATED IS NOT NULL"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 9, HRO.RO_NO, HRO.VEH_NO, HRO.RODATE, 'Work Order Posted', '', '', HRO.TOTAL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM HRO  INNER JOIN"
            _SQL += "                            Vehicle ON HRO.VEH_NO = Vehicle.VEH_NO"
            _SQL += "              WHERE HRO.CUST_NO = '{0}'  AND HRO.RODATE IS NOT NULL"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 10, CSTR(Due.row_GUID), Due.VEH, Due.DUE_DATE, 'Recommendation Created', Due.CHECK_DESC, '', NULL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM Due INNER JOIN"
            _SQL += "                            Vehicle ON Due.VEH = Vehicle.VEH_NO"
            _SQL += "              WHERE Vehicle.CUST_NO = '{0}'  AND Due.DUE_DATE IS NOT NULL"
            _SQL += "              UNION ALL "
            ' DISTINCT merges log rows that share CallDate and CallType into one event; ItemID and
            ' VehicleID are NULL, so the loop attaches no vehicle.
            _SQL += "              SELECT DISTINCT 1, 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL, NULL"
            _SQL += " 					, '', '', '', ''"
            _SQL += "              FROM BOT_CallerID_Log"
            _SQL += "              WHERE BOT_CallerID_Log.CustID = '{0}'"
            _SQL += " 			 UNION ALL "
            ' IIF replaces a NULL description so the concatenated text does not become NULL; only
            ' labor lines with FINISHED = 1 appear.
            _SQL += "              SELECT 1, 14, CSTR(HLabor.row_GUID), HRO.VEH_NO, HLabor.CREATED, 'Line Item Completed', 'Labor: ' + IIF(HLabor.DESC_Lines IS NULL, '', HLabor.DESC_Lines), '', HLabor.Charge, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              	FROM Vehicle RIGHT JOIN (HLabor INNER JOIN HRO ON HLabor.RO_NO = HRO.RO_NO) ON Vehicle.VEH_NO = HRO.VEH_NO"
            _SQL += "              						 WHERE HRO.CUST_NO = '{0}' AND HLabor.FINISHED = 1"
            _SQL += " 			 UNION ALL "
            _SQL += "              SELECT 1, 15, RO.RO_NO, RO.VEH_NO, RO.PAY_DATE, 'Payment', '', '', RO.TOTAL, NULL"
            _SQL += " 			 , Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            _SQL += "                   Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel"
            _SQL += "              FROM RO LEFT OUTER JOIN"
            _SQL += " 					Vehicle ON RO.VEH_NO = Vehicle.VEH_NO"
            _SQL += "               WHERE RO.CUST_NO = '{0}' AND RO.PAY_DATE is not null"
            ' Rows with equal DateTimeStamp have no further sort key, so their relative order is
            ' not fixed.
            _SQL += "  ) t1 WHERE t1.IsData = 1 order by DateTimeStamp desc "

            ' Same escaping as in GetCustomerExtendedStats; the check above already excludes a
            ' Nothing ID, since VB compares Nothing as equal to an empty string.
            _SQL = String.Format(_SQL, If(Customer.CustomerID, String.Empty).Replace("'", "''"))

            Dim _Data As DataTable = _DatabaseConnection.FillDataTable(_SQL)

            For Each _Row As DataRow In _Data.Rows
                ' Each row converts inside its own Try, so a row that fails, such as a NULL
                ' DateTimeStamp from a branch without an IS NOT NULL filter, is skipped while the
                ' rest still load.
                Try
                    Dim _TimeLine As New TimeLineItem
                    _TimeLine.TypeID = CType(CInt(_Row("TypeID")), TimeLineItem.TimeLineType)
                    If Not IsDBNull(_Row("ItemID")) Then
                        ' CSTR of a GUID column can yield text wrapped in braces; both braces are
                        ' removed so ItemID holds the bare value.
                        _TimeLine.ItemID = _Row("ItemID").ToString.Replace("{", "").Replace("}", "")
                    End If
                    _TimeLine.DateTimeStamp = CDate(_Row("DateTimeStamp"))
                    _TimeLine.Title = CStr(_Row("Title"))
                    _TimeLine.Description = CStr(Utilities.CheckDbNull(_Row("Description"), String.Empty))
                    ' If a NULL amount reaches CDec as Nothing, the result is 0, so a missing
                    ' amount and a zero amount look the same.
                    _TimeLine.Dollars = CDec(Utilities.CheckDbNull(_Row("Dollars"), Nothing))
                    If Not IsDBNull(_Row("ImageGuid")) Then
                        _TimeLine.ImageGuid = _Row("ImageGuid").ToString.Replace("{", "").Replace("}", "")
                    End If
                    ' Vehicle fields are set only when the branch supplied a VehicleID; an
                    ' unmatched outer join can still give a VehicleID with empty year, make and
                    ' model.
                    If Not IsDBNull(_Row("VehicleID")) Then
                        _TimeLine.Vehicle.VehicleID = CStr(_Row("VehicleID"))
                        _TimeLine.Vehicle.Year = CStr(Utilities.CheckDbNull(_Row("VehicleYear"), String.Empty))
                        _TimeLine.Vehicle.Make = CStr(Utilities.CheckDbNull(_Row("VehicleMake"), String.Empty))
                        _TimeLine.Vehicle.Model = CStr(Utilities.CheckDbNull(_Row("VehicleModel"), String.Empty))
                    End If
                    ' Only the three inspection branches supply a technician; the others pass an
                    ' empty string.
                    _TimeLine.Technician.Name = CStr(Utilities.CheckDbNull(_Row("Technician"), Nothing))
                    _Return.Add(_TimeLine)
                Catch ex As Exception

                End Try
            Next
        End If


        Return _Return
    End Function

End Class
