' Builds one activity timeline for a single customer, newest event first. GetCustomerTimeLine
' turns the customer's ID into an integer and puts it into one T-SQL batch. That batch gathers
' eighteen kinds of events into a table variable: inspections, texts, images, appointments, work
' orders, recommendations, revisions, calls, completed line items, payments, and status and phase
' changes. It then adds vehicle year, make and model to each row. Each returned row becomes a
' TimeLineItem, and a row that fails to convert is dropped without stopping the rest.
Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

    ''' <summary>
    ''' Returns an empty list, not Nothing, when the customer is Nothing, has an empty CustomerID,
    ''' has a non-numeric CustomerID, or has no matching rows.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)

        ' Created before any checks so that every early exit and the final Return hand back the
        ' same list, which may be empty.
        Dim TimelineEvents As New List(Of TimeLineItem)

        ' Both checks are needed because the ID is parsed and embedded in the script below; a
        ' Nothing customer would otherwise fail on the CustomerID access.
        If Customer IsNot Nothing AndAlso Customer.CustomerID <> String.Empty Then

            Dim customerNumber As Integer
            ' The parsed integer, not the raw string, is what goes into the script. An ID such as
            ' "A12" ends the method here with an empty list, while " 42 " parses to 42.
            If Not Integer.TryParse(Customer.CustomerID, customerNumber) Then Return TimelineEvents

            Dim SQL As String
            ' Each INSERT fills the same @EventTimeLine columns, and TypeID marks its source.
            ' Types 11 and 12 both read OrderRevision but split on whether RepairOrderID is NULL.
            ' Type 10 skips recommendations whose time of day is exactly 19:00:00 or 00:00:00.
            ' Types 4 and 13 leave ItemID and VehicleID NULL and use DISTINCT, so identical text
            ' or call rows collapse into one. The final LEFT OUTER JOIN keeps those vehicle-less
            ' events, and ORDER BY DateTimeStamp DESC puts the newest first.
            SQL = "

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
                         WHERE CustID = @CustomerID
                         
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

            ' Replaces the single {0} placeholder with the integer's text, so @CustomerID receives
            ' digits with at most a leading minus sign. String.Format treats any other brace in
            ' the script as a format item, so a literal { or } added later must be doubled or this
            ' call throws FormatException.
            SQL = String.Format(SQL, customerNumber)


            Dim dt As DataTable
            ' The whole batch runs as one command; only the last SELECT returns rows, so the
            ' table's columns are the @EventTimeLine columns plus VehicleYear, VehicleMake and
            ' VehicleModel.
            dt = _DatabaseConnection.FillDataTable(SQL)

            ' Rows arrive already sorted newest first, and the list keeps that order because items
            ' are only appended.
            For Each Row As DataRow In dt.Rows
                ' The empty Catch discards any row whose conversion throws, for example a NULL in
                ' a column assigned without a DBNull check. The loop then continues with the next
                ' row, so the list can be shorter than the number of rows returned.
                Try
                    Dim EventItem As New TimeLineItem

                    ' TypeID is always one of the literal values 1 through 18 from the script, so
                    ' CInt has a value to convert.
                    EventItem.TypeID = CInt(Row("TypeID"))
                    ' ItemID is NULL for text messages (type 4) and phone calls (type 13), so this
                    ' column goes through the DBNull helper with String.Empty as the fallback.
                    EventItem.ItemID = Utilities.CheckDbNull(Row("ItemID"), String.Empty)
                    ' No DBNull check is made here. If a source date was NULL and this assignment
                    ' throws, the Catch drops that event.
                    EventItem.DateTimeStamp = Row("DateTimeStamp")
                    EventItem.Title = Row("Title")
                    ' Description can be NULL when a source column such as ReportTitle, Notes or
                    ' Reason is NULL. The literal '' used by several event types comes through as
                    ' an empty string either way.
                    EventItem.Description = Utilities.CheckDbNull(Row("Description"), String.Empty)
                    ' Only some event types supply an amount, such as inspection totals, posted
                    ' orders, revisions, line items and payments; the rest insert NULL, which maps
                    ' to Nothing here.
                    EventItem.Dollars = Utilities.CheckDbNull(Row("Dollars"), Nothing)
                    ' ImageGuid is filled only by the three image event types (5, 6 and 18). The
                    ' INSERTs for every other type omit that column, so it stays NULL and the
                    ' property is left unset.
                    If IsDBNull(Row("ImageGuid")) = False Then EventItem.ImageGuid = Row("ImageGuid").ToString

                    ' Vehicle details are set only when the event carries a VehicleID. Texts and
                    ' calls never do, and other types can still have NULL where the source row had
                    ' no vehicle.
                    If IsDBNull(Row("VehicleID")) = False Then
                        EventItem.Vehicle.VehicleID = Row("VehicleID")
                        ' Year, make and model come from SM functions applied to the joined
                        ' Vehicle row. If the VehicleID has no matching SM.Vehicle row, the join
                        ' gives NULL, and these fall back to empty strings.
                        EventItem.Vehicle.Year = Utilities.CheckDbNull(Row("VehicleYear"), String.Empty)
                        EventItem.Vehicle.Make = Utilities.CheckDbNull(Row("VehicleMake"), String.Empty)
                        EventItem.Vehicle.Model = Utilities.CheckDbNull(Row("VehicleModel"), String.Empty)
                    End If

                    ' Only the inspection events (types 1 to 3) read a Technician column. The
                    ' other types insert '', so their name is an empty string rather than Nothing.
                    EventItem.Technician.Name = Utilities.CheckDbNull(Row("Technician"), Nothing)


                    ' Reached only when every assignment above succeeded, so a partly filled item
                    ' is never added.
                    TimelineEvents.Add(EventItem)

                Catch ex As Exception

                End Try

            Next


        End If

        ' Also the exit for a Nothing customer or an empty CustomerID, which skip the If block and
        ' return the untouched empty list.
        Return TimelineEvents
    End Function

End Class
