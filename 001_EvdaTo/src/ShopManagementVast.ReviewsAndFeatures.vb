' Implements the ShopManagement operations against a SQL Server shop database reached over ODBC:
' creating the data source, reading cloud-print requests, keeping review summaries and details,
' queuing review-request text messages, recording payments and relinking or removing mobile image
' rows. Queries and commands run through the shared _DatabaseConnection field, and the
' cloud-print, review and queue queries are limited to the location ID from GetLocationID. SQL is
' built in two ways: strings filled by String.Format, with text values passed through
' Utilities.Parameter, and OdbcCommand objects whose ? placeholders are bound strictly in the
' order parameters are added. Queue rows follow an insert, read, update cycle:
' InsertTextMessageQueueReviewRequests feeds InsertTextMessageQueueItem, GetTextMessageQueueItems
' reads unsent rows back, and UpdateTextMessageQueueItem relies on the QueueID those calls fill
' in.
Imports System.Data.Odbc
Imports System.Data.SqlClient

Partial Class ShopManagementVast
    Inherits ShopManagement

    ''' <summary>
    ''' Shows the SQL Server connection dialog seeded with the stored settings and, if it is
    ''' confirmed, creates an ODBC data source named BOT_VAST. The return value is that name, or an
    ''' empty string when the dialog is cancelled, so the result tells the caller whether a data
    ''' source was made.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String

        Dim ODBCName As String = String.Empty
        Dim connDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "VastOffice")
        ' ShowDialog blocks until the dialog closes, so IsCancelled reflects the user's choice
        ' when it is read on the next line.
        connDialog.ShowDialog()

        If Not connDialog.IsCancelled Then
            ODBCName = "BOT_VAST"
            ' Server and database come from the dialog, while the user name and password come from
            ' the stored settings object.
            OdbcHelper.CreateSQLServerODBC(ODBCName,
                                           connDialog.ServerName,
                                           connDialog.Database,
                                           GetDatabaseConnectionSettings.UserName,
                                           GetDatabaseConnectionSettings.Password)
        End If

        Return ODBCName

    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

    ''' <summary>
    ''' Returns the auto-print rows for one computer at the current location that are newer than
    ''' LastDate, newest first. It returns an empty list without querying when there is no location
    ''' ID.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As System.Collections.Generic.List(Of EvdaTo.CloudPrintItem)

        Dim CloudPrints As New List(Of CloudPrintItem)

        Dim LocationId As String = GetLocationID()

        If Not LocationId = String.Empty Then

            Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' " +
                                "  AND LocationID  = '{2}'  ORDER BY DateTimeStamp DESC"
            ' LastDate is written to the second and compared with a strict greater-than, so a row
            ' stamped at exactly LastDate is not returned again. ComputerName is upper-cased and
            ' matched against UPPER(ComputerName), which makes the match case-insensitive.
            SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"),
                                Utilities.Parameter(ComputerName.ToUpper),
                                Utilities.Parameter(GetLocationID()))

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

            '   Transformation
            For Each dr As DataRow In dt.Rows
                Dim CloudPrint As New CloudPrintItem
                ' CInt and CStr raise an exception on DBNull, so every column copied here without
                ' a guard must be non-null in each returned row.
                CloudPrint.PrintType = CInt(dr("PrintType"))
                CloudPrint.VehicleID = CStr(dr("VehicleID"))
                CloudPrint.CurrentMiles = CInt(dr("CurrentMiles"))
                CloudPrint.SelectedInterval = CInt(dr("SelectedInterval"))
                CloudPrint.ComputerName = CStr(dr("ComputerName"))
                ' DateTimeStamp is stored on the item as a string produced by CStr, not as a Date.
                CloudPrint.DateTimeStamp = CStr(dr("DateTimeStamp"))
                ' StickerData is the one column routed through CheckDbNull with String.Empty as
                ' the default.
                CloudPrint.StickerData = CStr(Utilities.CheckDbNull(dr("StickerData"), String.Empty))
                CloudPrints.Add(CloudPrint)
            Next

        End If

        Return CloudPrints

    End Function

    ''' <summary>
    ''' Loads every summary row and every detail row for the location in two queries, then attaches
    ''' to each summary the detail rows with the same SourceID. It returns one ReviewItem for each
    ''' summary row.
    ''' </summary>
    Public Overrides Function GetReviews() As System.Collections.Generic.List(Of ReviewItem)

        Dim Reviews As New List(Of ReviewItem)


        Dim RevSumSQL As String = String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = '{0}' ", Utilities.Parameter(GetLocationID))
        Dim RevSumTable As DataTable = _DatabaseConnection.FillDataTable(RevSumSQL)

        Dim RevDetSQL As String = String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = '{0}' ", Utilities.Parameter(GetLocationID))
        Dim RevDetTable As DataTable = _DatabaseConnection.FillDataTable(RevDetSQL)

        For Each SumRow As DataRow In RevSumTable.Rows

            Dim Review As New ReviewItem
            ' The integer SourceID is cast directly to the ReviewSource enum, so no range check is
            ' applied to its value.
            Review.Source = CType(SumRow("SourceID"), ReviewItem.ReviewSource)
            Review.AverageRating = CDec(SumRow("AverageRating"))
            Review.TotalRatings = CInt(SumRow("TotalRatings"))

            For Each DetRow As DataRow In RevDetTable.Rows

                ' The whole detail table is scanned once per summary: three summaries and 50
                ' details make 150 comparisons. A detail row with SourceID 2 is attached only to
                ' the summary whose SourceID is also 2.
                If DetRow("SourceID") = Review.Source Then

                    Dim Detail As New ReviewItem.ReviewDetailItem(Review.Source)
                    Detail.Person = CStr(DetRow("Person"))
                    Detail.RatingValue = CInt(DetRow("RatingValue"))
                    Detail.ReviewText = CStr(DetRow("ReviewText"))
                    Detail.ReviewDate = CDate(DetRow("ReviewDate"))
                    Review.ReviewDetails.Add(Detail)

                End If

            Next

            Reviews.Add(Review)

        Next

        Return Reviews

    End Function

    ''' <summary>
    ''' Inserts one review detail for the current location, and the server supplies DateTimeStamp
    ''' with getdate(). ODBC binds the ? placeholders by position, so the AddWithValue calls must
    ''' stay in the order of the column list. The names given to the parameters are not used for
    ''' binding.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

        Dim SQL As String = String.Empty

        SQL &= " 	INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (?, ?, ?, ?, ?, ?, getdate())"

        'BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp) 
        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        Cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text is passed through Utilities.Truncate with a limit of 3997 before it is
        ' bound.
        Cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        Cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(Cmd)

    End Sub

    ''' <summary>
    ''' Keeps one current summary row for each location and source, updating it if it exists and
    ''' inserting it if not, and then appends a row to the summary log. In the template, {0} is the
    ''' location, {1} the source number, {2} the average rating and {3} the total number of ratings.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)

        Dim SQL As String = String.Empty

        'BOT_Text_ReviewSummary (  ONLY HAS CURRENT INFO )
        SQL &= "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = {1} AND LocationID = '{0}') "
        SQL &= "          BEGIN "
        SQL &= "          		UPDATE  BOT_Text_ReviewSummary"
        SQL &= "          			SET SourceID = {1},"
        SQL &= "          				AverageRating = {2},"
        SQL &= "          				TotalRatings = {3},"
        SQL &= "          				DateTimeStamp = getdate()"
        SQL &= "          		WHERE SourceID = {1} AND LocationID = '{0}'"
        SQL &= "          END ELSE BEGIN "
        SQL &= "          		INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= "          		VALUES ('{0}', {1}, {2}, {3})"
        SQL &= "          END"

        ' InvariantCulture makes the decimal AverageRating print with a period. An average of 4.5
        ' becomes 4.5 in the SQL instead of 4,5, which in a culture using commas would split into
        ' two values and break both the SET list and the VALUES list.
        SQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, SQL, Utilities.Parameter(GetLocationID), CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)

        ' The log insert runs on every call, even when the ratings are unchanged, so the log gains
        ' one row per call while the summary table holds only the latest values.
        SQL = " 		INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES ('{0}', {1}, {2}, {3})"

        SQL = String.Format(System.Globalization.CultureInfo.InvariantCulture, SQL, Utilities.Parameter(GetLocationID), CInt(Review.Source), Review.AverageRating, Review.TotalRatings)
        _DatabaseConnection.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Finds customers at this company with an invoice in the past seven days that is neither a
    ''' phone quote nor a quick quote and who have no row in BOT_Text_Queue. It then queues one
    ''' review-request text for each of them.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()

        Dim SelectSQL As String = String.Empty

        SelectSQL &= " SELECT      [CUSTOMER_NUMBER] AS CustID, "
        ' Grouping is by customer number only, so MAX picks one name per customer. If two invoices
        ' carry different names, the name that sorts highest is the one queued.
        SelectSQL &= "      MAX(ISNULL(FIRST_NAME, '') + ' ' + ISNULL(LAST_NAME, '')) AS CustName"
        SelectSQL &= " FROM            HISTHDR  LEFT OUTER JOIN "
        ' The left join with QueueID IS NULL excludes any customer who already has a queue row.
        ' The join is on CustID alone, so a queue row of any type or location excludes that
        ' customer.
        SelectSQL &= " 				BOT_Text_Queue ON HISTHDR.CUSTOMER_NUMBER  =  BOT_Text_Queue.CustID"
        SelectSQL &= " WHERE HISTHDR.PHONE_QUOTE = 0  AND HISTHDR.QUICK_QUOTE = 0 "
        SelectSQL &= "             AND  Company = '{0}'  AND CUSTOMER_NUMBER IS NOT NULL AND  "
        SelectSQL &= " 			HISTHDR.INVOICE_DATE >  DATEADD(day, -7, getdate())  AND dbo.BOT_Text_Queue.QueueID IS NULL"
        SelectSQL &= " GROUP BY HISTHDR.CUSTOMER_NUMBER"

        ' Rows are grouped by customer, so a customer with two qualifying invoices yields one
        ' row, and one item is queued.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SelectSQL, GetLocationID))

        ' The message setting is read only when there are candidate customers. With no candidates,
        ' or with an empty message setting, nothing is queued.
        If dt.Rows.Count > 0 Then

            Dim Message As String = Settings.Item("BOT.MessageManager.ReviewRequestMessage")

            If Not Message = String.Empty Then

                For Each dr As DataRow In dt.Rows

                    Dim Item As New TextMessageQueueItem
                    Item.QueueTypeID = 1
                    Item.Customer = New CustomerItem(CStr(dr("CustID")))
                    Item.Customer.FullName = CStr(dr("CustName"))
                    Item.Message = Message
                    Item.IsSent = False
                    Item.IsDeleted = False

                    ' Each customer is inserted with a separate command. The QueueID written back
                    ' onto Item is not used afterwards.
                    InsertTextMessageQueueItem(Item)

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Inserts one queue row and reads back its new identity in the same batch. It stores that
    ''' identity in Queue.QueueID and returns the same object it was given. CustName is taken from
    ''' Customer.ToString rather than read directly from FullName.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem

        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"

        Dim cmd As New OdbcCommand(SQL)

        cmd.Parameters.AddWithValue("@LocationID", GetLocationID)
        cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        ' Scalar returns the value of the trailing SELECT SCOPE_IDENTITY(), and CInt converts that
        ' numeric value into the integer QueueID.
        Queue.QueueID = CInt(_DatabaseConnection.Scalar(cmd))

        Return Queue

    End Function

    ''' <summary>
    ''' Rewrites only the message text and the two flags of the row that matches Queue.QueueID. The
    ''' location, customer and queue type are left unchanged. QueueID must therefore come from
    ''' InsertTextMessageQueueItem or GetTextMessageQueueItems, and the parameters follow the order
    ''' of the placeholders, with QueueID last.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)

        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = ?"

        Dim cmd As New OdbcCommand(SQL)

        cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)

        _DatabaseConnection.Execute(cmd)

    End Sub

    ''' <summary>
    ''' Returns the queue rows for the location that are neither sent nor deleted, newest first.
    ''' CustName is copied into both Customer.FullName and ContactName. QueueTypeID, IsSent and
    ''' IsDeleted are not read from the row.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As System.Collections.Generic.List(Of EvdaTo.TextMessageQueueItem)

        Dim Items As New List(Of TextMessageQueueItem)

        Dim SelectSQL As String = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = '{0}' ORDER BY DateTimeStamp DESC"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SelectSQL, Utilities.Parameter(GetLocationID)))

        For Each dr As DataRow In dt.Rows
            Dim Item As New TextMessageQueueItem()
            Item.Customer = New CustomerItem(CStr(dr("CustID")))
            Item.Customer.FullName = CStr(dr("CustName"))
            Item.ContactName = CStr(dr("CustName"))
            Item.Message = CStr(dr("TextMessage"))
            Item.QueueID = CInt(dr("QueueID"))
            Items.Add(Item)
        Next

        Return Items

    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As System.Collections.Generic.List(Of EvdaTo.WorkOrderItem)

    End Function

    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of LineItemItem)

    End Function

    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As System.Collections.Generic.List(Of LineItemEmployeeItem)

    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As BayIQHelper.TransactionData)

    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()


    End Sub

    ''' <summary>
    ''' Answers each IFeatureSet query with a fixed value and holds no state, so a flag changes only
    ''' when this code changes.
    ''' </summary>
    Private Class FeatureSetVast
        Implements IFeatureSet

        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The status tracker is the one MessageManager flag that returns False in this set.
        ''' </summary>
        Public ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Inspection publishing, the report card and the score card are the only ReportPro flags
        ''' that return True here.
        ''' </summary>
        Public ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProPriceListImport As Boolean Implements IFeatureSet.ReportProPriceListImport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProQueryBuilder As Boolean Implements IFeatureSet.ReportProQueryBuilder
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProRevisions As Boolean Implements IFeatureSet.ReportProRevisions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProVehicleHistoryMove As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProWorkFlowManager As Boolean Implements IFeatureSet.ReportProWorkFlowManager
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Lists the payment types whose R_OR_C column is 'C', sorted by description. The description
    ''' is passed as both constructor arguments of PaymentTypeItem.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As System.Collections.Generic.List(Of EvdaTo.PaymentTypeItem)

        Dim PaymentTypes As New List(Of PaymentTypeItem)

        Dim PaymentTypeTableQuery As String = String.Empty
        PaymentTypeTableQuery &= " SELECT [DESCRIPTION] AS CLASS_DESC FROM PAYTYPES WHERE R_OR_C = 'C' ORDER BY [DESCRIPTION]"

        Dim PaymentTypeTable As DataTable = _DatabaseConnection.FillDataTable(PaymentTypeTableQuery)

        For Each item In PaymentTypeTable.Rows
            ' item is typed Object, so item.item is resolved by late binding at run time.
            Dim PaymentType = New PaymentTypeItem(item.item("CLASS_DESC"), item.item("CLASS_DESC"))
            PaymentTypes.Add(PaymentType)
        Next

        Return PaymentTypes

    End Function

    ''' <summary>
    ''' Records a payment against a work order in one SQL batch and adds the amount to the
    ''' estimate's collected total. It does nothing unless both the work order and its customer are
    ''' set, and it returns the same Payment in either case. The five ? placeholders are bound by
    ''' position to the SET lines, in the order amount, estimate number, type description, type ID,
    ''' authorization code. The matching T-SQL variable names play no part in the binding.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem

        'Shop managment only
        If (Not Payment.WorkOrder Is Nothing AndAlso Not Payment.WorkOrder.Customer Is Nothing) Then
            Dim sql = " DECLARE @NEWIDENTITY INT"
            sql &= " DECLARE @PAYAMOUNT MONEY"
            sql &= " DECLARE @ESTNUMBER INT"
            sql &= " DECLARE @PAYTYPE nvarchar(20)"
            sql &= " DECLARE @PAYTYPEID nvarchar(6)"
            sql &= " DECLARE @AUTHCODE nvarchar(10)"

            sql &= Environment.NewLine

            ' The new IDENTITYFIELD is the current maximum plus one, or 1 when PAYMENT is empty.
            ' With a maximum of 41, the new row gets 42.
            sql &= " SET @NEWIDENTITY = (SELECT ISNULL(MAX(IDENTITYFIELD) + 1, 1) FROM PAYMENT)"
            sql &= " SET @PAYAMOUNT = ?"
            sql &= " SET @ESTNUMBER = ?"
            sql &= " SET @PAYTYPE = ?"
            sql &= " SET @PAYTYPEID = ?"
            sql &= " SET @AUTHCODE = ?"

            sql &= Environment.NewLine

            sql &= " INSERT INTO PAYMENT (IDENTITYFIELD, COMPANY, ESTIMATE_NUMBER, [TYPE], CC_NUMBER, CC_EXP_DATE, AUTH_CODE, INVOICE_NUMBER, DATESTAMP, AMOUNT_COLLECTED, AMOUNT_APPLIED, [STATUS], TYPE_CODE, DATE_APPLIED, SENT_TO_OFFICE, AUTH_NEEDED, GL_ACCT_NO, AMOUNT_REMITTED, EXCHANGE_RATE_USED, AUDIT_TRAIL_USER_ID)"
            ' The company, estimate number and invoice number are copied from the estimate header.
            ' [TYPE] receives the type ID and TYPE_CODE the description. The amount fills the
            ' collected, applied and remitted columns. If no header matches @ESTNUMBER, no payment
            ' row is inserted.
            sql &= " SELECT @NEWIDENTITY, COMPANY, ESTIMATE_NUMBER, @PAYTYPEID, '', '1899-12-31 00:00:00.000', @AUTHCODE, INVOICE_NUMBER, GETDATE(), @PAYAMOUNT, @PAYAMOUNT, 'D', @PAYTYPE, GETDATE(), 0, 0, '10100', @PAYAMOUNT, 1, ''"
            sql &= " FROM ESTMTEHDR"
            sql &= " WHERE ESTIMATE_NUMBER = @ESTNUMBER"

            ' Adds the payment to the running total. A header that shows 100 collected and
            ' receives a payment of 25 then shows 125.
            sql &= " UPDATE ESTMTEHDR SET TOTAL_COLLECTED = TOTAL_COLLECTED + @PAYAMOUNT"
            sql &= " WHERE ESTIMATE_NUMBER = @ESTNUMBER"

            Dim Cmd As New OdbcCommand(sql)
            Cmd.Parameters.AddWithValue("@PAYAMOUNT", Payment.Amount)
            Cmd.Parameters.AddWithValue("@ESTNUMBER", Payment.WorkOrder.WorkOrderID)
            Cmd.Parameters.AddWithValue("@PAYTYPE", Payment.PaymentType.Description)
            Cmd.Parameters.AddWithValue("@PAYTYPEID", Payment.PaymentType.PaymentTypeID)
            Cmd.Parameters.AddWithValue("@AUTHCODE", Payment.TransactionId)
            _DatabaseConnection.Execute(Cmd)
        End If
        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)
    End Sub

    Public Overrides Function GetWorkOrderPayments(WorkOrder As WorkOrderItem) As System.Collections.Generic.List(Of PaymentItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetPhoneCalls(StartDate As Date, EndDate As Date, Customer As CustomerItem, MaxCount As Integer) As System.Collections.Generic.List(Of PhoneCallItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function InsertPhoneCall(PhoneCall As PhoneCallItem) As PhoneCallItem
        Throw New NotImplementedException
    End Function

    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        Throw New NotImplementedException
    End Sub

    Public Overrides Function GetVehicles(Customer As CustomerItem) As System.Collections.Generic.List(Of VehicleItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As System.Collections.Generic.List(Of WorkOrderItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As System.Collections.Generic.List(Of CustomerItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Asks the server for its machine name. Any exception, including one from CStr on a null
    ''' result, is swallowed, and the method then returns an empty string.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String

        Dim HostComputer As String = String.Empty

        Try
            HostComputer = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception
        End Try

        Return HostComputer

    End Function

    ''' <summary>
    ''' Chooses the image table from the image type and points the image row {0} at the owning item
    ''' {1}, storing ImageUnique in upper case as {2}. For any type other than the three handled,
    ''' SQL stays empty and nothing runs.
    ''' </summary>
    Public Overrides Sub UpdateImage(Image As ImageItem)

        Dim SQL As String = String.Empty

        Select Case Image.Type

            Case ImageItem.ImageType.MPIDetail
                SQL = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "

            Case ImageItem.ImageType.LineItem
                SQL = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "

            Case ImageItem.ImageType.Vehicle
                SQL = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = {1},
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "

        End Select

        If Not SQL = String.Empty Then

            ' ImageUnique is upper-cased, so it must not be Nothing once a table has been chosen.
            SQL = String.Format(SQL, Image.ImageID, Image.ItemID, Utilities.Parameter(Image.ImageUnique.ToUpper))
            _DatabaseConnection.Execute(SQL)

        End If

    End Sub

    ''' <summary>
    ''' Deletes the image row by ImageID from the table that matches its type. Any other image type
    ''' leaves SQL empty, so nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteImage(Image As ImageItem)

        Dim SQL As String = String.Empty

        Select Case Image.Type

            Case ImageItem.ImageType.MPIDetail
                SQL = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"

            Case ImageItem.ImageType.LineItem
                SQL = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"

            Case ImageItem.ImageType.Vehicle
                SQL = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"

        End Select

        If Not SQL = String.Empty Then

            SQL = String.Format(SQL, Image.ImageID)
            _DatabaseConnection.Execute(SQL)

        End If

    End Sub

End Class
