' Provides a shop-management back end that works against an SQL Server database over ODBC, through
' the shared _DatabaseConnection field. It covers five areas: removing inspection recommendations,
' finding the address mobile clients should connect to, creating the ODBC data source, reading
' auto-print requests and reviews, and running a text-message queue and a status feed. Settings
' carries state between calls: it holds the review-request message text and the status tracker's
' last-seen timestamp. InsertTextMessageQueueReviewRequests passes each candidate customer to
' InsertTextMessageQueueItem. Those rows later come back through GetTextMessageQueueItems and are
' saved again through UpdateTextMessageQueueItem.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Management
Imports System.Web.UI.WebControls
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports System.Data.Common
Imports ExtendedTextBox
Imports System.Drawing.Drawing2D
Imports Ionic
Imports System.Reflection
Imports Ionic.Zip
Imports System.Net
Imports Microsoft.Win32
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.IO
Imports MessagingToolkit.Barcode
Imports System.Reflection.Emit

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

#Region " Service Writer "

#Region " Inspection Revision 2 "

    ''' <summary>
    ''' Finds the JobSolds row behind a point's recommendation. It uses the loaded Recommendation
    ''' object when there is one, and otherwise looks the ID up from the point's MPI detail row.
    ''' Nothing is deleted when no ID is found, and the MPI detail row itself is left as it is.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(ByVal Point As InspectionPointItem)
        Dim RecommendationID As String = String.Empty

        If (Point.Recommendation Is Nothing) Then
            Dim Cmd As New OdbcCommand("SELECT TOP 1 RecommendationID FROM BOT_Mobile_MPI_Detail WHERE MPIDetailID = ?")
            Cmd.Parameters.AddWithValue("@MPIDetailID", Point.MPIDetailID)

            ' String.Empty is given as the fallback value, so a detail row with no recommendation
            ' leaves RecommendationID empty and the delete below is skipped.
            RecommendationID = Utilities.CheckDbNull(_DatabaseConnection.Scalar(Cmd), String.Empty)
        Else
            RecommendationID = Point.Recommendation.RecommendationID
        End If

        If (RecommendationID <> String.Empty) Then
            Dim Cmd As New OdbcCommand("DELETE FROM JobSolds WHERE ID = ?")
            Cmd.Parameters.AddWithValue("@ID", RecommendationID)

            _DatabaseConnection.Execute(Cmd)
        End If
    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(ByVal Point As InspectionPointItem, ByVal Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

#End Region

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetMaxxTraxx
    End Function

    ''' <summary>
    ''' Builds connection info for mobile clients. The first choice is the server's own list of live
    ''' connections. Link-local 169.254.x.x addresses are excluded because they are self-assigned
    ''' and cannot be reached from other devices.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim MobileConfig As New MobileConfigItem
        MobileConfig.IsConnectRequired = False

        Dim SQL As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null " &
            "  AND local_net_address NOT LIKE '169.254.%' order by local_net_address"

        Dim NetInfo As DataRow = Nothing

        ' A failed query, such as a login without VIEW SERVER STATE, is swallowed. NetInfo then
        ' stays Nothing and the registry fallback runs.
        Try
            NetInfo = _DatabaseConnection.FillDataRow(SQL)
        Catch ex As Exception

        End Try

        If (NetInfo IsNot Nothing) Then
            MobileConfig.IPAddress = NetInfo.Item("local_net_address")
            MobileConfig.Port = NetInfo.Item("local_tcp_port")
        Else
            ' This flag tells the caller that the values came from the local machine, so they are
            ' only right when this runs on the database host.
            MobileConfig.IsConfigOnDatabaseHostRequired = True

            'get from registry if local

            Try
                ' If any key in this chain is missing, OpenSubKey returns Nothing and the next
                ' call throws. The catch then leaves Port and IPAddress unset.
                Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Microsoft SQL Server").OpenSubKey("SS").OpenSubKey("MSSQLServer").OpenSubKey("SuperSocketNetLib").OpenSubKey("Tcp")

                MobileConfig.Port = rk.GetValue("TcpPort")

                rk.Close()

                MobileConfig.IPAddress = NetworkComputerHelper.GetLocalIPAddress()

            Catch ex As Exception

            End Try

        End If

        Return MobileConfig
    End Function

    ''' <summary>
    ''' Returns the name of the DSN it created, or an empty string when no server and database could
    ''' be settled. The sources are tried in order: folder browser, then a typed path, then the INI
    ''' file, then a connection dialog.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim ODBCName As String = String.Empty
        Dim ServerName As String = String.Empty
        Dim Database As String = String.Empty

        Dim FilePath As String = "mxtrxpro.ini"
        Dim DefaultProgramFilesPath As String = "c:\Scott Systems\MaxxTraxx"
        Dim ProgramPath As String = String.Empty

        ' The usual install folder is preselected only when it exists, so the browser never opens
        ' on a path that isn't there.
        Using fbd As New FolderBrowserDialog
            If (System.IO.Directory.Exists(DefaultProgramFilesPath)) Then
                fbd.SelectedPath = DefaultProgramFilesPath
            End If

            fbd.Description = String.Format("Select the MaxxTraxx program directory to auto-find the connection settings (usually {0})", DefaultProgramFilesPath)

            If (fbd.ShowDialog() = DialogResult.OK) Then
                ProgramPath = fbd.SelectedPath
            End If
        End Using

        ' A cancelled browser falls back to an input box prefilled with the default folder.
        If (ProgramPath = String.Empty) Then
            ProgramPath = Dialogs.ShowInputBox("Copy and paste the path of the MaxxTraxx program folder", "Enter Path", DefaultProgramFilesPath, False)
        End If

        If (System.IO.Directory.Exists(ProgramPath)) Then
            ' The formatted path is joined directly to the INI file name below.
            ProgramPath = Utilities.FormatPath(ProgramPath)

            If (System.IO.File.Exists(ProgramPath & FilePath)) Then
                Try
                    ' Reads from the DataPaths section. A read error leaves both values empty,
                    ' which makes the dialog below appear.
                    ServerName = INIHelper.Read(ProgramPath & FilePath, "DataPaths", "ServerName")
                    Database = INIHelper.Read(ProgramPath & FilePath, "DataPaths", "DatabaseName")
                Catch ex As Exception

                End Try
            End If
        End If

        ' The dialog opens when either value is missing and is prefilled with whatever was found.
        ' Cancelling keeps those values, so if one is still empty no DSN is created.
        If (ServerName = String.Empty OrElse Database = String.Empty) Then
            Dim Dialog As SQLServerConnectionDialog = New SQLServerConnectionDialog(GetDatabaseConnectionSettings(), ServerName, Database)
            Dialog.ShowDialog()

            If (Not Dialog.IsCancelled) Then
                ServerName = Dialog.ServerName
                Database = Dialog.Database
            End If
        End If

        If (ServerName <> String.Empty AndAlso Database <> String.Empty) Then
            ODBCName = "BOT_MAXXTRAXX"

            ' The DSN always gets this fixed name, and the credentials come from
            ' GetDatabaseConnectionSettings.
            OdbcHelper.CreateSQLServerODBC(ODBCName, ServerName, Database, GetDatabaseConnectionSettings().UserName, GetDatabaseConnectionSettings().Password)
        End If

        Return ODBCName
    End Function

    Public Overrides Sub PerformPostInstallSteps(ByVal InstallationInfo As InstallationInfoItem)

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

#Region " Cloud Printing "

    ''' <summary>
    ''' Returns auto-print requests for one computer that are newer than LastDate, newest first.
    ''' Both sides are upper-cased, so the name match ignores case. LastDate is formatted to whole
    ''' seconds, so 10:15:30.700 becomes '10:15:30' and a row stamped 10:15:30.500 still matches.
    ''' </summary>
    Public Overrides Function GetCloudPrint(ByVal LastDate As Date, ByVal ComputerName As String) As List(Of CloudPrintItem)
        Dim Prints As New List(Of CloudPrintItem)

        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each r As DataRow In Data.Rows
            Dim Print As New CloudPrintItem

            Print.PrintType = r("PrintType")
            Print.VehicleID = r("VehicleID")
            Print.CurrentMiles = r("CurrentMiles")
            Print.SelectedInterval = r("SelectedInterval")
            Print.ComputerName = r("ComputerName")
            Print.DateTimeStamp = r("DateTimeStamp")
            ' Only StickerData is null-checked; the other columns are assigned directly.
            Print.StickerData = Utilities.CheckDbNull(r("StickerData"), String.Empty)

            Prints.Add(Print)
        Next

        Return Prints

    End Function

#End Region

#Region " Reviews "

    ''' <summary>
    ''' Loads every summary and every detail in two queries, then scans the whole detail table once
    ''' per summary to attach the rows with the same SourceID. The work grows as summaries ×
    ''' details. A detail whose SourceID has no summary row is never returned.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)

        Dim Summary As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim Detail As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")

        For Each drSummary As DataRow In Summary.Rows
            Dim Review As New ReviewItem
            Review.Source = drSummary("SourceID")
            Review.AverageRating = drSummary("AverageRating")
            Review.TotalRatings = drSummary("TotalRatings")

            For Each drDetail As DataRow In Detail.Rows
                If (drDetail("SourceID") = Review.Source) Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)

                    ReviewDetail.Person = drDetail("Person")
                    ReviewDetail.RatingValue = drDetail("RatingValue")
                    ReviewDetail.ReviewText = drDetail("ReviewText")
                    ReviewDetail.ReviewDate = drDetail("ReviewDate")
                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next

            Reviews.Add(Review)
        Next

        Return Reviews
    End Function


    ''' <summary>
    ''' Adds one review row. ReviewText goes through Utilities.Truncate with a limit of 3997, and
    ''' the server stamps DateTimeStamp.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty

        SQL += " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL += " 	VALUES (?, ?, ?, ?, ?, getdate())"

        Dim Cmd As New OdbcCommand(SQL)
        ' ODBC binds ? markers by position and ignores parameter names, so the order of these Add
        ' calls must match the order of the placeholders.
        Cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        Cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        Cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' Upserts the summary for one source, keyed on SourceID. The three positional markers are
    ''' copied into declared variables once, so the batch can reuse each value several times while
    ''' binding only three parameters. Only the update branch sets DateTimeStamp explicitly.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim SQL As String = String.Empty

        SQL += " DECLARE @SourceID int"
        SQL += " DECLARE @AverageRating decimal(9,2)"
        SQL += " DECLARE @TotalRatings int"

        SQL += " SET @SourceID  = ? "
        SQL += " SET @AverageRating = ? "
        SQL += " SET @TotalRatings = ? "

        SQL += " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        SQL += " 	BEGIN"
        SQL += " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        SQL += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        SQL += " 	END"
        SQL += " ELSE"
        SQL += " 	BEGIN"
        SQL += " 		UPDATE dbo.BOT_Text_ReviewSummary"
        SQL += " 			SET SourceID = @SourceID,"
        SQL += " 				AverageRating = @AverageRating,"
        SQL += " 				TotalRatings = @TotalRatings,"
        SQL += " 				DateTimeStamp = getdate()"
        SQL += " 		WHERE SourceID = @SourceID"
        SQL += " 	END"

        ' This runs after the IF/ELSE, so every call adds one log row, whether it inserted or
        ' updated.
        SQL += " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        SQL += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"

        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        Cmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        Cmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)

        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' Queues review-request texts for up to 30 distinct customers who have invoices that meet the
    ''' StaID/IsPosted test. A customer qualifies only with no BOT_Text_Queue row at all; the LEFT
    ''' JOIN with QueueID IS NULL ignores the queue type and the deleted flag. The window starts two
    ''' days before the newest non-deleted queue entry, or seven days back when there is none. For
    ''' example, if the newest entry was three days ago, the window starts five days ago.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim SQL As String = String.Empty

        SQL += " DECLARE @MaxDate datetime"
        SQL += " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        SQL += " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "

        SQL += " DECLARE @StartDate int"
        SQL += " DECLARE @EndDate int"

        ' InvoiceDate is compared as an int, so both bounds go through BOT_SQLToMaxxTraxxDate.
        SQL += " SET @StartDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(COALESCE(@MaxDate, DATEADD(day, -7, getdate()))))"
        ' DATEDIFF from day 0 and then DATEADD back strips the time, giving today at midnight as
        ' the end bound.
        SQL += " SET @EndDate = (SELECT dbo.BOT_SQLToMaxxTraxxDate(DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))))"

        SQL += " SELECT DISTINCT TOP 30 InvoiceHeader.CuID AS CustID,  ISNULL(Customers.SortName, '') AS CustName  "
        SQL += " FROM dbo.InvoiceHeader INNER JOIN 				"
        SQL += " 	dbo.Customers ON  InvoiceHeader.CuID = Customers.ID LEFT OUTER JOIN          	"
        SQL += "     dbo.BOT_Text_Queue ON dbo.InvoiceHeader.CuID = dbo.BOT_Text_Queue.CustID   "

        SQL += " WHERE	(InvoiceHeader.StaID = -2 OR InvoiceHeader.IsPosted = 1) AND"
        SQL += "         BOT_Text_Queue.QueueID IS NULL AND   "
        SQL += " 		InvoiceDate  BETWEEN  @StartDate AND @EndDate"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If (Data.Rows.Count > 0) Then
            Dim Message As String = Settings.Item("BOT.MessageManager.ReviewRequestMessage")

            ' No rows are queued when the message setting is empty.
            If (Message <> String.Empty) Then
                For Each r As DataRow In Data.Rows
                    Dim Queue As New TextMessageQueueItem

                    Queue.QueueTypeID = TextMessageQueueItem.QueueTypeReviewRequest
                    Queue.Customer = New CustomerItem(r("CustID"))
                    Queue.Customer.FullName = r("CustName")
                    Queue.Message = Message
                    Queue.IsSent = False
                    Queue.IsDeleted = False

                    ' Each customer is inserted in its own round trip. Once inserted, the queue
                    ' row keeps that customer out of later runs.
                    InsertTextMessageQueueItem(Queue)
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inserts the row and reads SCOPE_IDENTITY in the same batch, so the ID returned belongs to
    ''' this insert and not to a trigger's or another session's. It returns the same object with
    ''' QueueID filled in. CustName is stored from Customer.ToString.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim SQL As String = String.Empty

        SQL += " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL += " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"

        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        Cmd.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        Cmd.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        Cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        Queue.QueueID = _DatabaseConnection.Scalar(Cmd)

        Return Queue
    End Function

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim SQL As String = String.Empty

        SQL += " DECLARE @QueueID int"
        SQL += " SET @QueueID = ?"

        SQL += " UPDATE dbo.BOT_Text_Queue"
        SQL += " 	SET  "
        SQL += " 		TextMessage = ?,"
        SQL += " 		IsSent = ?,"
        SQL += " 		IsDeleted = ?"
        SQL += " WHERE QueueID = @QueueID"

        Dim Cmd As New OdbcCommand(SQL)
        Cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        Cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)

        _DatabaseConnection.Execute(Cmd)
    End Sub

    ''' <summary>
    ''' Returns the unsent, undeleted messages, newest first. CustName fills both Customer.FullName
    ''' and ContactName. QueueTypeID, IsSent and IsDeleted are not read from the row.
    ''' </summary>
    Public Overrides Function GetTextMessageQueueItems() As List(Of TextMessageQueueItem)
        Dim MsgQueue As New List(Of TextMessageQueueItem)

        Dim SQL As String = "SELECT * FROM dbo.BOT_Text_Queue WHERE IsSent = 0 AND IsDeleted = 0 ORDER BY DateTimeStamp DESC"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each r As DataRow In Data.Rows
            Dim Queue As New TextMessageQueueItem
            Queue.Customer = New CustomerItem(r("CustID"))
            Queue.Customer.FullName = r("CustName")
            Queue.ContactName = r("CustName")
            Queue.Message = r("TextMessage")
            Queue.QueueID = r("QueueID")


            MsgQueue.Add(Queue)
        Next

        Return MsgQueue
    End Function

#End Region

#Region " Status Tracker Module "

    Public Overrides Function GetStatusTrackerItems() As List(Of WorkOrderStatusItem)
        Dim Items As New List(Of WorkOrderStatusItem)

        Dim LastDate As Date = Settings.Item("BOT.MessageManager.StatusTrackerLastDate")
        Dim ShopPhone As String = GetShop.Phone

        Dim SQL As String = String.Empty
        SQL += "          Declare @LastDate datetime"
        SQL += "          Set @LastDate = DATEADD(second, 1, '{0}')"

        SQL += "          SELECT  dbo.InvoiceHeader.ID AS RepairOrderID, "
        ' When InvNum is null, the invoice ID stands in as the order number.
        SQL += " 					ISNULL(InvoiceHeader.InvNum, InvoiceHeader.ID)AS WorkOrderNumber, "
        SQL += " 					[Status].[Description] AS StatusDescription, "
        SQL += "          			BOT_RepairOrderStatus.DateTimeStamp"
        SQL += "          FROM  dbo.Status INNER JOIN"
        SQL += " 				dbo.BOT_RepairOrderStatus ON Status.ID = BOT_RepairOrderStatus.StatusID INNER JOIN"
        SQL += "          		dbo.InvoiceHeader ON BOT_RepairOrderStatus.RepairOrderID = InvoiceHeader.ID"
        SQL += "          WHERE dbo.BOT_RepairOrderStatus.DateTimeStamp > COALESCE(@LastDate, DATEADD(day, -1, getdate())) AND"
        SQL += "          			dbo.BOT_RepairOrderStatus.DateTimeStamp > DATEADD(day, -2, getdate())"
        SQL += "          ORDER BY DateTimeStamp DESC"

        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"))

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If (Data.Rows.Count > 0) Then
            For i As Integer = 0 To Data.Rows.Count - 1
                Dim Row As DataRow = Data.Rows(i)

                Dim Item As New WorkOrderStatusItem

                Item.WorkOrderId = Row("RepairOrderID")
                Item.WorkOrderNumber = "Order #" & Row("WorkOrderNumber")
                Item.StatusText = Row("StatusDescription")
                Item.DateTimeStamp = Row("DateTimeStamp")
                Item.ShopPhone = ShopPhone

                Items.Add(Item)

                ' Row 0 is the newest because of ORDER BY DESC. Its stamp is saved to whole
                ' seconds, in the same format the query reads back on the next call.
                If (i = 0) Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastDate", Item.DateTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))
                End If
            Next
        End If

        Return Items
    End Function

#End Region

#End Region

End Class
