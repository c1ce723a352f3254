' Implements the shop-management data operations against a Firebird database and, for two lookups,
' against the running shop program's windows. Most members build SQL text by string formatting and
' pass it to the shared _DatabaseConnection: FillDataTable for row sets, Scalar for a single value
' and Execute for writes. Result columns are then mapped onto item objects such as WorkOrderItem,
' VehicleItem and CustomerItem. Integer values go through ToSqlInteger before being spliced into
' SQL, and text goes through the Parameter or toParam forms. The screen readers find window
' handles by class name, then either pass a parsed order number to GetWorkOrder or return an
' odometer reading.
Imports System.Data.Odbc
Imports Newtonsoft.Json.Linq

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

#Region "Global Constants"
#End Region

    ''' <summary>
    ''' Returns every template row, with no filter on TemplateShow and no ORDER BY, so list order is
    ''' whatever the database yields; TemplateID is turned into text while name and message are
    ''' passed as stored.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)
        Dim output As New List(Of TitleDescriptionItem)()
        Dim query As String = "SELECT * FROM BOT_Text_Template  "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        For Each dr As DataRow In dt.Rows
            Dim itm = New TitleDescriptionItem(dr("TemplateID").ToString(), dr("TemplateName"), dr("TemplateMessage"))
            output.Add(itm)
        Next
        Return output
    End Function
    ''' <summary>
    ''' Loads one vehicle by ID, and a non-numeric VehicleID skips the query and returns Nothing.
    ''' Because the image table is LEFT OUTER JOINed, a vehicle without an image still yields one
    ''' row with an empty VehicleImage. A vehicle with two image rows yields two rows, fails the
    ''' single-row check below and also returns Nothing.
    ''' </summary>
    Public Overrides Function GetVehicle(Vehicle As VehicleItem) As VehicleItem
        Dim output As VehicleItem = Nothing
        If IsNumeric(Vehicle.VehicleID) Then
            Dim query As String = String.Empty
            query &= " SELECT "
            query &= " 	VEH.VEHID AS VehicleID, "
            query &= " 	VEH.MODELYEAR AS VehicleYear, "
            ' Vehicle 0 takes its make from the free-text VEHICLE column, and every other vehicle
            ' uses MAKE. Text columns are coalesced to '' so the assignments below never receive
            ' DBNull.
            query &= " 	CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake,"
            query &= " 	coalesce(VEH.MODEL,'') AS VehicleModel, "
            query &= " 	coalesce(VEH.VIN,'') AS VIN, "
            query &= " 	coalesce(VEH.LICENSENUM,'') AS License, "
            query &= " 	coalesce(VEH.FLEETVEHNUM,'') AS UnitNo,"
            query &= " 	coalesce(CAST(BOT_Mobile_VehicleImage.ImageUnique AS varchar(50)),'') AS VehicleImage"
            query &= " FROM VEH  LEFT OUTER JOIN"
            query &= " 		BOT_Mobile_VehicleImage ON VEH.VEHID = BOT_Mobile_VehicleImage.VehicleID"
            query &= " WHERE VEH.VEHID = " & Vehicle.VehicleID

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
            If (dt.Rows.Count = 1) Then
                Dim dr As DataRow = dt.Rows(0)
                output = New VehicleItem
                ' The ID is copied from the request rather than read from the row; the two match
                ' because of the WHERE filter.
                output.VehicleID = Vehicle.VehicleID
                ' MODELYEAR is the only selected column not coalesced, so it is checked for DBNull
                ' and Year keeps its default when absent.
                If Not IsDBNull(dr("VehicleYear")) Then
                    output.Year = dr("VehicleYear")
                End If
                output.Make = dr("VehicleMake")
                output.Model = dr("VehicleModel")
                output.License = dr("License")
                output.VIN = dr("Vin")
                output.UnitNumber = dr("UnitNo")
                output.ImageUnique = dr("VehicleImage")
            End If
        End If
        Return output
    End Function
    ''' <summary>
    ''' Lists open orders, meaning those with no cancel date, no invoice date and a status other
    ''' than 'Canceled', sorted by ROID. The inner joins leave out any order whose customer or
    ''' vehicle row does not exist.
    ''' </summary>
    Public Overrides Function GetWorkInProgress() As List(Of WorkOrderItem)
        Dim output As New List(Of WorkOrderItem)
        Dim Query As String = String.Empty
        Query &= " SELECT distinct "
        Query &= "     ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        Query &= "     ROH.CUSTID as CustomerID, "
        ' Customer 0 supplies its name from CUSTNAME, returned in the LASTNAME column; other
        ' customers use LASTNAME.
        Query &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        Query &= "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        Query &= "     coalesce(c.COMPANY,'') AS Company, "
        Query &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        Query &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        Query &= "     coalesce(VEH.MODEL,'') AS VehicleModel,  "
        Query &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal "
        Query &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        Query &= "   WHERE ROH.CANCELEDDATE IS null AND ROH.INVOICEDATE IS null AND ROH.ROSTATUS <> 'Canceled' "
        Query &= "   ORDER BY ROH.ROID; "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each dr As DataRow In dt.Rows
            Dim itm As New WorkOrderItem
            itm.WorkOrderID = dr("OrderID")
            itm.WorkOrderNumber = dr("OrderNumber")
            itm.OdometerIn = dr("OdometerIn")
            itm.OdometerOut = dr("OdometerOut")
            itm.OrderTotal = dr("OrderTotal")
            itm.TaxTotal = dr("TaxTotal")
            ' Maps the status text to the enum; a status matching none of the three strings leaves
            ' WorkOrderType at its default value.
            Select Case dr("OrderType")
                Case "Estimate"
                    itm.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    itm.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    itm.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            ' Customer and vehicle come from inner-joined rows, so these nested items are built
            ' for any non-negative ID, including the 0 records handled by the CASE expressions.
            If dr("CustomerID") >= 0 Then
                Dim c As New CustomerItem
                c.CustomerID = dr("CustomerID")
                c.Company = dr("Company")
                c.FirstName = dr("FirstName")
                c.LastName = dr("LastName")
                itm.Customer = c
            End If
            If dr("VehicleID") >= 0 Then
                Dim v As New VehicleItem
                v.VehicleID = dr("VehicleID")
                If Not IsDBNull(dr("VehicleYear")) Then
                    v.Year = dr("VehicleYear")
                End If
                v.Make = dr("VehicleMake")
                v.Model = dr("VehicleModel")
                itm.Vehicle = v
            End If
            output.Add(itm)
        Next
        Return output
    End Function
    ''' <summary>
    ''' Uses the same projection and joins as GetWorkInProgress but filters on one ROID without the
    ''' open-order conditions, so cancelled or invoiced orders are returned too. Any row count other
    ''' than one returns Nothing.
    ''' </summary>
    Public Overrides Function GetWorkOrder(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim output As WorkOrderItem = Nothing
        Dim Query As String = String.Empty
        Query &= " SELECT distinct "
        Query &= "     ROH.ROID AS OrderID, ROH.RONUM AS OrderNumber,   ROH.ROSTATUS as OrderType, "
        Query &= "     ROH.CUSTID as CustomerID, "
        Query &= "     case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, "
        Query &= "     coalesce(c.FIRSTNAME,'') AS FirstName, "
        Query &= "     coalesce(c.COMPANY,'') AS Company, "
        Query &= "     ROH.VEHID AS VehicleID, VEH.MODELYEAR AS VehicleYear, "
        Query &= "     CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, "
        Query &= "     coalesce(VEH.MODEL,'') AS VehicleModel,  "
        Query &= "     coalesce(ODOMETERIN, 0) AS OdometerIn, coalesce(ODOMETEROUT, 0) AS OdometerOut, TOTAL AS OrderTotal, roh.totaltax AS TaxTotal, ROH.TOTAL - roh.totaltax AS SubTotal"
        Query &= "   FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID "
        ' ToSqlInteger throws when WorkOrderID cannot be converted to a 64-bit integer, so the
        ' query is not run with such an ID.
        Query &= "   WHERE ROH.ROID = " & ToSqlInteger(WorkOrder.WorkOrderID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            Dim itm As New WorkOrderItem
            itm.WorkOrderID = dr("OrderID")
            itm.WorkOrderNumber = dr("OrderNumber")
            itm.OdometerIn = dr("OdometerIn")
            itm.OdometerOut = dr("OdometerOut")
            itm.OrderTotal = dr("OrderTotal")
            itm.TaxTotal = dr("TaxTotal")
            Select Case dr("OrderType")
                Case "Estimate"
                    itm.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    itm.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    itm.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If dr("CustomerID") >= 0 Then
                Dim c As New CustomerItem
                c.CustomerID = dr("CustomerID")
                c.Company = dr("Company")
                c.FirstName = dr("FirstName")
                c.LastName = dr("LastName")
                itm.Customer = c
            End If
            If dr("VehicleID") >= 0 Then
                Dim v As New VehicleItem
                v.VehicleID = dr("VehicleID")
                If Not IsDBNull(dr("VehicleYear")) Then
                    v.Year = dr("VehicleYear")
                End If
                v.Make = dr("VehicleMake")
                v.Model = dr("VehicleModel")
                itm.Vehicle = v
            End If

            output = itm
        End If
        Return output
    End Function
    ''' <summary>
    ''' Reads the order number from the title of the TFrmMain window and loads that order. Nothing
    ''' is returned when the window is absent, when the title lacks the fixed product keyword or all
    ''' three document kinds, or when the parsed text is not numeric.
    ''' </summary>
    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim output As WorkOrderItem = Nothing
        Dim WorkOrderID As String = "-1"
        Dim handle As IntPtr = Win32Helper.FindWindow("TFrmMain", vbNullString)
        If (handle <> 0) Then

            Dim s As String = Strings.Space(32767) '(or some other number, up to approx 2 billion)
            GetWindowText(handle, s, s.Length)
            ' The title must contain a product keyword and one of ESTIMATE, REPAIR ORDER or
            ' INVOICE, compared in upper case.
            If s.ToUpper.Contains("TRACS") And (s.ToUpper.Contains("ESTIMATE") Or s.ToUpper.Contains("REPAIR ORDER") Or s.ToUpper.Contains("INVOICE")) Then
                ' The number is taken between the first '#' and the next ' -'. For a title ending
                ' in 'Repair Order #1234 - Customer', the substring after '#' is '1234 -
                ' Customer', endIndex is 4 and WorkOrderID becomes '1234'. With no '#', IndexOf
                ' gives -1, startIndex is 0, and the whole title is searched for ' -'.
                Dim startIndex As Integer = s.IndexOf("#") + 1
                s = s.Substring(startIndex)

                Dim endIndex As Integer = s.IndexOf(" -")
                ' Without a ' -' after the number, WorkOrderID stays '-1' and no lookup occurs.
                If endIndex >= 0 Then
                    s = s.Substring(0, endIndex)

                    WorkOrderID = s
                End If

            End If
        End If
        ' The '-1' sentinel and IsNumeric check keep GetWorkOrder from being called with text that
        ' ToSqlInteger would reject.
        If Not String.IsNullOrEmpty(WorkOrderID) AndAlso WorkOrderID <> "-1" AndAlso IsNumeric(WorkOrderID) Then
            output = GetWorkOrder(New WorkOrderItem(WorkOrderID))
        End If
        Return output
    End Function
    ''' <summary>
    ''' Upserts a setting: UPDATE OR INSERT ... MATCHING updates the row whose MyKey equals Key, or
    ''' inserts one if none exists. Single quotes in both key and value are doubled so they survive
    ''' inside the literals. A Nothing key is stored as an empty string, and the value is stored in
    ''' its ToString form.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim Query As String
        Query = "update or insert into SharedSettings (MyKey, MyValue) values ('{0}', '{1}') 	matching (MyKey);"
        _DatabaseConnection.Execute(String.Format(Query, If(Key, String.Empty).Replace("'", "''"), Value.ToString.Replace("'", "''")))
    End Sub
    ''' <summary>
    ''' Adds a chat row whose ID comes from the BOT_Mobile_TeamChat_GEN sequence and whose timestamp
    ''' is the server's CURRENT_TIMESTAMP. A Nothing SentToUser writes an unquoted NULL recipient,
    ''' while SentFromUser is read without a check and so must be set.
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim Query As String = " 
                INSERT INTO BOT_Mobile_TeamChat (TEAMCHATID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp )
                VALUES(NEXT VALUE FOR BOT_Mobile_TeamChat_GEN, {0}, {1}, '{2}', CURRENT_TIMESTAMP)
        "
        Query = String.Format(Query, ToSqlInteger(TeamChat.SentFromUser.EmployeeID), If(TeamChat.SentToUser Is Nothing, "NULL", ToSqlInteger(TeamChat.SentToUser.EmployeeID)), TeamChat.MessageText.toParam)

        _DatabaseConnection.Execute(Query)
    End Sub
    ''' <summary>
    ''' GEN_ID advances the template generator by one and RETURNING hands back the new TemplateID,
    ''' so Scalar's result is the ID of the inserted row. New templates are always stored with
    ''' TemplateShow = 1.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim output As String = String.Empty
        output &= " INSERT INTO BOT_Text_Template(TemplateID,TemplateName,TemplateMessage,TemplateShow) "
        output &= " VALUES(GEN_ID(BOT_Text_Template_GEN, 1),'{0}','{1}',1)"
        output &= " RETURNING TemplateID;"
        output = String.Format(output, TextTemplate.Title.Parameter, TextTemplate.Description.Parameter)
        Return _DatabaseConnection.Scalar(output)
    End Function
    ''' <summary>
    ''' Writes one message log row. A missing customer or empty CustomerID is replaced, on the
    ''' caller's own object, by a CustomerItem whose ID is the text 'NULL'. That sentinel becomes an
    ''' unquoted SQL NULL in CustID below, while any other ID goes through ToSqlInteger. Returns
    ''' True once Execute returns.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        Dim output As Boolean = False
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If

        Dim Query As String = String.Empty
        Query &= " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        Query &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"
        Query = String.Format(Query, _
                              TextMessage.Phone.Parameter, _
                              TextMessage.Message.Parameter, _
                              TextMessage.TimeSent.ToString(firebirdDateFormat), _
                              TextMessageItem.DirectionToString(TextMessage.Direction), _
                              If(TextMessage.Customer.CustomerID = "NULL", "NULL", ToSqlInteger(TextMessage.Customer.CustomerID)), _
                              TextMessage.MessageGuid.ToString().Replace("'", "''"), _
                              TextMessage.ContactName.Parameter, _
                              TextMessage.MediaUrl.Parameter)
        _DatabaseConnection.Execute(Query)
        output = True
        Return output
    End Function
    ''' <summary>
    ''' Reports a single-location setup unconditionally.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Appointments are stored as repair orders, so AppointmentID is the ROID being updated. The
    ''' format arguments are listed as ID, note and date to match {0}, {1} and {2}, although the SQL
    ''' text uses them in the order {1}, {2}, {0}.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)

        Dim Query As String = "UPDATE ROH SET  RONOTE = '{1}', SCHEDDATE = '{2}' WHERE roid = {0}"

        Query = String.Format(Query, ToSqlInteger(Appointment.AppointmentID), Appointment.Note.Parameter, Appointment.AppointmentDate.ToString(firebirdDateFormat))
        _DatabaseConnection.Execute(Query)
    End Sub
    ''' <summary>
    ''' Overwrites the name and message of the template with TextTemplate.ID, leaving TemplateShow
    ''' unchanged. The arguments follow the placeholder numbers, not their order in the SQL text.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim Query As String = String.Empty
        Query &= " UPDATE BOT_Text_Template "
        Query &= "     SET TemplateName = '{1}', "
        Query &= "         TemplateMessage = '{2}' "
        Query &= "   WHERE TemplateID = {0} "

        Query = String.Format(Query, ToSqlInteger(TextTemplate.ID), TextTemplate.Title.Parameter, TextTemplate.Description.Parameter)
        _DatabaseConnection.Execute(Query)
    End Sub

    ''' <summary>
    ''' Estimates miles per day from the vehicle's earliest invoiced order (ascending invoicedate,
    ''' FIRST 1) to today, using the larger of that order's two odometer readings. Example: a
    ''' reading of 50000 posted 100 days ago and a CurrentOdometer of 53000 give 3000 / 100 = 30. It
    ''' returns 0 when there is no qualifying order, when that order was invoiced today, or when the
    ''' current reading is below the stored one.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerPerDay(Vehicle As VehicleItem, ByVal CurrentOdometer As Integer) As Integer
        Dim output As Integer = 0

        Dim Query As String = String.Empty
        ' IIF picks OdometerIn when it exceeds OdometerOut and OdometerOut otherwise. COALESCE
        ' turns a null result into 0, which the > 1 filter then drops.
        Query &= "  SELECT FIRST 1 COALESCE(IIF(OdometerIn > OdometerOut, OdometerIn, OdometerOut), 0) As Odom,  invoicedate  as dateposted "
        Query &= "   FROM ROH WHERE  COALESCE(IIF(OdometerIn > OdometerOut, OdometerIn, OdometerOut), 0) > 1 AND invoicedate  IS NOT NULL and vehID = {0}"
        Query &= "   ORDER BY invoicedate "
        Query = String.Format(Query, ToSqlInteger(Vehicle.VehicleID))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
        If dt.Rows.Count > 0 Then
            Dim OdometerIn As Integer = dt.Rows(0)("Odom")
            Dim DatePosted As Date = dt.Rows(0)("DatePosted")

            Dim OdometerOut As Integer = CurrentOdometer
            Dim InvoiceDate As Date = Date.Today

            Dim TotalDays As Integer

            TotalDays = DateDiff(DateInterval.Day, DatePosted, InvoiceDate) 'no need to add 1

            Dim TotalMiles As Integer = OdometerOut - OdometerIn
            If TotalDays > 0 Then
                ' Dividing Integers with / yields a Double, which is rounded when stored in the
                ' Integer output. So 3050 miles over 100 days gives 30.5, which banker's rounding
                ' turns into 30.
                output = TotalMiles / TotalDays
                If output < 0 Then
                    output = 0
                End If
            End If
        End If

        Return output
    End Function

    ''' <summary>
    ''' Creates an appointment as a new repair order by selecting from the INSERT_ROMOB_NEW_ROH
    ''' procedure, passing customer, vehicle and note, with the schedule set to 17:00 on the
    ''' appointment day. The returned value is stored in AppointmentID as the new ROID, which must
    ''' happen before the UPDATE that follows.
    ''' </summary>
    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem

        ' Placeholder {3} is the note and {2} the date part; the remaining literal arguments go to
        ' the procedure unchanged.
        Dim Query As String = "SELECT * FROM INSERT_ROMOB_NEW_ROH ({0}, {1},'{3}','N','','', '{2} 17:00:00','','', 0)"

        Query = String.Format(Query, ToSqlInteger(Appointment.Customer.CustomerID), ToSqlInteger(Appointment.Vehicle.VehicleID), Appointment.AppointmentDate.ToString("yyyy-MM-dd"), Appointment.Note.Parameter)


        Appointment.AppointmentID = _DatabaseConnection.Scalar(Query)

        ' Replaces the fixed 17:00 schedule with the appointment's actual date and time to the
        ' minute, so a 09:30 booking is saved as 09:30.
        _DatabaseConnection.Execute(String.Format("UPDATE ROH SET SCHEDDATE = '{0}' WHERE ROID = {1}", Appointment.AppointmentDate.ToString("yyyy-MM-dd HH:mm"), ToSqlInteger(Appointment.AppointmentID)))
        Return Appointment
    End Function

    ''' <summary>
    ''' Returns all blackout dates in ascending order, added as the column delivers them, including
    ''' any time part.
    ''' </summary>
    Public Overrides Function GetBlackOutDates() As List(Of Date)
        Dim Results As New List(Of Date)

        Dim Query As String = "SELECT BlackOutDate FROM BOT_LSP_BlackOut ORDER BY BlackOutDate"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each dr As DataRow In dt.Rows
            Results.Add(dr("BlackOutDate"))
        Next

        Return Results
    End Function
    ''' <summary>
    ''' Both sides are cast to DATE, so every blackout on that calendar day is removed whatever time
    ''' it was stored with.
    ''' </summary>
    Public Overrides Sub DeleteBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("DELETE FROM  BOT_LSP_BlackOut WHERE CAST(BlackOutDate AS DATE) = CAST('{0}' AS DATE)", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    ''' <summary>
    ''' Only the date part is written, formatted yyyy-MM-dd, with the ID taken from the
    ''' BOT_LSP_BlackOut_GEN sequence. The code does not look for an existing row for that day
    ''' first.
    ''' </summary>
    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("INSERT INTO  BOT_LSP_BlackOut (BlackoutID, BlackOutDate) VALUES (NEXT VALUE FOR BOT_LSP_BlackOut_GEN, '{0}')", BlackOutDate.Date.ToString("yyyy-MM-dd")))
    End Sub

    ''' <summary>
    ''' Saves a service recommendation only when a canned job can be resolved. The ID comes first
    ''' from Recommendation.CannedJob, otherwise from the first item on the linked work order whose
    ''' item category equals Recommendation.Category. If neither gives an ID, nothing is written and
    ''' the item is returned with its RecommendationID untouched.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Dim Query As String
        'Determine Cannedjobid
        Dim CannedJobID As String = String.Empty
        If Recommendation.CannedJob IsNot Nothing Then

            CannedJobID = Recommendation.CannedJob.CannedJobID
        End If
        If CannedJobID = String.Empty Then
            If Recommendation.WorkOrder IsNot Nothing Then
                Query = String.Empty

                Query &= " SELECT FIRST 1 a.ITEMID "
                Query &= "   FROM ROITEM a INNER JOIN ITEM b ON b.ITEMID = a.ITEMID "
                Query &= "  WHERE ROID = {0} "
                Query &= "  AND b.CATEGORY = '{1}'"
                Query = String.Format(Query, ToSqlInteger(Recommendation.WorkOrder.WorkOrderID), Recommendation.Category.Parameter)

                ' The scalar result goes through CheckDbNull with String.Empty as fallback; an
                ' empty CannedJobID then skips the insert below.
                CannedJobID = Utilities.CheckDbNull(_DatabaseConnection.Scalar(Query), String.Empty)
            End If
        End If
        'Get CannedJobID from RO based on PartCategory
        If CannedJobID <> String.Empty Then


            ' The new RSID is drawn from RSID_GEN before the insert. RDB$DATABASE is Firebird's
            ' one-row system table, so the SELECT returns a single value.
            Recommendation.RecommendationID = _DatabaseConnection.Scalar("SELECT GEN_ID(RSID_GEN, 1) FROM RDB$DATABASE")


            Query = String.Empty
            Query = " INSERT INTO RECSERV(RSID, CUSTID, VEHID, ITEMID, MLGINC, DAYINC, MLGDLIN, DAYDLIN, NEXTDAYDLIN, CYCLIC, PERFORMED, NOTE, PROJECTED)"
            ' {5} is the odometer written to MLGDLIN and {4} the recommended date written to both
            ' DAYDLIN and NEXTDAYDLIN. {3} is the note and {6} the canned job ITEMID. Mileage and
            ' day increments are 0, and the CYCLIC, PERFORMED and PROJECTED flags are 'N'.
            Query &= " VALUES ({0},{1},{2},{6},0,0,{5},'{4}','{4}','N','N','{3}','N');"
            Query = String.Format(Query, _
                                  ToSqlInteger(Recommendation.RecommendationID), _
                                  ToSqlInteger(Recommendation.Customer.CustomerID), _
                                  ToSqlInteger(Recommendation.Vehicle.VehicleID), _
                                  Recommendation.RecommendText.Parameter, _
                                  Recommendation.RecommendDate.ToString("yyyy-MM-dd HH:mm:ss"), _
                                  ToSqlInteger(Recommendation.RecommendOdometer), _
                                  ToSqlInteger(CannedJobID))
            _DatabaseConnection.Execute(Query)
        End If
        Return Recommendation
    End Function

    ''' <summary>
    ''' Reads the odometer fields off the open work order form by walking its window tree by class
    ''' name. The path runs from the main frame through the MDI client, work order form, panel, tab
    ''' control and page control to the third TTabSheet. Inside that sheet it takes the second
    ''' TPanel, then that panel's first TPanel and its group box. The first two TwwDBEdit controls
    ''' there are read as odometer in and out.
    ''' </summary>
    Public Overrides Function GetVehicleOdometerFromScreen() As Integer
        Dim handle As IntPtr = Win32Helper.FindWindow("TFrmMain", vbNullString)
        Dim handleMDIClient As IntPtr = Win32Helper.FindWindowEx(handle, 0, "MDIClient", vbNullString)
        Dim handleTFrmWO As IntPtr = Win32Helper.FindWindowEx(handleMDIClient, 0, "TFrmWO", vbNullString)
        Dim handleTPanel As IntPtr = Win32Helper.FindWindowEx(handleTFrmWO, 0, "TPanel", vbNullString)
        Dim handleTExtTabControl As IntPtr = Win32Helper.FindWindowEx(handleTPanel, 0, "TExtTabControl", vbNullString)
        Dim handleTExtPageControl As IntPtr = Win32Helper.FindWindowEx(handleTExtTabControl, 0, "TExtPageControl", vbNullString)
        Dim handleTTabSheet As IntPtr = Win32Helper.FindWindowEx(handleTExtPageControl, 0, "TTabSheet", vbNullString)
        ' Passing the previous handle as the child-after argument makes FindWindowEx return the
        ' next sibling of that class. These two calls therefore advance from the first TTabSheet
        ' to the third, and the same pattern picks the second TPanel below.
        handleTTabSheet = Win32Helper.FindWindowEx(handleTExtPageControl, handleTTabSheet, "TTabSheet", vbNullString)
        handleTTabSheet = Win32Helper.FindWindowEx(handleTExtPageControl, handleTTabSheet, "TTabSheet", vbNullString)
        handleTPanel = Win32Helper.FindWindowEx(handleTTabSheet, 0, "TPanel", vbNullString)
        handleTPanel = Win32Helper.FindWindowEx(handleTTabSheet, handleTPanel, "TPanel", vbNullString)
        handleTPanel = Win32Helper.FindWindowEx(handleTPanel, 0, "TPanel", vbNullString)
        Dim handleTGroupBox As IntPtr = Win32Helper.FindWindowEx(handleTPanel, 0, "TGroupBox", vbNullString)
        Dim handleTwwDBEditIn As IntPtr = Win32Helper.FindWindowEx(handleTGroupBox, 0, "TwwDBEdit", vbNullString)
        Dim handleTwwDBEditOut As IntPtr = Win32Helper.FindWindowEx(handleTGroupBox, handleTwwDBEditIn, "TwwDBEdit", vbNullString)
        Dim OdometerIn As String = Win32Helper.GetTextFromHandle(handleTwwDBEditIn)
        Dim OdometerOut As String = Win32Helper.GetTextFromHandle(handleTwwDBEditOut)
        ' A field whose text is not numeric counts as 0, so returning the larger reading means an
        ' empty out field still yields the in reading.
        Dim OdomIn As Integer = If(IsNumeric(OdometerIn), CInt(OdometerIn), 0)
        Dim OdomOut As Integer = If(IsNumeric(OdometerOut), CInt(OdometerOut), 0)
        Return If(OdomIn > OdomOut, OdomIn, OdomOut)
    End Function

    ''' <summary>
    ''' ODBC binds ? placeholders by position and ignores the parameter names. The AddWithValue
    ''' calls must therefore stay in the same order as the column list, whose ID comes from GEN_ID.
    ''' </summary>
    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim Query As String = String.Empty
        Query &= " INSERT INTO  BOT_LSP_AutoPrint (AutoPrintID, PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData)"
        Query &= " VALUES (GEN_ID(BOT_LSP_AutoPrint_GEN, 1), ?, ?, ?, ?, ?, ?)"

        Dim aCommand As New OdbcCommand(Query)
        aCommand.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        aCommand.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        aCommand.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        aCommand.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        aCommand.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        aCommand.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)

        _DatabaseConnection.Execute(aCommand)
    End Sub

    ''' <summary>
    ''' Finds the owning customer through VEH.CUSTID and loads the full record with GetCustomer. A
    ''' Nothing vehicle, a vehicle with no matching customer or a non-numeric result returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetCustomerFromVehicle(Vehicle As VehicleItem) As CustomerItem
        Dim output As CustomerItem = Nothing
        If (Vehicle IsNot Nothing) Then
            Dim Query As String = String.Empty
            Query &= "              SELECT        FIRST 1  CUSTOMER.CUSTID AS CustomerID"
            Query &= "              FROM             CUSTOMER INNER JOIN"
            Query &= "                                       VEH ON CUSTOMER.CUSTID = VEH.CUSTID"
            Query &= "              WHERE VEH.VEHID = {0}"
            Query = String.Format(Query, ToSqlInteger(Vehicle.VehicleID))
            ' FIRST 1 limits the result to a single customer ID, which is taken as text.
            Dim Result As String = _DatabaseConnection.Scalar(Query)
            If Result IsNot Nothing AndAlso IsNumeric(Result) Then
                output = GetCustomer(New CustomerItem(Result))
            End If
        End If
        Return output
    End Function

    ''' <summary>
    ''' Deletes the recommendation row by RSID; an ID that matches no row deletes nothing.
    ''' </summary>
    Public Overrides Sub DeleteRecommendation(Recommendation As RecommendationItem)
        _DatabaseConnection.Execute("DELETE FROM RECSERV WHERE RSID = " & ToSqlInteger(Recommendation.RecommendationID))
    End Sub
    ''' <summary>
    ''' Converts an ID to invariant-culture integer text for splicing into SQL. Convert.ToInt64
    ''' accepts numeric types and integer strings and returns 0 for Nothing. It throws for other
    ''' text, so '42' becomes 42, while 'abc' stops the caller before any SQL runs.
    ''' </summary>
    Private Shared Function ToSqlInteger(Value As Object) As String
        Return Convert.ToInt64(Value, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Turns canned-job rows into items and needs CannedJobID, Name, Description, CategoryID and
    ''' Category columns. Missing category values become empty strings. DisplayName joins name and
    ''' description, so 'Brakes' and 'Front pads' give 'Brakes - Front pads'.
    ''' </summary>
    Private Function ParseCannedJobsDataTable(Results As DataTable) As List(Of CannedJobItem)
        Dim output As New List(Of CannedJobItem)

        For Each dr As DataRow In Results.Rows
            Dim itm As New CannedJobItem
            itm.CannedJobID = dr("CannedJobID")
            itm.Name = dr("Name")
            itm.Description = dr("Description")
            itm.CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            itm.Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
            itm.DisplayName = itm.Name & " - " & itm.Description
            output.Add(itm)
        Next

        Return output

    End Function
End Class
