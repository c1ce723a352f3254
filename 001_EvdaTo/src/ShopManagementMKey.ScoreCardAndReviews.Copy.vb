Imports System.Data.Odbc
Imports System.Text

Partial Public Class ShopManagementMKey
	Inherits ShopManagement

	Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean

		Dim sqlCommand As New StringBuilder

		sqlCommand.AppendLine(" DECLARE @WO_ID nvarchar(6)")
		sqlCommand.AppendLine(" DECLARE @note nvarchar(500)")
		sqlCommand.AppendLine(" SET @WO_ID = (SELECT TOP 1 wo_main.ID FROM wo_main INNER JOIN BOT_Mobile_MPI_Header ON wo_main.PK_ID = BOT_Mobile_MPI_Header.RepairOrderID WHERE MPIID = {0})")
		sqlCommand.AppendLine(" SET @note = '{1}'")

		sqlCommand.AppendLine(" INSERT INTO wo_item(")
		sqlCommand.AppendLine(" 	WO_ID, ITEM_TYPE, ITEM_ID, QUANTITY, PRICE, TOTAL, TECH, WRITER, list_Index, --9")
		sqlCommand.AppendLine(" 	PART_LINE, update_inv, memo_text, descr, category, --14")
		sqlCommand.AppendLine(" 	cost, vendor_id, inv_num, Discount, MAPCode, LineClass, AcptDecl, UsageCode, --22")
		sqlCommand.AppendLine(" 	TechCommAmt, ShopSupplyAmt, DeductionAmt, WarrantyID, WarrWorkCode, WarrWorkInvNum, --28")
		sqlCommand.AppendLine(" 	TechSpifAmt, WriterCommAmt, DiscType, LockedPart, WriterSpifAmt, MjrStkgUnit, --34")
		sqlCommand.AppendLine(" 	AdjustedTotal, TicketDisc, FFRate, WACRate, WACDue, FFDue, --40")
		sqlCommand.AppendLine(" 	SalesTax1, SalesTax2, SalesTax3, SalesTax4, TotalCost, Dealer, --46")
		sqlCommand.AppendLine(" 	DiscItem, LaborHrs, OrigDiscAmt, Act_Type, EnvFees, DispFees,  --52")
		sqlCommand.AppendLine(" 	TECH1_CODE, TECH1_DISTRIBUTION, TECH1_COMMAMOUNT, TECH1_SPIFAMOUNT, TECH1_LABORHOURS,  --57")
		sqlCommand.AppendLine(" 	TECH2_CODE, TECH2_DISTRIBUTION, TECH2_COMMAMOUNT, TECH2_SPIFAMOUNT, TECH2_LABORHOURS,  --62")
		sqlCommand.AppendLine(" 	TECH3_CODE, TECH3_DISTRIBUTION, TECH3_COMMAMOUNT, TECH3_SPIFAMOUNT, TECH3_LABORHOURS,  --67")
		sqlCommand.AppendLine(" 	TECH4_CODE, TECH4_DISTRIBUTION, TECH4_COMMAMOUNT, TECH4_SPIFAMOUNT, TECH4_LABORHOURS,  --72")
		sqlCommand.AppendLine(" 	OldLineClass, PartLocation, ACXStatus, LineCode, DiscountCode, isDeleted, CustomerTypeGroupID,  --79")
		sqlCommand.AppendLine(" 	ISEJobCode, ISESellerName, ISEOrderRequest, OrderISE, ISESellerID, ISEGateWayName,  --85")
		sqlCommand.AppendLine(" 	ONPO, [ReversedOrder], ReversedOrderDate, AltPrice, PriceSource, Supplier_INvNum,  --91")
		sqlCommand.AppendLine(" 	JobViewName, JobViewID, JobViewItemOrder, SalesPkg, JobCategory, ReasonID, LaborOperationID)  --98")

		sqlCommand.AppendLine(" SELECT ")
		sqlCommand.AppendLine(" 	@WO_ID, -- WORKDER ID")
		sqlCommand.AppendLine(" 	'M', -- ITEM_TYPE")
		sqlCommand.AppendLine(" 	'MEMO', -- ITEM_ID")
		sqlCommand.AppendLine(" 	'0.00', -- QUANTITY")
		sqlCommand.AppendLine(" 	'0.00', -- PRICE")
		sqlCommand.AppendLine(" 	'0.00', --TOTAL")
		sqlCommand.AppendLine(" 	'', -- TECH - THIS SHOULD BE WHO DID THE INSPECTION")
		sqlCommand.AppendLine(" 	'', -- WRITER")
		sqlCommand.AppendLine(" 	999, -- NEW MAX INDEX")
		sqlCommand.AppendLine(" 	'', --PART_LINE")
		sqlCommand.AppendLine(" 	'0', --update_inv")
		sqlCommand.AppendLine(" 	@note, -- memo_text")
		sqlCommand.AppendLine(" 	@note, -- descr")
		sqlCommand.AppendLine(" 	'', -- Category")
		sqlCommand.AppendLine(" 	'0.00', --cost")
		sqlCommand.AppendLine(" 	'', --vendor_id")
		sqlCommand.AppendLine(" 	'', -- inv_num")
		sqlCommand.AppendLine(" 	'0.00', --Discount")
		sqlCommand.AppendLine(" 	'', --MAPCode")
		sqlCommand.AppendLine(" 	'0', --LINE CLASS ")
		sqlCommand.AppendLine(" 	'-1', --AcptDecl")
		sqlCommand.AppendLine(" 	'', --UsageCode")
		sqlCommand.AppendLine(" 	'0.00', --TechCommAmt")
		sqlCommand.AppendLine(" 	'0.00', --ShopSupplyAmt")
		sqlCommand.AppendLine(" 	'0.00', --DeductionAmt")
		sqlCommand.AppendLine(" 	'0', --WarrantyID")
		sqlCommand.AppendLine(" 	'', --WarWorkCode")
		sqlCommand.AppendLine(" 	'', --WarWorkNum")
		sqlCommand.AppendLine(" 	'0.00', --TechSpifAmt")
		sqlCommand.AppendLine(" 	'0.00', --WriterCommAmt")
		sqlCommand.AppendLine(" 	'', --DiscType  --30")
		sqlCommand.AppendLine(" 	'', --LockedPart")
		sqlCommand.AppendLine(" 	'0.00', --WriterSpifAmt")
		sqlCommand.AppendLine(" 	'', --MjrStkgUnit")
		sqlCommand.AppendLine(" 	'0.00', --AdjustedTotal")
		sqlCommand.AppendLine(" 	'0.00', --TicketDisc")
		sqlCommand.AppendLine(" 	'0.00', --ffRate")
		sqlCommand.AppendLine(" 	'0.00', --WACRate")
		sqlCommand.AppendLine(" 	'0.00', --WACDue")
		sqlCommand.AppendLine(" 	'0.00', --FFDue")
		sqlCommand.AppendLine(" 	'0.00', --SalesTax1")
		sqlCommand.AppendLine(" 	'0.00', --SalesTax2")
		sqlCommand.AppendLine(" 	'0.00', --SalesTax3")
		sqlCommand.AppendLine(" 	'0.00', --SalesTax4")
		sqlCommand.AppendLine(" 	'0.00', --TotalCost")
		sqlCommand.AppendLine(" 	'0', --Dealer")
		sqlCommand.AppendLine(" 	'', --DiscItem")
		sqlCommand.AppendLine(" 	'0.00', --LaborHrs")
		sqlCommand.AppendLine(" 	'0.00', --OrigDiscAmt")
		sqlCommand.AppendLine(" 	'', --Act_Type")
		sqlCommand.AppendLine(" 	'0.00', --EnvFees --50")
		sqlCommand.AppendLine(" 	'0.00', --DispFees")
		sqlCommand.AppendLine(" 	'', --TECH#_CODE --1")
		sqlCommand.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
		sqlCommand.AppendLine(" 	'', --TECH#_CODE --2")
		sqlCommand.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
		sqlCommand.AppendLine(" 	'', --TECH#_CODE --3")
		sqlCommand.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
		sqlCommand.AppendLine(" 	'', --TECH#_CODE --4")
		sqlCommand.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
		sqlCommand.AppendLine(" 	'0.00', --TECH#_LABORHOURS  --70")
		sqlCommand.AppendLine(" 	NULL, --OldLineClass")
		sqlCommand.AppendLine(" 	'', --PartLocation")
		sqlCommand.AppendLine(" 	'0', -- ACXStatus")
		sqlCommand.AppendLine(" 	'', --LineCode")
		sqlCommand.AppendLine(" 	'0', --DiscountCode")
		sqlCommand.AppendLine(" 	'0', --IsDeleted")
		sqlCommand.AppendLine(" 	'1', --CustomerTypeGroupID")
		sqlCommand.AppendLine(" 	'', --ISEJobCode")
		sqlCommand.AppendLine(" 	'', --ISESellerName")
		sqlCommand.AppendLine(" 	'1900-01-01 00:00:00.000', --ISEOrderRequest")
		sqlCommand.AppendLine(" 	'0', --OrderISE")
		sqlCommand.AppendLine(" 	'0', --ISESellerID")
		sqlCommand.AppendLine(" 	'', --ISEGatewayName")
		sqlCommand.AppendLine(" 	NULL, -- ONPO")
		sqlCommand.AppendLine(" 	NULL, -- ReveresedOrder")
		sqlCommand.AppendLine(" 	NULL, --ReversedOrderDate")
		sqlCommand.AppendLine(" 	'0.00', --AltPrice")
		sqlCommand.AppendLine(" 	'', --PriceSource")
		sqlCommand.AppendLine(" 	'', --Supplier_InvNum")
		sqlCommand.AppendLine(" 	'', --JobViewName")
		sqlCommand.AppendLine(" 	'999', --JobViewID (NEED TO UNDERSTAND THIS 999)")
		sqlCommand.AppendLine(" 	'0', -- JobViewItemOrder")
		sqlCommand.AppendLine(" 	'', --SalesPkg")
		sqlCommand.AppendLine(" 	'', --JobCategory")
		sqlCommand.AppendLine(" 	'', --ReasonID")
		sqlCommand.AppendLine(" 	'' --LaborOperationID")

		_DatabaseConnection.Execute(String.Format(sqlCommand.ToString, MPIID, Utilities.Parameter(URL)))

		Return True

	End Function

	Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
		_DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}",
										   Inspection.MPIID, Utilities.Parameter(Inspection.Status)))

	End Sub

	Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

		Dim scorecard As ScoreCardItem = Nothing

		Dim sql As String = String.Empty
		sql += " 			  DECLARE @MPIID int"
		sql += "                      DECLARE @IsPassedRuleCheckRequired bit"
		sql += "                      DECLARE @IsRedNoteRequired bit"
		sql += "                      DECLARE @IsRedRecRequired bit"
		sql += "                      DECLARE @RedPicturesRequired decimal(9,2)"
		sql += "                      DECLARE @IsYellowNoteRequired bit "
		sql += "                      DECLARE @IsYellowRecRequired bit "
		sql += "                      DECLARE @YellowPicturesRequired decimal(9,2)"
		sql += "                      DECLARE @GreenPicturesRequired decimal(9,2)"
		sql += "                      DECLARE @IsVehicleImageRequired bit"
		sql += "                      DECLARE @IsVehicleImage bit"
		sql += "                      DECLARE @Technician nvarchar(200)"
		sql += " 			  SET @MPIID = {0}"
		sql += "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
		sql += "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
		sql += "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
		sql += "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
		sql += "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
		sql += "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
		sql += "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
		sql += "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
		sql += "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
		sql += "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
		sql += "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
		sql += "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
		sql += "                                                                  WHERE MPIID = @MPIID), 0)"
		sql += "               SET @Technician  = ISNULL(("
		sql += "                                                   SELECT TOP 1 Technician"
		sql += "                                                   FROM  BOT_Mobile_MPI_Header"
		sql += "                                                   WHERE MPIID = @MPIID"
		sql += "                                               ), '')"
		sql += "                      SELECT"
		sql += "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
		sql += "                              SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
		sql += "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
		sql += "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
		sql += "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
		sql += "                              @IsRedNoteRequired AS IsRedNoteRequired,"
		sql += "                              @IsRedRecRequired AS IsRedRecRequired,"
		sql += "                              CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
		sql += "                              SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
		sql += "                              SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
		sql += "                              SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
		sql += "                              SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
		sql += "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
		sql += "                              @IsYellowRecRequired AS IsYellowRecRequired,"
		sql += "                              CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
		sql += "                              SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
		sql += "                              SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
		sql += "                              CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
		sql += "                              @IsVehicleImage AS IsVehicleImage,"
		sql += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
		sql += " 					@Technician As Technician"
		sql += "                       FROM ("
		sql += "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
		sql += "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
		sql += "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
		sql += "                              WHERE MPIID = @MPIID"
		sql += "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
		sql += "                       ) t"


		sql = String.Format(sql, MPIID)
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)

		If dt.Rows.Count = 1 Then
			scorecard = New ScoreCardItem

			With dt.Rows(0)
				scorecard.isPassedRuleCheckRequired = .Item("IsPassedRuleCheckRequired")
				scorecard.totalRed = Utilities.CheckDbNull(.Item("TotalRed"), 0)
				scorecard.totalRedWithRecs = Utilities.CheckDbNull(.Item("TotalRedWithRecs"), 0)
				scorecard.totalRedWithNotes = Utilities.CheckDbNull(.Item("TotalRedWithNote"), 0)
				scorecard.totalRedPictures = Utilities.CheckDbNull(.Item("TotalRedPictures"), 0)
				scorecard.totalYellow = Utilities.CheckDbNull(.Item("TotalYellow"), 0)
				scorecard.totalYellowWithRecs = Utilities.CheckDbNull(.Item("TotalYellowWithRecs"), 0)
				scorecard.totalYellowWithNotes = Utilities.CheckDbNull(.Item("TotalYellowWithNote"), 0)
				scorecard.totalYellowPictures = Utilities.CheckDbNull(.Item("TotalYellowPictures"), 0)
				scorecard.totalGreen = Utilities.CheckDbNull(.Item("TotalGreen"), 0)
				scorecard.totalGreenPictures = Utilities.CheckDbNull(.Item("TotalGreenPictures"), 0)

				scorecard.ruleRedNote = .Item("IsRedNoteRequired")
				scorecard.ruleRedRec = .Item("IsRedRecRequired")
				scorecard.ruleYellowNote = .Item("IsYellowNoteRequired")
				scorecard.ruleYellowRec = .Item("IsYellowRecRequired")
				scorecard.ruleRedPicturesRequired = Utilities.CheckDbNull(.Item("RedPicturesRequired"), 0)
				scorecard.ruleYellowPicturesRequired = Utilities.CheckDbNull(.Item("YellowPicturesRequired"), 0)
				scorecard.ruleGreenPicturesRequired = Utilities.CheckDbNull(.Item("GreenPicturesRequired"), 0)
				scorecard.isVehicleImageRequired = .Item("IsVehicleImageRequired")
				scorecard.isVehicleImage = .Item("IsVehicleImage")
				scorecard.Technician = .Item("Technician")
			End With

		End If

		Return scorecard

	End Function

	Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)

		Dim sql As String = String.Empty
		sql += " 			 UPDATE BOT_Mobile_MPI_Detail"
		sql += " 						SET Decision = {1},"
		sql += " 							RecommendText = '{2}',"
		sql += " 							Note = '{3}'"
		sql += " 			WHERE MPIDetailID = {0}"

		sql = String.Format(sql, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))
		_DatabaseConnection.ExecuteAsync(sql)

	End Sub

	Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

	End Sub

	Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
		Return Nothing
	End Function

	Public Overrides Function IsFeatureAvailable() As IFeatureSet
		Return New FeatureSetMkey
	End Function

	Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
		Dim config As New MobileConfigItem

		config.IsConnectRequired = False

		Dim sql As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
		Dim dr As DataRow = _DatabaseConnection.FillDataRow(sql)
		If dr IsNot Nothing Then
			config.IPAddress = dr("local_net_address")
			config.Port = dr("local_tcp_port")
		End If

		Return config
	End Function

	Public Overrides Function CreateDatabaseConnection() As String

		Dim ConnectionName As String = String.Empty

		Dim ConnectionDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "MPACT")
		ConnectionDialog.ShowDialog()

		If Not ConnectionDialog.IsCancelled Then
			' Save the connection information into the registry
			' User has selected a connection so save it in the registry instead
			ConnectionName = "BOT_MKEY"
			OdbcHelper.CreateSQLServerODBC(ConnectionName, ConnectionDialog.ServerName, ConnectionDialog.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
		End If

		Return ConnectionName

	End Function

	Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

	End Sub

	Friend Overrides Sub PerformPhoneHomeWeekly()

	End Sub

	Public Overrides Function GetCloudPrint(LastDate As DateTime, ComputerName As String) As List(Of CloudPrintItem)

		Dim PrintList As New List(Of CloudPrintItem)

		Dim sql As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
		sql = String.Format(sql, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))
		Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
		For Each dr As DataRow In dt.Rows
			Dim CPI As New CloudPrintItem
			CPI.PrintType = dr("PrintType")
			CPI.VehicleID = dr("VehicleID")
			CPI.CurrentMiles = dr("CurrentMiles")
			CPI.SelectedInterval = dr("SelectedInterval")
			CPI.ComputerName = dr("ComputerName")
			CPI.DateTimeStamp = dr("DateTimeStamp")
			CPI.StickerData = Utilities.CheckDbNull(dr("StickerData"), String.Empty)
			PrintList.Add(CPI)
		Next

		Return PrintList

	End Function

	Public Overrides Function GetReviews() As List(Of ReviewItem)

		Dim results As New List(Of ReviewItem)

		Dim dtSummary As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
		Dim dtDetail As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")

		For Each drSummary As DataRow In dtSummary.Rows

			Dim review As New ReviewItem
			review.Source = drSummary("SourceID")
			review.AverageRating = drSummary("AverageRating")
			review.TotalRatings = drSummary("TotalRatings")

			For Each drDetail As DataRow In dtDetail.Rows

				If drDetail("SourceID") = CInt(review.Source) Then

					Dim detail As New ReviewItem.ReviewDetailItem(review.Source)
					detail.Person = drDetail("Person")
					detail.RatingValue = drDetail("RatingValue")
					detail.ReviewText = drDetail("ReviewText")
					detail.ReviewDate = drDetail("ReviewDate")

					review.ReviewDetails.Add(detail)

				End If

			Next

			results.Add(review)

		Next

		Return results

	End Function

	Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)

		Dim cmd As String = String.Empty
		cmd += " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
		cmd += " 	VALUES (?, ?, ?, ?, ?, getdate())"

		Dim sqlCmd As New OdbcCommand(cmd)
		sqlCmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
		sqlCmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
		sqlCmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
		sqlCmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
		sqlCmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

		_DatabaseConnection.Execute(sqlCmd)

	End Sub

	Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)

		Dim sql As String = String.Empty
		sql += " DECLARE @SourceID int"
		sql += " DECLARE @AverageRating decimal(9,2)"
		sql += " DECLARE @TotalRatings int"
		sql += " SET @SourceID  = ? "
		sql += " SET @AverageRating = ? "
		sql += " SET @TotalRatings = ? "
		sql += " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
		sql += " 	BEGIN"
		sql += " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
		sql += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
		sql += " 	END"
		sql += " ELSE"
		sql += " 	BEGIN"
		sql += " 		UPDATE dbo.BOT_Text_ReviewSummary"
		sql += " 			SET SourceID = @SourceID,"
		sql += " 				AverageRating = @AverageRating,"
		sql += " 				TotalRatings = @TotalRatings,"
		sql += " 				DateTimeStamp = getdate()"
		sql += " 		WHERE SourceID = @SourceID"
		sql += " 	END"
		sql += " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
		sql += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"

		Dim sqlCmd As New OdbcCommand(sql)
		sqlCmd.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
		sqlCmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
		sqlCmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)

		_DatabaseConnection.Execute(sqlCmd)

	End Sub

End Class
