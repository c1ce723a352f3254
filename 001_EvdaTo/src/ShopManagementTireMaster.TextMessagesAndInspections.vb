Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
#Disable Warning IDE1006 ' Naming Styles

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    ''' <summary>
    ''' Cached result of GetDatabaseConnectionSettings, set only when a candidate login connects;
    ''' while it is Nothing, each call to that method probes the candidates again.
    ''' </summary>
    Private _DatabaseConnectionSettings As DatabaseConnectionSettings

    ''' <summary>
    ''' Records the lube sticker choice only when the work order and its vehicle are present and
    ''' VehicleID is numeric; in any other case the method returns without writing anything or
    ''' raising an error.
    ''' </summary>
    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    SetAuthentication()

                    ' DatePerformed comes from the server's getdate(), so the stored time follows
                    ' the database clock rather than the caller's.
                    Dim SQL As String = "INSERT INTO BOT_LSP_Selection (LocationID, VehicleID, VehicleLocationID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, ?, ?, getdate())"
                    Dim Command As New OdbcCommand(SQL)
                    ' ODBC binds "?" markers by position and ignores parameter names, so these
                    ' seven Add calls must stay in the same order as the column list.
                    Command.Parameters.AddWithValue("@LocationID", GetLocationID())
                    Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    Command.Parameters.AddWithValue("@VehicleLocationID", LubeSticker.WorkOrder.Vehicle.LocationID)
                    Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(Command)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Upserts one key/value pair for the current location as a single text batch that checks for
    ''' an existing row first. {0} is the key, {1} the value and {2} the unquoted location ID.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        SetAuthentication()
        Dim sb As String = String.Empty
        sb += " if exists (select * from  SharedSettings where [KEY] = '{0}' AND LocationID = {2} ) "
        sb += " THEN "
        sb += "    update  SharedSettings set [value] = '{1}'"
        sb += "    where [key] = '{0}'  AND LocationID = {2} "
        sb += " else "
        sb += "    insert into  SharedSettings ([key], [value], LocationID) "
        sb += "    values ('{0}', '{1}', {2}) "
        sb += " end if"

        ' Doubling apostrophes keeps the value inside its quoted literal; for example O'Brien is
        ' sent as O''Brien and stored as O'Brien.
        _DatabaseConnection.Execute(String.Format(sb, Parameter(Key), Value.ToString.Replace("'", "''"), GetLocationID))
    End Sub

    ''' <summary>
    ''' Gives the recommendation the first checklist template ID that this vehicle does not yet use
    ''' in VEHSVC, then inserts a row under that ID. For example, template IDs 10, 11 and 12 with 10
    ''' already used leave 11 and 12, so RecommendationID becomes 11. If every ID is taken, or the
    ''' checklist ID is missing or not numeric, nothing is inserted. The same object is returned
    ''' either way, with its RecommendationID unchanged in those cases.
    ''' </summary>
    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Dim ChecklistID As String = CheckRecommendationData()
        If ChecklistID IsNot Nothing Then
            ' The checklist ID is concatenated into the next query without quotes, so only a
            ' numeric value goes on.
            If IsNumeric(ChecklistID) Then
                Dim Categories As List(Of String) = _DatabaseConnection.FillList("SELECT ID FROM SVCCHECKLISTTEMPLATE WHERE CHECKLISTID = " & ChecklistID)

                Dim SQL As String = "SELECT ID FROM VEHSVC WHERE VHNO = '{0}' AND VHNO_S = '{1}'"
                SQL = String.Format(SQL, Parameter(Recommendation.Vehicle.VehicleID), Parameter(Recommendation.Vehicle.LocationID))
                Dim Existing As List(Of String) = _DatabaseConnection.FillList(SQL)

                ' Matching uses exact string equality, and each Remove drops only the first equal
                ' entry, so both queries must return IDs in the same text form.
                For Each Cat As String In Existing
                    Categories.Remove(Cat)
                Next

                If Categories.Count > 0 Then
                    Recommendation.RecommendationID = Categories(0)
                    'Tiremaster does not show the name of the item for recommendations,so we are putting it in notes too
                    SetAuthentication()
                    ' Recommended, Printed, ECUCD and ECUCD_S get the same fixed numbers on every
                    ' insert. CREATED is written to minute precision.
                    SQL = " INSERT INTO VEHSVC (ID, SITENO, VHNO, VHNO_S, Recommended, Notes, Printed, ECUCD, ECUCD_S, CREATED )"
                    SQL += " VALUES ({0}, {1}, '{2}', '{3}', 3, '{4}', 0, 2, 1, '{5}' )"
                    SQL = String.Format(SQL, Recommendation.RecommendationID, GetLocationID, Parameter(Recommendation.Vehicle.VehicleID), Parameter(Recommendation.Vehicle.LocationID),
                                        Parameter(Recommendation.RecommendText), Recommendation.RecommendDate.ToString("yyyy-MM-dd HH:mm"))
                    _DatabaseConnection.Execute(SQL)
                End If
            End If
        End If
        Return Recommendation
    End Function

    ''' <summary>
    ''' Stores a team chat message. When there is no recipient, both recipient columns get DBNull.
    ''' The timestamp comes from the server's GETDATE().
    ''' </summary>
    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        SetAuthentication()
        Dim sb As String = String.Empty
        sb += " INSERT INTO  BOT_Mobile_TeamChat (LocationID, SentFromUserID, SentFromUserLocationID, SentToUserID, SentToUserLocationID, MessageText, DateTimeStamp )"
        sb += "      VALUES  (?, ?, ?, ?,?,?, GETDATE())"
        Dim Command As New OdbcCommand(sb)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentFromUserLocationID", TeamChat.SentFromUser.LocationID)
        ' If() with DBNull.Value as one branch makes the result type Object, so an employee ID or
        ' DBNull can go into the same parameter.
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        Command.Parameters.AddWithValue("@SentToUserLocationID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.LocationID, DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Inserts the template and reads its new identity value in the same batch. The scalar comes
    ''' back as a numeric value, and CInt converts it into the returned template ID.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        SetAuthentication()
        Dim sb As String = String.Empty
        sb += " INSERT INTO  BOT_Text_Template(TemplateName, TemplateMessage) "
        sb += " VALUES('{0}', '{1}') "
        sb += " SELECT @@identity "

        sb = String.Format(sb, Parameter(TextTemplate.Title), Parameter(TextTemplate.Description))
        Return CInt(_DatabaseConnection.Scalar(sb))
    End Function

    ''' <summary>
    ''' Writes one text message row and returns True once Execute returns; an exception from Execute
    ''' propagates instead of returning False.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        SetAuthentication()
        Dim Result As Boolean = False
        ' A missing customer, or one with an empty ID, is replaced on the caller's object by a
        ' CustomerItem whose ID and location are the text "NULL". QuotedValueOrNull then turns
        ' that text into a bare SQL NULL.
        If TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
            TextMessage.Customer.LocationID = "NULL"
        End If
        Dim sb As String = String.Empty
        sb += " INSERT INTO  BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, CustLocationID, msgGUID, CustName, LocationID, MediaUrl)"
        sb += " VALUES('{0}','{1}','{2}','{3}',{4},{5},'{6}','{7}', {8},'{9}')"

        ' {4} and {5} carry their own quotes or NULL from QuotedValueOrNull. {8} is the unquoted
        ' location ID. Direction is stored as the text from DirectionToString.
        sb = String.Format(sb, Parameter(TextMessage.Phone), Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("yyyy-MM-dd HH:mm"),
                           TextMessageItem.DirectionToString(TextMessage.Direction), QuotedValueOrNull(TextMessage.Customer.CustomerID), QuotedValueOrNull(TextMessage.Customer.LocationID),
                           TextMessage.MessageGuid, Parameter(TextMessage.ContactName), GetLocationID, Parameter(TextMessage.MediaUrl))

        _DatabaseConnection.Execute(sb)
        Result = True
        Return Result
    End Function

    ''' <summary>
    ''' Turns the "NULL" marker text into a bare SQL NULL and quotes and escapes any other value, so
    ''' "123" becomes '123'. A real value spelled exactly NULL is also written as SQL NULL.
    ''' </summary>
    Private Function QuotedValueOrNull(Value As String) As String
        If Value = "NULL" Then Return "NULL"
        Return "'" & Parameter(Value) & "'"
    End Function

    ''' <summary>
    ''' Always reports multiple locations, in line with the LocationID and SITENO pairs that key the
    ''' rows throughout this class.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs the text returned by GetStoreConnectionSQL first, in the same batch, and then updates
    ''' the schedule row. {0} is the appointment ID, {1} the note, and {2} and {3} the start and end
    ''' times to the second.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        SetAuthentication()
        Dim sb As String = String.Empty
        sb += GetStoreConnectionSQL()
        sb += "  UPDATE SCHEDULE "
        sb += "  	SET NOTES = '{1}',"
        sb += "  		SCHEDDATE = '{2}',"
        sb += "  		SCHEDENDDATE = '{3}'"
        sb += "  WHERE SCHEDULEID = '{0}'"

        sb = String.Format(sb, Parameter(Appointment.AppointmentID), Appointment.Note.toParam, Appointment.AppointmentDate.ToString("yyyy-MM-dd HH:mm:ss"), Appointment.AppointmentEndDate().ToString("yyyy-MM-dd HH:mm:ss"))
        _DatabaseConnection.Execute(sb)
    End Sub

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        SetAuthentication()
        ' The statement has no WHERE clause, so every row in BOT_DbVersion gets the new number.
        _DatabaseConnection.Execute("UPDATE BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    ''' <summary>
    ''' The template ID goes in as the unquoted numeric {0}, while the name and message are escaped
    ''' by Parameter and quoted.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        SetAuthentication()
        Dim sb As String = String.Empty
        sb += " UPDATE  [BOT_Text_Template]"
        sb += "    SET [TemplateName] = '{1}' "
        sb += "       ,[TemplateMessage] = '{2}' "
        sb += "  WHERE [TemplateID] = {0}"

        sb = String.Format(sb, TextTemplate.ID, Parameter(TextTemplate.Title), Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(sb)
    End Sub

    ''' <summary>
    ''' Returns a fixed identifier string; this method opens no connection.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Return "tiremaster"
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        ' This is a hard delete by coupon ID, unlike the inspection tables below, which mostly set
        ' IsDeleted.
        Dim Command As New OdbcCommand("DELETE FROM  BOT_Report_Coupons WHERE CouponID = ?")
        Command.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' This override has no body, so the call has no effect and raises no error.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    ''' <summary>
    ''' Soft-deletes an inspection point only when no live group under a live template links to it.
    ''' Returns True when the flag was set and False when the point is still in use.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        SetAuthentication()
        Dim Result As Boolean = False

        Dim sb As String = String.Empty
        sb = " SELECT        COUNT( BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        sb += " FROM             BOT_MPI_GroupPoint INNER JOIN"
        sb += "                          BOT_MPI_Group ON  BOT_MPI_GroupPoint.MPIGroupID =  BOT_MPI_Group.MPIGroupID INNER JOIN"
        sb += "                           BOT_MPI_Header ON  BOT_MPI_Group.MPIHeaderID =  BOT_MPI_Header.MPIHeaderID"
        ' The inner joins and IsDeleted filters count only links under groups and headers that are
        ' not deleted. For example, a point linked only inside a deleted template counts 0 and can
        ' be deleted.
        sb += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND  BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = CInt(_DatabaseConnection.Scalar(String.Format(sb, MPIPointID)))

        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE  BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If

        Return Result
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        SetAuthentication()
        ' Sets the IsDeleted flag so the canned item row stays in the table.
        _DatabaseConnection.Execute(String.Format("UPDATE  BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' Matching both the canned job ID and the point ID removes only this link; the same job
        ' stays linked to other points.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        ' Soft-deletes only the header. Its groups keep their own flags, but
        ' DeleteInspectionPoint's count already ignores groups under a deleted header.
        Dim Command As New OdbcCommand("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = ?")
        Command.Parameters.AddWithValue("@MPIHeaderID", MPIHeaderID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        SetAuthentication()
        ' Flags the group as deleted; its point links stay in BOT_MPI_GroupPoint but no longer
        ' count as uses.
        _DatabaseConnection.Execute(String.Format(" UPDATE  BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID))
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        ' Hard-deletes only the link between the group and the point; the point row in
        ' BOT_MPI_Point is untouched.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID))
    End Sub

    ''' <summary>
    ''' This override has no body, so the call has no effect and raises no error.
    ''' </summary>
    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    ''' <summary>
    ''' This override has no body, so the call has no effect and raises no error.
    ''' </summary>
    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        ' This back end always returns an empty calendar list.
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Result As New List(Of CouponItem)
        Dim SQL As String = String.Empty
        ' The inner join to INVCAT drops coupons whose category has no inventory category row. The
        ' selected columns must be non-null, because CStr throws on DBNull.
        SQL += " SELECT   DISTINCT      BOT_Report_Coupons.CouponID,  BOT_Report_Coupons.CategoryID,  BOT_Report_Coupons.CouponTitle,  BOT_Report_Coupons.CouponDescription,  BOT_Report_Coupons.CouponDisclaimer, "
        SQL += "                           INVCAT.NAME AS CategoryDescription"
        SQL += " FROM             BOT_Report_Coupons INNER JOIN"
        SQL += "                           INVCAT ON  BOT_Report_Coupons.CategoryId =  INVCAT.CAT"
        Dim Rows As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Rows.Rows
            Result.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next
        Return Result
    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Result As New List(Of CouponItem)
        Dim SQL As String = String.Empty
        ' Narrows the coupons to categories that appear on transaction lines of invoices sharing
        ' the work order's customer and vehicle. The chain is WINVOICE (the given order) to
        ' HINVOICE (same customer and vehicle) to TRANS (lines on those invoices) to INVCAT to the
        ' coupon. DISTINCT collapses the repeats that arise when several lines share a category.
        SQL += "  SELECT   DISTINCT      BOT_Report_Coupons.CouponID,  BOT_Report_Coupons.CategoryID,  BOT_Report_Coupons.CouponTitle,  BOT_Report_Coupons.CouponDescription,  BOT_Report_Coupons.CouponDisclaimer, "
        SQL += "                            INVCAT.NAME AS CategoryDescription"
        SQL += "  FROM             BOT_Report_Coupons INNER JOIN"
        SQL += "                            INVCAT ON  BOT_Report_Coupons.CategoryId =  INVCAT.CAT INNER JOIN"
        SQL += "                            TRANS ON INVCAT.CAT = TRANS.CAT INNER JOIN"
        SQL += "                            HINVOICE ON TRANS.SITENO = HINVOICE.SITENO AND TRANS.INVOICE = HINVOICE.INVOICE INNER JOIN"
        SQL += "                            WINVOICE ON HINVOICE.CUCD = WINVOICE.CUCD AND HINVOICE.CUCD_S = WINVOICE.CUCD_S "
        SQL += "                            				AND HINVOICE.VHNO = WINVOICE.VHNO AND HINVOICE.VHNO_S = WINVOICE.VHNO_S"
        SQL += "  WHERE WINVOICE.INVOICE = '{0}' AND WINVOICE.SITENO = '{1}'"
        SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID), Parameter(WorkOrder.LocationID))
        Dim Rows As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Rows.Rows
            Result.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next
        Return Result
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        ' Once a working login has been found, later calls reuse it without probing again.
        If _DatabaseConnectionSettings IsNot Nothing Then Return _DatabaseConnectionSettings

        Dim Config As New ConnectionConfig

        Dim DatabaseConnection As DatabaseConnectionManager = Nothing
        Dim TestSettings As New List(Of DatabaseConnectionSettings)

        ' The candidate logins all use the DSN from ConnectionConfig and are tried in list order;
        ' the first one that connects wins.
        TestSettings.Add(New DatabaseConnectionSettings("company", "<DB_PASSWORD_1>", Config.DSN))
        TestSettings.Add(New DatabaseConnectionSettings("company", "<DB_PASSWORD_2>", Config.DSN))
        TestSettings.Add(New DatabaseConnectionSettings("ralrovex", "<DB_PASSWORD_3>", Config.DSN))

        For Each TestSetting As DatabaseConnectionSettings In TestSettings
            DatabaseConnection = New DatabaseConnectionManager(TestSetting)
            If DatabaseConnection.IsValidConnection() Then
                _DatabaseConnectionSettings = TestSetting
                Return TestSetting
            End If
        Next

        ' When no candidate connects, a new empty settings object is returned but not cached, so
        ' the next call probes all candidates again.
        Return New DatabaseConnectionSettings 'Return blank settings

    End Function


    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Result As New List(Of InspectionPointItem)
        ' Rows are read in SequenceNo order, so the list keeps the inspection's point order.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim Detail As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Detail.Rows
            Dim Point As New InspectionPointItem
            Point.MPIDetailID = CInt(Row("MPIDetailID"))
            Point.Category = CStr(Row("Category"))
            Point.GroupName = CStr(Row("GroupName"))
            Point.MonthInterval = CInt(Row("MonthInterval"))
            Point.MileInterval = CInt(Row("MileInterval"))
            Point.Description = CStr(Row("Description"))
            Point.RecommendText = CStr(Row("RecommendText"))
            Point.Note = CStr(Row("Note"))
            ' The stored integer is cast straight to PointDecision, so the column must hold one of
            ' that enum's underlying values.
            Point.Decision = CType(CInt(Row("Decision")), InspectionPointItem.PointDecision)
            Point.Sequence = CInt(Row("SequenceNo"))
            ' A detail row with no linked point gets -1. Every other column read here must be
            ' non-null, or the conversion throws.
            Point.MPIPointID = CInt(CheckDbNull(Row("MPIPointID"), -1))
            Result.Add(Point)
        Next
        Return Result
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As System.Data.DataTable
        Dim SQL As String = String.Empty
        ' Returns the raw detail table for upload, with a null LastMiles sent as 0. There is no
        ' ORDER BY, so the row order is not guaranteed.
        SQL += "                  SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, ISNULL(t.LastMiles, 0) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        SQL += "                 t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        SQL += "                 FROM         BOT_Mobile_MPI_Detail t"
        SQL += "                  WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Result As New InspectionItem
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Head As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' The item is filled only when exactly one header row matches. Otherwise an empty
        ' InspectionItem is returned, with MPIID still at its default.
        If Head.Rows.Count = 1 Then
            Dim Row As DataRow = Head.Rows(0)

            Result.MPIID = MPIID
            ' Each related object is loaded by its own Get call, so one header load issues several
            ' more queries.
            Result.WorkOrder = GetWorkOrder(New WorkOrderItem(CStr(Row("RepairOrderID")), CStr(Row("RepairOrderLocationID"))))
            Result.Customer = GetCustomer(New CustomerItem(CStr(Row("CustID")), CStr(Row("CustLocationID"))))
            Result.Vehicle = GetVehicle(New VehicleItem(CStr(Row("VehicleID")), (CStr(Row("VehicleLocationID")))))
            ' A technician is loaded only when TechnicianID is not null; otherwise Technician is
            ' left unset.
            If Not IsDBNull(Row("TechnicianID")) Then Result.Technician = GetEmployee(New EmployeeItem(CStr(Row("TechnicianID")), CStr(Row("TechnicianLocationID"))))
            Result.MPIHeaderID = CStr(Row("MPITypeID"))
            Result.Odometer = CInt(Row("Odometer"))
            Result.DateTimeStamp = CDate(Row("DateTimeStamp"))
            Result.OrderTotalBeforeInspection = CDec(CheckDbNull(Row("OrderTotalBeforeInspection"), 0))
            Result.Title = CStr(Row("ReportTitle"))
            Result.Status = CStr(Row("InspectionStatus"))
            ' A null start or end time becomes Nothing, and CDate(Nothing) gives Date.MinValue,
            ' 1/1/0001 00:00.
            Result.StartDateTime = CDate(CheckDbNull(Row("StartDateTime"), Nothing))
            Result.EndDateTime = CDate(CheckDbNull(Row("EndDateTime"), Nothing))
            Result.OrderRevisionID = CStr(CheckDbNull(Row("OrderRevisionID"), String.Empty))
        End If
        Return Result
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As System.Data.DataTable
        Dim SQL As String = String.Empty
        SQL += "                                 SELECT"
        SQL += "                                     BOT_Mobile_MPI_Header.MPIID,"
        SQL += "                                     BOT_Mobile_MPI_Header.MPITypeID,"
        SQL += "                                     BOT_Mobile_MPI_Header.RepairOrderId,"
        ' RepairOrderId is selected twice, the second time under the name RepairNumber, so the
        ' upload table has both columns with the same value.
        SQL += "                                     BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        SQL += "                                     BOT_Mobile_MPI_Header.CustID,"
        SQL += "                                     BOT_Mobile_MPI_Header.CustLocationID,"
        SQL += "                                     BOT_Mobile_MPI_Header.VehicleID,"
        SQL += "                                     BOT_Mobile_MPI_Header.VehicleLocationID,"
        ' Customer first and last names are always empty strings, and TechnicianID below is always
        ' 0; only the company name comes from CUSTOMER.
        SQL += "                                     ''  AS CustomerFirstName,"
        SQL += "                                     ''  AS CustomerLastName,"
        SQL += "                                     COALESCE(CUSTOMER.NAME, '') AS CustomerCompany,"
        SQL += "                         		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
        SQL += "                                     VEHICLE.MAKE AS VehicleMake,"
        SQL += "                                     [VEHICLE].[MODEL] AS VehicleModel,"
        SQL += "                                     BOT_Mobile_MPI_Header.Odometer,"
        SQL += "                                     BOT_Mobile_MPI_Header.GreenTotal,"
        SQL += "                                     BOT_Mobile_MPI_Header.YellowTotal,"
        SQL += "                                     BOT_Mobile_MPI_Header.RedTotal,"
        SQL += "                                     BOT_Mobile_MPI_Header.NoneTotal,"
        SQL += "                                     0 As TechnicianID,"
        SQL += "                                     BOT_Mobile_MPI_Header.Technician,"
        SQL += "                                     BOT_Mobile_MPI_Header.DateTimeStamp,"
        ' {1} is replaced with the current shop's phone from GetShop, so every returned row
        ' carries that number as text.
        SQL += "                                     '{1}' AS ShopPhone,"
        SQL += "                                     ReportTitle, "
        SQL += "                                     Vehicle.VIN, "
        SQL += "                                     Vehicle.LICNO AS License"
        SQL += "                             FROM     "
        SQL += "                             			BOT_Mobile_MPI_Header INNER JOIN"
        ' The inner joins need a customer and a vehicle at the same SITENO as the header's IDs; if
        ' either is missing, the result has no row.
        SQL += "                             			CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUCD AND BOT_Mobile_MPI_Header.CustLocationID = CUSTOMER.SITENO INNER JOIN"
        SQL += "                             			VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VHNO AND BOT_Mobile_MPI_Header.VehicleLocationID = VEHICLE.SITENO"
        SQL += "            WHERE BOT_Mobile_MPI_Header.MPIID = {0}"
        SQL = String.Format(SQL, MPIID, GetShop.Phone)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

End Class
