Imports System.Data.Odbc

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

#Region "Inspection"
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As New Text.StringBuilder
        SQL.AppendLine(" DECLARE @WO_ID nvarchar(6)")
        SQL.AppendLine(" DECLARE @note nvarchar(500)")

        SQL.AppendLine(" SET @WO_ID = (SELECT TOP 1 wo_main.ID FROM wo_main INNER JOIN BOT_Mobile_MPI_Header ON wo_main.PK_ID = BOT_Mobile_MPI_Header.RepairOrderID WHERE MPIID = {0})")
        SQL.AppendLine(" SET @note = '{1}'")
        SQL.AppendLine(" INSERT INTO wo_item(")
        SQL.AppendLine(" 	WO_ID, ITEM_TYPE, ITEM_ID, QUANTITY, PRICE, TOTAL, TECH, WRITER, list_Index, --9")
        SQL.AppendLine(" 	PART_LINE, update_inv, memo_text, descr, category, --14")
        SQL.AppendLine(" 	cost, vendor_id, inv_num, Discount, MAPCode, LineClass, AcptDecl, UsageCode, --22")
        SQL.AppendLine(" 	TechCommAmt, ShopSupplyAmt, DeductionAmt, WarrantyID, WarrWorkCode, WarrWorkInvNum, --28")
        SQL.AppendLine(" 	TechSpifAmt, WriterCommAmt, DiscType, LockedPart, WriterSpifAmt, MjrStkgUnit, --34")
        SQL.AppendLine(" 	AdjustedTotal, TicketDisc, FFRate, WACRate, WACDue, FFDue, --40")
        SQL.AppendLine(" 	SalesTax1, SalesTax2, SalesTax3, SalesTax4, TotalCost, Dealer, --46")
        SQL.AppendLine(" 	DiscItem, LaborHrs, OrigDiscAmt, Act_Type, EnvFees, DispFees,  --52")
        SQL.AppendLine(" 	TECH1_CODE, TECH1_DISTRIBUTION, TECH1_COMMAMOUNT, TECH1_SPIFAMOUNT, TECH1_LABORHOURS,  --57")
        SQL.AppendLine(" 	TECH2_CODE, TECH2_DISTRIBUTION, TECH2_COMMAMOUNT, TECH2_SPIFAMOUNT, TECH2_LABORHOURS,  --62")
        SQL.AppendLine(" 	TECH3_CODE, TECH3_DISTRIBUTION, TECH3_COMMAMOUNT, TECH3_SPIFAMOUNT, TECH3_LABORHOURS,  --67")
        SQL.AppendLine(" 	TECH4_CODE, TECH4_DISTRIBUTION, TECH4_COMMAMOUNT, TECH4_SPIFAMOUNT, TECH4_LABORHOURS,  --72")
        SQL.AppendLine(" 	OldLineClass, PartLocation, ACXStatus, LineCode, DiscountCode, isDeleted, CustomerTypeGroupID,  --79")
        SQL.AppendLine(" 	ISEJobCode, ISESellerName, ISEOrderRequest, OrderISE, ISESellerID, ISEGateWayName,  --85")
        SQL.AppendLine(" 	ONPO, [ReversedOrder], ReversedOrderDate, AltPrice, PriceSource, Supplier_INvNum,  --91")
        SQL.AppendLine(" 	JobViewName, JobViewID, JobViewItemOrder, SalesPkg, JobCategory, ReasonID, LaborOperationID)  --98")
        SQL.AppendLine(" SELECT ")
        SQL.AppendLine(" 	@WO_ID, -- WORKDER ID")
        SQL.AppendLine(" 	'M', -- ITEM_TYPE")
        SQL.AppendLine(" 	'MEMO', -- ITEM_ID")
        SQL.AppendLine(" 	'0.00', -- QUANTITY")
        SQL.AppendLine(" 	'0.00', -- PRICE")
        SQL.AppendLine(" 	'0.00', --TOTAL")
        SQL.AppendLine(" 	'', -- TECH - THIS SHOULD BE WHO DID THE INSPECTION")
        SQL.AppendLine(" 	'', -- WRITER")
        SQL.AppendLine(" 	999, -- NEW MAX INDEX")
        SQL.AppendLine(" 	'', --PART_LINE")
        SQL.AppendLine(" 	'0', --update_inv")
        SQL.AppendLine(" 	@note, -- memo_text")
        SQL.AppendLine(" 	@note, -- descr")
        SQL.AppendLine(" 	'', -- Category")
        SQL.AppendLine(" 	'0.00', --cost")
        SQL.AppendLine(" 	'', --vendor_id")
        SQL.AppendLine(" 	'', -- inv_num")
        SQL.AppendLine(" 	'0.00', --Discount")
        SQL.AppendLine(" 	'', --MAPCode")
        SQL.AppendLine(" 	'0', --LINE CLASS ")
        SQL.AppendLine(" 	'-1', --AcptDecl")
        SQL.AppendLine(" 	'', --UsageCode")
        SQL.AppendLine(" 	'0.00', --TechCommAmt")
        SQL.AppendLine(" 	'0.00', --ShopSupplyAmt")
        SQL.AppendLine(" 	'0.00', --DeductionAmt")
        SQL.AppendLine(" 	'0', --WarrantyID")
        SQL.AppendLine(" 	'', --WarWorkCode")
        SQL.AppendLine(" 	'', --WarWorkNum")
        SQL.AppendLine(" 	'0.00', --TechSpifAmt")
        SQL.AppendLine(" 	'0.00', --WriterCommAmt")
        SQL.AppendLine(" 	'', --DiscType  --30")
        SQL.AppendLine(" 	'', --LockedPart")
        SQL.AppendLine(" 	'0.00', --WriterSpifAmt")
        SQL.AppendLine(" 	'', --MjrStkgUnit")
        SQL.AppendLine(" 	'0.00', --AdjustedTotal")
        SQL.AppendLine(" 	'0.00', --TicketDisc")
        SQL.AppendLine(" 	'0.00', --ffRate")
        SQL.AppendLine(" 	'0.00', --WACRate")
        SQL.AppendLine(" 	'0.00', --WACDue")
        SQL.AppendLine(" 	'0.00', --FFDue")
        SQL.AppendLine(" 	'0.00', --SalesTax1")
        SQL.AppendLine(" 	'0.00', --SalesTax2")
        SQL.AppendLine(" 	'0.00', --SalesTax3")
        SQL.AppendLine(" 	'0.00', --SalesTax4")
        SQL.AppendLine(" 	'0.00', --TotalCost")
        SQL.AppendLine(" 	'0', --Dealer")
        SQL.AppendLine(" 	'', --DiscItem")
        SQL.AppendLine(" 	'0.00', --LaborHrs")
        SQL.AppendLine(" 	'0.00', --OrigDiscAmt")
        SQL.AppendLine(" 	'', --Act_Type")
        SQL.AppendLine(" 	'0.00', --EnvFees --50")
        SQL.AppendLine(" 	'0.00', --DispFees")
        SQL.AppendLine(" 	'', --TECH#_CODE --1")
        SQL.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
        SQL.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
        SQL.AppendLine(" 	'', --TECH#_CODE --2")
        SQL.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
        SQL.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
        SQL.AppendLine(" 	'', --TECH#_CODE --3")
        SQL.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
        SQL.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_LABORHOURS")
        SQL.AppendLine(" 	'', --TECH#_CODE --4")
        SQL.AppendLine(" 	'0', --TECH#_DISTRIBUTION")
        SQL.AppendLine(" 	'0.00', --TECH#_COMMAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_SPIFAMOUNT")
        SQL.AppendLine(" 	'0.00', --TECH#_LABORHOURS  --70")
        SQL.AppendLine(" 	NULL, --OldLineClass")
        SQL.AppendLine(" 	'', --PartLocation")

        SQL.AppendLine(" 	'0', -- ACXStatus")
        SQL.AppendLine(" 	'', --LineCode")
        SQL.AppendLine(" 	'0', --DiscountCode")
        SQL.AppendLine(" 	'0', --IsDeleted")
        SQL.AppendLine(" 	'1', --CustomerTypeGroupID")

        SQL.AppendLine(" 	'', --ISEJobCode")
        SQL.AppendLine(" 	'', --ISESellerName")
        SQL.AppendLine(" 	'1900-01-01 00:00:00.000', --ISEOrderRequest")
        SQL.AppendLine(" 	'0', --OrderISE")
        SQL.AppendLine(" 	'0', --ISESellerID")
        SQL.AppendLine(" 	'', --ISEGatewayName")

        SQL.AppendLine(" 	NULL, -- ONPO")
        SQL.AppendLine(" 	NULL, -- ReveresedOrder")
        SQL.AppendLine(" 	NULL, --ReversedOrderDate")
        SQL.AppendLine(" 	'0.00', --AltPrice")
        SQL.AppendLine(" 	'', --PriceSource")
        SQL.AppendLine(" 	'', --Supplier_InvNum")
        SQL.AppendLine(" 	'', --JobViewName")
        SQL.AppendLine(" 	'999', --JobViewID (NEED TO UNDERSTAND THIS 999)")
        SQL.AppendLine(" 	'0', -- JobViewItemOrder")
        SQL.AppendLine(" 	'', --SalesPkg")
        SQL.AppendLine(" 	'', --JobCategory")
        SQL.AppendLine(" 	'', --ReasonID")
        SQL.AppendLine(" 	'' --LaborOperationID")

        _DatabaseConnection.Execute(String.Format(SQL.ToString, MPIID, Utilities.Parameter(URL)))


        Return True
    End Function
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal))
    End Sub
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim Score As ScoreCardItem = Nothing

        Dim SQL As String = String.Empty

        SQL += " 			  DECLARE @MPIID int"
        SQL += "                      DECLARE @IsPassedRuleCheckRequired bit"
        SQL += "                      DECLARE @IsRedNoteRequired bit"
        SQL += "                      DECLARE @IsRedRecRequired bit"
        SQL += "                      DECLARE @RedPicturesRequired decimal(9,2)"
        SQL += "                      DECLARE @IsYellowNoteRequired bit "
        SQL += "                      DECLARE @IsYellowRecRequired bit "
        SQL += "                      DECLARE @YellowPicturesRequired decimal(9,2)"
        SQL += "                      DECLARE @GreenPicturesRequired decimal(9,2)"
        SQL += "                      DECLARE @IsVehicleImageRequired bit"
        SQL += "                      DECLARE @IsVehicleImage bit"
        SQL += "                      DECLARE @Technician nvarchar(200)"

        SQL += " 			  SET @MPIID = {0}"
        SQL += "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL += "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL += "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL += "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL += "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL += "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL += "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL += "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL += "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        SQL += "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        SQL += "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL += "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL += "                                                                  WHERE MPIID = @MPIID), 0)"
        SQL += "               SET @Technician  = ISNULL(("
        SQL += "                                                   SELECT TOP 1 Technician"
        SQL += "                                                   FROM  BOT_Mobile_MPI_Header"
        SQL += "                                                   WHERE MPIID = @MPIID"
        SQL += "                                               ), '')"
        SQL += "                      SELECT"
        SQL += "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SQL += "                              SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        SQL += "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL += "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL += "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL += "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL += "                              @IsRedRecRequired AS IsRedRecRequired,"
        SQL += "                              CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        SQL += "                              SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL += "                              SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL += "                              SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL += "                              SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL += "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SQL += "                              @IsYellowRecRequired AS IsYellowRecRequired,"
        SQL += "                              CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL += "                              SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL += "                              SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL += "                              CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL += "                              @IsVehicleImage AS IsVehicleImage,"
        SQL += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL += " 					@Technician As Technician"
        SQL += "                       FROM ("
        SQL += "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL += "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL += "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL += "                              WHERE MPIID = @MPIID"
        SQL += "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL += "                       ) t"


        SQL = String.Format(SQL, MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count = 1 Then
            Score = New ScoreCardItem

            Dim dr As DataRow = dt.Rows(0)

            Score.isPassedRuleCheckRequired = dr("IsPassedRuleCheckRequired")
            Score.totalRed = Utilities.CheckDbNull(dr("TotalRed"), 0)
            Score.totalRedWithRecs = Utilities.CheckDbNull(dr("TotalRedWithRecs"), 0)
            Score.totalRedWithNotes = Utilities.CheckDbNull(dr("TotalRedWithNote"), 0)
            Score.totalRedPictures = Utilities.CheckDbNull(dr("TotalRedPictures"), 0)
            Score.totalYellow = Utilities.CheckDbNull(dr("TotalYellow"), 0)
            Score.totalYellowWithRecs = Utilities.CheckDbNull(dr("TotalYellowWithRecs"), 0)
            Score.totalYellowWithNotes = Utilities.CheckDbNull(dr("TotalYellowWithNote"), 0)
            Score.totalYellowPictures = Utilities.CheckDbNull(dr("TotalYellowPictures"), 0)
            Score.totalGreen = Utilities.CheckDbNull(dr("TotalGreen"), 0)
            Score.totalGreenPictures = Utilities.CheckDbNull(dr("TotalGreenPictures"), 0)
            Score.ruleRedNote = dr("IsRedNoteRequired")
            Score.ruleRedRec = dr("IsRedRecRequired")
            Score.ruleYellowNote = dr("IsYellowNoteRequired")
            Score.ruleYellowRec = dr("IsYellowRecRequired")
            Score.ruleRedPicturesRequired = Utilities.CheckDbNull(dr("RedPicturesRequired"), 0)
            Score.ruleYellowPicturesRequired = Utilities.CheckDbNull(dr("YellowPicturesRequired"), 0)
            Score.ruleGreenPicturesRequired = Utilities.CheckDbNull(dr("GreenPicturesRequired"), 0)
            Score.isVehicleImageRequired = dr("IsVehicleImageRequired")
            Score.isVehicleImage = dr("IsVehicleImage")
            Score.Technician = dr("Technician")

        End If

        Return Score
    End Function
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL += " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL += " 						SET Decision = {1},"
        SQL += " 							RecommendText = '{2}',"
        SQL += " 							Note = '{3}'"
        SQL += " 			WHERE MPIDetailID = {0}"

        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(SQL)

    End Sub
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem

    End Function
#End Region

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetMkey()
    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim Result As New MobileConfigItem
        Result.IsConnectRequired = False

        Dim SQL As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim dr As DataRow = _DatabaseConnection.FillDataRow(SQL)

        If dr IsNot Nothing Then
            Result.IPAddress = dr("local_net_address")
            Result.Port = dr("local_tcp_port")
        End If

        Return Result
    End Function

    Public Overrides Function CreateDatabaseConnection() As String
        Dim Result As String = String.Empty
        Dim ConnectionDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings(), String.Empty, "MPACT")
        ConnectionDialog.ShowDialog()
        If Not ConnectionDialog.IsCancelled Then
            ' Name of ODBC connection
            Result = "BOT_MKEY"

            ' Create ODBC connection
            Call OdbcHelper.CreateSQLServerODBC(Result, ConnectionDialog.ServerName, ConnectionDialog.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
        End If

        Return Result
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Result As New List(Of CloudPrintItem)

        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each dr As DataRow In dt.Rows
            Dim NewCloudPrint As New CloudPrintItem
            NewCloudPrint.PrintType = dr("PrintType")
            NewCloudPrint.VehicleID = dr("VehicleID")
            NewCloudPrint.CurrentMiles = dr("CurrentMiles")
            NewCloudPrint.SelectedInterval = dr("SelectedInterval")
            NewCloudPrint.ComputerName = dr("ComputerName")
            NewCloudPrint.DateTimeStamp = dr("DateTimeStamp")
            NewCloudPrint.StickerData = Utilities.CheckDbNull(dr("StickerData"), String.Empty)

            Result.Add(NewCloudPrint)
        Next

        Return Result
    End Function

    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Result As New List(Of ReviewItem)
        Dim dtSummary As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim dtReviews As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")

        For Each drSummary As DataRow In dtSummary.Rows
            Dim NewReview As New ReviewItem
            NewReview.Source = drSummary("SourceID")
            NewReview.AverageRating = drSummary("AverageRating")
            NewReview.TotalRatings = drSummary("TotalRatings")

            ' Add review details
            For Each drReview As DataRow In dtReviews.Rows
                If drReview("SourceID") = CInt(NewReview.Source) Then
                    Dim NewReviewDetail As New ReviewItem.ReviewDetailItem(NewReview.Source)
                    NewReviewDetail.Person = drReview("Person")
                    NewReviewDetail.RatingValue = drReview("RatingValue")
                    NewReviewDetail.ReviewText = drReview("ReviewText")
                    NewReviewDetail.ReviewDate = drReview("ReviewDate")

                    NewReview.ReviewDetails.Add(NewReviewDetail)
                End If
            Next

            Result.Add(NewReview)
        Next


        Return Result
    End Function

    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim SQL As String = String.Empty

        SQL += " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL += " 	VALUES (?, ?, ?, ?, ?, getdate())"

        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        cmd.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        cmd.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        cmd.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997))
        cmd.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)

        _DatabaseConnection.Execute(cmd)
    End Sub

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
        SQL += " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        SQL += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"

        Dim cmd As New OdbcCommand(SQL)
        cmd.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        cmd.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        cmd.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)

        _DatabaseConnection.Execute(cmd)

    End Sub

End Class
