Imports System.Data.Odbc

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            ' {7}, the TYPE column, takes the POSITION of the chosen card.
            Dim PayTypeQuery As New OdbcCommand("SELECT TOP 1 POSITION FROM CARDS WHERE PayType_Guid = ?")
            PayTypeQuery.Parameters.AddWithValue("@PayType_Guid", Payment.PaymentType.PaymentTypeID)
            Dim PayType As Object = _DatabaseConnection.Scalar(PayTypeQuery)
            Dim Qry As String = " INSERT INTO Advance ([DATE], BOXFER, RO_NO, REFERENCE, Authorization, Expiration, AMOUNT, TYPE, CUST_NO, AddPayment,  PAYTYPE_GUID, ROW_GUID)"
            Qry &= " SELECT getdate(), 0, '{0}', '{1}', '{2}', '', {3}, '{7}', '{4}', 0, '{5}', '{6}'"
            Qry = String.Format(Qry, SqlText(Payment.WorkOrder.WorkOrderID), SqlText(Payment.TransactionId),
                              SqlText(Payment.AuthorizationCode), Payment.Amount,
                              SqlText(Payment.WorkOrder.Customer.CustomerID),
                              SqlText(Payment.PaymentType.PaymentTypeID),
                              Guid.NewGuid.ToString(), SqlText(PayType))
            _DatabaseConnection.Execute(Qry)
        End If

        Return Payment
    End Function

    Private Function SqlText(Value As Object) As String
        Return If(Value, String.Empty).ToString().Replace("'", "''")
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Return New List(Of PaymentItem)()
    End Function

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem,
                                            MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999

        Dim PhoneCalls As New List(Of PhoneCallItem)()
        Dim Qry As String = String.Empty
        Qry &= " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        Qry &= " FROM BOT_CallerID_Log"
        Qry &= " WHERE 1 = 1 "
        Qry = String.Format(Qry, MaxCount)
        If StartDate <> Date.MinValue AndAlso EndDate <> Date.MinValue Then
            Qry &= String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'",
                                 StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            Qry &= String.Format(" AND CustID = '{0}' ", Customer.CustomerID.Replace("'", "''"))
        End If
        Qry &= " ORDER BY CallDate DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Qry)

        For Each dr As DataRow In dt.Rows
            Dim PhoneCall As New PhoneCallItem()
            PhoneCall.CallDate = CDate(dr("CallDate"))
            PhoneCall.CallName = CStr(dr("CallName"))
            PhoneCall.PhoneNum = CStr(dr("PhoneNum"))
            If Not IsDBNull(dr("CustID")) AndAlso Not dr("CustID") = String.Empty AndAlso dr("CustID") <> "NULL" Then
                PhoneCall.Customer = New CustomerItem(CStr(dr("CustID")))
            End If
            PhoneCall.SetDirection(dr.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = dr.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = dr.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = dr.TryGetValue("LineNumber", 0)
            PhoneCalls.Add(PhoneCall)
        Next

        Return PhoneCalls
    End Function

    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim Qry As String = String.Empty
        Qry &= " INSERT INTO BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        Qry &= " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"
        Dim cmd As New OdbcCommand(Qry)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        If PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        Else
            cmd.Parameters.AddWithValue("@CustID", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@CallType", PhoneCall.GetDirection())
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        _DatabaseConnection.Execute(cmd)
        Return PhoneCall
    End Function

    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim Qry As String = String.Empty
        Qry &= " UPDATE BOT_CallerID_Log "
        Qry &= " SET CallDuration = ?, "
        Qry &= "        CallName = ?,  "
        Qry &= "        Rings = ?  "
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            Qry &= ", CustID = ? "
        End If
        Qry &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"
        Dim cmd As New OdbcCommand(Qry)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Stats As New CustomerExtendedStatsItem()
        If Customer IsNot Nothing Then
            Dim Query As String = String.Empty
            Query &= " DECLARE @CustID nvarchar(50)"
            Query &= " SET @CustID = '{0}'"
            Query &= " SELECT * "
            Query &= " FROM"
            Query &= " 	(			 "
            Query &= " 	SELECT        SUM(AR_AMOUNT) AS BalanceDue"
            Query &= " 	FROM            AR"
            Query &= " 	WHERE        AR.ARCUSTNO IN (SELECT HRO.BILLTO FROM HRO WHERE HRO.CUST_NO = @CustID) AND ar_paid IS NULL"
            Query &= " 	) t1,"
            Query &= " 	("
            Query &= " 		SELECT MIN(RODATE) AS FirstVisited, "
            Query &= " 			MAX(RODATE) AS LastVisited, "
            Query &= " 			SUM(Total) AS TotalSpent, "
            Query &= " 			AVG(Total) AS AverageSpent, "
            Query &= " 			COUNT(RO_NO) AS TotalVisits"
            Query &= " 		FROM RO"
            Query &= " 		WHERE CUST_NO = @CustID"
            Query &= " 	) t2,"
            Query &= "     ("
            Query &= " 		SELECT MIN(Appoints.DATE) AS NextAppointment"
            Query &= "              	FROM Appoints"
            Query &= "              	WHERE CUST_NO = @CustID AND Appoints.DATE > getdate()  "
            Query &= "     ) t3"
            Query = String.Format(Query, If(Customer.CustomerID, String.Empty).Replace("'", "''"))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)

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

    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim TimeLines As New List(Of TimeLineItem)()
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then

            Dim Query As String = String.Empty
            Query &= " DECLARE @CustomerID nvarchar(50)"
            Query &= " SET @CustomerID = '{0}'"
            Query &= " DECLARE @EventTimeLine table ("
            Query &= "        TypeID int,"
            Query &= "        ItemID varchar(100), "
            Query &= "        VehicleID int,"
            Query &= "        DateTimeStamp datetime,"
            Query &= "        Title nvarchar(255),"
            Query &= "        [Description]  nvarchar(4000),"
            Query &= "        Technician nvarchar(255),"
            Query &= "        Dollars money,"
            Query &= "        ImageGuid nvarchar(200)"
            Query &= " )"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL"
            Query &= " FROM dbo.BOT_Mobile_MPI_Header"
            Query &= " WHERE CustID = @CustomerID"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection"
            Query &= " FROM dbo.BOT_Mobile_MPI_Header"
            Query &= " WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 3, MPIID, RO.VEH_NO, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  RO.TOTAL"
            Query &= " FROM dbo.BOT_Mobile_MPI_Header INNER JOIN"
            Query &= "               dbo.RO ON BOT_Mobile_MPI_Header.RepairOrderId = RO.RO_NO"
            Query &= " WHERE RO.CUST_NO = @CustomerID AND EndDateTime IS NOT NULL"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL"
            Query &= " FROM dbo.BOT_Text_Transaction"
            Query &= " WHERE CustID = @CustomerID"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            Query &= " SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VEH_NO, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique"
            Query &= " FROM dbo.BOT_Mobile_VehicleImage INNER JOIN"
            Query &= "               dbo.Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VEH_NO"
            Query &= " WHERE Vehicle.CUST_NO = @CustomerID "
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)"
            Query &= " SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique"
            Query &= " FROM dbo.BOT_Mobile_MPIImage INNER JOIN"
            Query &= "               dbo.BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN"
            Query &= "               dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
            Query &= " WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID "
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 7, row_GUID, Appoints.VEH_NO, Appoints.Date, 'Appointment Scheduled', Appoints.DESC_LINES, '', NULL"
            Query &= " FROM dbo.Appoints "
            Query &= " WHERE Appoints.CUST_NO = @CustomerID "
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 8, RO.RO_NO, RO.VEH_NO, RO.CREATED, 'Work Order Created', '', '', NULL"
            Query &= " FROM dbo.RO "
            Query &= " WHERE RO.CUST_NO = @CustomerID  AND RO.CREATED IS NOT NULL"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 9, RO.RO_NO, RO.VEH_NO, RO.RODATE, 'Work Order Posted', '', '', RO.TOTAL"
            Query &= " FROM dbo.RO "
            Query &= " WHERE RO.CUST_NO = @CustomerID  AND RO.RODATE IS NOT NULL"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 10, Due.row_GUID, Due.VEH, Due.DUE_DATE, 'Recommendation Created', Due.CHECK_DESC, '', NULL"
            Query &= " FROM dbo.Due INNER JOIN"
            Query &= "               dbo.Vehicle ON Due.VEH = Vehicle.VEH_NO"
            Query &= " WHERE Vehicle.CUST_NO = @CustomerID  AND CONVERT(VARCHAR(8),Due.ROVERSION,108) NOT IN ('19:00:00', '00:00:00')"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 11, L.row_GUID, RO.VEH_NO, L.CREATED, 'Revision Created (Unsold)', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            Query &= " 						 FROM dbo.ELABOR L"
            Query &= "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            Query &= " 						 WHERE RO.CUST_NO = @CustomerID AND L.REC_Status = 0"
            Query &= " UNION ALL"
            Query &= " SELECT 11, P.row_GUID, RO.VEH_NO, P.CREATED, 'Revision Created (Unsold)', 'Parts: ' + ISNULL(P.PARTDESC, ''), '', P.EXTEND"
            Query &= " 						 from dbo.EPARTS P"
            Query &= "                          INNER JOIN dbo.RO ON P.RO_NO = dbo.RO.RO_NO"
            Query &= " 						 WHERE RO.CUST_NO = @CustomerID AND P.REC_Status = 0"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 12, L.row_GUID, RO.VEH_NO, L.CREATED, 'Revision Sold', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            Query &= " 						 FROM dbo.LABOR L"
            Query &= "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            Query &= " 						 WHERE RO.CUST_NO = @CustomerID AND L.REC_Status = 0 AND UNDECLINED = 1"
            Query &= " UNION ALL"
            Query &= " SELECT 12, P.row_GUID, RO.VEH_NO, P.CREATED, 'Revision Sold', 'Parts: ' + ISNULL(P.PARTDESC, ''), '', P.EXTEND"
            Query &= " 						 from dbo.PARTS P"
            Query &= "                          INNER JOIN dbo.RO ON P.RO_NO = dbo.RO.RO_NO"
            Query &= " 						 WHERE RO.CUST_NO = @CustomerID AND P.REC_Status = 0 AND UNDECLINED = 1"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL"
            Query &= " FROM dbo.BOT_CallerID_Log"
            Query &= " WHERE BOT_CallerID_Log.CustID = @CustomerID"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 14, L.row_GUID, RO.VEH_NO, L.CREATED, 'Line Item Completed', 'Labor: ' + ISNULL(L.DESC_Lines, ''), '', L.Charge"
            Query &= " 						 FROM dbo.HLABOR L"
            Query &= "                          INNER JOIN dbo.RO ON L.RO_NO = dbo.RO.RO_NO"
            Query &= " 						 WHERE RO.CUST_NO = @CustomerID AND L.FINISHED = 1"
            Query &= " INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)"
            Query &= " SELECT 15, RO.RO_NO, RO.VEH_NO, RO.PAY_DATE, 'Payment', '', '', RO.TOTAL"
            Query &= " FROM dbo.RO"
            Query &= "  WHERE RO.CUST_NO = @CustomerID AND RO.PAY_DATE is not null"
            Query &= " SELECT t.*, Vehicle.YEAR + ' ' +  Vehicle.MAKE + ' ' +  Vehicle.MODEL  AS YMM, "
            Query &= "      Vehicle.YEAR AS VehicleYear, Vehicle.MAKE AS VehicleMake, Vehicle.MODEL AS VehicleModel "
            Query &= " FROM @EventTimeLine t LEFT OUTER JOIN"
            Query &= "               dbo.Vehicle ON t.VehicleID = Vehicle.VEH_NO"
            Query &= " ORDER BY DateTimeStamp DESC"

            Query = String.Format(Query, Customer.CustomerID.Replace("'", "''"))
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
            For Each dr As DataRow In dt.Rows
                Try
                    Dim item As New TimeLineItem()
                    item.TypeID = CInt(dr("TypeID"))
                    item.ItemID = Utilities.CheckDbNull(dr("ItemID"), String.Empty)
                    item.DateTimeStamp = CDate(dr("DateTimeStamp"))
                    item.Title = CStr(dr("Title"))
                    item.Description = Utilities.CheckDbNull(dr("Description"), String.Empty)
                    item.Dollars = Utilities.CheckDbNull(dr("Dollars"), Nothing)
                    If Not IsDBNull(dr("ImageGuid")) Then
                        item.ImageGuid = dr("ImageGuid").ToString()
                    End If
                    If Not IsDBNull(dr("VehicleID")) Then
                        item.Vehicle.VehicleID = CStr(dr("VehicleID"))
                        item.Vehicle.Year = Utilities.CheckDbNull(dr("VehicleYear"), String.Empty)
                        item.Vehicle.Make = Utilities.CheckDbNull(dr("VehicleMake"), String.Empty)
                        item.Vehicle.Model = Utilities.CheckDbNull(dr("VehicleModel"), String.Empty)
                    End If
                    item.Technician.Name = Utilities.CheckDbNull(dr("Technician"), Nothing)
                    TimeLines.Add(item)
                Catch ex As Exception

                End Try
            Next
        End If
        Return TimeLines
    End Function
End Class
