' Keeps a per-customer text-message queue in the BOT_Text_Queue table and also handles
' payment-type lookup, server host lookup and image row edits, all run through the inherited
' _DatabaseConnection. InsertTextMessageQueueReviewRequests picks recent customers and passes each
' to InsertTextMessageQueueItem, which writes the row and stores the new identity back on the
' item. GetTextMessageQueueItems reads pending rows, and UpdateTextMessageQueueItem writes back
' their text and flags by QueueID. The ODBC commands use positional "?" markers, so parameter
' order carries meaning. Option Strict Off lets GetPaymentTypes make late-bound calls on rows
' typed as Object.
Option Strict Off
Imports System.ServiceProcess
Imports System.Data.Odbc
Imports Newtonsoft.Json

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

#Region " Messaging Center "

    ''' <summary>
    ''' Queues one review-request text for each customer whose work order closed recently. Customers
    ''' come from a single query, and the message text comes from settings.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim SQL As String = String.Empty
        ' DISTINCT TOP 20 limits each call to at most 20 different customers, so a larger backlog
        ' is handled over later calls.
        SQL &= "          SELECT DISTINCT TOP 20 wo_main.CUST_ID AS CustID, "
        SQL &= " 		 		ISNULL(customer_table.Name, '') AS CustName"
        SQL &= "          FROM dbo.wo_main INNER JOIN"
        SQL &= " 				dbo.customer_table ON  wo_main.CUST_ID = customer_table.CUST_ID LEFT OUTER JOIN"
        SQL &= "          		dbo.BOT_Text_Queue ON dbo.wo_main.CUST_ID = dbo.BOT_Text_Queue.CustID"
        ' The LEFT JOIN with QueueID IS NULL drops any customer who already has a queue row of any
        ' type, sent or deleted. For example, a customer whose work order closed 3 days ago and
        ' who has no row is picked once; after the insert below, later calls skip that customer.
        SQL &= "          WHERE wo_main.close_date >  DATEADD(day, -7, getdate())  AND"
        SQL &= "          		dbo.BOT_Text_Queue.QueueID IS NULL"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count > 0 Then
            ' An empty ReviewRequestMessage setting turns the feature off, and the found rows are
            ' then discarded without inserting anything.
            Dim Message As String = CStr(Settings("BOT.MessageManager.ReviewRequestMessage"))
            If Message <> String.Empty Then
                For Each R As DataRow In DT.Rows
                    Dim QueueItem As New TextMessageQueueItem
                    ' QueueTypeID 1 is the type given to every row this method creates.
                    QueueItem.QueueTypeID = 1
                    QueueItem.Customer = New CustomerItem(CStr(R("CustID")))
                    QueueItem.Customer.FullName = CStr(R("CustName"))
                    QueueItem.Message = Message
                    QueueItem.IsSent = False
                    QueueItem.IsDeleted = False
                    ' Each customer is inserted in its own call, so a failure part way through
                    ' keeps the rows already written.
                    InsertTextMessageQueueItem(QueueItem)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one queue row and returns the same item with QueueID set to the identity the database
    ''' assigned.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(ByVal Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        ' SCOPE_IDENTITY() runs in the same batch as the INSERT, so the scalar result is the
        ' identity of this row and not one created by another scope. DateTimeStamp is set by the
        ' server clock.
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim DBCommand As New OdbcCommand(SQL)
        ' ODBC binds by position and ignores these names, so the six AddWithValue calls must stay
        ' in the same order as the column list.
        DBCommand.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        DBCommand.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        ' The stored CustName is whatever CustomerItem.ToString returns, not FullName read
        ' directly.
        DBCommand.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        DBCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        DBCommand.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        DBCommand.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        ' SCOPE_IDENTITY returns a numeric value, and CInt turns it into the integer key.
        Queue.QueueID = CInt(_DatabaseConnection.Scalar(DBCommand))
        Return Queue
    End Function

    ''' <summary>
    ''' Rewrites the text and the sent and deleted flags of an existing row found by QueueID. The
    ''' queue type, customer and timestamp are left as they are.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(ByVal Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty
        ' The first "?" is bound to the local @QueueID variable that the WHERE clause uses, so the
        ' QueueID parameter has to be added first, ahead of the three SET values.
        SQL &= " DECLARE @QueueID int"
        SQL &= " SET @QueueID = ?"
        SQL &= " UPDATE dbo.BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = @QueueID"
        Dim DBCommand As New OdbcCommand(SQL)
        DBCommand.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        DBCommand.Parameters.AddWithValue("@TextMessage", Queue.Message)
        DBCommand.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        DBCommand.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(DBCommand)
    End Sub

    ''' <summary>
    ''' Returns every row not yet sent and not deleted, newest DateTimeStamp first. An empty table
    ''' gives an empty list.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim Queue As New List(Of TextMessageQueueItem)
        Dim SQL As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each R As DataRow In DT.Rows
            Dim QueueItem As New TextMessageQueueItem
            ' QueueTypeID, IsSent and IsDeleted are not copied from the row, so the returned items
            ' keep whatever values a new TextMessageQueueItem starts with.
            QueueItem.Customer = New CustomerItem(CStr(R("CustID")))
            QueueItem.Customer.FullName = CStr(R("CustName"))
            ' CustName is used for both the customer's FullName and ContactName.
            QueueItem.ContactName = CStr(R("CustName"))
            QueueItem.Message = CStr(R("TextMessage"))
            QueueItem.QueueID = CInt(R("QueueID"))
            Queue.Add(QueueItem)
        Next
        Return Queue
    End Function

    Public Overrides Function GetStatusTrackerWorkOrders() As List(Of WorkOrderItem)

    End Function

    Public Overrides Function GetLineItems(ByVal WorkOrder As WorkOrderItem) As List(Of LineItemItem)

    End Function

    Public Overrides Function GetLineItemEmployees(ByVal LineItem As LineItemItem) As List(Of LineItemEmployeeItem)

    End Function

#End Region

#Region " Loyalty "

    Public Overrides Sub InsertWorkOrderRewardsPoints(ByVal ShopManagementWorkOrder As WorkOrderItem, ByVal RewardsTransaction As BayIQHelper.TransactionData)
    End Sub

#End Region

#Region " Phone Home "

    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

#End Region

#Region " Point of Sale "

    ''' <summary>
    ''' Lists payment methods with IsCc = 1 and DeleteFlag = 0, sorted by description, with each ID
    ''' converted to a string.
    ''' </summary>
    Public Overrides Function GetPaymentTypes() As List(Of PaymentTypeItem)
        Dim PaymentTypes As New List(Of PaymentTypeItem)
        Dim SQL As String = String.Empty
        SQL &= " select PmtAutoId AS PaymentTypeID, PmtDesc AS Description"
        SQL &= " from tblPmtMethod"
        SQL &= " WHERE IsCc = 1 AND DeleteFlag = 0"
        SQL &= " ORDER BY PmtDesc"
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Item is inferred as Object because DataRowCollection enumerates untyped, so Item.item
        ' below is resolved at run time.
        For Each Item In DT.Rows
            PaymentTypes.Add(New PaymentTypeItem(CStr(Item.item("PaymentTypeID")), CStr(Item.item("Description"))))
        Next
        Return PaymentTypes
    End Function

    Public Overrides Function InsertWorkOrderPayment(ByVal Payment As PaymentItem) As PaymentItem
        If Payment.WorkOrder IsNot Nothing AndAlso Payment.WorkOrder.Customer IsNot Nothing Then
        End If
        Return Payment
    End Function

    Public Overrides Sub InsertWorkOrderSignature(ByVal WorkOrder As WorkOrderItem, ByVal Signature As SignatureItem)
    End Sub

    Public Overrides Function GetWorkOrderPayments(ByVal WorkOrder As WorkOrderItem) As List(Of PaymentItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " People "

    Public Overrides Function GetPhoneCalls(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Customer As CustomerItem, ByVal MaxCount As Integer) As List(Of PhoneCallItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function InsertPhoneCall(ByVal PhoneCall As PhoneCallItem) As PhoneCallItem
        Throw New NotImplementedException
    End Function

    Public Overrides Sub UpdatePhoneCall(ByVal PhoneCall As PhoneCallItem, ByVal IsCustomerUpdate As Boolean)
        Throw New NotImplementedException
    End Sub

#End Region

#Region " Vehicle "

    Public Overrides Function GetVehicles(ByVal Customer As CustomerItem) As List(Of VehicleItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Customer "

    Public Overrides Function GetCustomerExtendedStats(ByVal Customer As CustomerItem) As CustomerExtendedStatsItem
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetCustomerTimeLine(ByVal Customer As CustomerItem) As List(Of TimeLineItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Work Order "

    Public Overrides Function GetWorkOrders(ByVal Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Vehicle Management "

    Public Overrides Function GetVehicles(ByVal Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Customer Management "

    Public Overrides Function GetCustomers(ByVal Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Mobile "

    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Throw New NotImplementedException
    End Function

#End Region

#Region " Tulsa "

    ''' <summary>
    ''' Asks SQL Server for the machine name it runs on. Any exception is caught and the empty
    ''' string is returned instead.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostComputer As String = String.Empty
        Try
            ' SERVERPROPERTY('MachineName') gives the Windows computer name of the server, without
            ' any instance suffix.
            HostComputer = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception

        End Try
        Return HostComputer
    End Function

#End Region

#Region " Image "

    ''' <summary>
    ''' Moves an image row to a new owning item and image key. Image.Type chooses the MPI detail,
    ''' line item or vehicle image table.
    ''' </summary>
    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim SQL As String = String.Empty
        ' All three statements bind in the same order (owner ID, ImageUnique, image ID), so one
        ' parameter block below works for each table.
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                SQL = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = ?,
			                    ImageUnique = ?
                    WHERE MPIImageID = ?
                "
            Case ImageItem.ImageType.LineItem
                SQL = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = ?,
		                    ImageUnique = ?
                    WHERE LineItemImageID = ?
                "
            Case ImageItem.ImageType.Vehicle
                SQL = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = ?,
		                    ImageUnique = ?
                    WHERE VehicleImageID = ?
                "
        End Select
        ' A Type that matches no case leaves SQL empty, and nothing is sent to the database.
        If SQL <> String.Empty Then
            Dim DBCommand As New OdbcCommand(SQL)
            DBCommand.Parameters.AddWithValue("@ItemID", Image.ItemID)
            ' ImageUnique is stored upper-cased. A null ImageUnique would throw here before any
            ' command runs.
            DBCommand.Parameters.AddWithValue("@ImageUnique", Image.ImageUnique.ToUpper)
            DBCommand.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(DBCommand)
        End If
    End Sub

    ''' <summary>
    ''' Deletes one image row by ImageID from the table chosen by Image.Type. As in UpdateImage, a
    ''' Type with no matching case does nothing.
    ''' </summary>
    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim SQL As String = String.Empty
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                SQL = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = ?"
            Case ImageItem.ImageType.LineItem
                SQL = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = ?"
            Case ImageItem.ImageType.Vehicle
                SQL = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = ?"
        End Select
        ' Each DELETE has a single "?" marker, so only ImageID is bound.
        If SQL <> String.Empty Then
            Dim DBCommand As New OdbcCommand(SQL)
            DBCommand.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(DBCommand)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Feature flags for this shop management type. Every property returns a fixed constant and the
    ''' class holds no state, so changing a flag means editing its getter. As examples,
    ''' MessageManagerStatusTracker and CloudClient are off here, and the inspection publish, report
    ''' card and score card features are on.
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
