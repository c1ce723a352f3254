Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Microsoft.Win32
Imports System.Management

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement
#Region "Override Functions"
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim strSQL As String = String.Empty
        strSQL = strSQL & " 			UPDATE SM.BOT_Mobile_MPI_Detail"
        strSQL = strSQL & " 					SET Decision = ?,"
        strSQL = strSQL & " 						RecommendText = ?,"
        strSQL = strSQL & " 						Note = ?"
        strSQL = strSQL & " 			WHERE MPIDetailID = ?"
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
        Cmd.Parameters.AddWithValue("@Decision", CInt(Point.Decision))
        Cmd.Parameters.AddWithValue("@RecommendText", If(Point.RecommendText, String.Empty))
        Cmd.Parameters.AddWithValue("@Note", If(Point.Note, String.Empty))
        Cmd.Parameters.AddWithValue("@MPIDetailID", Point.MPIDetailID)
        _DatabaseConnection.Execute(Cmd)

        If _IsNativeInspection = True Then
            Dim xSQL As String = "
                        DECLARE @MPIDetailID int = " & Point.MPIDetailID & "
                        DECLARE @MPIID int
                        DECLARE @StartDate datetime 
                        DECLARE @RepairOrderId int 
                        DECLARE @Json nvarchar(max)
                        DECLARE @SelectedState nvarchar(100) = '{""excludedComments"": null, ""excludedImages"": null}'
                        DECLARE @XML as xml


                        SET @MPIID = (SELECT TOP 1 MPIID FROM SM.BOT_Mobile_MPI_Detail WHERE MPIDetailID = @MPIDetailID)
                        SELECT @XML = (
                            SELECT   GroupName as Name,
                                        (    SELECT  
							                        ISNULL(SM.BOT_Mobile_MPI_Detail.RecommendText, '') as Comment, 
							                        '' as Data, 
							                        ISNULL(SM.BOT_Mobile_MPI_Detail.Description, '') as [Description], 
                                                    ISNULL(SM.BOT_Mobile_MPI_Detail.Description, '') as [Name], 
							                        'ryg' as Type, 
							                        case SM.BOT_Mobile_MPI_Detail.Decision when 3 then 'red' when 2 then 'yellow' when 1 then 'green' ELSE '' end as Value
                                            FROM            SM.BOT_Mobile_MPI_Detail LEFT OUTER JOIN
                                                                                        SM.Recommendations ON SM.BOT_Mobile_MPI_Detail.RecommendationID = SM.Recommendations.RecommendationId
                                            WHERE SM.BOT_Mobile_MPI_Detail.MPIID = @MPIID and SM.BOT_Mobile_MPI_Detail.GroupName = GroupName.GroupName  
                                            ORDER BY SM.BOT_Mobile_MPI_Detail.SequenceNo
                                            for xml path('Items'), type)
                                FROM  (select MMD.GroupName, min(MMD.SequenceNo) as SequenceNo from SM.BOT_Mobile_MPI_Detail MMD WHERE MMD.MPIID = @MPIID  group by MMD.GroupName ) GroupName
                                order by SequenceNo
                                FOR xml path ('Groups'),  root)

                        SET @Json =   replace(SM.BOT_XmlToJson(@xml),'],""Groups"":[',',')
                        SET @Json =   replace(@Json,'],""Items"":[',',')


                        SET @Json = RIGHT(@Json, LEN(@Json) - 1)
                        SET @Json = LEFT(@Json, LEN(@Json) - 1)


                        SELECT TOP 1 @StartDate = DateTimeStamp, @RepairOrderId = RepairOrderId  FROM SM.BOT_Mobile_MPI_Header WHERE MPIID = @MPIID

                        IF @RepairOrderId IS NOT NULL
	                        BEGIN
		                         DECLARE @InspectionID int = (SELECT TOP 1 InspectionId FROM SM.Inspection WHERE RepairOrderId  = @RepairOrderId AND StartDate = @StartDate)
		                         IF @InspectionID IS NULL
			                         BEGIN
				                         INSERT INTO SM.Inspection (Name, RepairOrderId, Inspection, FormatVersion, EmployeeId, StartDate, EndDate, LastModifiedDate, SelectedState, StatusId)
				                         SELECT BOT_Mobile_MPI_Header.ReportTitle, 
						                        BOT_Mobile_MPI_Header.RepairOrderId, 
						                        @Json, 
						                        1,
						                        BOT_Mobile_MPI_Header.TechnicianID,
						                        BOT_Mobile_MPI_Header.DateTimeStamp,
						                        getdate(),
						                        getdate(),
						                        @SelectedState,
						                        1
				                         FROM SM.BOT_Mobile_MPI_Header
				                         WHERE MPIID = @MPIID
			                         END
		                         ELSE
			                         BEGIN
				                        UPDATE SM.Inspection
					                        SET Inspection = @Json,
						                        LastModifiedDate = Getdate(),
						                        EndDate = Getdate()
				                        WHERE InspectionId = @InspectionID
			                         END
	                        END 


            "
            Try
                _DatabaseConnection.ExecuteAsync(xSQL)
            Catch ex As Exception
            End Try

        End If


    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        Dim RemoveRecommendationID As String = String.Empty
        If Point.Recommendation Is Nothing Then
            'in mitchell there is no point recommendation so we must get it by itemID
            RemoveRecommendationID = Utilities.CheckDbNull(_DatabaseConnection.Scalar("SELECT TOP 1 RecommendationID FROM SM.BOT_Mobile_MPI_Detail WHERE MPIDetailID = " & Point.MPIDetailID), String.Empty)
        Else
            RemoveRecommendationID = Point.Recommendation.RecommendationID
        End If
        If RemoveRecommendationID <> String.Empty Then
            Dim Cmd As New Odbc.OdbcCommand("DELETE FROM SM.Recommendations WHERE RecommendationID = ?")
            Cmd.Parameters.AddWithValue("@RecommendationID", RemoveRecommendationID)
            _DatabaseConnection.Execute(Cmd)
        End If

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Dim strSQL As String = String.Empty
        strSQL = strSQL & "         DECLARE @MPIDetailID int"
        strSQL = strSQL & "         DECLARE @AddDays int"
        strSQL = strSQL & "         DECLARE @RecText nvarchar(2000)"
        strSQL = strSQL & "         DECLARE @RecommendationID int"
        strSQL = strSQL & "         DECLARE @CategoryText nvarchar(25)"
        strSQL = strSQL & "         DECLARE @CategoryID int"
        strSQL = strSQL & "         DECLARE @VehicleID int"
        strSQL = strSQL & "         DECLARE @RecommendDate datetime"
        strSQL = strSQL & "         SET @MPIDetailID = ?"
        strSQL = strSQL & "         SET @CategoryID = ?"
        strSQL = strSQL & "         SET @RecommendDate = ?"
        strSQL = strSQL & "         SET @RecText = ?"
        strSQL = strSQL & "         SET @RecommendationID = (SELECT        BOT_Mobile_MPI_Detail.RecommendationID"
        strSQL = strSQL & "                                     FROM            SM.BOT_Mobile_MPI_Detail INNER JOIN"
        strSQL = strSQL & "                                                                 SM.Recommendations ON BOT_Mobile_MPI_Detail.RecommendationID = Recommendations.RecommendationId"
        strSQL = strSQL & "                                     WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID))"
        strSQL = strSQL & " "
        strSQL = strSQL & "         SET @VehicleID = (SELECT        BOT_Mobile_MPI_Header.VehicleID"
        strSQL = strSQL & "                             FROM            SM.BOT_Mobile_MPI_Detail INNER JOIN"
        strSQL = strSQL & "                                                         SM.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
        strSQL = strSQL & "                             WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID))"
        strSQL = strSQL & "         BEGIN TRAN"
        strSQL = strSQL & "             IF @RecommendationID IS NULL"
        strSQL = strSQL & "             BEGIN"
        strSQL = strSQL & "                 INSERT INTO SM.Recommendations (VehicleID, RecommendDate, RecommendText, DateEntered, CategoryID, FollowUpDate)"
        strSQL = strSQL & "                 VALUES (@VehicleID, @RecommendDate, @RecText, GETDATE(), @CategoryID, '1970-01-01 00:00:00.000')"
        strSQL = strSQL & "                 SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
        strSQL = strSQL & "             END"
        strSQL = strSQL & "             ELSE"
        strSQL = strSQL & "             BEGIN"
        strSQL = strSQL & "                 UPDATE SM.Recommendations"
        strSQL = strSQL & "                 SET RecommendDate = @RecommendDate, RecommendText = @RecText, DateEntered = GETDATE(), CategoryID = @CategoryID"
        strSQL = strSQL & "                 WHERE RecommendationID = @RecommendationID"
        strSQL = strSQL & "             END"
        strSQL = strSQL & "             UPDATE SM.BOT_Mobile_MPI_Detail"
        strSQL = strSQL & "             SET RecommendText = @RecText, RecommendationID = @RecommendationID"
        strSQL = strSQL & "             WHERE MPIDetailID = @MPIDetailID"
        strSQL = strSQL & "         COMMIT TRAN"
        strSQL = strSQL & " SELECT @RecommendationID AS Recommendation "
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
        Cmd.Parameters.AddWithValue("@MPIDetailID", Point.MPIDetailID)
        Cmd.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID)
        Cmd.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate.ToString("yyyy-MM-dd"))
        Cmd.Parameters.AddWithValue("@RecText", Recommendation.RecommendText)
        Dim newRecommendationID As Object = _DatabaseConnection.Scalar(Cmd)
        If Not IsDBNull(newRecommendationID) Then
            Recommendation.RecommendationID = newRecommendationID
        Else
            Recommendation = Nothing
        End If
        Return Recommendation
    End Function

    Public Overrides Function IsFeatureAvailable() As EvdaTo.IFeatureSet
        Return New FeatureSetMitchellSE
    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim ConfigInfo As New MobileConfigItem
        ConfigInfo.IsConnectRequired = False
        Dim strSQL As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim Row As DataRow = Nothing
        Try
            Row = _DatabaseConnection.FillDataRow(strSQL)
        Catch ex As Exception

        End Try

        If Not Row Is Nothing Then
            ConfigInfo.IPAddress = Row("local_net_address")
            ConfigInfo.Port = Row("local_tcp_port")
        Else
            'reverting to registry. make sure the client knows config should be off
            ConfigInfo.IsConfigOnDatabaseHostRequired = True
            Try
                Using RegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Microsoft SQL Server\SHOPSTREAM\MSSQLServer\SuperSocketNetLib\Tcp")
                    ConfigInfo.Port = RegKey.GetValue("TcpPort")
                End Using
                ConfigInfo.IPAddress = NetworkComputerHelper.GetLocalIPAddress
            Catch ex As Exception

            End Try
        End If

        Return ConfigInfo
    End Function

    Public Overrides Function CreateDatabaseConnection() As String
        Dim DSN As String = String.Empty
        Using dialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "ShopMgt")
            dialog.ShowDialog()
            If dialog.IsCancelled = False Then
                DSN = "BOT_M1SK"
                OdbcHelper.CreateSQLServerODBC(DSN, dialog.ServerName, dialog.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
            End If
        End Using
        Return DSN
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
        Dim M1InstallDir As String = Utilities.FormatPath(My.Computer.FileSystem.SpecialDirectories.ProgramFiles) & "\M1-SK\Teamworks\"
        If IO.File.Exists(Utilities.AppPath & "bot_launcher.exe") = True Then
            Try
                IO.File.Copy(Utilities.AppPath & "bot_launcher.exe", M1InstallDir & "bot_launcher.exe", True)
            Catch ex As Exception
            End Try
        End If
        If IO.File.Exists(Utilities.AppPath & "Install\ProPack.dll") = True Then
            Try
                IO.File.Copy(Utilities.AppPath & "Install\ProPack.dll", M1InstallDir & "VendorPlugins\ProPack.dll", True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Overrides Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        If WorkOrder IsNot Nothing AndAlso WorkOrder.Customer IsNot Nothing AndAlso IsNumeric(WorkOrder.Customer.CustomerID) Then
            Result.Add(New KeyValuePair(Of String, String)("@@CustomerID@@", WorkOrder.Customer.CustomerID))
        End If
        Return Result
    End Function
#End Region
#Region "Private Sub"
    Friend Overrides Sub PerformPhoneHomeDaily()

    End Sub
    Friend Overrides Sub PerformPhoneHomeWeekly()
        'get the basic Stats
        Dim strSQL As String = String.Empty
        strSQL &= " DECLARE @StartDate datetime =  (SELECT MIN(DateTimeStamp) FROM SM.BOT_Mobile_MPI_Header)"
        strSQL &= " DECLARE @AverageBeforeStartDate money = (SELECT AVG(OrderTotal) FROM SM.RepairOrder WHERE OrderTotal > 0 AND DatePosted BETWEEN DATEADD(year, -2, @StartDate) AND @StartDate)"
        strSQL &= " DECLARE @AverageAfterStartDate money = (SELECT AVG(OrderTotal) FROM SM.RepairOrder WHERE OrderTotal > 0 AND DatePosted > @StartDate)"
        strSQL &= " SELECT        SUM(SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM(SM.RepairOrder.OrderTotal) AS TotalAfterInspection, "
        strSQL &= "                     SUM(SM.RepairOrder.OrderTotal - SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalDifference, AVG(SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageBeforeInspection, "
        strSQL &= "                     AVG(SM.RepairOrder.OrderTotal) AS AverageAfterInspection, AVG(SM.RepairOrder.OrderTotal - SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference,"
        strSQL &= "                     COUNT(SM.RepairOrder.RepairOrderID) AS TotalCount,  @StartDate AS StartDate, @AverageBeforeStartDate AS AverageBeforeStart, @AverageAfterStartDate AS AverageAfterStart"
        strSQL &= " FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        strSQL &= "                     SM.RepairOrder ON SM.BOT_Mobile_MPI_Header.RepairOrderId = SM.RepairOrder.RepairOrderId LEFT OUTER JOIN"
        strSQL &= "                     SM.RecordNumber ON SM.RepairOrder.RepairOrderId = SM.RecordNumber.RepairOrderId"
        strSQL &= " WHERE        (SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL) AND (ISNULL(SM.RecordNumber.RecordNumberId, - 1) <> - 1)"
        Dim Tbl As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        If Tbl.Rows.Count = 1 Then
            Dim Row As DataRow = Tbl.Rows(0)
            Dim urlParams As String = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}", UrlValue(GetShop.Phone), UrlValue(Row.Item("TotalBeforeInspection")), UrlValue(Row.Item("TotalAfterInspection")), UrlValue(Row.Item("TotalDifference")), UrlValue(Row.Item("AverageBeforeInspection")), UrlValue(Row.Item("AverageAfterInspection")), UrlValue(Row.Item("AverageDifference")), UrlValue(Row.Item("TotalCount")), UrlValue(Row.Item("StartDate")), UrlValue(Row.Item("AverageBeforeStart")), UrlValue(Row.Item("AverageAfterStart")))
            HttpHelper.ExecuteUrlAsync("https://stats.example/bot/web/inbound/reportmpistats.asp" & urlParams)
        End If
    End Sub

    Private Shared Function UrlValue(Value As Object) As String
        Return Uri.EscapeDataString(Convert.ToString(Value))
    End Function

#End Region

#Region "Cloud Printing"
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Result As New List(Of CloudPrintItem)
        Dim strSQL As String = "SELECT * FROM SM.BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        strSQL = String.Format(strSQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))
        Dim Tbl As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        For Each R As DataRow In Tbl.Rows
            Dim NewItem As New CloudPrintItem
            NewItem.PrintType = R("PrintType")
            NewItem.VehicleID = R("VehicleID")
            NewItem.CurrentMiles = R("CurrentMiles")
            NewItem.SelectedInterval = R("SelectedInterval")
            NewItem.ComputerName = R("ComputerName")
            NewItem.DateTimeStamp = R("DateTimeStamp")
            NewItem.StickerData = Utilities.CheckDbNull(R("StickerData"), String.Empty)
            Result.Add(NewItem)
        Next
        Return Result
    End Function

#End Region

#Region "Reputation Manager"
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Result As New List(Of ReviewItem)
        Dim SummaryTable As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Text_ReviewSummary")
        Dim DetailTable As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Text_ReviewDetail")
        For Each R As DataRow In SummaryTable.Rows
            Dim NewReview As New ReviewItem
            NewReview.Source = R.Item("SourceID")
            NewReview.AverageRating = R.Item("AverageRating")
            NewReview.TotalRatings = R.Item("TotalRatings")
            For Each RDetail As DataRow In DetailTable.Rows
                If RDetail("SourceID") = CInt(NewReview.Source) Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(NewReview.Source)
                    ReviewDetail.Person = RDetail("Person")
                    ReviewDetail.RatingValue = RDetail("RatingValue")
                    ReviewDetail.ReviewText = RDetail("ReviewText")
                    ReviewDetail.ReviewDate = RDetail("ReviewDate")
                    NewReview.ReviewDetails.Add(ReviewDetail)
                End If
            Next
            Result.Add(NewReview)
        Next
        Return Result
    End Function

    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim strSQL As String = String.Empty
        strSQL &= " 	INSERT INTO SM.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        strSQL &= " 	VALUES (?, ?, ?, ?, ?, getdate())"
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
        Cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        Cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        Cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        Try
            _DatabaseConnection.Execute(Cmd)
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim strSQL As String = String.Empty
        strSQL &= " DECLARE @SourceID int"
        strSQL &= " DECLARE @AverageRating decimal(9,2)"
        strSQL &= " DECLARE @TotalRatings int"
        strSQL &= " SET @SourceID  = ? "
        strSQL &= " SET @AverageRating = ? "
        strSQL &= " SET @TotalRatings = ? "
        strSQL &= " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM SM.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        strSQL &= " 	BEGIN"
        strSQL &= " 		INSERT INTO SM.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        strSQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        strSQL &= " 	END"
        strSQL &= " ELSE"
        strSQL &= " 	BEGIN"
        strSQL &= " 		UPDATE SM.BOT_Text_ReviewSummary"
        strSQL &= " 			SET SourceID = @SourceID,"
        strSQL &= " 				AverageRating = @AverageRating,"
        strSQL &= " 				TotalRatings = @TotalRatings,"
        strSQL &= " 				DateTimeStamp = getdate()"
        strSQL &= " 		WHERE SourceID = @SourceID"
        strSQL &= " 	END"
        strSQL &= " 		INSERT INTO SM.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        strSQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
        Cmd.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        Cmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        Cmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(Cmd)
    End Sub

    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim strSQL As String = String.Empty
        strSQL &= " DECLARE @MaxDate datetime"
        strSQL &= " SET @MaxDate = (SELECT TOP 1 DateTimeStamp FROM SM.BOT_Text_Queue WHERE IsDeleted = 0 ORDER BY DateTimeStamp DESC)"
        strSQL &= " SET @MaxDate =  DATEADD(day, -2, @MaxDate) "
        strSQL &= " SELECT DISTINCT TOP 30 RepairOrder.CustID, COALESCE(SM.fnGetCustomerName(RepairOrder.CustID), '') AS CustName"
        strSQL &= " FROM SM.RepairOrder LEFT OUTER JOIN"
        strSQL &= " 		SM.BOT_Text_Queue ON SM.RepairOrder.CustID = SM.BOT_Text_Queue.CustID"
        strSQL &= " 	WHERE	RepairOrder.RepairOrderPhaseID = 6 AND"
        strSQL &= " 		SM.BOT_Text_Queue.QueueID IS NULL AND   RepairOrder.CustID IS NOT NULL AND "
        strSQL &= "      RepairOrder.DatePosted BETWEEN  COALESCE(@MaxDate, DATEADD(day, -7, getdate())) AND DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE()))"
        Dim Tbl As DataTable = _DatabaseConnection.FillDataTable(strSQL)
        If Tbl.Rows.Count > 0 Then
            Dim TextTemplate As String = Me.Settings("BOT.MessageManager.ReviewRequestMessage")
            If TextTemplate <> String.Empty Then
                For Each R As DataRow In Tbl.Rows
                    Dim NewItem As New TextMessageQueueItem
                    NewItem.QueueTypeID = 1
                    NewItem.Customer = New CustomerItem(R.Item("CustID"))
                    NewItem.Customer.FullName = R.Item("CustName")
                    NewItem.Message = TextTemplate
                    NewItem.IsSent = False
                    NewItem.IsDeleted = False
                    InsertTextMessageQueueItem(NewItem)
                Next
            End If
        End If
    End Sub

    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim strSQL As String = String.Empty
        strSQL &= " INSERT INTO SM.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        strSQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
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
        Dim strSQL As String = String.Empty
        strSQL &= " Declare @QueueID int"
        strSQL &= " Set @QueueID = ?"
        strSQL &= " UPDATE SM.BOT_Text_Queue"
        strSQL &= " 	Set  "
        strSQL &= " 		TextMessage = ?,"
        strSQL &= " 		IsSent = ?,"
        strSQL &= " 		IsDeleted = ?"
        strSQL &= " WHERE QueueID = @QueueID"
        Dim Cmd As New Odbc.OdbcCommand(strSQL)
        Cmd.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        Cmd.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Cmd.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Cmd.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(Cmd)

    End Sub

#End Region

End Class
