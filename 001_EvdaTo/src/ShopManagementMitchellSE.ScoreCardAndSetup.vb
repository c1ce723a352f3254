Imports Microsoft.Win32

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "Custom Properties"

    Private _IsNativeInspection As Boolean

#End Region

#Region "ShopManagement Overrides"

    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim Sql As String
        Dim Result As ScoreCardItem = Nothing

        Sql = String.Empty
        Sql &= "             DECLARE @MPIID int = {0}"
        Sql &= "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        Sql &= "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        Sql &= "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        Sql &= "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        Sql &= "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        Sql &= "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        Sql &= "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        Sql &= "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        Sql &= "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        Sql &= "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        Sql &= "                                                         FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        Sql &= "                                                                                  SM.BOT_Mobile_VehicleImage ON SM.BOT_Mobile_MPI_Header.VehicleID = SM.BOT_Mobile_VehicleImage.VehicleID"
        Sql &= "                                                         WHERE MPIID = @MPIID), 0)"
        Sql &= "             DECLARE @Technician nvarchar(200) = ISNULL(("
        Sql &= "                                                 SELECT TOP 1 Technician"
        Sql &= "                                                 FROM SM.BOT_Mobile_MPI_Header"
        Sql &= "                                                 WHERE MPIID = @MPIID"
        Sql &= "                                             ), '')"
        Sql &= "             SELECT"
        Sql &= "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        Sql &= "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        Sql &= "                     SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        Sql &= "                     SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        Sql &= "                     SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        Sql &= "                     @IsRedNoteRequired AS IsRedNoteRequired,"
        Sql &= "                     @IsRedRecRequired AS IsRedRecRequired,"
        Sql &= "                     CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        Sql &= "                     SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        Sql &= "                     SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        Sql &= "                     SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        Sql &= "                     SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        Sql &= "                     @IsYellowNoteRequired AS IsYellowNoteRequired,"
        Sql &= "                     @IsYellowRecRequired AS IsYellowRecRequired,"
        Sql &= "                     CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        Sql &= "                     SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        Sql &= "                     SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        Sql &= "                     CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        Sql &= "                     @IsVehicleImage AS IsVehicleImage,"
        Sql &= "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        Sql &= " 					@Technician As Technician"
        Sql &= "              FROM ("
        Sql &= "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        Sql &= "                     FROM SM.BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        Sql &= "                             SM.BOT_Mobile_MPIImage ON SM.BOT_Mobile_MPI_Detail.MPIDetailID = SM.BOT_Mobile_MPIImage.MPIDetailID"
        Sql &= "                     WHERE MPIID = @MPIID"
        Sql &= "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        Sql &= "              ) t"
        Sql = String.Format(Sql, MPIID)
        Dim Table = _DatabaseConnection.FillDataTable(Sql)
        If Table.Rows.Count = 1 Then
            Result = New ScoreCardItem()
            With Table.Rows(0)
                Result.isPassedRuleCheckRequired = .Item("IsPassedRuleCheckRequired")

                Result.totalRed = CheckDbNull(.Item("TotalRed"), 0)
                Result.totalRedWithRecs = CheckDbNull(.Item("TotalRedWithRecs"), 0)
                Result.totalRedWithNotes = CheckDbNull(.Item("TotalRedWithNote"), 0)
                Result.totalRedPictures = CheckDbNull(.Item("TotalRedPictures"), 0)

                Result.totalYellow = CheckDbNull(.Item("TotalYellow"), 0)
                Result.totalYellowWithRecs = CheckDbNull(.Item("TotalYellowWithRecs"), 0)
                Result.totalYellowWithNotes = CheckDbNull(.Item("TotalYellowWithNote"), 0)
                Result.totalYellowPictures = CheckDbNull(.Item("TotalYellowPictures"), 0)

                Result.totalGreen = CheckDbNull(.Item("TotalGreen"), 0)
                Result.totalGreenPictures = CheckDbNull(.Item("TotalGreenPictures"), 0)

                Result.ruleRedNote = .Item("IsRedNoteRequired")
                Result.ruleRedRec = .Item("IsRedRecRequired")
                Result.ruleYellowNote = .Item("IsYellowNoteRequired")
                Result.ruleYellowRec = .Item("IsYellowRecRequired")
                Result.ruleRedPicturesRequired = CheckDbNull(.Item("RedPicturesRequired"), 0)
                Result.ruleYellowPicturesRequired = CheckDbNull(.Item("YellowPicturesRequired"), 0)
                Result.ruleGreenPicturesRequired = CheckDbNull(.Item("GreenPicturesRequired"), 0)

                Result.isVehicleImageRequired = .Item("IsVehicleImageRequired")
                Result.isVehicleImage = .Item("IsVehicleImage")

                Result.Technician = .Item("Technician")
            End With
        End If

        Return Result
    End Function


    ''' <summary>
    ''' Updates an inspection item point in the database
    ''' </summary>
    ''' <param name = "Point"></param>
    ''' <remarks></remarks>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim Sql As String

        'Update the technicians inspection detail for this point
        Sql = String.Empty
        Sql &= " 			 UPDATE SM.BOT_Mobile_MPI_Detail"
        Sql &= " 						SET Decision = {1},"
        Sql &= " 							RecommendText = '{2}',"
        Sql &= " 							Note = '{3}'"
        Sql &= " 			WHERE MPIDetailID = {0}"
        Sql = String.Format(Sql, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))
        _DatabaseConnection.ExecuteAsync(Sql)

        If _IsNativeInspection Then
            Sql = "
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
                _DatabaseConnection.ExecuteAsync(Sql)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Delete's an inspection point recommendation
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        Dim Sql As String
        Dim RecommendationID As String

        'Get the existing recommendation ID, if it exists
        RecommendationID = String.Empty
        If Point.Recommendation Is Nothing Then
            RecommendationID = CheckDbNull(_DatabaseConnection.Scalar("SELECT TOP 1 RecommendationID FROM SM.BOT_Mobile_MPI_Detail WHERE MPIDetailID = " & Point.MPIDetailID), String.Empty)
        Else
            RecommendationID = Point.Recommendation.RecommendationID
        End If

        If Not RecommendationID = String.Empty AndAlso IsNumeric(RecommendationID) Then
            Sql = "DELETE FROM SM.Recommendations WHERE RecommendationID = " & RecommendationID
            _DatabaseConnection.Execute(Sql)
        End If
    End Sub

    ''' <summary>
    ''' Inserts an inspection item point recommendation in the database
    ''' </summary>
    ''' <param name="Point"></param>
    ''' <param name="Recommendation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Dim Sql As String
        Dim RecID As Object

        'Insert a recommendation item for this inspection point
        Sql = String.Empty
        Sql &= "         DECLARE @MPIDetailID int"
        Sql &= "         DECLARE @AddDays int"
        Sql &= "         DECLARE @RecText nvarchar(2000)"
        Sql &= "         DECLARE @RecommendationID int"
        Sql &= "         DECLARE @CategoryText nvarchar(25)"
        Sql &= "         DECLARE @CategoryID int"
        Sql &= "         DECLARE @VehicleID int"
        Sql &= "         DECLARE @RecommendDate datetime"
        Sql &= "         SET @MPIDetailID = {0}"
        Sql &= "         SET @CategoryID = {1}"
        Sql &= "         SET @RecommendDate = '{2}'"
        Sql &= "         SET @RecText = '{3}'"
        Sql &= "         SET @RecommendationID = (SELECT        BOT_Mobile_MPI_Detail.RecommendationID"
        Sql &= "                                     FROM            SM.BOT_Mobile_MPI_Detail INNER JOIN"
        Sql &= "                                                                 SM.Recommendations ON BOT_Mobile_MPI_Detail.RecommendationID = Recommendations.RecommendationId"
        Sql &= "                                     WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID))"
        Sql &= " "
        Sql &= "         SET @VehicleID = (SELECT        BOT_Mobile_MPI_Header.VehicleID"
        Sql &= "                             FROM            SM.BOT_Mobile_MPI_Detail INNER JOIN"
        Sql &= "                                                         SM.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID"
        Sql &= "                             WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID))"
        Sql &= "         BEGIN TRAN"
        Sql &= "             IF @RecommendationID IS NULL"
        Sql &= "             BEGIN"
        Sql &= "                 INSERT INTO SM.Recommendations (VehicleID, RecommendDate, RecommendText, DateEntered, CategoryID, FollowUpDate)"
        Sql &= "                 VALUES (@VehicleID, @RecommendDate, @RecText, GETDATE(), @CategoryID, '1970-01-01 00:00:00.000')"
        Sql &= "                 SET @RecommendationID = (SELECT SCOPE_IDENTITY())"
        Sql &= "             END"
        Sql &= "             ELSE"
        Sql &= "             BEGIN"
        Sql &= "                 UPDATE SM.Recommendations"
        Sql &= "                 SET RecommendDate = @RecommendDate, RecommendText = @RecText, DateEntered = GETDATE(), CategoryID = @CategoryID"
        Sql &= "                 WHERE RecommendationID = @RecommendationID"
        Sql &= "             END"
        Sql &= "             UPDATE SM.BOT_Mobile_MPI_Detail"
        Sql &= "             SET RecommendText = @RecText, RecommendationID = @RecommendationID"
        Sql &= "             WHERE MPIDetailID = @MPIDetailID"
        Sql &= "         COMMIT TRAN"
        Sql &= " SELECT @RecommendationID AS Recommendation "
        Sql = String.Format(Sql, Point.MPIDetailID, Recommendation.CategoryID, Recommendation.RecommendDate.ToString("yyyy-MM-dd"), Recommendation.RecommendText.Replace("'", "''"))

        RecID = _DatabaseConnection.Scalar(Sql)
        If Not IsDBNull(RecID) Then
            Recommendation.RecommendationID = RecID
        Else
            Recommendation = Nothing
        End If

        Return Recommendation
    End Function

    ''' <summary>
    ''' Return an enhancement info object with details about what is available
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetMitchellSE()
    End Function

    ''' <summary>
    ''' Get any mobile configuration details to display a qrcode
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim Result As New MobileConfigItem()
        Result.IsConnectRequired = False
        Dim Sql As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim row As DataRow = Nothing

        Try
            row = _DatabaseConnection.FillDataRow(Sql)
        Catch ex As Exception
        End Try

        If row IsNot Nothing Then
            Result.IPAddress = row.Item("local_net_address")
            Result.Port = row.Item("local_tcp_port")
        Else
            Result.IsConfigOnDatabaseHostRequired = True
            Try
                Using sqlexpress As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Microsoft SQL Server\SHOPSTREAM\MSSQLServer\SuperSocketNetLib\Tcp")
                    Result.Port = sqlexpress.GetValue("TcpPort")
                    sqlexpress.Close()
                End Using
                Result.IPAddress = NetworkComputerHelper.GetLocalIPAddress
            Catch ex As Exception
            End Try
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Create an odbc connection and return the odbc connection name
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim result As String = String.Empty
        Using dialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings(), "", "ShopMgt")
            dialog.ShowDialog()
            If Not dialog.IsCancelled Then
                result = "BOT_M1SK"
                OdbcHelper.CreateSQLServerODBC(result, dialog.ServerName, dialog.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Completes post installation steps
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
        Dim M1InstallDir As String = FormatPath(My.Computer.FileSystem.SpecialDirectories.ProgramFiles) & "\M1-SK\Teamworks\"

        If IO.File.Exists(AppPath() & "bot_launcher.exe") Then
            Try : IO.File.Copy(AppPath() & "bot_launcher.exe", M1InstallDir & "bot_launcher.exe", True) : Catch ex As Exception : End Try
        End If

        If IO.File.Exists(AppPath() & "Install\ProPack.dll") Then
            Try : IO.File.Copy(AppPath() & "Install\ProPack.dll", M1InstallDir & "VendorPlugins\ProPack.dll", True) : Catch ex As Exception : End Try
        End If
    End Sub

    ''' <summary>
    ''' Is there a specific validation performed when creating reportpro reports for M1?
    ''' </summary>
    ''' <param name="WorkOrder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
        Dim Result As New List(Of KeyValuePair(Of String, String))
        If WorkOrder IsNot Nothing AndAlso WorkOrder.Customer IsNot Nothing AndAlso IsNumeric(WorkOrder.Customer.CustomerID) Then
            Result.Add(New KeyValuePair(Of String, String)("@@CustomerID@@", WorkOrder.Customer.CustomerID))
        End If
        Return Result
    End Function

    'Perform daily PhoneHome functions
    Friend Overrides Sub PerformPhoneHomeDaily()
    End Sub

    'Perform weekly PhoneHome functions
    Friend Overrides Sub PerformPhoneHomeWeekly()
        Dim Sql As String,
            Table As DataTable,
            Row As DataRow,
            Parameters As String

        'Report Inspection Totals (weekly)
        '--------------------------------------------
        Sql = String.Empty
        Sql &= " DECLARE @StartDate datetime =  (SELECT MIN(DateTimeStamp) FROM SM.BOT_Mobile_MPI_Header)"
        Sql &= " DECLARE @AverageBeforeStartDate money = (SELECT AVG(OrderTotal) FROM SM.RepairOrder WHERE OrderTotal > 0 AND DatePosted BETWEEN DATEADD(year, -2, @StartDate) AND @StartDate)"
        Sql &= " DECLARE @AverageAfterStartDate money = (SELECT AVG(OrderTotal) FROM SM.RepairOrder WHERE OrderTotal > 0 AND DatePosted > @StartDate)"
        Sql &= " SELECT        SUM(SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM(SM.RepairOrder.OrderTotal) AS TotalAfterInspection, "
        Sql &= "                     SUM(SM.RepairOrder.OrderTotal - SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalDifference, AVG(SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageBeforeInspection, "
        Sql &= "                     AVG(SM.RepairOrder.OrderTotal) AS AverageAfterInspection, AVG(SM.RepairOrder.OrderTotal - SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference,"
        Sql &= "                     COUNT(SM.RepairOrder.RepairOrderID) AS TotalCount,  @StartDate AS StartDate, @AverageBeforeStartDate AS AverageBeforeStart, @AverageAfterStartDate AS AverageAfterStart"
        Sql &= " FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        Sql &= "                     SM.RepairOrder ON SM.BOT_Mobile_MPI_Header.RepairOrderId = SM.RepairOrder.RepairOrderId LEFT OUTER JOIN"
        Sql &= "                     SM.RecordNumber ON SM.RepairOrder.RepairOrderId = SM.RecordNumber.RepairOrderId"
        Sql &= " WHERE        (SM.BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL) AND (ISNULL(SM.RecordNumber.RecordNumberId, - 1) <> - 1)"
        Table = _DatabaseConnection.FillDataTable(Sql)

        If Table.Rows.Count = 1 Then
            Row = Table.Rows(0)
            Parameters = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}", UrlValue(GetShop.Phone), UrlValue(Row.Item("TotalBeforeInspection")), UrlValue(Row.Item("TotalAfterInspection")),
                                                    UrlValue(Row.Item("TotalDifference")), UrlValue(Row.Item("AverageBeforeInspection")), UrlValue(Row.Item("AverageAfterInspection")), UrlValue(Row.Item("AverageDifference")), UrlValue(Row.Item("TotalCount")), UrlValue(Row.Item("StartDate")), UrlValue(Row.Item("AverageBeforeStart")), UrlValue(Row.Item("AverageAfterStart")))
            HttpHelper.ExecuteUrlAsync("https://vehhist.example/bot/web/inbound/reportmpistats.asp" & Parameters)
        End If
    End Sub

    Private Shared Function UrlValue(Value As Object) As String
        Return Uri.EscapeDataString(Convert.ToString(Value))
    End Function

    ''' <summary>
    ''' Get list of print jobs that need to be performed
    ''' </summary>
    ''' <param name="LastDate"></param>
    ''' <param name="ComputerName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Result As New List(Of CloudPrintItem)
        Dim Sql As String = "SELECT * FROM SM.BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        Sql = String.Format(Sql, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper))
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In Table.Rows
            Dim Item As New CloudPrintItem()
            Item.PrintType = CInt(Row.Item("PrintType"))
            Item.VehicleID = CStr(Row.Item("VehicleID"))
            Item.CurrentMiles = CInt(Row.Item("CurrentMiles"))
            Item.SelectedInterval = CInt(Row.Item("SelectedInterval"))
            Item.ComputerName = CStr(Row.Item("ComputerName"))
            Item.DateTimeStamp = CStr(Row.Item("DateTimeStamp"))
            Item.StickerData = CheckDbNull(Row.Item("StickerData"), String.Empty)
            Result.Add(Item)
        Next
        Return Result
    End Function
#End Region

End Class
