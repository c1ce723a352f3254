' Backs the ShopManagement data layer with a SQL Server shop database reached over ODBC.
' CreateDatabaseConnection registers the data source, and the data members work through the
' inherited _DatabaseConnection, scoping most queries to the value of GetLocationID. Reads build
' SQL text with String.Format, while writes bind positional ? parameters whose Add order must
' match the placeholders. Review request texts flow from InsertTextMessageQueueReviewRequests into
' InsertTextMessageQueueItem, are listed by GetTextMessageQueueItems and later flagged by
' UpdateTextMessageQueueItem. Several overrides are empty, and the nested FeatureSetVast reports
' fixed feature flags.
Partial Public Class ShopManagementVast
    Inherits EvdaTo.ShopManagement

    ''' <summary>
    ''' Shows a modal SQL Server connection dialog seeded with the stored connection settings. If
    ''' the user confirms, it registers an ODBC data source named BOT_VAST for the chosen server and
    ''' database and returns that name. The user name and password come from the stored settings,
    ''' not from the dialog. On cancel nothing is created and String.Empty is returned, so callers
    ''' can test for empty.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim DataSource As String = String.Empty

        Dim connDialog As SQLServerConnectionDialog = New SQLServerConnectionDialog(ShopManagement.GetDatabaseConnectionSettings(), "", "VastOffice")
        connDialog.ShowDialog()

        If Not connDialog.IsCancelled Then
            DataSource = "BOT_VAST"
            OdbcHelper.CreateSQLServerODBC(DataSource, connDialog.ServerName, connDialog.Database, ShopManagement.GetDatabaseConnectionSettings.UserName, ShopManagement.GetDatabaseConnectionSettings.Password)
        End If
        Return DataSource
    End Function

    Public Overrides Sub PerformPostInstallSteps(ByVal InstallationInfo As InstallationInfoItem)
    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()
        'Do Nothing For Now
    End Sub

    ''' <summary>
    ''' Returns print entries newer than LastDate for one computer at this location, newest first.
    ''' When GetLocationID yields an empty string, no query runs and the empty list is returned.
    ''' </summary>
    Public Overrides Function GetCloudPrint(ByVal LastDate As Date, ByVal ComputerName As String) As List(Of EvdaTo.CloudPrintItem)
        Dim CloudPrint As New List(Of EvdaTo.CloudPrintItem)
        Dim LocationID As String = GetLocationID()
        Dim SQL As String
        Dim dtItems As DataTable

        If LocationID <> String.Empty Then
            SQL = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' " _
                & "  AND LocationID  = '{2}' " _
                & " ORDER BY DateTimeStamp DESC"
            ' LastDate is rendered to whole seconds and compared with a strict >, so fractions are
            ' dropped. With LastDate at 10:00:00.400 the filter becomes > '10:00:00', and a row
            ' stamped 10:00:00.300 still passes. UPPER on the column plus ToUpper on the argument
            ' make the computer-name match case-insensitive.
            SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper), GetLocationID)

            dtItems = _DatabaseConnection.FillDataTable(SQL)

            For Each drItem As DataRow In dtItems.Rows
                Dim CloudPrintItem As New EvdaTo.CloudPrintItem()
                ' Every column except StickerData is converted without a DBNull check, so a null
                ' in any of them throws and aborts the whole list.
                CloudPrintItem.PrintType = CType(CInt(drItem("PrintType")), EvdaTo.CloudPrintItem.PrintTypes)
                CloudPrintItem.VehicleID = CType(drItem("VehicleID"), String)
                CloudPrintItem.CurrentMiles = CInt(drItem("CurrentMiles"))
                CloudPrintItem.SelectedInterval = CInt(drItem("SelectedInterval"))
                CloudPrintItem.ComputerName = CType(drItem("ComputerName"), String)
                CloudPrintItem.DateTimeStamp = CType(drItem("DateTimeStamp"), String)
                ' StickerData alone goes through Utilities.CheckDbNull, with String.Empty as the
                ' fallback value.
                CloudPrintItem.StickerData = CStr(Utilities.CheckDbNull(drItem("StickerData"), String.Empty))
                CloudPrint.Add(CloudPrintItem)
            Next
        End If

        Return CloudPrint
    End Function

    ''' <summary>
    ''' Loads every summary row and every detail row for the location in two queries, then nests
    ''' loops: each summary scans all detail rows and attaches those with the same SourceID. Work
    ''' grows as summaries times details, so 3 sources and 200 details make 600 comparisons. Details
    ''' whose SourceID has no summary row are not returned.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)
        Dim dtSummary As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewSummary WHERE LocationID = '{0}' ", GetLocationID))
        Dim dtDetail As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_Text_ReviewDetail WHERE LocationID = '{0}' ", GetLocationID))

        For Each drSummary As DataRow In dtSummary.Rows
            Dim Review As New ReviewItem
            ' Values are assigned from DataRow items by late binding, so the column types must
            ' convert to the ReviewItem property types at run time.
            Review.Source = drSummary.Item("SourceID")
            Review.AverageRating = drSummary.Item("AverageRating")
            Review.TotalRatings = drSummary.Item("TotalRatings")

            For Each drDetail As DataRow In dtDetail.Rows
                If drDetail.Item("SourceID") = Review.Source Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)
                    ReviewDetail.Person = drDetail.Item("Person")
                    ReviewDetail.RatingValue = drDetail.Item("RatingValue")
                    ReviewDetail.ReviewText = drDetail.Item("ReviewText")
                    ReviewDetail.ReviewDate = drDetail.Item("ReviewDate")
                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next

            Reviews.Add(Review)
        Next

        Return Reviews
    End Function

    ''' <summary>
    ''' OdbcCommand binds ? placeholders by position, so the parameter names are ignored and the six
    ''' Add calls must follow the column order of the VALUES list. DateTimeStamp is filled by the
    ''' server's getdate().
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ByVal ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty
        SQL &= " 	INSERT INTO  BOT_Text_ReviewDetail (LocationID, SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (?, ?, ?, ?, ?, ?, getdate())"
        Dim _OdbcCommand As New Odbc.OdbcCommand(SQL)
        _OdbcCommand.Parameters.AddWithValue("@LocationID", ShopManagement.GetLocationID)
        ' CInt throws if Source is not numeric, before anything is sent to the database.
        _OdbcCommand.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        _OdbcCommand.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        _OdbcCommand.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        ' The review text passes through Utilities.Truncate with a limit of 3997 before it is
        ' bound.
        _OdbcCommand.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        _OdbcCommand.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(_OdbcCommand)
    End Sub

    ''' <summary>
    ''' Upserts the summary for Source and the current location in one batch: the UPDATE runs when a
    ''' row with that SourceID and LocationID exists, otherwise a row is inserted. The eleven
    ''' placeholders bind positionally in text order: SourceID and LocationID for EXISTS; SourceID,
    ''' AverageRating and TotalRatings for SET; SourceID and LocationID for WHERE; then LocationID,
    ''' SourceID, AverageRating and TotalRatings for the INSERT.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(ByVal Review As ReviewItem)
        Dim SQL As String = String.Empty

        SQL &= "          IF EXISTS (SELECT TOP 1 ReviewSummaryID FROM  BOT_Text_ReviewSummary WHERE SourceID = ? AND LocationID = ?) "
        SQL &= "          BEGIN "
        SQL &= "          		UPDATE  BOT_Text_ReviewSummary"
        SQL &= "          			SET SourceID = ?,"
        SQL &= "          				AverageRating = ?,"
        SQL &= "          				TotalRatings = ?,"
        SQL &= "          				DateTimeStamp = getdate()"
        SQL &= "          		WHERE SourceID = ? AND LocationID = ?"
        SQL &= "          END ELSE BEGIN "
        ' Only the update path refreshes DateTimeStamp; the insert leaves it out of the column
        ' list.
        SQL &= "          		INSERT INTO  BOT_Text_ReviewSummary (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= "          		VALUES (?, ?, ?, ?)"
        SQL &= "          END"
        Dim _OdbcCommand As New Odbc.OdbcCommand(SQL)
        ' The numeric suffixes in these names are only labels. Adding, removing or reordering a
        ' placeholder in the SQL above needs the matching change in these Add calls.
        _OdbcCommand.Parameters.AddWithValue("@SourceID1", CInt(Review.Source))
        _OdbcCommand.Parameters.AddWithValue("@LocationID1", ShopManagement.GetLocationID)
        _OdbcCommand.Parameters.AddWithValue("@SourceID2", CInt(Review.Source))
        _OdbcCommand.Parameters.AddWithValue("@AverageRating1", Review.AverageRating)
        _OdbcCommand.Parameters.AddWithValue("@TotalRatings1", Review.TotalRatings)
        _OdbcCommand.Parameters.AddWithValue("@SourceID3", CInt(Review.Source))
        _OdbcCommand.Parameters.AddWithValue("@LocationID2", ShopManagement.GetLocationID)
        _OdbcCommand.Parameters.AddWithValue("@LocationID3", ShopManagement.GetLocationID)
        _OdbcCommand.Parameters.AddWithValue("@SourceID4", CInt(Review.Source))
        _OdbcCommand.Parameters.AddWithValue("@AverageRating2", Review.AverageRating)
        _OdbcCommand.Parameters.AddWithValue("@TotalRatings2", Review.TotalRatings)
        _DatabaseConnection.Execute(_OdbcCommand)

        ' The log insert runs on every call after the upsert, whether that updated or inserted.
        ' Each call therefore adds one history row, even when the values are unchanged.
        SQL = " 		INSERT INTO BOT_Text_ReviewSummaryLog (LocationID, SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (?, ?, ?, ?)"
        Dim _OdbcLogCommand As New Odbc.OdbcCommand(SQL)
        _OdbcLogCommand.Parameters.AddWithValue("@LocationID", ShopManagement.GetLocationID)
        _OdbcLogCommand.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        _OdbcLogCommand.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        _OdbcLogCommand.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(_OdbcLogCommand)
    End Sub
    ''' <summary>
    ''' Queues a review request text for each customer invoiced at this location in the last seven
    ''' days who has no row in BOT_Text_Queue; phone quotes and quick quotes are excluded. The LEFT
    ''' JOIN with QueueID IS NULL keeps only customers absent from the queue table. The join has no
    ''' location, type or status filter, so any earlier queue row for that CustID, even one flagged
    ''' sent or deleted, keeps the customer out on later runs. GROUP BY gives one row per customer,
    ''' and MAX picks a single name when the invoices carry different names.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim SQL As String = String.Empty
        SQL &= " SELECT      [CUSTOMER_NUMBER] AS CustID, "
        SQL &= "      MAX(ISNULL(FIRST_NAME, '') + ' ' + ISNULL(LAST_NAME, '')) AS CustName"
        SQL &= " FROM            HISTHDR  LEFT OUTER JOIN "
        SQL &= " 				BOT_Text_Queue ON HISTHDR.CUSTOMER_NUMBER  =  BOT_Text_Queue.CustID"
        SQL &= " WHERE HISTHDR.PHONE_QUOTE = 0  AND HISTHDR.QUICK_QUOTE = 0 "
        ' HISTHDR rows are matched to this location through the Company column, which
        ' String.Format fills with GetLocationID.
        SQL &= "             AND  Company = '{0}'  AND CUSTOMER_NUMBER IS NOT NULL AND  "
        SQL &= " 			HISTHDR.INVOICE_DATE >  DATEADD(day, -7, getdate())  AND dbo.BOT_Text_Queue.QueueID IS NULL"
        SQL &= " GROUP BY [CUSTOMER_NUMBER]"
        Dim dtCustomers As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, ShopManagement.GetLocationID))

        If dtCustomers.Rows.Count > 0 Then
            ' When the ReviewRequestMessage setting is the empty string, the whole batch is
            ' skipped. Customers found now are then picked up on a later run, once a message is
            ' set, because nothing was queued for them.
            Dim DefaultMessage As String = Settings.Item("BOT.MessageManager.ReviewRequestMessage")

            If DefaultMessage <> String.Empty Then
                For Each drCustomer As DataRow In dtCustomers.Rows
                    Dim TextMessageQueue As New TextMessageQueueItem
                    TextMessageQueue.QueueTypeID = QueueItem.QueueTypes.ReviewRequest
                    TextMessageQueue.Customer = New CustomerItem(drCustomer.Item("CustID"))
                    TextMessageQueue.Customer.FullName = drCustomer.Item("CustName")
                    TextMessageQueue.Message = DefaultMessage
                    TextMessageQueue.IsSent = False
                    TextMessageQueue.IsDeleted = False
                    ' Each customer costs one separate insert round trip; the returned item
                    ' carrying the new QueueID is not used here.
                    InsertTextMessageQueueItem(TextMessageQueue)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so Scalar returns the identity
    ''' generated by this insert. That value is written to Queue.QueueID and the same object is
    ''' returned. Customer must be non-null, and CustName stores whatever CustomerItem.ToString
    ''' returns.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(ByVal Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_Text_Queue (LocationID, QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim _OdbcCommand As New Odbc.OdbcCommand(SQL)
        _OdbcCommand.Parameters.AddWithValue("@LocationID", ShopManagement.GetLocationID)
        _OdbcCommand.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        _OdbcCommand.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        _OdbcCommand.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        _OdbcCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        _OdbcCommand.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        _OdbcCommand.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(_OdbcCommand)
        Return Queue
    End Function

    ''' <summary>
    ''' Rewrites only the message and the two flags of the row with Queue.QueueID. The four Add
    ''' calls follow the placeholder order, with QueueID last for the WHERE.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(ByVal Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty
        SQL &= " UPDATE BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = ?"
        Dim _OdbcCommand As New Odbc.OdbcCommand(SQL)
        _OdbcCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        _OdbcCommand.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        _OdbcCommand.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _OdbcCommand.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        _DatabaseConnection.Execute(_OdbcCommand)
    End Sub

    ''' <summary>
    ''' Returns unsent, undeleted queue rows for the location, newest first, and CustName fills both
    ''' Customer.FullName and ContactName. QueueTypeID, IsSent and IsDeleted are not read from the
    ''' row. A caller passing an item to UpdateTextMessageQueueItem must set both flags itself,
    ''' because that update writes them.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim TextMessageQueueItems As New List(Of TextMessageQueueItem)
        Dim SQL As String = "SELECT * FROM  BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 AND LocationID = '{0}' ORDER BY DateTimeStamp DESC"
        Dim dtTextMessageQueueItems As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, ShopManagement.GetLocationID))
        Dim _TextMessageQueue As TextMessageQueueItem

        For Each drTextMessageQueueItem As DataRow In dtTextMessageQueueItems.Rows
            _TextMessageQueue = New TextMessageQueueItem
            _TextMessageQueue.Customer = New CustomerItem(drTextMessageQueueItem.Item("CustID"))
            _TextMessageQueue.Customer.FullName = drTextMessageQueueItem.Item("CustName")
            _TextMessageQueue.ContactName = drTextMessageQueueItem.Item("CustName")
            _TextMessageQueue.Message = drTextMessageQueueItem.Item("TextMessage")
            _TextMessageQueue.QueueID = drTextMessageQueueItem.Item("QueueID")
            TextMessageQueueItems.Add(_TextMessageQueue)
        Next

        Return TextMessageQueueItems
    End Function

    ''' <summary>
    ''' With no Return in the body, the function yields Nothing rather than an empty list, so
    ''' callers receive Nothing.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function

    ''' <summary>
    ''' Yields Nothing, as the body has no Return.
    ''' </summary>
    Public Overrides Function GetLineItems(ByVal WorkOrder As WorkOrderItem) As List(Of LineItemItem)

    End Function

    ''' <summary>
    ''' Yields Nothing, as the body has no Return.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(ByVal LineItem As LineItemItem) As List(Of LineItemEmployeeItem)

    End Function
    Public Overrides Sub InsertWorkOrderRewardsPoints(ByVal ShopManagementWorkOrder As WorkOrderItem, ByVal RewardsTransaction As BayIQHelper.TransactionData)
        'Do Nothing
    End Sub

    Friend Overrides Sub PerformPhoneHomeDaily()
        'Do Nothing For Now
    End Sub

    ''' <summary>
    ''' Lists payment types whose R_OR_C is 'C', sorted by description, and passes the description
    ''' as both constructor arguments of PaymentTypeItem. _PayType is inferred as Object from the
    ''' non-generic Rows collection, so .item is resolved by late binding.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT [DESCRIPTION] AS CLASS_DESC FROM PAYTYPES WHERE R_OR_C = 'C' ORDER BY [DESCRIPTION]"
        Dim dtPaytypes As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each _PayType In dtPaytypes.Rows
            PaymentTypes.Add(New PaymentTypeItem(_PayType.item("CLASS_DESC"), _PayType.item("CLASS_DESC")))
        Next

        Return PaymentTypes
    End Function

    ''' <summary>
    ''' Posts a payment against an estimate in one batch. It takes the next IDENTITYFIELD as MAX +
    ''' 1, or 1 on an empty PAYMENT table, so a maximum of 41 gives the new row 42. It then inserts
    ''' a PAYMENT row that copies COMPANY, ESTIMATE_NUMBER and INVOICE_NUMBER from the matching
    ''' ESTMTEHDR row, and adds the amount to that row's TOTAL_COLLECTED. Without a WorkOrder and a
    ''' Customer nothing is written, and Payment is returned unchanged in either case.
    ''' </summary>
    Public Overrides Function InsertWorkOrderPayment(ByVal Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL = " DECLARE @NEWIDENTITY INT"
            SQL &= " DECLARE @PAYAMOUNT MONEY"
            SQL &= " DECLARE @ESTNUMBER INT"
            SQL &= " DECLARE @PAYTYPE nvarchar(20)"
            SQL &= " DECLARE @PAYTYPEID nvarchar(6)"
            SQL &= " DECLARE @AUTHCODE nvarchar(10)"
            SQL &= System.Environment.NewLine

            SQL &= " SET @NEWIDENTITY = (SELECT ISNULL(MAX(IDENTITYFIELD) + 1, 1) FROM PAYMENT)"
            SQL &= " SET @PAYAMOUNT = ?"
            SQL &= " SET @ESTNUMBER = ?"
            SQL &= " SET @PAYTYPE = ?"
            SQL &= " SET @PAYTYPEID = ?"
            SQL &= " SET @AUTHCODE = ?"
            SQL &= System.Environment.NewLine

            SQL &= " INSERT INTO PAYMENT (IDENTITYFIELD, COMPANY, ESTIMATE_NUMBER, [TYPE], CC_NUMBER, CC_EXP_DATE, AUTH_CODE, INVOICE_NUMBER, DATESTAMP, AMOUNT_COLLECTED, AMOUNT_APPLIED, [STATUS], TYPE_CODE, DATE_APPLIED, SENT_TO_OFFICE, AUTH_NEEDED, GL_ACCT_NO, AMOUNT_REMITTED, EXCHANGE_RATE_USED, AUDIT_TRAIL_USER_ID)"
            ' If no ESTMTEHDR row has the estimate number, INSERT ... SELECT adds no row and the
            ' UPDATE below changes none. The payment type ID goes into [TYPE] and the description
            ' into TYPE_CODE; the other columns get fixed literals.
            SQL &= " SELECT @NEWIDENTITY, COMPANY, ESTIMATE_NUMBER, @PAYTYPEID, '', '1899-12-31 00:00:00.000', @AUTHCODE, INVOICE_NUMBER, GETDATE(), @PAYAMOUNT, @PAYAMOUNT, 'D', @PAYTYPE, GETDATE(), 0, 0, '10100', @PAYAMOUNT, 1, ''"
            SQL &= " FROM ESTMTEHDR"
            SQL &= " WHERE ESTIMATE_NUMBER = @ESTNUMBER"

            SQL &= " UPDATE ESTMTEHDR SET TOTAL_COLLECTED = TOTAL_COLLECTED + @PAYAMOUNT"
            SQL &= " WHERE ESTIMATE_NUMBER = @ESTNUMBER"

            Dim _OdbcCommand As New Odbc.OdbcCommand(SQL)
            ' The five parameters bind by position to the five SET ? lines above: amount, estimate
            ' number, type description, type ID, auth code.
            _OdbcCommand.Parameters.AddWithValue("@PAYAMOUNT", Payment.Amount)
            ' Nothing values become String.Empty, and since @ESTNUMBER is INT, SQL Server converts
            ' an empty string there to 0. Assigning to the nvarchar variables cuts longer text, so
            ' a 14-character TransactionId keeps its first 10 characters as @AUTHCODE.
            ' Payment.PaymentType itself must be non-null.
            _OdbcCommand.Parameters.AddWithValue("@ESTNUMBER", If(Payment.WorkOrder.WorkOrderID, String.Empty))
            _OdbcCommand.Parameters.AddWithValue("@PAYTYPE", If(Payment.PaymentType.Description, String.Empty))
            _OdbcCommand.Parameters.AddWithValue("@PAYTYPEID", If(Payment.PaymentType.PaymentTypeID, String.Empty))
            _OdbcCommand.Parameters.AddWithValue("@AUTHCODE", If(Payment.TransactionId, String.Empty))
            _DatabaseConnection.Execute(_OdbcCommand)
        End If

        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(ByVal WorkOrder As WorkOrderItem, ByVal Signature As SignatureItem)

    End Sub

    ''' <summary>
    ''' Asks SQL Server for SERVERPROPERTY('MachineName'). Any exception is swallowed and
    ''' String.Empty is returned instead.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim Result As String = String.Empty

        Try
            Result = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception

        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Answers each IFeatureSet property with a constant, so the flags never depend on settings or
    ''' data, and changing a feature for this shop type means editing the getter's literal. True are
    ''' CoreSaveSettingsAsync, LubeStickerAdvancedScheduling, MessageManagerDisplayPhoneLabels,
    ''' MessageManagerIndividualChat, MessageManagerQuickMessage, MessageManagerSwitchPhoneNumber,
    ''' MessageManagerTeamChat and the three ReportProInspection flags; every other flag is False.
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
        Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property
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
        Public ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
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
        Public ReadOnly Property ReportProBrimeraTools As Boolean Implements IFeatureSet.ReportProBrimeraTools
            Get
                Return False
            End Get
        End Property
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

End Class
