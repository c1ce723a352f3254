Imports Newtonsoft.Json
Imports System.Xml
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports DevComponents.DotNetBar
Partial Public Class ShopManagementVast
    Inherits ShopManagement

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim OriginalWorkOrder As WorkOrderItem = Nothing

        Dim SelectWorkOrder As String = "SELECT ESTIMATE_NUMBER FROM LOCKFILE WHERE COMPANY = '{0}' AND STATION = '{1}'"
        SelectWorkOrder = String.Format(SelectWorkOrder, GetLocationID(), My.Computer.Name.Replace("'", "''"))
        Dim WorkOrderID As String = _DatabaseConnection.Scalar(SelectWorkOrder)

        If WorkOrderID IsNot Nothing Then
            OriginalWorkOrder = GetWorkOrder(New WorkOrderItem(WorkOrderID))
        End If

        Return OriginalWorkOrder
    End Function

    Public Overrides Sub InsertAdvancedSchedule(ByVal AdvancedSchedule As AdvancedScheduleItem)
        Dim Query As String = String.Empty

        Query += " INSERT INTO [BOT_LSP_AdvSched] (LocationID, [Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        Query += " VALUES (?, (SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)

        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        cmd.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        cmd.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        cmd.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        cmd.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        cmd.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        cmd.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function InsertAppointment(ByVal Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer IsNot Nothing AndAlso Appointment.Vehicle IsNot Nothing Then

            Dim Query As String = String.Empty
            Query += "             DECLARE @COMPANY NVARCHAR(4)"
            Query += "             DECLARE @Estimate_Number int"
            Query += "             DECLARE @Customer_Number varchar(10)"
            Query += "             DECLARE @Car_Number float"
            Query += " 			DECLARE @StartDate datetime"
            Query += " 			DECLARE @EndDate datetime"
            Query += " 			DECLARE @Note nvarchar (255)"
            Query += " 			SET @COMPANY = '{0}'"
            Query += "             SET @Customer_Number = '{1}'"
            Query += "             SET @Car_Number = '{2}'"
            Query += " 			SET @StartDate = '{3}'"
            Query += " 			SET @EndDate = '{4}'"
            Query += " 			SET @Note = '{5}'"
            Query += " 			SET @Estimate_Number = ((SELECT TOP 1 LAST_ESTIMATE FROM LASTNO WHERE COMPANY = @COMPANY) + 1)"
            Query += " 			UPDATE LASTNO"
            Query += " 					SET LAST_ESTIMATE = @Estimate_Number "
            Query += " 			WHERE COMPANY = @COMPANY"
            Query += "             INSERT INTO ESTMTEHDR (COMPANY, INVOICE_NUMBER, WAITING_STATUS, CUSTOMER_NUMBER, INVOICE_DATE, ESTIMATE_NUMBER, REASON_CODE, ADVERTISMENT, CATALOG_FLAG, LINE_NOS, FIRST_NAME, LAST_NAME, [ADDRESS],"
            Query += "             CITY, [STATE], ZIPCODE, DAY_AREA_CODE, DAY_THREE, DAY_FOUR, DAY_EXTENSION, NIGHT_AREA_CODE, NIGHT_THREE, NIGHT_FOUR, NIGHT_EXTENSION, OTHER_AREA_CODE, OTHER_THREE, OTHER_FOUR, OTHER_EXTENSION,"
            Query += "             CAR_YEAR, USA_FOR, MAKE, MODEL, ENGINE_TYPE, LIC_NUMBER, LIC_STATE, FLEET, VIN_NUMBER, STATE_TAX_TOTAL, LOCAL_TAX_TOTAL, COUNTY_TAX_TOTAL, OTHER_TAX_TOTAL, DISCOUNT_TOTAL, TOTAL_SALE_AMOUNT,"
            Query += "             CAR_NUMBER, COMPARISON_TOTAL, DISCOUNT_PERCENTAGE, TOTAL_ROA_AMOUNT, TOTAL_BUYOUT_AMOUNT, TOTAL_DISCOUNTABLE_AMOUNT, SUBTRACT_JOB, OUTSIDE_PURCH_FLAG, TAXABLE, TOTAL_COLLECTED,"
            Query += "             CHANGE, DEPOSIT_IND, REWORK_IND, PAYOUT_ESTIMATE, PHONE_QUOTE, CONV_PHONE_QUOTE, TOTAL_TAXABLE_AMOUNT, OLD_PARTS, AUTH_AMOUNT, OVER_THE_COUNTER, THIRD_PARTY, PARTS_REQUESTED,"
            Query += "             REPRINT_COUNT, ALLIANCE_CARID, QUICK_QUOTE, APPOINTMENT, PAYOUT_CODE, DISPOSAL_TYPE, MANAGER_COLLECTION_REPORT_NUMB, PRINT_COMMENTS, TAX_EXEMPT_REASCODE, SEND_THANK_YOU,"
            Query += "             FREEZE_FEE, ORIG_INVOICE_NUMBER, KILOMETERS, NOT_TO_GOODYEAR, Out_of_city, Out_of_County,  COMMENTS, DATESTAMP, CUSTOMER_TYPE, [STATUS])"
            Query += "             SELECT @Company, 0, 'N', Customer.Customer_Number, NULL, @Estimate_Number, 0, 0, 1, 0, First_Name, Last_Name, [Address], City, [State], ZipCode, DAY_AREA_CODE, DAY_THREE, DAY_FOUR, DAY_EXTENSION,"
            Query += "             NIGHT_AREA_CODE, NIGHT_THREE, NIGHT_FOUR, NIGHT_EXTENSION, OTHER_AREA_CODE, OTHER_THREE, OTHER_FOUR, OTHER_EXTENSION, CAR_YEAR, 0, Make, Model, Engine_Type, LIC_NUMBER, LIC_STATE, 0, VIN_NUMBER,"
            Query += "             0.00, 0.00, 0.00, 0.00, 0.00, 0.00, Car.CAR_NUMBER, 0.00, 0, 0.00, 0.00, 0.00, 0, 0, 1, 0.00, 0.00, 0, 0, 0, 0, 0, 0.00, 0, 0.00, 0, 0, 0, 0, 0, 0, 1, 0, 3, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0,  @Note, GETDATE(), CUSTOMER.[TYPE], 1"
            Query += "             FROM CUSTOMER INNER JOIN "
            Query += " 					Car ON Customer.Customer_Number = Car.Customer_Number"
            Query += "             WHERE Car.CUSTOMER_NUMBER = @Customer_number AND Car.CAR_NUMBER = @Car_Number"
            Query += " 			INSERT INTO  APPOINT (COMPANY, ESTIMATE_NUMBER, ARRIVAL_TIME, BEGIN_TIME, COMPLETE_TIME, PICKUP_TIME, SLOT, DROP_OFF, QUOTED_PARTS, QUOTED_LABOR, WORK_TYPE, WORK_TYPE_CODE, WORK_TYPE_CODE_S)"
            Query += " 			SELECT @COMPANY, @Estimate_Number, @StartDate,@StartDate, @EndDate, @EndDate, 1, 0, 0, 0, LEFT(@Note, 50), 0, '|0|'"
            Query += "             SELECT @Estimate_Number as RepairOrderID "

            Query = String.Format(Query,
                                          GetLocationID,
                                          Utilities.Parameter(Appointment.Customer.CustomerID),
                                          Utilities.Parameter(Appointment.Vehicle.VehicleID),
                                          Appointment.AppointmentDate.ToString("s"),
                                          DateAdd(DateInterval.Minute, Convert.ToDouble(Appointment.Hours * 60),
                                          Appointment.AppointmentDate).ToString("s"),
                                          Appointment.Note.Replace("'", "''"))

            Appointment.AppointmentID = _DatabaseConnection.Scalar(Query)
        End If

        Return Appointment
    End Function

    Public Overrides Sub InsertBlackOutDate(ByVal BlackOutDate As Date)
        Dim InsertBlackOutDate As String = String.Format("INSERT INTO [BOT_LSP_BlackOut] (BlackOutDate, LocationID) VALUES ('{0}', '{1}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture), GetLocationID())
        _DatabaseConnection.Execute(InsertBlackOutDate)
    End Sub

    Public Overrides Sub InsertCloudPrint(ByVal CloudPrint As CloudPrintItem)
        Dim Query As String = String.Empty

        Query += " INSERT INTO BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp, LocationID)"
        Query += " VALUES (?, ?, ?, ?, ?, ?, getdate(), ?)"
        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)

        cmd.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        cmd.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        cmd.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        cmd.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        cmd.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        cmd.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())

        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub InsertLubeStickerSelection(ByVal LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing AndAlso LubeSticker.WorkOrder.Vehicle IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
            Dim InsertSelection As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
            Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(InsertSelection)

            cmd.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
            cmd.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
            cmd.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
            cmd.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
            cmd.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)

            _DatabaseConnection.Execute(cmd)
        End If
    End Sub

    Protected Overrides Sub InsertOrUpdateSetting(ByVal Key As String, ByVal Value As Object)
        Dim Query As String = String.Empty

        Query = "begin tran "

        Query += " if exists (select * from SharedSettings with (updlock,serializable) where [KEY] = '{0}' AND LocationID = {2}) "
        Query += " begin "
        Query += "    update SharedSettings set [value] = '{1}'"
        Query += "    where [key] = '{0}'  AND LocationID = '{2}'"
        Query += " end "
        Query += " else "
        Query += " begin "
        Query += "    insert into SharedSettings ([key], [value], LocationID) "
        Query += "    values ('{0}', '{1}','{2}') "
        Query += " end "

        Query += " commit tran "
        Query = String.Format(Query, Utilities.Parameter(Key), Value.ToString.Replace("'", "''"), GetLocationID)

        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Function InsertRecommendation(ByVal Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Sub InsertTeamChat(ByVal TeamChat As TeamChatItem)
        Dim Query As String = String.Empty

        Query += " INSERT INTO  BOT_Mobile_TeamChat (LocationID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        Query += "      VALUES  (?, ?, ?, ?, GETDATE())"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        cmd.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        cmd.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function InsertTextMessageTemplate(ByVal Template As TitleDescriptionItem) As Integer
        Dim Query As String = String.Empty

        Query += " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        Query += " VALUES('{0}', '{1}') "
        Query += " SELECT SCOPE_IDENTITY(); "

        Query = String.Format(Query, Utilities.Parameter(Template.Title), Utilities.Parameter(Template.Description))
        Return _DatabaseConnection.Scalar(Query)
    End Function

    Public Overrides Function InsertTextMessageTransaction(ByVal TextMessage As TextMessageItem) As Boolean
        Dim CustomerID As String = "NULL"

        If TextMessage.Customer IsNot Nothing AndAlso TextMessage.Customer.CustomerID <> String.Empty Then
            CustomerID = "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'"
        End If

        Dim InsertQuery As String = String.Empty
        InsertQuery += " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, LocationID, MediaUrl)"
        InsertQuery += " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}', '{7}','{8}')"
        InsertQuery = String.Format(InsertQuery,
                                    Utilities.Parameter(TextMessage.Phone),
                                    Utilities.Parameter(TextMessage.Message),
                                    (TextMessage.TimeSent).ToString("s"),
                                    TextMessageItem.DirectionToString(TextMessage.Direction),
                                    CustomerID,
                                    TextMessage.MessageGuid,
                                    (Utilities.Parameter(TextMessage.ContactName)),
                                    GetLocationID(),
                                    Utilities.Parameter(TextMessage.MediaUrl))

        _DatabaseConnection.Execute(InsertQuery)

        Return True
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return True
    End Function

    Public Overrides Sub UpdateAppointment(ByVal Appointment As AppointmentItem)

        Dim Query As String = String.Empty

        Query += " 			UPDATE ESTMTEHDR"
        Query += " 				SET COMMENTS = ?"
        Query += " 			FROM ESTMTEHDR INNER JOIN"
        Query += " 					APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        Query += " 			WHERE APPOINT.ESTIMATE_NUMBER = ?"
        Query += " 						AND APPOINT.COMPANY = ?"
        Query += " 			UPDATE APPOINT"
        Query += " 				SET ARRIVAL_TIME = ?, COMPLETE_TIME = ?"
        Query += " 			FROM ESTMTEHDR INNER JOIN"
        Query += " 					APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        Query += " 			WHERE APPOINT.ESTIMATE_NUMBER = ?"
        Query += " 						AND APPOINT.COMPANY = ?"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)

        cmd.Parameters.AddWithValue("@Note", Appointment.Note)
        cmd.Parameters.AddWithValue("@AppointmentID", Appointment.AppointmentID)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())
        cmd.Parameters.AddWithValue("@ArrivalTime", Appointment.AppointmentDate.ToString("s"))
        cmd.Parameters.AddWithValue("@CompleteTime", DateAdd(DateInterval.Minute, Convert.ToDouble(Appointment.Hours * 60), Appointment.AppointmentDate).ToString("s"))
        cmd.Parameters.AddWithValue("@AppointmentID2", Appointment.AppointmentID)
        cmd.Parameters.AddWithValue("@LocationID2", GetLocationID())

        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub UpdateAppointmentToConfirmed(ByVal Appointment As AppointmentItem)
    End Sub

    Public Overrides Sub UpdateBotDbVersion(ByVal Version As Integer)
        _DatabaseConnection.Execute("UPDATE BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Sub UpdateTextMessageTemplate(ByVal Template As TitleDescriptionItem)
        Dim Query As String = String.Empty

        Query += " UPDATE [BOT_Text_Template]"
        Query += "    SET [TemplateName] = ? "
        Query += "       ,[TemplateMessage] = ? "
        Query += "  WHERE [TemplateID] = ?"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)

        cmd.Parameters.AddWithValue("@TemplateName", Template.Title)
        cmd.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        cmd.Parameters.AddWithValue("@TemplateID", Template.ID)

        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Dim ReportProFileNamesItem As ReportProFileNameItem = New ReportProFileNameItem
        ReportProFileNamesItem.Data = "DATAVAST.BOT"
        ReportProFileNamesItem.Est = "ESTVAST.BOT"
        ReportProFileNamesItem.Options = "OPTIONSVAST.BOT"
        ReportProFileNamesItem.Reports = "REPORTSVAST.XML"

        Return ReportProFileNamesItem
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("VastOffice", "DB_PASSWORD_PLACEHOLDER")
    End Function

    Public Overrides Function GetWorkOrderSignature(ByVal WorkOrder As WorkOrderItem) As SignatureItem
        Dim SignatureItem As SignatureItem = New SignatureItem

        Dim Results As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Utilities.Parameter(WorkOrder.WorkOrderID) & "'")
        If Results.Rows.Count = 1 Then
            SignatureItem.Signature = Results.Rows(0).Item("SignatureImage")
            SignatureItem.DateTimeStamp = Results.Rows(0).Item("DateTimeStamp")
        End If

        Return SignatureItem
    End Function

    Public Overrides Function GetCoupons(ByVal WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)

        If WorkOrder.Customer IsNot Nothing AndAlso WorkOrder.Customer.CustomerID <> String.Empty Then
            Dim Query As String = String.Empty

            Query += "          SELECT   DISTINCT     BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
            Query += "                                   Class.[DESCRIPTION] AS CategoryDescription "
            Query += "          FROM            BOT_Report_Coupons INNER JOIN"
            Query += " 								  Class ON BOT_Report_Coupons.CategoryID = Class.Class  INNER JOIN"
            Query += "                                   HISTLINE ON Class.Class = HISTLINE.Class  INNER JOIN"
            Query += " 								  HISTHDR ON HISTLINE.ESTIMATE_NUMBER = HISTHDR.ESTIMATE_NUMBER"
            Query += " 		 WHERE   HISTLINE.DECLINED = 1 AND HISTHDR.CUSTOMER_NUMBER = '{0}' AND LocationID = '{1}'"

            Query = String.Format(Query, Utilities.Parameter(WorkOrder.Customer.CustomerID), GetLocationID())

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(Query)
            For Each dr As DataRow In dt.Rows
                Coupons.Add(New CouponItem(dr("CouponID"), dr("CouponTitle"), dr("CouponDescription"), dr("CouponDisclaimer"), dr("CategoryID"), dr("CategoryDescription")))
            Next
        End If

        Return Coupons
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim Coupons As List(Of CouponItem) = New List(Of CouponItem)

        Dim Query As String = String.Empty

        Query += "          SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        Query += "                                   Class.[DESCRIPTION] AS CategoryDescription "
        Query += "          FROM            BOT_Report_Coupons INNER JOIN"
        Query += "                                   Class ON BOT_Report_Coupons.CategoryID = Class.Class"
        Query += "  WHERE LocationID = '{0}' "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, GetLocationID))
        For Each dr As DataRow In dt.Rows
            Coupons.Add(New CouponItem(dr("CouponID"), dr("CouponTitle"), dr("CouponDescription"), dr("CouponDisclaimer"), dr("CategoryID"), dr("CategoryDescription")))
        Next

        Return Coupons
    End Function

    Public Overrides Sub DeleteCoupon(ByVal Coupon As CouponItem)
        Dim Query As String = "DELETE FROM BOT_Report_Coupons WHERE CouponID = ?"
        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)
        cmd.Parameters.AddWithValue("@CouponID", Coupon.CouponID)
        _DatabaseConnection.Execute(cmd)
    End Sub

    Public Overrides Sub InsertCoupon(ByVal Coupon As CouponItem)
        Dim Query As String = String.Empty

        Query += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID, LocationID)"
        Query += "   SELECT ?, ?, ?, ?, ?"

        Dim cmd As Odbc.OdbcCommand = New Odbc.OdbcCommand(Query)

        cmd.Parameters.AddWithValue("@CouponTitle", Coupon.Title)
        cmd.Parameters.AddWithValue("@CouponDescription", Coupon.Description)
        cmd.Parameters.AddWithValue("@CouponDisclaimer", Coupon.Disclaimer)
        cmd.Parameters.AddWithValue("@CategoryID", Coupon.CategoryID)
        cmd.Parameters.AddWithValue("@LocationID", GetLocationID())

        _DatabaseConnection.Execute(cmd)
    End Sub

	Public Overrides Function GetWorkOrders(ByVal Customer As CustomerItem) As List(Of WorkOrderItem)
		Dim Query As String = String.Empty

        Query += "                   SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        Query += "                   				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        Query += "                   					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        Query += "                   					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        Query += "                   					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        Query += "                   				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        Query += "                   FROM            HISTHDR  "
        Query += "                   WHERE Company = '{0}' AND [CUSTOMER_NUMBER] = '{1}'"

        Query += "          		 UNION ALL"
        Query += "          		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        Query += "          			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        Query += "          				'Estimate' AS OrderType,"
        Query += "          				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        Query += "          				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        Query += "                   				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        Query += "          		FROM            ESTMTEHDR  "
        Query += "          		WHERE Company = '{0}' AND [CUSTOMER_NUMBER] = '{1}'"
        Query += " 				ORDER BY OrderID DESC"

        Query = String.Format(Query, GetLocationID(), Utilities.Parameter(Customer.CustomerID))

		Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(Query))
	End Function

    Public Overrides Function GetWorkOrders(ByVal SearchText As String) As List(Of WorkOrderItem)
        Dim Query As String = String.Empty

        Query += "                            SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        Query += "                            				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        Query += "                            					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        Query += "                            					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        Query += "                            					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        Query += "                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        Query += "                            FROM            HISTHDR  "
        Query += "                            WHERE Company = '{0}' AND ("
        Query += " 									CAST(HISTHDR.INVOICE_NUMBER AS nvarchar(50)) LIKE '%{1}%' OR"
        Query += " 									LAST_NAME  LIKE '%{1}%' "
        Query += " 						   )"

        Query += "                   		 UNION ALL"
        Query += "                   		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        Query += "                   			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        Query += "                   				'Estimate' AS OrderType,"
        Query += "                   				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        Query += "                   				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        Query += "                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        Query += "                   		FROM            ESTMTEHDR  "
        Query += "                   		WHERE Company = '{0}' AND ("
        Query += " 									 CAST(ESTMTEHDR.INVOICE_NUMBER AS nvarchar(50)) LIKE '%{1}%' OR"
        Query += " 									LAST_NAME  LIKE '%{1}%' "
        Query += " 									)"
        Query += "          				ORDER BY OrderID DESC"

        Query = String.Format(Query, GetLocationID(), Utilities.Parameter(SearchText))

        Return ParseWorkOrdersDataTable(_DatabaseConnection.FillDataTable(Query))
    End Function

End Class
