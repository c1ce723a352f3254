' Builds and manages the SMS queue for this shop system in a SQL Server database through
' _DatabaseConnection, and supplies its fixed feature flags. InsertTextMessageQueueReviewRequests
' picks customers with a recently closed work order who have no queue row yet, then passes each
' one to InsertTextMessageQueueItem, which writes the row and reads back its identity.
' GetTextMessageQueueItems reads back pending rows, and UpdateTextMessageQueueItem rewrites a
' row's text and flags by QueueID. Several overrides here return Nothing or have empty bodies, and
' the nested private class answers each feature question with a constant.
Imports System.Management
Imports SMO = Microsoft.SqlServer.Management.Smo
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Linq
Imports EvdaTo.BayIQHelper

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    ''' <summary>
    ''' Queues at most 20 review requests per call. The LEFT JOIN with QueueID IS NULL excludes any
    ''' customer who already has a queue row of any type, sent or deleted, so once a customer is
    ''' queued, later runs skip them. For example, a customer whose work order closed 3 days ago and
    ''' who has no queue row is picked; one closed 8 days ago is not.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        ' get 20 customers who's last sale is in the past 7 days and we have not sent a review request to
        Dim SQL As String = String.Empty
        SQL &= "          SELECT DISTINCT TOP 20 wo_main.CUST_ID AS CustID, "
        SQL &= " 		 		ISNULL(customer_table.Name, '') AS CustName"
        SQL &= "          FROM dbo.wo_main INNER JOIN"
        SQL &= " 				dbo.customer_table ON  wo_main.CUST_ID = customer_table.CUST_ID LEFT OUTER JOIN"
        SQL &= "          		dbo.BOT_Text_Queue ON wo_main.CUST_ID = dbo.BOT_Text_Queue.CustID"
        SQL &= "          WHERE wo_main.close_date >  DATEADD(day, -7, getdate())  AND"
        SQL &= "          		dbo.BOT_Text_Queue.QueueID IS NULL"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' The query runs before the message setting is checked, so an empty setting still costs
        ' one query but inserts nothing.
        If Table.Rows.Count > 0 Then
            Dim ReviewRequestMessage As String = CType(Settings("BOT.MessageManager.ReviewRequestMessage"), String)
            ' In VB a Nothing string compares equal to String.Empty, so a setting that casts to
            ' Nothing also exits here.
            If ReviewRequestMessage = String.Empty Then Exit Sub
            For Each Row As DataRow In Table.Rows
                Dim Item As New TextMessageQueueItem
                Item.QueueTypeID = TextMessageQueueItem.QueueTypes.ReviewRequest
                Item.Customer = New CustomerItem(CType(Row("CustID"), String))
                ' The SQL wraps the name in ISNULL, so this cast never meets DBNull.
                Item.Customer.FullName = CType(Row("CustName"), String)
                Item.Message = ReviewRequestMessage
                Item.IsSent = False
                Item.IsDeleted = False
                ' Each row is inserted by its own call with no shared transaction, so a failure
                ' partway leaves the earlier rows in the queue.
                InsertTextMessageQueueItem(Item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Inserts one queue row and returns the same object with QueueID set from the new identity.
    ''' DateTimeStamp comes from the server's clock, not the caller's.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        ' SELECT SCOPE_IDENTITY() runs in the same batch, so the scalar read below returns the
        ' identity of this insert. It comes back as a decimal, which CInt converts.
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim CMD As New System.Data.Odbc.OdbcCommand(SQL)
        ' ODBC binds the ? markers by position, not by name, so these Add calls must stay in the
        ' same order as the column list.
        CMD.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        CMD.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' CustName stores whatever CustomerItem.ToString returns, not FullName directly.
        CMD.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        CMD.Parameters.AddWithValue("@TextMessage", Queue.Message)
        CMD.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        CMD.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = CInt(_DatabaseConnection.Scalar(CMD))
        Return Queue
    End Function
    ''' <summary>
    ''' Changes only the text and the two flags. QueueTypeID, CustID, CustName and DateTimeStamp
    ''' keep their inserted values.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @QueueID int"
        ' The first ? fills @QueueID, so the QueueID parameter must be added first even though the
        ' WHERE clause uses it last.
        SQL &= " SET @QueueID = ?"
        SQL &= " UPDATE dbo.BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = @QueueID"
        Dim CMD As New System.Data.Odbc.OdbcCommand(SQL)
        CMD.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        CMD.Parameters.AddWithValue("@TextMessage", Queue.Message)
        CMD.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        CMD.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(CMD)
    End Sub
    ''' <summary>
    ''' Returns only rows not sent and not deleted, newest first. QueueTypeID, IsSent and IsDeleted
    ''' are not read, so each item keeps whatever values a new TextMessageQueueItem has for them.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Items As New List(Of TextMessageQueueItem)
        Dim SQL As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Table.Rows
            Dim Item As New TextMessageQueueItem
            Item.Customer = New CustomerItem(CType(Row("CustID"), String))
            Item.Customer.FullName = CType(Row("CustName"), String)
            ' The stored CustName fills both the customer's FullName and ContactName.
            Item.ContactName = CType(Row("CustName"), String)
            Item.Message = CType(Row("TextMessage"), String)
            Item.QueueID = CType(Row("QueueID"), Integer)
            Items.Add(Item)
        Next
        Return Items
    End Function
    ''' <summary>
    ''' Callers get Nothing here, not an empty list, so they must check for Nothing before
    ''' iterating.
    ''' </summary>
    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)
        Return Nothing
    End Function
    Public Overrides Function GetLineItems(WorkOrder As WorkOrderItem) As List(Of LineItemItem)
        Return Nothing
    End Function
    Public Overrides Function GetLineItemEmployees(LineItem As LineItemItem) As List(Of LineItemEmployeeItem)
        Return Nothing
    End Function

    Public Overrides Sub InsertWorkOrderRewardsPoints(ShopManagementWorkOrder As WorkOrderItem, RewardsTransaction As TransactionData)

    End Sub
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub
    ''' <summary>
    ''' Lists only payment methods flagged IsCc = 1 that are not deleted, sorted by description,
    ''' with the numeric ID converted to a string.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim Data As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL &= " select PmtAutoId AS PaymentTypeID, PmtDesc AS Description"
        SQL &= " from tblPmtMethod"
        SQL &= " WHERE IsCc = 1 AND DeleteFlag = 0"
        SQL &= " ORDER BY PmtDesc"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Row has no declared type, so Row.item is late-bound at run time.
        For Each Row In Table.Rows
            Data.Add(New PaymentTypeItem(CType(Row.item("PaymentTypeID"), String), CType(Row.item("Description"), String)))
        Next
        Return Data
    End Function
    Public Overrides Function InsertWorkOrderPayment(Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then

        End If
        Return Payment
    End Function
    Public Overrides Sub InsertWorkOrderSignature(WorkOrder As WorkOrderItem, Signature As SignatureItem)

    End Sub
    ''' <summary>
    ''' Asks SQL Server for its host machine name. Any error, including a DBNull result that CStr
    ''' cannot convert, is swallowed and yields an empty string.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim Result As String = String.Empty
        Try
            Result = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Holds no state: every property returns a fixed value, so turning a feature on or off means
    ''' editing its getter.
    ''' </summary>
    Private Class FeatureSetMkey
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
        ''' <summary>
        ''' Reports False, which matches GetStatusTrackerWorkOrders above returning Nothing.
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
        Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' The three ReportPro inspection features (publish, report card and score card) are the
        ''' only ReportPro features this set reports as True.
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
        ''' <summary>
        ''' WelcomeStation is reported as off, like CloudClient at the top of this class.
        ''' </summary>
        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property
    End Class
End Class
