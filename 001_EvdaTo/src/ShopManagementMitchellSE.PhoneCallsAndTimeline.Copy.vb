' Implements the ShopManagement operations for the phone-call log, customer statistics, the
' customer timeline and the MPI signature against tables in the SM schema. All of them go through
' the shared _DatabaseConnection field: writes use Execute with a parameterized OdbcCommand, and
' reads use FillDataTable on SQL text. Each read sends one SQL batch, runs it once, and maps the
' returned DataTable rows into item objects. ODBC binds the ? markers by position, so parameters
' must be added in the order their markers appear. The names passed to AddWithValue only label
' them. No method needs another to have been called first.
Imports EvdaTo.ApplicationSettings
Imports System.Data.Odbc
Imports System.Linq

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ' this is for the MPI summary technician signature
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
        ' A missing work order or an empty WorkOrderID skips the write entirely, without any error
        ' reaching the caller.
        If WorkOrder IsNot Nothing AndAlso WorkOrder.WorkOrderID <> String.Empty Then
            Dim sql As String = String.Empty

            ' The two ? markers feed DECLAREd variables once, so each value can be reused several
            ' times in the batch. The parameters below must therefore be added in this exact
            ' order: repair order first, image second.
            sql += "         DECLARE @RepairOrderID  int;"
            sql += "         DECLARE @SignatureImage nvarchar(max);"
            sql += "         SET @RepairOrderID = ?;"
            sql += "         SET @SignatureImage = ?;"
            sql += "         begin tran"
            ' The updlock and serializable hints hold a key-range lock until commit. Two
            ' concurrent calls for the same repair order therefore cannot both see "no row" and
            ' both insert: the second waits, then takes the update branch. Through this path, a
            ' repair order keeps a single signature row whose image is overwritten.
            sql += "         if exists (select RepairOrderID  from SM.BOT_Mobile_SignatureImage with (updlock,serializable) where RepairOrderID  = @RepairOrderID )"
            sql += "         begin"
            sql += "         update SM.BOT_Mobile_SignatureImage set SignatureImage = @SignatureImage"
            sql += "         where RepairOrderID  = @RepairOrderID"
            sql += "         end"
            sql += "         else"
            sql += "         begin"
            sql += "         insert into SM.BOT_Mobile_SignatureImage (RepairOrderID , SignatureImage)"
            sql += "         values (@RepairOrderID , @SignatureImage)"
            sql += "         end"
            sql += "         commit tran"

            Dim cmd As New OdbcCommand(sql)
            ' WorkOrderID is passed as a string and converted to int by the SET in the batch. The
            ' ID must therefore hold a value the server can convert to int.
            cmd.Parameters.AddWithValue("@RepairOrderID", WorkOrder.WorkOrderID)
            cmd.Parameters.AddWithValue("@SignatureImage", Signature.Signature)

            _DatabaseConnection.Execute(cmd)

        End If
    End Sub

#Region "Phone Calls"

    ''' <summary>
    ''' Returns the phone-call log newest first, optionally limited to a date range and a customer.
    ''' No more than MaxCount rows are returned.
    ''' </summary>
    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As List(Of PhoneCallItem)
        If MaxCount <= 0 Then MaxCount = 99999 'set the default to prevent from pulling down all the phone calls at once if no max is specified

        Dim PhoneCalls As New List(Of PhoneCallItem)
        Dim sql As String = String.Empty

        'Note: If a phone call is recorded between multiple lines, it will show up in the log for each line
        sql += " SELECT DISTINCT TOP {0} CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber "
        ' DISTINCT removes only rows that match in all eight selected columns. A call logged on
        ' several lines differs in LineNumber, so each line's row is still returned.
        sql += " FROM SM.BOT_CallerID_Log"
        sql += " WHERE 1 = 1 "
        ' Format runs before the optional clauses are appended, so it fills only the TOP
        ' placeholder. For example, MaxCount 0 was raised to 99999 above and yields "TOP 99999".
        ' The WHERE 1 = 1 lets every later clause start with AND.
        sql = String.Format(sql, MaxCount)

        ' The date filter applies only when both dates are set; if either is Date.MinValue, all
        ' dates are returned. EndDate is moved one day ahead and compared with a strict "<", so
        ' calls at any time on EndDate itself are included.
        If StartDate <> Date.MinValue AndAlso EndDate <> Date.MinValue Then
            sql += String.Format(" AND CallDate >= '{0} 0:00' AND CallDate < '{1} 0:00'", StartDate.ToString("yyyy-MM-dd"), EndDate.AddDays(1).ToString("yyyy-MM-dd"))
        End If

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' Integer.Parse throws on a non-numeric CustomerID before any query is sent.
            sql += String.Format(" AND CustID = {0} ", Integer.Parse(Customer.CustomerID))
        End If

        ' TOP is applied after this ORDER BY, so a limit keeps the most recent calls, not
        ' arbitrary ones.
        sql += " ORDER BY CallDate DESC"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In dt.Rows
            Dim PhoneCall As New PhoneCallItem

            PhoneCall.CallDate = CDate(row("CallDate"))
            PhoneCall.CallName = row("CallName")
            PhoneCall.PhoneNum = row("PhoneNum")
            ' A CustID that TryGetValue yields as 0 leaves Customer unset. Any other value creates
            ' a CustomerItem from the raw column value.
            If row.TryGetValue("CustID", 0) <> 0 Then PhoneCall.Customer = New CustomerItem(row("CustID"))
            ' The stored CallType text is handed to SetDirection, and InsertPhoneCall writes
            ' GetDirection() back into the same column. Both conversions therefore have to agree
            ' on that column's text values.
            PhoneCall.SetDirection(row.TryGetValue("CallType", String.Empty))
            PhoneCall.CallDuration = row.TryGetValue("CallDuration", 0)
            PhoneCall.Rings = row.TryGetValue("Rings", 0)
            PhoneCall.LineNumber = row.TryGetValue("LineNumber", 0)

            PhoneCalls.Add(PhoneCall)
        Next

        Return PhoneCalls
    End Function

    ''' <summary>
    ''' Appends one row to the call log and returns the same PhoneCallItem it received. No value is
    ''' read back from the database.
    ''' </summary>
    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Dim sql As String = String.Empty

        sql += " INSERT INTO SM.BOT_CallerID_Log (CallDate, CallName, PhoneNum, CustID, CallType, CallDuration, Rings, LineNumber) "
        ' Eight markers match the eight columns in order. The AddWithValue calls below must keep
        ' that same order.
        sql += " VALUES(?, ?, ?, ?, ?, ?, ?, ?)"

        Dim cmd As New OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' A missing customer or an empty CustomerID stores NULL. GetPhoneCalls then reads the call
        ' back with no customer.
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

        Return PhoneCall
    End Function

    ''' <summary>
    ''' Rewrites duration, name and rings, and optionally the customer, on every log row whose
    ''' CallDate, LineNumber and PhoneNum all match. Rows for the same call on other lines keep
    ''' their old values.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Dim sql As String = String.Empty

        sql += " UPDATE SM.BOT_CallerID_Log "
        sql += " SET CallDuration = ?, "
        sql += "        CallName = ?,  "
        sql += "        Rings = ?  "
        ' This condition is repeated when the parameters are added, and both copies must stay
        ' identical. For example, with IsCustomerUpdate True and a CustomerID set, the SQL has 7
        ' markers and 7 parameters; otherwise it has 6 and 6. If the two copies differ, the values
        ' shift into the wrong columns. A call with no customer never clears an existing CustID.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            sql += ", CustID = ? "
        End If
        ' The log has no single key column here, so these three values together pick the rows.
        ' They are added last because their markers come last.
        sql += " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ?"

        Dim cmd As New OdbcCommand(sql)
        cmd.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        cmd.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        cmd.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing AndAlso PhoneCall.Customer.CustomerID <> String.Empty Then
            cmd.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
        End If
        cmd.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        cmd.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        cmd.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)

        _DatabaseConnection.Execute(cmd)
    End Sub

#End Region

#Region "Customer Stats"

    ''' <summary>
    ''' Returns a CustomerExtendedStatsItem whose defaults are kept when the customer is Nothing or
    ''' not found.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim Stats As New CustomerExtendedStatsItem

        ' Only Nothing is checked here. An empty CustomerID reaches Integer.Parse below and
        ' throws.
        If Customer IsNot Nothing Then
            Dim sql As String = String.Empty

            sql += " DECLARE @CustID int"
            sql += " SET @CustID = {0}"
            ' Three derived tables are joined with commas, which makes a cross join. t2 and t3 are
            ' aggregates with no GROUP BY, so each always returns exactly one row. t1 has a row
            ' only when the customer exists. An unknown customer therefore produces zero rows
            ' overall, and one matching customer produces one.
            sql += " SELECT * FROM"
            sql += " (SELECT ISNULL(BalanceDue, 0) AS BalanceDue, LastVisited, FirstVisited"
            sql += " " & vbTab & "FROM SM.Customers"
            sql += " " & vbTab & "WHERE CustID = @CustID) t1,"
            sql += " (SELECT SUM(OrderTotal) AS TotalSpent, AVG(OrderTotal) AS AverageSpent, COUNT(RepairOrderID) AS TotalVisits"
            sql += " " & vbTab & "FROM SM.RepairOrder"
            ' Only repair orders whose RepairOrderPhaseId is 6 or 7 count toward the totals, the
            ' average and the visit count.
            sql += " " & vbTab & "WHERE CustID = @CustID AND RepairOrderPhaseId IN (6,7)) t2,"
            sql += " (SELECT MIN(Schedule.StartDate) AS NextAppointment"
            sql += " " & vbTab & "FROM SM.Schedule"
            ' NextAppointment is the earliest schedule start after the database server's current
            ' time. It is NULL when none exists.
            sql += " " & vbTab & "WHERE CustID = @CustID AND StartDate > getdate()  "
            sql += " " & vbTab & ") t3"

            sql = String.Format(sql, Integer.Parse(Customer.CustomerID))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
            ' Zero rows means the customer was not found, and Stats keeps its defaults. More than
            ' one row, which happens if CustID repeats in Customers, is also ignored.
            If dt.Rows.Count = 1 Then
                Dim row As DataRow = dt.Rows(0)

                ' With no qualifying orders, SUM and AVG come back NULL while COUNT gives 0. The
                ' money and count fields therefore fall back to 0 through CheckDbNull, and the
                ' dates fall back to Nothing.
                Stats.PastDueBalance = CheckDbNull(row("BalanceDue"), 0)
                Stats.TotalVisits = CheckDbNull(row("TotalVisits"), 0)
                Stats.TotalSpent = CheckDbNull(row("TotalSpent"), 0)
                Stats.AverageSpent = CheckDbNull(row("AverageSpent"), 0)
                Stats.LastVisit = CheckDbNull(row("LastVisited"), Nothing)
                Stats.FirstVisit = CheckDbNull(row("FirstVisited"), Nothing)
                Stats.NextAppointment = CheckDbNull(row("NextAppointment"), Nothing)
            End If
        End If

        Return Stats
    End Function

#End Region

#Region "Timeline"

    ''' <summary>
    ''' Returns every dated event for a customer, across inspections, messages, images,
    ''' appointments, orders, payments and calls, merged into one list ordered newest first.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Dim TimelineEvents As New List(Of TimeLineItem)

        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then
            ' The batch fills a table variable with 18 INSERT...SELECT blocks. Each block stamps a
            ' fixed TypeID from 1 to 18 plus its own title. A final SELECT adds vehicle year, make
            ' and model through SM functions, using a LEFT JOIN so that events with no vehicle
            ' remain.
            Dim sqlTimeline As String

            ' ItemID holds the source row's key, for example MPIID, ScheduleId or RepairOrderID.
            ' Types 4 and 13 put NULL there and use DISTINCT, so phone calls logged on several
            ' lines collapse into one event because LineNumber is not selected. Only types 5, 6
            ' and 18 fill ImageGuid. Type 10 skips recommendations whose time of day is exactly
            ' 19:00:00 or 00:00:00. Types 11 and 12 split revisions by whether RepairOrderID is
            ' NULL. Customers are matched through the source's own CustID or through Vehicle or
            ' RepairOrder, depending on the block.
            sqlTimeline = "

                         DECLARE @CustomerID int
                         SET @CustomerID = {0}

                         DECLARE @EventTimeLine table (
             	            TypeID int,
             	            ItemID int,
             	            VehicleID int,
             	            DateTimeStamp datetime,
             	            Title nvarchar(255),
             	            [Description]  nvarchar(4000),
             	            Technician nvarchar(255),
             	            Dollars money,
             	            ImageGuid nvarchar(200)
                         )

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 1, MPIID, VehicleID, DateTimeStamp, 'Inspection Created', ReportTitle, Technician, NULL
                         FROM SM.BOT_Mobile_MPI_Header
                         WHERE CustID = @CustomerID AND DateTimeStamp IS NOT NULL
                         
                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 2, MPIID, VehicleID, StartDateTime, 'Inspection Started', ReportTitle, Technician,  OrderTotalBeforeInspection
                         FROM SM.BOT_Mobile_MPI_Header
                         WHERE CustID = @CustomerID AND StartDateTime IS NOT NULL
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 3, MPIID, RepairOrder.VehicleID, EndDateTime, 'Inspection Completed', ReportTitle, Technician,  RepairOrder.OrderTotal
                         FROM SM.BOT_Mobile_MPI_Header INNER JOIN
             		            SM.RepairOrder ON BOT_Mobile_MPI_Header.RepairOrderId = RepairOrder.RepairOrderId
                         WHERE RepairOrder.CustID = @CustomerID AND EndDateTime IS NOT NULL
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT DISTINCT 4, NULL, NULL, TimeSent, 'Text Message ' + CASE WHEN Direction = 'IN' THEN 'Receieved' ELSE 'Sent' END , TextMessage, '', NULL
                         FROM SM.BOT_Text_Transaction
                         WHERE CustID = @CustomerID  
                         

                        INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)
                         SELECT 5, BOT_Mobile_VehicleImage.VehicleImageID, Vehicle.VehicleID, DateTimeStamp, 'Vehicle Image Captured', '', '', NULL, BOT_Mobile_VehicleImage.ImageUnique
                         FROM SM.BOT_Mobile_VehicleImage INNER JOIN
             		            SM.Vehicle ON BOT_Mobile_VehicleImage.VehicleID = Vehicle.VehicleID
                         WHERE Vehicle.CustID = @CustomerID 
                         

                        INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)
                         SELECT 6, BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPI_Header.VehicleID, BOT_Mobile_MPIImage.DateTimeStamp, 'Inspection Image Captured', BOT_Mobile_MPI_Detail.Description, '', NULL, BOT_Mobile_MPIImage.ImageUnique
                         FROM SM.BOT_Mobile_MPIImage INNER JOIN
             		            SM.BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID INNER JOIN
             		            SM.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID
                         WHERE BOT_Mobile_MPI_Header.CustID = @CustomerID 
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 7, Schedule.ScheduleId, Schedule.VehicleID, StartDate, 'Appointment Scheduled', Schedule.Notes, '', NULL
                         FROM SM.Schedule 
                         WHERE Schedule.CustID = @CustomerID 
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 8, RepairOrder.RepairOrderID, RepairOrder.VehicleID, RateVersionDate, 'Work Order Created', '', '', NULL
                         FROM SM.RepairOrder 
                         WHERE RepairOrder.CustID = @CustomerID  AND RateVersionDate IS NOT NULL
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 9, RepairOrder.RepairOrderID, RepairOrder.VehicleID, DatePosted, 'Work Order Posted', '', '', OrderTotal
                         FROM SM.RepairOrder 
                         WHERE RepairOrder.CustID = @CustomerID  AND DatePosted IS NOT NULL
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 10, Recommendations.RecommendationId, Recommendations.VehicleID, Recommendations.DateEntered, 'Recommendation Created', Recommendations.RecommendText, '', NULL
                         FROM SM.Recommendations INNER JOIN
             		            SM.Vehicle ON Recommendations.VehicleId = Vehicle.VehicleId
                         WHERE Vehicle.CustID = @CustomerID  AND CONVERT(VARCHAR(8),Recommendations.DateEntered,108) NOT IN ('19:00:00', '00:00:00')
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 11, OrderRevision.OrderRevisionID, OrderRevision.VehicleID, OrderRevision.RevisionDate, 'Revision Created (Unsold)', OrderRevision.Reason, '', RevisionAmount
                         FROM SM.OrderRevision INNER JOIN
             		            SM.Vehicle ON OrderRevision.VehicleId = Vehicle.VehicleId
                         WHERE Vehicle.CustID = @CustomerID   AND RepairOrderID IS NULL
                         

                            INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 12, OrderRevision.OrderRevisionID, OrderRevision.VehicleID, OrderRevision.RevisionDate, 'Revision Sold', OrderRevision.Reason, '', RevisionAmount
                         FROM SM.OrderRevision INNER JOIN
             		            SM.Vehicle ON OrderRevision.VehicleId = Vehicle.VehicleId
                         WHERE Vehicle.CustID = @CustomerID   AND RepairOrderID IS NOT NULL
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT DISTINCT 13, NULL, NULL, BOT_CallerID_Log.CallDate, 'Phone Call ' + CallType, '', '', NULL
                         FROM SM.BOT_CallerID_Log
                         WHERE BOT_CallerID_Log.CustID = @CustomerID
                         
                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 14, LineItem.LineItemID, RepairOrder.VehicleID, BOT_Mobile_TechWorksheet.DateTimeStamp, 'Line Item Completed', LineItem.Description, '', LineItem.Sale
                         FROM            SM.BOT_Mobile_TechWorksheet INNER JOIN
                                                  SM.LineItem ON SM.BOT_Mobile_TechWorksheet.LineItemID = SM.LineItem.LineItemId INNER JOIN
                                                  SM.RepairOrderLineItemSequence ON SM.LineItem.LineItemId = SM.RepairOrderLineItemSequence.LineItemId INNER JOIN
                                                  SM.RepairOrder ON SM.RepairOrderLineItemSequence.RepairOrderId = SM.RepairOrder.RepairOrderId
                         WHERE RepairOrder.CustID = @CustomerID   AND BOT_Mobile_TechWorksheet.IsComplete = 1
                         

                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 15, RepairOrder.RepairOrderID, RepairOrder.VehicleID, PaymentDate, 'Payment', '', '', Amount
                         FROM SM.Payment INNER JOIN
             		            SM.RepairORder ON SM.Payment.RepairOrderId = SM.RepairORder.RepairOrderId 
                          WHERE RepairOrder.CustID = @CustomerID  
                         


                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 16, RepairOrder.RepairOrderID, RepairOrder.VehicleID, BOT_RepairOrderStatus.DateTimeStamp, 'Status Changed', BOT_RepairOrderStatus.StatusDescription, '', NULL
                         FROM SM.BOT_RepairOrderStatus INNER JOIN
             		            SM.RepairORder ON SM.BOT_RepairOrderStatus.RepairOrderId = SM.RepairORder.RepairOrderId 
                          WHERE RepairOrder.CustID = @CustomerID  
                         


                         INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars)
                         SELECT 17, RepairOrder.RepairOrderID, RepairOrder.VehicleID, BOT_RepairOrderPhase.DateTimeStamp, 'Work Order Phase Changed', RepairOrderPhase.Phase, '', NULL
                         FROM SM.BOT_RepairOrderPhase INNER JOIN
             		            SM.RepairORder ON SM.BOT_RepairOrderPhase.RepairOrderId = SM.RepairORder.RepairOrderId INNER JOIN
             		            SM.RepairOrderPhase ON BOT_RepairOrderPhase.RepairOrderPhaseID = RepairOrderPhase.RepairOrderPhaseId
                          WHERE RepairOrder.CustID = @CustomerID  


                        INSERT INTO @EventTimeLine (TypeID, ItemID, VehicleID, DateTimeStamp, Title, Description, Technician, Dollars, ImageGuid)
                        SELECT 18, BOT_Mobile_LineItemImage.LineItemImageID, RepairOrder.VehicleID, BOT_Mobile_LineItemImage.DateTimeStamp, 'Line Item Image Captured', LineItem.Description, '', LineItem.Sale, BOT_Mobile_LineItemImage.ImageUnique
                        FROM SM.BOT_Mobile_LineItemImage INNER JOIN
		                    SM.LineItem ON BOT_Mobile_LineItemImage.LineItemID = LineItem.LineItemId INNER JOIN
                            SM.RepairOrderLineItemSequence ON LineItem.LineItemID = RepairOrderLineItemSequence.LineItemId INNER JOIN
                            SM.RepairOrder ON RepairOrderLineItemSequence.RepairOrderId = RepairOrder.RepairOrderId
                        WHERE RepairOrder.CustID = @CustomerID 
                         

                         SELECT t.*, SM.VehicleYear(Vehicle.VehicleID) AS VehicleYear,  SM.VehicleMakeName(Vehicle.VehicleID) AS VehicleMake,  SM.VehicleModelName(Vehicle.VehicleID)  AS VehicleModel
                         FROM @EventTimeLine t LEFT OUTER JOIN
             		            SM.Vehicle ON t.VehicleID = Vehicle.VehicleID
                         ORDER BY DateTimeStamp DESC



            "

            ' {0} is the batch's only placeholder. Any brace added to the SQL text must be
            ' doubled, or String.Format throws.
            sqlTimeline = String.Format(sqlTimeline, Integer.Parse(Customer.CustomerID))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(sqlTimeline)
            For Each row As DataRow In dt.Rows
                ' Each row is mapped inside its own Try. A row that fails to convert is left out,
                ' and the loop moves on to the next row.
                Try
                    Dim EventItem As New TimeLineItem

                    EventItem.TypeID = CInt(row("TypeID"))
                    ' Types 4 and 13 have no ItemID, so it becomes an empty string.
                    EventItem.ItemID = CheckDbNull(row("ItemID"), String.Empty)
                    ' Several blocks do not filter out NULL dates. A row with a NULL DateTimeStamp
                    ' makes CDate throw, so that row is skipped by the Catch.
                    EventItem.DateTimeStamp = CDate(row("DateTimeStamp"))
                    EventItem.Title = row("Title")
                    EventItem.Description = CheckDbNull(row("Description"), String.Empty)
                    ' Dollars is set only by types 2, 3, 9, 11, 12, 14, 15 and 18. Every other
                    ' type inserts NULL, which becomes Nothing here.
                    EventItem.Dollars = CheckDbNull(row("Dollars"), Nothing)
                    ' Only image events (types 5, 6 and 18) carry an ImageGuid. Other events leave
                    ' the property untouched.
                    If Not IsDBNull(row("ImageGuid")) Then
                        EventItem.ImageGuid = row("ImageGuid").ToString
                    End If

                    ' Vehicle details are filled only when the event has a VehicleID. Text-message
                    ' and phone-call events never do, so their Vehicle stays as constructed.
                    If Not IsDBNull(row("VehicleID")) Then
                        EventItem.Vehicle.VehicleID = row("VehicleID")
                        EventItem.Vehicle.Year = CheckDbNull(row("VehicleYear"), String.Empty)
                        EventItem.Vehicle.Make = CheckDbNull(row("VehicleMake"), String.Empty)
                        EventItem.Vehicle.Model = CheckDbNull(row("VehicleModel"), String.Empty)
                    End If

                    ' Only types 1 to 3 copy a technician from the inspection header. All other
                    ' types insert an empty string, so their Name is "" rather than Nothing.
                    EventItem.Technician.Name = CheckDbNull(row("Technician"), Nothing)

                    TimelineEvents.Add(EventItem)
                Catch ex As Exception

                End Try
            Next
        End If

        ' The list is empty when the customer is missing, has an empty CustomerID, or has no
        ' events.
        Return TimelineEvents
    End Function

#End Region

End Class
