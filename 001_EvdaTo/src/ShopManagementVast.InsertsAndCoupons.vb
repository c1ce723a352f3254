#Region "Imports"

Imports DevComponents.DotNetBar
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Net.Mail
Imports System.Xml
Imports AngleSharp
Imports Newtonsoft.Json

#End Region

Partial Public Class ShopManagementVast
    Inherits ShopManagement

#Region "Public Methods"

    Public Overrides Function GetWorkOrderFromScreen() As WorkOrderItem
        Dim WorkOrder As WorkOrderItem = Nothing

        Dim SQL As String = "SELECT ESTIMATE_NUMBER FROM LOCKFILE WHERE COMPANY = '{0}' AND STATION = '{1}'"
        SQL = String.Format(SQL, GetLocationID(), My.Computer.Name.Replace("'", "''"))
        Dim WorkOrderID As String = CStr(_DatabaseConnection.Scalar(SQL))
        If WorkOrderID IsNot Nothing Then
            WorkOrder = GetWorkOrder(New WorkOrderItem(WorkOrderID))
        End If

        Return WorkOrder
    End Function

    Public Overrides Sub InsertAdvancedSchedule(AdvancedSchedule As AdvancedScheduleItem)
        Dim _SQL As String = String.Empty

        _SQL += " INSERT INTO [BOT_LSP_AdvSched] (LocationID, [Rank], [CannedJobId],[AutoAddRec],[RecText],[AutoAddAppt],[ApptLaborHrs],[OdoInterval],[DaysInterval])"
        _SQL += " VALUES (?, (SELECT ISNULL(MAX(Rank) + 1, 1) FROM BOT_LSP_AdvSched), ?,?,?,?,?,?,?)"

        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@LocationID", GetLocationID)
        _Command.Parameters.AddWithValue("@CannedJobID", AdvancedSchedule.CannedJob.CannedJobID)
        _Command.Parameters.AddWithValue("@AutoAddRec", AdvancedSchedule.AutoAddRecommendation)
        _Command.Parameters.AddWithValue("@RecText", AdvancedSchedule.Recommendation)
        _Command.Parameters.AddWithValue("@AutoAddAppt", AdvancedSchedule.AutoAddAppointment)
        _Command.Parameters.AddWithValue("@ApptLaborHrs", AdvancedSchedule.LaborHours)
        _Command.Parameters.AddWithValue("@OdoInterval", AdvancedSchedule.OdometerInterval)
        _Command.Parameters.AddWithValue("@DaysInterval", AdvancedSchedule.DaysInterval)

        _DatabaseConnection.Execute(_Command)
    End Sub

    Public Overrides Function InsertAppointment(Appointment As AppointmentItem) As AppointmentItem
        If Appointment.Customer IsNot Nothing AndAlso Appointment.Vehicle IsNot Nothing Then

            Dim SQL As String = String.Empty

            SQL += "             DECLARE @COMPANY NVARCHAR(4)"
            SQL += "             DECLARE @Estimate_Number int"
            SQL += "             DECLARE @Customer_Number varchar(10)"
            SQL += "             DECLARE @Car_Number float"
            SQL += " 			DECLARE @StartDate datetime"
            SQL += " 			DECLARE @EndDate datetime"
            SQL += " 			DECLARE @Note nvarchar (255)"

            SQL += " 			SET @COMPANY = '{0}'"
            SQL += "             SET @Customer_Number = '{1}'"
            SQL += "             SET @Car_Number = '{2}'"
            SQL += " 			SET @StartDate = '{3}'"
            SQL += " 			SET @EndDate = '{4}'"
            SQL += " 			SET @Note = '{5}'"
            SQL += " 			SET @Estimate_Number = ((SELECT TOP 1 LAST_ESTIMATE FROM LASTNO WHERE COMPANY = @COMPANY) + 1)"

            SQL += " 			UPDATE LASTNO"
            SQL += " 					SET LAST_ESTIMATE = @Estimate_Number "
            SQL += " 			WHERE COMPANY = @COMPANY"



            SQL += "             INSERT INTO ESTMTEHDR (COMPANY, INVOICE_NUMBER, WAITING_STATUS, CUSTOMER_NUMBER, INVOICE_DATE, ESTIMATE_NUMBER, REASON_CODE, ADVERTISMENT, CATALOG_FLAG, LINE_NOS, FIRST_NAME, LAST_NAME, [ADDRESS],"
            SQL += "             CITY, [STATE], ZIPCODE, DAY_AREA_CODE, DAY_THREE, DAY_FOUR, DAY_EXTENSION, NIGHT_AREA_CODE, NIGHT_THREE, NIGHT_FOUR, NIGHT_EXTENSION, OTHER_AREA_CODE, OTHER_THREE, OTHER_FOUR, OTHER_EXTENSION,"
            SQL += "             CAR_YEAR, USA_FOR, MAKE, MODEL, ENGINE_TYPE, LIC_NUMBER, LIC_STATE, FLEET, VIN_NUMBER, STATE_TAX_TOTAL, LOCAL_TAX_TOTAL, COUNTY_TAX_TOTAL, OTHER_TAX_TOTAL, DISCOUNT_TOTAL, TOTAL_SALE_AMOUNT,"
            SQL += "             CAR_NUMBER, COMPARISON_TOTAL, DISCOUNT_PERCENTAGE, TOTAL_ROA_AMOUNT, TOTAL_BUYOUT_AMOUNT, TOTAL_DISCOUNTABLE_AMOUNT, SUBTRACT_JOB, OUTSIDE_PURCH_FLAG, TAXABLE, TOTAL_COLLECTED,"
            SQL += "             CHANGE, DEPOSIT_IND, REWORK_IND, PAYOUT_ESTIMATE, PHONE_QUOTE, CONV_PHONE_QUOTE, TOTAL_TAXABLE_AMOUNT, OLD_PARTS, AUTH_AMOUNT, OVER_THE_COUNTER, THIRD_PARTY, PARTS_REQUESTED,"
            SQL += "             REPRINT_COUNT, ALLIANCE_CARID, QUICK_QUOTE, APPOINTMENT, PAYOUT_CODE, DISPOSAL_TYPE, MANAGER_COLLECTION_REPORT_NUMB, PRINT_COMMENTS, TAX_EXEMPT_REASCODE, SEND_THANK_YOU,"
            SQL += "             FREEZE_FEE, ORIG_INVOICE_NUMBER, KILOMETERS, NOT_TO_GOODYEAR, Out_of_city, Out_of_County,  COMMENTS, DATESTAMP, CUSTOMER_TYPE, [STATUS])"

            SQL += "             SELECT @Company, 0, 'N', Customer.Customer_Number, NULL, @Estimate_Number, 0, 0, 1, 0, First_Name, Last_Name, [Address], City, [State], ZipCode, DAY_AREA_CODE, DAY_THREE, DAY_FOUR, DAY_EXTENSION,"
            SQL += "             NIGHT_AREA_CODE, NIGHT_THREE, NIGHT_FOUR, NIGHT_EXTENSION, OTHER_AREA_CODE, OTHER_THREE, OTHER_FOUR, OTHER_EXTENSION, CAR_YEAR, 0, Make, Model, Engine_Type, LIC_NUMBER, LIC_STATE, 0, VIN_NUMBER,"
            SQL += "             0.00, 0.00, 0.00, 0.00, 0.00, 0.00, Car.CAR_NUMBER, 0.00, 0, 0.00, 0.00, 0.00, 0, 0, 1, 0.00, 0.00, 0, 0, 0, 0, 0, 0.00, 0, 0.00, 0, 0, 0, 0, 0, 0, 1, 0, 3, 0, 1, 0, 0, 0, 0, 0, 0, 0, 0,  @Note, GETDATE(), CUSTOMER.[TYPE], 1"
            SQL += "             FROM CUSTOMER INNER JOIN "
            SQL += " 					Car ON Customer.Customer_Number = Car.Customer_Number"
            SQL += "             WHERE Car.CUSTOMER_NUMBER = @Customer_number AND Car.CAR_NUMBER = @Car_Number"

            SQL += " 			INSERT INTO  APPOINT (COMPANY, ESTIMATE_NUMBER, ARRIVAL_TIME, BEGIN_TIME, COMPLETE_TIME, PICKUP_TIME, SLOT, DROP_OFF, QUOTED_PARTS, QUOTED_LABOR, WORK_TYPE, WORK_TYPE_CODE, WORK_TYPE_CODE_S)"
            SQL += " 			SELECT @COMPANY, @Estimate_Number, @StartDate,@StartDate, @EndDate, @EndDate, 1, 0, 0, 0, LEFT(@Note, 50), 0, '|0|'"
            SQL += "             SELECT @Estimate_Number as RepairOrderID "


            SQL = String.Format(SQL,
                                GetLocationID(),
                                Utilities.Parameter(Appointment.Customer.CustomerID),
                                Utilities.Parameter(Appointment.Vehicle.VehicleID),
                                Appointment.AppointmentDate.ToString("s"),
                                DateAdd(DateInterval.Minute, Appointment.Hours * 60, Appointment.AppointmentDate).ToString("s"),
                                Appointment.Note.Replace("'", "''"))

            Appointment.AppointmentID = CStr(_DatabaseConnection.Scalar(SQL))

        End If
        Return Appointment
    End Function

    Public Overrides Sub InsertBlackOutDate(BlackOutDate As Date)
        _DatabaseConnection.Execute(String.Format("INSERT INTO [BOT_LSP_BlackOut] (BlackOutDate, LocationID) VALUES ('{0}', '{1}')", BlackOutDate.Date.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture), GetLocationID))
    End Sub

    Public Overrides Sub InsertCloudPrint(CloudPrint As CloudPrintItem)
        Dim _SQL As String = String.Empty

        _SQL += " INSERT INTO BOT_LSP_AutoPrint (PrintType, VehicleID, CurrentMiles, SelectedInterval, ComputerName, StickerData, DateTimeStamp, LocationID)"
        _SQL += " VALUES (?, ?, ?, ?, ?, ?, getdate(), ?)"

        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@PrintType", CloudPrint.PrintType)
        _Command.Parameters.AddWithValue("@VehicleID", CloudPrint.VehicleID)
        _Command.Parameters.AddWithValue("@CurrentMiles", CloudPrint.CurrentMiles)
        _Command.Parameters.AddWithValue("@SelectedInterval", CloudPrint.SelectedInterval)
        _Command.Parameters.AddWithValue("@ComputerName", CloudPrint.ComputerName)
        _Command.Parameters.AddWithValue("@StickerData", CloudPrint.StickerData)
        _Command.Parameters.AddWithValue("@LocationID", GetLocationID)

        _DatabaseConnection.Execute(_Command)
    End Sub

    Public Overrides Sub InsertLubeStickerSelection(LubeSticker As LubeStickerItem)
        If LubeSticker.WorkOrder IsNot Nothing Then
            If LubeSticker.WorkOrder.Vehicle IsNot Nothing Then
                If Not String.IsNullOrWhiteSpace(LubeSticker.WorkOrder.Vehicle.VehicleID) Then
                    Dim _SQL As String = "INSERT INTO BOT_LSP_Selection (VehicleID, AddOdom, AddDays, OilViscosity, OilType, DatePerformed) VALUES (?, ?, ?, ?, ?, getdate())"
                    Dim _Command As New OdbcCommand(_SQL)
                    _Command.Parameters.AddWithValue("@VehicleID", LubeSticker.WorkOrder.Vehicle.VehicleID)
                    _Command.Parameters.AddWithValue("@AddOdom", LubeSticker.Interval.AddOdometer)
                    _Command.Parameters.AddWithValue("@AddDays", LubeSticker.Interval.AddDays)
                    _Command.Parameters.AddWithValue("@OilViscosity", LubeSticker.Viscosity)
                    _Command.Parameters.AddWithValue("@OilType", LubeSticker.Interval.Description)
                    _DatabaseConnection.Execute(_Command)
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub InsertOrUpdateSetting(Key As String, Value As Object)
        Dim _SQL As String = String.Empty

        _SQL = "begin tran "
        _SQL += " if exists (select * from SharedSettings with (updlock,serializable) where [KEY] = '{0}' AND LocationID = '{2}') "
        _SQL += " begin "
        _SQL += "    update SharedSettings set [value] = '{1}'"
        _SQL += "    where [key] = '{0}'  AND LocationID = '{2}'"
        _SQL += " end "
        _SQL += " else "
        _SQL += " begin "
        _SQL += "    insert into SharedSettings ([key], [value], LocationID) "
        _SQL += "    values ('{0}', '{1}','{2}') "
        _SQL += " end "
        _SQL += " commit tran "

        _DatabaseConnection.Execute(String.Format(_SQL, Utilities.Parameter(Key), Value.ToString.Replace("'", "''"), GetLocationID()))
    End Sub

    Public Overrides Function InsertRecommendation(Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Sub InsertTeamChat(TeamChat As TeamChatItem)
        Dim _SQL As String = String.Empty

        _SQL += " INSERT INTO  BOT_Mobile_TeamChat (LocationID, SentFromUserID, SentToUserID, MessageText, DateTimeStamp )"
        _SQL += "      VALUES  (?, ?, ?, ?, GETDATE())"

        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@LocationID", GetLocationID)
        _Command.Parameters.AddWithValue("@SentFromUserID", TeamChat.SentFromUser.EmployeeID)
        _Command.Parameters.AddWithValue("@SentToUserID", If(TeamChat.SentToUser IsNot Nothing, TeamChat.SentToUser.EmployeeID, DBNull.Value))
        _Command.Parameters.AddWithValue("@MessageText", TeamChat.MessageText)

        _DatabaseConnection.Execute(_Command)
    End Sub

    Public Overrides Function InsertTextMessageTemplate(Template As TitleDescriptionItem) As Integer
        Dim _SQL As String = String.Empty
        _SQL += " INSERT INTO BOT_Text_Template(TemplateName, TemplateMessage) "
        _SQL += " VALUES('{0}', '{1}') "
        _SQL += " SELECT SCOPE_IDENTITY(); "
        _SQL = String.Format(_SQL, Utilities.Parameter(Template.Title), Utilities.Parameter(Template.Description))
        Return CInt(_DatabaseConnection.Scalar(_SQL))
    End Function

    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        Dim _CustID As String = "NULL"
        If TextMessage.Customer IsNot Nothing AndAlso TextMessage.Customer.CustomerID <> String.Empty Then
            _CustID = "'" & Utilities.Parameter(TextMessage.Customer.CustomerID) & "'"
        End If
        Dim _SQL As String = String.Empty
        _SQL += " INSERT INTO BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, LocationID, MediaUrl)"
        _SQL += " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}', '{7}','{8}')"
        _SQL = String.Format(_SQL, Utilities.Parameter(TextMessage.Phone), Utilities.Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("s"), TextMessageItem.DirectionToString(TextMessage.Direction), _CustID, TextMessage.MessageGuid, Utilities.Parameter(TextMessage.ContactName), GetLocationID, Utilities.Parameter(TextMessage.MediaUrl))

        _DatabaseConnection.Execute(_SQL)

        Return True
    End Function

    Public Overrides Function IsMultiLocation() As Boolean
        Return True
    End Function

    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)

        Dim SQL As String = String.Empty

        SQL += " 			UPDATE ESTMTEHDR"
        SQL += " 				SET COMMENTS = '{2}'"
        SQL += " 			FROM ESTMTEHDR INNER JOIN"
        SQL += " 					APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        SQL += " 			WHERE APPOINT.ESTIMATE_NUMBER = '{1}'"
        SQL += " 						AND APPOINT.COMPANY = '{0}'"

        SQL += " 			UPDATE APPOINT"
        SQL += " 				SET ARRIVAL_TIME = '{3}', COMPLETE_TIME = '{4}'"
        SQL += " 			FROM ESTMTEHDR INNER JOIN"
        SQL += " 					APPOINT ON ESTMTEHDR.COMPANY = APPOINT.COMPANY AND ESTMTEHDR.ESTIMATE_NUMBER = APPOINT.ESTIMATE_NUMBER"
        SQL += " 			WHERE APPOINT.ESTIMATE_NUMBER = '{1}'"
        SQL += " 						AND APPOINT.COMPANY = '{0}'"


        SQL = String.Format(SQL,
                            GetLocationID(),
                            Utilities.Parameter(Appointment.AppointmentID),
                            Utilities.Parameter(Appointment.Note),
                            Appointment.AppointmentDate.ToString("s"),
                            DateAdd(DateInterval.Minute, Appointment.Hours * 60, Appointment.AppointmentDate).ToString("s"))

        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)
        ' NA
    End Sub

    Public Overrides Sub UpdateBotDbVersion(Version As Integer)
        _DatabaseConnection.Execute("UPDATE BOT_DbVersion SET VersionNumber = " & Version)
    End Sub

    Public Overrides Sub UpdateTextMessageTemplate(Template As TitleDescriptionItem)
        Dim _SQL As String = String.Empty
        _SQL += " UPDATE [BOT_Text_Template]"
        _SQL += "    SET [TemplateName] = ? "
        _SQL += "       ,[TemplateMessage] = ? "
        _SQL += "  WHERE [TemplateID] = ?"

        Dim _Command As New OdbcCommand(_SQL)
        _Command.Parameters.AddWithValue("@TemplateName", Template.Title)
        _Command.Parameters.AddWithValue("@TemplateMessage", Template.Description)
        _Command.Parameters.AddWithValue("@TemplateID", Template.ID)

        _DatabaseConnection.Execute(_Command)
    End Sub

    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem
        Return New ReportProFileNameItem With {
            .Data = "DATAVAST.BOT",
            .Est = "ESTVAST.BOT",
            .Options = "OPTIONSVAST.BOT",
            .Reports = "REPORTSVAST.XML"
        }
    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings
        Return New DatabaseConnectionSettings("VastOffice", "<database-password>")
    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem
        Dim SignatureItem As New SignatureItem
        Dim SignatureDataTable As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Utilities.Parameter(WorkOrder.WorkOrderID) & "'")

        If SignatureDataTable.Rows.Count = 1 Then
            SignatureItem.Signature = CStr(SignatureDataTable.Rows(0).Item("SignatureImage"))
            SignatureItem.DateTimeStamp = CDate(SignatureDataTable.Rows(0).Item("DateTimeStamp"))
        End If

        Return SignatureItem
    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim _List As New List(Of CouponItem)

        If WorkOrder.Customer IsNot Nothing AndAlso WorkOrder.Customer.CustomerID <> String.Empty Then
            Dim _SQL As String = String.Empty

            _SQL += "          SELECT   DISTINCT     BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
            _SQL += "                                   Class.[DESCRIPTION] AS CategoryDescription "
            _SQL += "          FROM            BOT_Report_Coupons INNER JOIN"
            _SQL += " 								  Class ON BOT_Report_Coupons.CategoryID = Class.Class  INNER JOIN"
            _SQL += "                                   HISTLINE ON Class.Class = HISTLINE.Class  INNER JOIN"
            _SQL += " 								  HISTHDR ON HISTLINE.ESTIMATE_NUMBER = HISTHDR.ESTIMATE_NUMBER"
            _SQL += " 		 WHERE   HISTLINE.DECLINED = 1 AND HISTHDR.CUSTOMER_NUMBER = '{0}' AND LocationID = '{1}'"

            _SQL = String.Format(_SQL, Utilities.Parameter(WorkOrder.Customer.CustomerID), GetLocationID)

            Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(_SQL)

            For Each r As DataRow In _DataTable.Rows
                _List.Add(New CouponItem(CStr(r.Item("CouponID")), CStr(r.Item("CouponTitle")), CStr(r.Item("CouponDescription")), CStr(r.Item("CouponDisclaimer")), CStr(r.Item("CategoryID")), CStr(r.Item("CategoryDescription"))))
            Next
        End If

        Return _List
    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)
        Dim _List As New List(Of CouponItem)

        Dim _SQL As String = String.Empty

        _SQL += "          SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        _SQL += "                                   Class.[DESCRIPTION] AS CategoryDescription "
        _SQL += "          FROM            BOT_Report_Coupons INNER JOIN"
        _SQL += "                                   Class ON BOT_Report_Coupons.CategoryID = Class.Class"
        _SQL += "  WHERE LocationID = '{0}' "

        _SQL = String.Format(_SQL, GetLocationID)

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(_SQL)

        For Each r As DataRow In _DataTable.Rows
            _List.Add(New CouponItem(CStr(r.Item("CouponID")), CStr(r.Item("CouponTitle")), CStr(r.Item("CouponDescription")), CStr(r.Item("CouponDisclaimer")), CStr(r.Item("CategoryID")), CStr(r.Item("CategoryDescription"))))
        Next

        Return _List
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        _DatabaseConnection.Execute("DELETE FROM BOT_Report_Coupons WHERE CouponID = '" & Utilities.Parameter(Coupon.CouponID) & "'")
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim _SQL As String = String.Empty

        _SQL += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID, LocationID)"
        _SQL += "   SELECT '{0}', '{1}', '{2}', '{3}', '{4}'"

        _SQL = String.Format(_SQL, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Utilities.Parameter(Coupon.CategoryID), GetLocationID)

        _DatabaseConnection.Execute(_SQL)
    End Sub

    Public Overrides Function GetWorkOrders(Customer As CustomerItem) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty

        SQL += "                   SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SQL += "                   				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        SQL += "                   					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        SQL += "                   					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SQL += "                   					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SQL += "                   				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SQL += "                   FROM            HISTHDR  "
        SQL += "                   WHERE Company = '{0}' AND [CUSTOMER_NUMBER] = '{1}'"
        SQL += "          		 UNION ALL"
        SQL += "          		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SQL += "          			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        SQL += "          				'Estimate' AS OrderType,"
        SQL += "          				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SQL += "          				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SQL += "                   				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SQL += "          		FROM            ESTMTEHDR  "
        SQL += "          		WHERE Company = '{0}' AND [CUSTOMER_NUMBER] = '{1}'"
        SQL += " 				ORDER BY OrderID DESC"
        SQL = String.Format(SQL, GetLocationID(), Utilities.Parameter(Customer.CustomerID))

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return ParseWorkOrdersDataTable(DataTable)
    End Function

    Public Overrides Function GetWorkOrders(SearchText As String) As List(Of WorkOrderItem)
        Dim SQL As String = String.Empty

        SQL += "                            SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SQL += "                            				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        SQL += "                            					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        SQL += "                            					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SQL += "                            					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SQL += "                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SQL += "                            FROM            HISTHDR  "
        SQL += "                            WHERE Company = '{0}' AND ("
        SQL += " 									CAST(HISTHDR.INVOICE_NUMBER AS nvarchar(50)) LIKE '%{1}%' OR"
        SQL += " 									LAST_NAME  LIKE '%{1}%' "
        SQL += " 						   )"
        SQL += "                   		 UNION ALL"
        SQL += "                   		SELECT        ESTMTEHDR.ESTIMATE_NUMBER AS OrderID, ESTMTEHDR.ESTIMATE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        SQL += "                   			ISNULL(CAR_NUMBER, 0) AS VehicleID, ESTMTEHDR.DateStamp AS OrderDate, "
        SQL += "                   				'Estimate' AS OrderType,"
        SQL += "                   				ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        SQL += "                   				ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        SQL += "                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        SQL += "                   		FROM            ESTMTEHDR  "
        SQL += "                   		WHERE Company = '{0}' AND ("
        SQL += " 									 CAST(ESTMTEHDR.INVOICE_NUMBER AS nvarchar(50)) LIKE '%{1}%' OR"
        SQL += " 									LAST_NAME  LIKE '%{1}%' "
        SQL += " 									)"
        SQL += "          				ORDER BY OrderID DESC"
        SQL = String.Format(SQL, GetLocationID(), Utilities.Parameter(SearchText))

        Dim DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Return ParseWorkOrdersDataTable(DataTable)
    End Function

#End Region

End Class
