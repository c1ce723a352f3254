Partial Public Class ShopManagementTireMaster : Inherits ShopManagement

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If IsNumeric(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    SetAuthentication()
                    Dim SQL As String
                    SQL = "INSERT INTO BOT_LSP_Selection " & _
                      "(LocationID, VehicleID, VehicleLocationID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) " & _
                      "VALUES (?, ?, ?, ?, ?, ?, ?, getdate())"
                    Dim Command As New Odbc.OdbcCommand(SQL)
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

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " if exists (select * from  SharedSettings where [KEY] = '{0}' AND LocationID = {2} ) "
        SQL &= " THEN "
        SQL &= "    update  SharedSettings set [value] = '{1}'"
        SQL &= "    where [key] = '{0}'  AND LocationID = {2} "
        SQL &= " else "
        SQL &= "    insert into  SharedSettings ([key], [value], LocationID) "
        SQL &= "    values ('{0}', '{1}', {2}) "
        SQL &= " end if"
        SQL = String.Format(SQL, If(Key, String.Empty).Replace("'", "''"), Value.ToString().Replace("'", "''"), GetLocationID())
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Dim RepairOrderNumber As String = CheckRecommendationData()
        If Not RepairOrderNumber Is Nothing Then
            If IsNumeric(RepairOrderNumber) Then

                Dim Recommendations As List(Of String) = _DatabaseConnection.FillList("SELECT ID FROM SVCCHECKLISTTEMPLATE WHERE CHECKLISTID = " & RepairOrderNumber)
                Dim Sql As String = "SELECT ID FROM VEHSVC WHERE VHNO = {0} AND VHNO_S = {1}"
                Sql = String.Format(Sql, Recommendation.Vehicle.VehicleID, Recommendation.Vehicle.LocationID)
                Dim RecommendationList As List(Of String) = _DatabaseConnection.FillList(Sql)

                For Each item In RecommendationList
                    Recommendations.Remove(item)
                Next

                If Recommendations.Count > 0 Then
                    Recommendation.RecommendationID = Recommendations.Item(0)
                    SetAuthentication()
                    Sql = " INSERT INTO VEHSVC (ID, SITENO, VHNO, VHNO_S, Recommended, Notes, Printed, ECUCD, ECUCD_S, CREATED )"
                    Sql &= " VALUES (" &
                        "{0}, {1}, {2}, {3}, 3, '{4}', 0, 2, 1, '{5}' )"
                    Sql = String.Format(Sql, Recommendation.RecommendationID, GetLocationID(), Recommendation.Vehicle.VehicleID, Recommendation.Vehicle.LocationID, Utilities.Parameter(Recommendation.RecommendText), Recommendation.RecommendDate.ToString("yyyy-MM-dd HH:mm"))
                    _DatabaseConnection.Execute(Sql)
                End If

            End If


        End If
        Return Recommendation
    End Function

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_Mobile_TeamChat (LocationID, SentFromUserID, SentFromUserLocationID, SentToUserID, SentToUserLocationID, MessageText, DateTimeStamp )"
        SQL &= "      VALUES  (?, ?, ?, ?,?,?, GETDATE())"
        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        Command.Parameters.AddWithValue("@SentFromUserLocationID", TeamChat.SentFromUser.LocationID)
        Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        Command.Parameters.AddWithValue("@SentToUserLocationID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.LocationID, DBNull.Value))
        Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL &= " SELECT @@identity "
        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        SetAuthentication()
        Dim InsertSuccess As Boolean = False
        If TextMessage.Customer Is Nothing OrElse
        TextMessage.Customer.CustomerID = String.Empty Then
            TextMessage.Customer = New CustomerItem("NULL")
            TextMessage.Customer.LocationID = "NULL"
        End If
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO  BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, CustLocationID, msgGUID, CustName, LocationID, MediaUrl)"
        SQL &= " VALUES(?,?,?,?,?,?,?,?,?,?)"
        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@PhoneNum", If(TextMessage.Phone, String.Empty))
        Command.Parameters.AddWithValue("@TextMessage", If(TextMessage.Message, String.Empty))
        Command.Parameters.AddWithValue("@TimeSent", TextMessage.TimeSent.ToString("yyyy-MM-dd HH:mm"))
        Command.Parameters.AddWithValue("@Direction", If(TextMessageItem.DirectionToString(TextMessage.Direction), String.Empty))
        Command.Parameters.AddWithValue("@CustID", If(TextMessage.Customer.CustomerID = "NULL", DBNull.Value, CObj(TextMessage.Customer.CustomerID)))
        Command.Parameters.AddWithValue("@CustLocationID", If(TextMessage.Customer.LocationID = "NULL", DBNull.Value, CObj(TextMessage.Customer.LocationID)))
        Command.Parameters.AddWithValue("@msgGUID", Convert.ToString(TextMessage.MessageGuid))
        Command.Parameters.AddWithValue("@CustName", If(TextMessage.ContactName, String.Empty))
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())
        Command.Parameters.AddWithValue("@MediaUrl", If(TextMessage.MediaUrl, String.Empty))
        _DatabaseConnection.Execute(Command)
        InsertSuccess = True
        Return InsertSuccess
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return True
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= GetStoreConnectionSQL()
        SQL &= "  UPDATE SCHEDULE "
        SQL &= "  	SET NOTES = ?,"
        SQL &= "  		SCHEDDATE = ?,"
        SQL &= "  		SCHEDENDDATE = ?"
        SQL &= "  WHERE SCHEDULEID = ?"
        Dim Command As New Odbc.OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@NOTES", If(Appointment.Note, String.Empty))
        Command.Parameters.AddWithValue("@SCHEDDATE", Appointment.AppointmentDate.ToString("yyyy-MM-dd HH:mm:ss"))
        Command.Parameters.AddWithValue("@SCHEDENDDATE", Appointment.AppointmentEndDate().ToString("yyyy-MM-dd HH:mm:ss"))
        Command.Parameters.AddWithValue("@SCHEDULEID", Appointment.AppointmentID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        SetAuthentication()
        _DatabaseConnection.Execute("UPDATE BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        SetAuthentication()
        Dim SQL As String = String.Empty
        SQL &= " UPDATE  [BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = '{1}' "
        SQL &= "       ,[TemplateMessage] = '{2}' "
        SQL &= "  WHERE [TemplateID] = {0}"
        SQL = String.Format(SQL, TextTemplate.ID, Utilities.Parameter(TextTemplate.Title), Utilities.Parameter(TextTemplate.Description))
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function CreateDatabaseConnection() As String
        Return "tiremaster"
    End Function
    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        _DatabaseConnection.Execute("DELETE FROM  BOT_Report_Coupons WHERE CouponID = " & Coupon.CouponID)
    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        SetAuthentication()
        Dim Success As Boolean = False
        Dim SQL As String = String.Empty
        SQL = " SELECT        COUNT( BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL &= " FROM             BOT_MPI_GroupPoint INNER JOIN"
        SQL &= "                          BOT_MPI_Group ON  BOT_MPI_GroupPoint.MPIGroupID =  BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL &= "                           BOT_MPI_Header ON  BOT_MPI_Group.MPIHeaderID =  BOT_MPI_Header.MPIHeaderID"
        SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND  BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE  BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Success = True
        End If
        Return Success
    End Function
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        SetAuthentication()
        _DatabaseConnection.Execute(String.Format("UPDATE  BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ",
        CannedItem.MPIPointCannedItemID))
    End Sub
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        Dim Command As New Odbc.OdbcCommand("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = ? AND MPIPointID = ?")
        Command.Parameters.AddWithValue("@CannedJobID", CannedJob.CannedJobID)
        Command.Parameters.AddWithValue("@MPIPointID", MPIPointID)
        _DatabaseConnection.Execute(Command)
    End Sub
    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        Dim Command As New Odbc.OdbcCommand("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = ?")
        Command.Parameters.AddWithValue("@MPIHeaderID", MPIHeaderID)
        _DatabaseConnection.Execute(Command)
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        SetAuthentication()
        _DatabaseConnection.Execute(String.Format(" UPDATE  BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID))
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID))
    End Sub

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT   DISTINCT      BOT_Report_Coupons.CouponID,  BOT_Report_Coupons.CategoryID,  BOT_Report_Coupons.CouponTitle,  BOT_Report_Coupons.CouponDescription,  BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                           INVCAT.NAME AS CategoryDescription"
        SQL &= " FROM             BOT_Report_Coupons INNER JOIN"
        SQL &= "                           INVCAT ON  BOT_Report_Coupons.CategoryId =  INVCAT.CAT"

        Dim CouponTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In CouponTable.Rows
            Coupons.Add(New CouponItem(row.Item("CouponID"), row.Item("CouponTitle"), row.Item("CouponDescription"), row.Item("CouponDisclaimer"), row.Item("CategoryID"), row.Item("CategoryDescription")))
        Next
        Return Coupons
    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)
        Dim SQL As String = String.Empty
        SQL &= "  SELECT   DISTINCT      BOT_Report_Coupons.CouponID,  BOT_Report_Coupons.CategoryID,  BOT_Report_Coupons.CouponTitle,  BOT_Report_Coupons.CouponDescription,  BOT_Report_Coupons.CouponDisclaimer, "
        SQL &= "                            INVCAT.NAME AS CategoryDescription"
        SQL &= "  FROM             BOT_Report_Coupons INNER JOIN"
        SQL &= "                            INVCAT ON  BOT_Report_Coupons.CategoryId =  INVCAT.CAT INNER JOIN"
        SQL &= "                            TRANS ON INVCAT.CAT = TRANS.CAT INNER JOIN"
        SQL &= "                            HINVOICE ON TRANS.SITENO = HINVOICE.SITENO AND TRANS.INVOICE = HINVOICE.INVOICE INNER JOIN"
        SQL &= "                            WINVOICE ON HINVOICE.CUCD = WINVOICE.CUCD AND HINVOICE.CUCD_S = WINVOICE.CUCD_S "
        SQL &= "                            				AND HINVOICE.VHNO = WINVOICE.VHNO AND HINVOICE.VHNO_S = WINVOICE.VHNO_S"
        SQL &= "  WHERE WINVOICE.INVOICE = {0} AND WINVOICE.SITENO = {1}"
        SQL = String.Format(SQL, WorkOrder.WorkOrderID, WorkOrder.LocationID)
        Dim CouponTable As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In CouponTable.Rows
            Coupons.Add(New CouponItem(row.Item("CouponID"), row.Item("CouponTitle"), row.Item("CouponDescription"), row.Item("CouponDisclaimer"), row.Item("CategoryID"), row.Item("CategoryDescription")))
        Next
        Return Coupons
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        If _DatabaseConnectionSettings IsNot Nothing Then Return _DatabaseConnectionSettings
        Dim Config As New ConnectionConfig()
        Dim Manager As DatabaseConnectionManager = Nothing
        Dim Settings As New List(Of DatabaseConnectionSettings)

        Settings.Add(New DatabaseConnectionSettings("company", "<DB_PASSWORD_1>", Config.DSN))
        Settings.Add(New DatabaseConnectionSettings("company", "<DB_PASSWORD_2>", Config.DSN))
        Settings.Add(New DatabaseConnectionSettings("svcuser", "<DB_PASSWORD_3>", Config.DSN))

        For Each Setting In Settings
            Manager = New DatabaseConnectionManager(Setting)
            If Manager.IsValidConnection() Then
                _DatabaseConnectionSettings = Setting
                Return Setting
            End If
        Next


        Return New DatabaseConnectionSettings()
    End Function

    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim List As New List(Of InspectionPointItem)
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim Detail As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each row As DataRow In Detail.Rows
            Dim NewPoint As New InspectionPointItem
            NewPoint.MPIDetailID = row.Item("MPIDetailID")
            NewPoint.Category = row.Item("Category")
            NewPoint.GroupName = row.Item("GroupName")
            NewPoint.MonthInterval = row.Item("MonthInterval")
            NewPoint.MileInterval = row.Item("MileInterval")
            NewPoint.Description = row.Item("Description")
            NewPoint.RecommendText = row.Item("RecommendText")
            NewPoint.Note = row.Item("Note")
            NewPoint.Decision = row.Item("Decision")
            NewPoint.Sequence = row.Item("SequenceNo")
            NewPoint.MPIPointID = Utilities.CheckDbNull(row.Item("MPIPointID"), -1)
            List.Add(NewPoint)
        Next
        Return List
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL &= "                  SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, ISNULL(t.LastMiles, 0) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        SQL &= "                 t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        SQL &= "                 FROM         BOT_Mobile_MPI_Detail t"
        SQL &= "                  WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Header As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If Header.Rows.Count = 1 Then
            Dim Row As DataRow = Header.Rows(0)
            Inspection.MPIID = MPIID
            Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(Row.Item("RepairOrderID"), Row.Item("RepairOrderLocationID")))
            Inspection.Customer = GetCustomer(New CustomerItem(Row.Item("CustID"), Row.Item("CustLocationID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(Row.Item("VehicleID"), Row.Item("VehicleLocationID")))
            If Not IsDBNull(Row.Item("TechnicianID")) Then
                Inspection.Technician = GetEmployee(New EmployeeItem(Row.Item("TechnicianID"), Row.Item("TechnicianLocationID")))
            End If
            Inspection.MPIHeaderID = Row.Item("MPITypeID")
            Inspection.Odometer = Row.Item("Odometer")
            Inspection.DateTimeStamp = Row.Item("DateTimeStamp")
            Inspection.OrderTotalBeforeInspection = Utilities.CheckDbNull(Row.Item("OrderTotalBeforeInspection"), 0)
            Inspection.Title = Row.Item("ReportTitle")
            Inspection.Status = Row.Item("InspectionStatus")
            Inspection.StartDateTime = Utilities.CheckDbNull(Row.Item("StartDateTime"), Nothing)
            Inspection.EndDateTime = Utilities.CheckDbNull(Row.Item("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = Utilities.CheckDbNull(Row.Item("OrderRevisionID"), String.Empty)
        End If
        Return Inspection
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL &= "                                 SELECT"
        SQL &= "                                     BOT_Mobile_MPI_Header.MPIID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.MPITypeID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RepairOrderId,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        SQL &= "                                     BOT_Mobile_MPI_Header.CustID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.CustLocationID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.VehicleID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.VehicleLocationID,"
        SQL &= "                                     ''  AS CustomerFirstName,"
        SQL &= "                                     ''  AS CustomerLastName,"
        SQL &= "                                     COALESCE(CUSTOMER.NAME, '') AS CustomerCompany,"
        SQL &= "                         		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
        SQL &= "                                     VEHICLE.MAKE AS VehicleMake,"
        SQL &= "                                     [VEHICLE].[MODEL] AS VehicleModel,"
        SQL &= "                                     BOT_Mobile_MPI_Header.Odometer,"
        SQL &= "                                     BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.YellowTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RedTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.NoneTotal,"
        SQL &= "                                     0 As TechnicianID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.Technician,"
        SQL &= "                                     BOT_Mobile_MPI_Header.DateTimeStamp,"
        SQL &= "                                     '{1}' AS ShopPhone,"
        SQL &= "                                     ReportTitle, "
        SQL &= "                                     Vehicle.VIN, "
        SQL &= "                                     Vehicle.LICNO AS License"
        SQL &= "                             FROM     "
        SQL &= "                             			BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                             			CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUCD AND BOT_Mobile_MPI_Header.CustLocationID = CUSTOMER.SITENO INNER JOIN"
        SQL &= "                             			VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VHNO AND BOT_Mobile_MPI_Header.VehicleLocationID = VEHICLE.SITENO"
        SQL &= "            WHERE BOT_Mobile_MPI_Header.MPIID = {0}"
        SQL = String.Format(SQL, MPIID, GetShop.Phone)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

End Class
