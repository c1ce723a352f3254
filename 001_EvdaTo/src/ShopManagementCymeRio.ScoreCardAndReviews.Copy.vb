' Implements the shop-management overrides for one shop database: vehicle inspection results and
' the recommendations linked to them, mobile connection discovery, ODBC setup, auto-print polling,
' customer review storage and the outgoing text message queue. Every method goes through the
' shared _DatabaseConnection, either as SQL text or as an OdbcCommand whose ? placeholders are
' bound by the order of the AddWithValue calls, so the parameter names are only labels.
' GetInspectionScoreCard counts the Note and RecommendText values that UpdateInspectionDetail and
' InsertInspectionDetailRecommendation write. InsertTextMessageQueueReviewRequests builds queue
' items and hands each one to InsertTextMessageQueueItem.
Imports System.Data.Odbc
Imports Microsoft.Win32
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Builds one aggregate row for the inspection: per-color counts of detail rows, of those with
    ''' a note or recommendation text, and of attached images, plus the rule settings and a picture
    ''' quota for each color. The SQL is a format string whose only placeholder is {0}, so any
    ''' literal brace added to the text would make String.Format throw.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim oScoreCard As ScoreCardItem = Nothing
        Dim sSQL As String = String.Empty
        sSQL += "             DECLARE @MPIID int = {0}"
        ' Each rule is read from SharedSettings by key and falls back to its ISNULL default when
        ' the key is absent, so with no settings the pass check is off, notes, recommendations and
        ' a vehicle picture are required, and the picture ratios are 1.5, 0.5 and 0.1.
        sSQL += "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        sSQL += "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        sSQL += "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        sSQL += "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        sSQL += "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        sSQL += "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        sSQL += "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        sSQL += "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        sSQL += "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' Becomes 1 when at least one image exists for the vehicle the inspection header points
        ' at, else 0; images are matched by vehicle, so pictures taken in any inspection of the
        ' same vehicle count.
        sSQL += "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        sSQL += "                                                         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sSQL += "                                                                                  BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        sSQL += "                                                         WHERE MPIID = @MPIID), 0)"

        '4.10.3 changes
        sSQL += "               DECLARE @Technician nvarchar(200) = ISNULL(("
        ' Yields an empty string rather than NULL when the header has no technician, so the
        ' null-to-zero pass below never turns this column into 0.
        sSQL += "                                                   SELECT TOP 1 Technician"
        sSQL += "                                                   FROM  BOT_Mobile_MPI_Header"
        sSQL += "                                                   WHERE MPIID = @MPIID"
        sSQL += "                                               ), '')"


        sSQL += "             SELECT" '1.8.2 adding image count to calculation of entire grouping
        sSQL += "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' Decision 3 feeds the Red columns, 2 the Yellow and 1 the Green; a LEN test that is NULL
        ' or 0 does not count, so empty and missing text are treated alike.
        sSQL += "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        sSQL += "                     SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs," '4.5.4 check null'1.5.5 changing to check for information
        sSQL += "                     SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote," '1.5.5 changing to check for information
        sSQL += "                     SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        sSQL += "                     @IsRedNoteRequired AS IsRedNoteRequired,"
        sSQL += "                     @IsRedRecRequired AS IsRedRecRequired,"
        ' The quota is the ratio times the item count, rounded up: 3 red items at the 1.5 default
        ' need CEILING(4.5) = 5 pictures, 3 yellow at 0.5 need 2, and 7 green at 0.1 need 1.
        sSQL += "                     CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"

        sSQL += "                     SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        sSQL += "                     SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        sSQL += "                     SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote," '1.5.5 changing to check for information
        sSQL += "                     SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        sSQL += "                     @IsYellowNoteRequired AS IsYellowNoteRequired,"
        sSQL += "                     @IsYellowRecRequired AS IsYellowRecRequired,"
        sSQL += "                     CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"

        sSQL += "                     SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        sSQL += "                     SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        sSQL += "                     CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"

        sSQL += "                     @IsVehicleImage AS IsVehicleImage,"
        sSQL += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        sSQL += " 					@Technician As Technician"
        sSQL += "              FROM ("
        ' Grouping per detail row first gives each item its own image count, with the left join
        ' giving 0 for items without images, and stops a detail row being counted once per image
        ' in the outer sums.
        sSQL += "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        sSQL += "                     FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        sSQL += "                             BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        sSQL += "                     WHERE MPIID = @MPIID"
        sSQL += "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        sSQL += "              ) t"
        sSQL = String.Format(sSQL, MPIID)
        Dim oDataTable = _DatabaseConnection.FillDataTable(sSQL)
        ' An aggregate with no GROUP BY still yields one row when the inspection has no detail
        ' rows, but every SUM and quota is then NULL; the loop replaces those NULLs with 0 before
        ' the typed assignments.
        If oDataTable.Rows.Count = 1 Then
            oScoreCard = New ScoreCardItem
            For Each oColumn As DataColumn In oDataTable.Columns
                If IsDBNull(oDataTable.Rows(0).Item(oColumn)) Then oDataTable.Rows(0).Item(oColumn) = 0
            Next
            With oDataTable.Rows(0)
                oScoreCard.isPassedRuleCheckRequired = .Item("IsPassedRuleCheckRequired")
                oScoreCard.totalRed = .Item("TotalRed")
                oScoreCard.totalRedWithRecs = .Item("TotalRedWithRecs")
                oScoreCard.totalRedWithNotes = .Item("TotalRedWithNote")
                oScoreCard.totalRedPictures = .Item("TotalRedPictures")
                oScoreCard.totalYellow = .Item("TotalYellow")
                oScoreCard.totalYellowWithRecs = .Item("TotalYellowWithRecs")
                oScoreCard.totalYellowWithNotes = .Item("TotalYellowWithNote")
                oScoreCard.totalYellowPictures = .Item("TotalYellowPictures")
                oScoreCard.totalGreen = .Item("TotalGreen")
                oScoreCard.totalGreenPictures = .Item("TotalGreenPictures")
                oScoreCard.ruleRedNote = .Item("IsRedNoteRequired")
                oScoreCard.ruleRedRec = .Item("IsRedRecRequired")
                oScoreCard.ruleYellowNote = .Item("IsYellowNoteRequired")
                oScoreCard.ruleYellowRec = .Item("IsYellowRecRequired")
                oScoreCard.ruleRedPicturesRequired = .Item("RedPicturesRequired")
                oScoreCard.ruleYellowPicturesRequired = .Item("YellowPicturesRequired")
                oScoreCard.ruleGreenPicturesRequired = .Item("GreenPicturesRequired")
                oScoreCard.isVehicleImageRequired = .Item("IsVehicleImageRequired")
                oScoreCard.isVehicleImage = .Item("IsVehicleImage")

                '4.10.3 Changes
                oScoreCard.Technician = .Item("Technician")
            End With
        End If
        ' Nothing is returned only when the query does not give exactly one row.
        Return oScoreCard
    End Function

    ''' <summary>
    ''' Writes the decision, recommendation text and note of one inspection item; the four values
    ''' are bound in the order of the ? marks, and missing text is stored as an empty string.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim sSQL As String = String.Empty
        sSQL += " 			 UPDATE BOT_Mobile_MPI_Detail"
        sSQL += " 						SET Decision = ?,"
        sSQL += " 							RecommendText = ?,"
        sSQL += " 							Note = ?"
        sSQL += " 			WHERE MPIDetailID = ?"
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@Decision", CInt(Point.Decision))
        odbc.Parameters.AddWithValue("@RecommendText", If(Point.RecommendText, String.Empty))
        odbc.Parameters.AddWithValue("@Note", If(Point.Note, String.Empty))
        odbc.Parameters.AddWithValue("@MPIDetailID", Point.MPIDetailID)
        _DatabaseConnection.Execute(odbc)
    End Sub

    ''' <summary>
    ''' Deletes the Recommendation row linked to an inspection item. When the item carries no
    ''' recommendation object the ID is read from the detail row; a NULL there becomes an empty
    ''' string and nothing is deleted.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        Dim RecommendationID As String = String.Empty
        If Point.Recommendation Is Nothing Then
            RecommendationID = Utilities.CheckDbNull(_DatabaseConnection.Scalar("SELECT TOP 1 RecommendationID FROM BOT_Mobile_MPI_Detail WHERE MPIDetailID = " & Point.MPIDetailID), String.Empty)
        Else
            RecommendationID = Point.Recommendation.RecommendationID
        End If
        If RecommendationID <> String.Empty Then
            Dim odbc As New OdbcCommand("DELETE FROM Recommendation WHERE RecID = ?")
            odbc.Parameters.AddWithValue("@RecommendationID", RecommendationID)
            _DatabaseConnection.Execute(odbc)
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates the recommendation for one inspection item in one batch and returns the
    ''' passed item with its RecommendationID set, or Nothing when the batch returns NULL.
    ''' </summary>
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Dim sSQL As String = String.Empty
        sSQL += "DECLARE @MPIDetailID int "
        sSQL += "DECLARE @RecTitle nvarchar(50) "
        sSQL += "DECLARE @RecText nvarchar(500) "
        sSQL += "DECLARE @RecommendationID int "
        sSQL += "DECLARE @CategoryID int "
        sSQL += "DECLARE @VehicleID int "
        sSQL += "DECLARE @RecommendDate datetime "
        ' These four ? marks are bound in this order by the AddWithValue calls below, so
        ' reordering either side swaps the values.
        sSQL += "         SET @MPIDetailID = ?"
        sSQL += "         SET @CategoryID = ?"
        sSQL += "         SET @RecommendDate = ?"
        sSQL += "         SET @RecText = ?"
        sSQL += "SET @VehicleID = (SELECT        BOT_Mobile_MPI_Header.VehicleID "
        sSQL += "                    FROM dbo.BOT_Mobile_MPI_Detail "
        sSQL += "					   INNER JOIN      dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID "
        sSQL += "                    WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "
        ' The title comes from the header's report title, cut to its first 50 characters to fit
        ' the nvarchar(50) variable.
        sSQL += "SET @RecTitle = (SELECT SUBSTRING(BOT_Mobile_MPI_Header.ReportTitle,1,50) "
        sSQL += "                   FROM dbo.BOT_Mobile_MPI_Detail "
        sSQL += " 				  INNER JOIN      dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID "
        sSQL += "                   WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "
        ' The inner join yields an ID only when the detail row links to a Recommendation row that
        ' still exists, so a link to a deleted recommendation leads to a fresh insert.
        sSQL += "SET @RecommendationID = (SELECT        BOT_Mobile_MPI_Detail.RecommendationID "
        sSQL += "                           FROM dbo.BOT_Mobile_MPI_Detail "
        sSQL += "							  INNER JOIN dbo.Recommendation ON BOT_Mobile_MPI_Detail.RecommendationID = Recommendation.RecID "
        sSQL += "							  WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "

        sSQL += "BEGIN TRAN "
        ' A new recommendation gets fixed flag values and one line item of type 111 holding the
        ' text; SCOPE_IDENTITY supplies the new RecID for that line and for the detail row.
        sSQL += "     IF @RecommendationID IS NULL "
        sSQL += "     BEGIN "
        sSQL += "			INSERT INTO [Recommendation] ([VehicleID],[Name],[Description],[Category],[UseFixedPrice],[PrintDetail],[Include],[ApplyHazmat],[ApplyShopSupplies],[RecommendedDate],[RecommendedMileage],[CreateFollowup], EstimateAmount) "
        sSQL += "			VALUES (@VehicleID, @RecTitle, @RecText, @CategoryID, 0, 1,1,1,1, @RecommendDate, 0, 0, 0) "
        sSQL += "			SET @RecommendationID = (SELECT SCOPE_IDENTITY()) "
        sSQL += "			INSERT INTO RecLineItem (RecID, LineType, LineNumber, Quantity, Notes, LineSubType, [Include]) "
        sSQL += "			VALUES (@RecommendationID, 111, 1, 1, @RecText, 0, 1) "
        sSQL += "     END "
        sSQL += "     ELSE "
        sSQL += "     BEGIN "
        sSQL += "         UPDATE dbo.Recommendation "
        sSQL += "         SET RecommendedDate = @RecommendDate, [Description] = @RecText, Category = @CategoryID "
        sSQL += "         WHERE RecID = @RecommendationID "
        sSQL += "     END "
        ' Both branches end by writing the text and ID back to the detail row, so the next call
        ' for this item takes the update branch.
        sSQL += "     UPDATE dbo.BOT_Mobile_MPI_Detail "
        sSQL += "     SET RecommendText = @RecText, RecommendationID = @RecommendationID "
        sSQL += "     WHERE MPIDetailID = @MPIDetailID "
        sSQL += " COMMIT TRAN "
        sSQL += " SELECT @RecommendationID AS RecommendationID "
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@MPIDetailID", Point.MPIDetailID)
        odbc.Parameters.AddWithValue("@CategoryID", Recommendation.CategoryID)
        ' Only the date part is sent, so the stored RecommendedDate falls at midnight.
        odbc.Parameters.AddWithValue("@RecommendDate", Recommendation.RecommendDate.ToString("yyyy-MM-dd"))
        odbc.Parameters.AddWithValue("@RecText", Recommendation.RecommendText.ToString())
        ' The scalar is the final SELECT, that is the existing or newly created RecID.
        Dim RecommendationID = _DatabaseConnection.Scalar(odbc)
        If Not IsDBNull(RecommendationID) Then
            Recommendation.RecommendationID = RecommendationID
        Else
            Recommendation = Nothing
        End If
        Return Recommendation
    End Function

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetCymeRio
    End Function

    ''' <summary>
    ''' Finds the address and TCP port clients should use to reach the database server, preferring
    ''' what the server reports for its own connections.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim MobIni As New MobileConfigItem
        MobIni.IsConnectRequired = False '4.2.5 changes
        '4.3.2 changes   'Limit to addresses that are not 169.254
        Dim sql As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim dr = _DatabaseConnection.FillDataRow(sql)
        If dr IsNot Nothing Then
            MobIni.IPAddress = dr.Item("local_net_address")
            MobIni.Port = dr.Item("local_tcp_port")
        Else
            ' With no usable address the port is read from the registry and the IP from the local
            ' machine; any failure there, such as a missing key making OpenSubKey return Nothing,
            ' is swallowed and leaves Port and IPAddress unset.
            MobIni.IsConfigOnDatabaseHostRequired = True
            'This is a failover, not sure this code is even valid
            Try
                Dim oRegKey = Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Microsoft SQL Server").OpenSubKey("CYMERIOSC").OpenSubKey("MSSQLServer").OpenSubKey("SuperSocketNetLib").OpenSubKey("Tcp")
                MobIni.Port = oRegKey.GetValue("TcpPort")
                oRegKey.Close()
                MobIni.IPAddress = NetworkComputerHelper.GetLocalIPAddress
            Catch ex As Exception
            End Try
        End If
        Return MobIni
    End Function

    ''' <summary>
    ''' Shows the SQL Server connection dialog and, unless cancelled, creates an ODBC data source
    ''' under a fixed name from the chosen server and database and the stored credentials; returns
    ''' that name, or an empty string after a cancel.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim ODBCName As String = String.Empty
        Dim oConnectionDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "ServiceCenter")
        oConnectionDialog.ShowDialog()
        If oConnectionDialog.IsCancelled = False Then
            ODBCName = "BOT_CYMERIO"
            OdbcHelper.CreateSQLServerODBC(ODBCName, oConnectionDialog.ServerName, oConnectionDialog.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
        End If
        Return ODBCName
    End Function

    ''' <summary>
    ''' Has no post-install steps for this system.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
    End Sub

    ''' <summary>
    ''' Does nothing for this system.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeWeekly()
    End Sub

    ''' <summary>
    ''' Returns the auto-print requests for one computer that are newer than LastDate, newest first.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As System.Collections.Generic.List(Of CloudPrintItem)
        Dim oList As New List(Of CloudPrintItem)
        Dim sSQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        ' LastDate is cut to whole seconds and compared with a strict greater-than, so a row
        ' stamped 10:00:00.5 is returned again when LastDate is 10:00:00.7; both sides of the name
        ' test are upper-cased so the match ignores case.
        sSQL = String.Format(sSQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))

        Dim dt = _DatabaseConnection.FillDataTable(sSQL)
        For Each dr As DataRow In dt.Rows
            Dim NewItem As New CloudPrintItem
            NewItem.PrintType = dr.Item("PrintType")
            NewItem.VehicleID = dr.Item("VehicleID")
            NewItem.CurrentMiles = dr.Item("CurrentMiles")
            NewItem.SelectedInterval = dr.Item("SelectedInterval")
            NewItem.ComputerName = dr.Item("ComputerName")
            NewItem.DateTimeStamp = dr.Item("DateTimeStamp")
            ' StickerData is the only column mapped from NULL to an empty string.
            NewItem.StickerData = Utilities.CheckDbNull(dr.Item("StickerData"), String.Empty)
            oList.Add(NewItem)
        Next
        Return oList
    End Function

#Region "Reviews"

    ''' <summary>
    ''' Loads every summary and every detail row in two queries, then scans the whole detail table
    ''' for each summary and attaches the rows with the same SourceID; details whose SourceID
    ''' matches no summary are left out.
    ''' </summary>
    Public Overrides Function GetReviews() As System.Collections.Generic.List(Of ReviewItem)
        Dim ReviewList As New System.Collections.Generic.List(Of ReviewItem)
        Dim dtSummary = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim dtDetail = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")
        For Each drSummary As DataRow In dtSummary.Rows
            Dim Review As New ReviewItem
            Review.Source = drSummary.Item("SourceID")
            Review.AverageRating = drSummary.Item("AverageRating")
            Review.TotalRatings = drSummary.Item("TotalRatings")
            For Each drDetail As DataRow In dtDetail.Rows
                If drDetail.Item("SourceID") = Review.Source Then
                    Dim Detail As New ReviewItem.ReviewDetailItem(Review.Source)
                    Detail.Person = drDetail.Item("Person")
                    Detail.RatingValue = drDetail.Item("RatingValue")
                    Detail.ReviewText = drDetail.Item("ReviewText")
                    Detail.ReviewDate = drDetail.Item("ReviewDate")
                    Review.ReviewDetails.Add(Detail)
                End If
            Next
            ReviewList.Add(Review)
        Next
        Return ReviewList
    End Function

    ''' <summary>
    ''' Inserts one review; the text goes through Utilities.Truncate with 3997 and the server clock
    ''' sets DateTimeStamp.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        Dim sSQL As String = String.Empty
        sSQL += " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        sSQL += " 	VALUES (?, ?, ?, ?, ?, getdate())"
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        odbc.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        odbc.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        odbc.Parameters.AddWithValue("@ReviewText", Utilities.Truncate(ReviewDetail.ReviewText, 3997)) '4.3.3 change
        odbc.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(odbc)
    End Sub

    ''' <summary>
    ''' Upserts the summary row for a source, keyed by SourceID, then appends a log row with the
    ''' same values whether it inserted or updated, so the log gets one row per call.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        Dim sSQL As String = String.Empty
        sSQL += " DECLARE @SourceID int"
        sSQL += " DECLARE @AverageRating decimal(9,2)"
        sSQL += " DECLARE @TotalRatings int"
        sSQL += " SET @SourceID  = ? "
        sSQL += " SET @AverageRating = ? "
        sSQL += " SET @TotalRatings = ? "
        sSQL += " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        sSQL += " 	BEGIN"
        sSQL += " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        sSQL += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        sSQL += " 	END"
        sSQL += " ELSE"
        sSQL += " 	BEGIN"
        sSQL += " 		UPDATE dbo.BOT_Text_ReviewSummary"
        sSQL += " 			SET SourceID = @SourceID,"
        sSQL += " 				AverageRating = @AverageRating,"
        sSQL += " 				TotalRatings = @TotalRatings,"
        sSQL += " 				DateTimeStamp = getdate()"
        sSQL += " 		WHERE SourceID = @SourceID"
        sSQL += " 	END"
        sSQL += " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        sSQL += " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        odbc.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        odbc.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(odbc)
    End Sub

#End Region

#Region "Text Message Queue"

    ''' <summary>
    ''' Queues a review-request text for each customer whose repair order was posted yesterday and
    ''' who has no row at all in the text queue.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        Dim sSQL As String = String.Empty
        sSQL += " SELECT DISTINCT  ERCHistory.CustomerID AS CustID, "
        ' A business name wins; otherwise first and last names are joined with a space, with
        ' missing parts as empty strings.
        sSQL += " 		CASE WHEN ISNULL(ERCHistory.CustBusName, '') = '' THEN"
        sSQL += " 				ISNULL(ERCHistory.CustNameFirst, '') + ' ' + ISNULL(ERCHistory.CustNameLast, '') "
        sSQL += " 			ELSE ISNULL(ERCHistory.CustBusName, '')  END AS CustName"
        sSQL += " FROM ERCHistory LEFT OUTER JOIN"
        sSQL += " 	 dbo.BOT_Text_Queue ON dbo.ERCHistory.CustomerID = dbo.BOT_Text_Queue.CustID"
        sSQL += " WHERE ERCStatus =  'Posted' AND "
        ' Style 101 turns both dates into mm/dd/yyyy strings, so only the calendar day is compared
        ' and the posting time is ignored.
        sSQL += " 		convert(varchar(10),ERCHistory.PostedDate,101) = convert(varchar(10),dateadd(day, -1, getdate()),101) AND"
        sSQL += " 		ERCHistory.CustomerID IS NOT NULL AND"
        ' The left join with a NULL QueueID keeps only customers never queued; once this method
        ' has queued them, running it again the same day selects nobody.
        sSQL += " 		dbo.BOT_Text_Queue.QueueID IS NULL"
        Dim dt = _DatabaseConnection.FillDataTable(sSQL)
        If dt.Rows.Count > 0 Then
            Dim ReviewMsg = Settings("BOT.MessageManager.ReviewRequestMessage")
            ' An empty message setting queues nothing.
            If ReviewMsg <> String.Empty Then
                For Each dr As DataRow In dt.Rows
                    Dim Message As New TextMessageQueueItem
                    Message.QueueTypeID = TextMessageQueueItem.Types.GoogleReviewRequest
                    Message.Customer = New CustomerItem(dr.Item("CustID"))
                    Message.Customer.FullName = dr.Item("CustName")
                    Message.Message = ReviewMsg
                    Message.IsSent = False
                    Message.IsDeleted = False
                    InsertTextMessageQueueItem(Message)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts the queue row and stores the SCOPE_IDENTITY result of the same batch as QueueID on
    ''' the passed item, which is also the return value.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        Dim sSQL As String = String.Empty
        sSQL += " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        sSQL += " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        odbc.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        odbc.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        odbc.Parameters.AddWithValue("@TextMessage", Queue.Message)
        odbc.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        odbc.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        Queue.QueueID = _DatabaseConnection.Scalar(odbc)
        Return Queue
    End Function

    ''' <summary>
    ''' Changes only the text and the sent and deleted flags. The first ? is the QueueID, set before
    ''' the UPDATE, so binding QueueID first keeps the four values in text order.
    ''' </summary>
    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        Dim sSQL As String = String.Empty
        sSQL += " DECLARE @QueueID int"
        sSQL += " SET @QueueID = ?"
        sSQL += " UPDATE dbo.BOT_Text_Queue"
        sSQL += " 	SET  "
        sSQL += " 		TextMessage = ?,"
        sSQL += " 		IsSent = ?,"
        sSQL += " 		IsDeleted = ?"
        sSQL += " WHERE QueueID = @QueueID"
        Dim odbc As New OdbcCommand(sSQL)
        odbc.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        odbc.Parameters.AddWithValue("@TextMessage", Queue.Message)
        odbc.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        odbc.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(odbc)
    End Sub

#End Region

End Class
