' Reads and writes inspection scorecards, inspection detail rows and their linked recommendations,
' mobile connection details, auto-print records, review summaries and details, and a text message
' queue. Every method builds SQL text and runs it through the shared _DatabaseConnection. Some
' statements are made with String.Format, with text passed through Parameter or quote doubling;
' others are OdbcCommands with positional ? markers. InsertTextMessageQueueReviewRequests selects
' customers and hands each one to InsertTextMessageQueueItem. The recommendation insert and delete
' methods both use the RecommendationID column on BOT_Mobile_MPI_Detail.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports EvdaTo.CDKDealer
Imports Microsoft.Win32
Imports System.Data.Common

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement


    ''' <summary>
    ''' Builds the whole scorecard in one batch. Each rule is read from SharedSettings, and ISNULL
    ''' supplies a default when the key is missing. Detail rows are then totalled by Decision: 3
    ''' feeds the red columns, 2 the yellow and 1 the green. The required picture counts are the
    ''' setting times the count of points, rounded up. With the defaults, 3 red points need
    ''' CEILING(1.5*3)=5 pictures, 3 yellow points need CEILING(0.5*3)=2, and 7 green points need
    ''' CEILING(0.1*7)=1.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim Item As ScoreCardItem = Nothing
        Dim SQL As String = String.Empty
        ' {0} is the only format placeholder. MPIID is an Integer, so only digits are inserted
        ' there.
        SQL &= "             DECLARE @MPIID int = {0}"
        SQL &= "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL &= "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL &= "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL &= "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL &= "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL &= "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' Yields 1 when at least one BOT_Mobile_VehicleImage row exists for the header's
        ' VehicleID, and 0 when there is none or no header matches.
        SQL &= "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        SQL &= "                                                         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                                  BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL &= "                                                         WHERE MPIID = @MPIID), 0)"
        ' Falls back to an empty string when no header row exists, so the Technician column is
        ' never NULL.
        SQL &= "               DECLARE @Technician nvarchar(200) = ISNULL(("
        SQL &= "                                                   SELECT TOP 1 Technician"
        SQL &= "                                                   FROM  BOT_Mobile_MPI_Header"
        SQL &= "                                                   WHERE MPIID = @MPIID"
        SQL &= "                                               ), '')"
        ' This is an aggregate with no GROUP BY, so it returns one row even when the inspection
        ' has no details. In that case every SUM, and every CEILING built on a SUM, is NULL. That
        ' is why those columns are read through CheckDbNull below.
        SQL &= "             SELECT"
        SQL &= "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SQL &= "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        SQL &= "                     SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "                     SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL &= "                     SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "                     @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL &= "                     @IsRedRecRequired AS IsRedRecRequired,"
        SQL &= "                     CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        SQL &= "                     SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL &= "                     SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL &= "                     SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL &= "                     SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL &= "                     @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SQL &= "                     @IsYellowRecRequired AS IsYellowRecRequired,"
        SQL &= "                     CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL &= "                     SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL &= "                     SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL &= "                     CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL &= "                     @IsVehicleImage AS IsVehicleImage,"
        SQL &= "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL &= " 					@Technician As Technician"
        SQL &= "              FROM ("
        ' The LEFT OUTER JOIN keeps details that have no images, and COUNT of MPIImageID gives 0
        ' for them. Note and RecommendText are in the GROUP BY so the outer query can test their
        ' lengths.
        SQL &= "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                     FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                             BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                     WHERE MPIID = @MPIID"
        SQL &= "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "              ) t"
        SQL = String.Format(SQL, MPIID)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Given the single-row aggregate, a successful query yields a filled item. Any other row
        ' count leaves Item as Nothing.
        If Data.Rows.Count = 1 Then
            Item = New ScoreCardItem
            With Data.Rows(0)
                ' The setting columns are assigned without CheckDbNull because the SQL already
                ' replaced missing values with defaults. This rule defaults to 0, while the note,
                ' recommendation and vehicle picture rules default to 1.
                Item.isPassedRuleCheckRequired = .Item("IsPassedRuleCheckRequired")
                Item.totalRed = CheckDbNull(.Item("TotalRed"), 0)
                Item.totalRedWithRecs = CheckDbNull(.Item("TotalRedWithRecs"), 0)
                Item.totalRedWithNotes = CheckDbNull(.Item("TotalRedWithNote"), 0)
                Item.totalRedPictures = CheckDbNull(.Item("TotalRedPictures"), 0)
                Item.totalYellow = CheckDbNull(.Item("TotalYellow"), 0)
                Item.totalYellowWithRecs = CheckDbNull(.Item("TotalYellowWithRecs"), 0)
                Item.totalYellowWithNotes = CheckDbNull(.Item("TotalYellowWithNote"), 0)
                Item.totalYellowPictures = CheckDbNull(.Item("TotalYellowPictures"), 0)
                Item.totalGreen = CheckDbNull(.Item("TotalGreen"), 0)
                Item.totalGreenPictures = CheckDbNull(.Item("TotalGreenPictures"), 0)
                Item.ruleRedNote = .Item("IsRedNoteRequired")
                Item.ruleRedRec = .Item("IsRedRecRequired")
                Item.ruleYellowNote = .Item("IsYellowNoteRequired")
                Item.ruleYellowRec = .Item("IsYellowRecRequired")
                Item.ruleRedPicturesRequired = CheckDbNull(.Item("RedPicturesRequired"), 0)
                Item.ruleYellowPicturesRequired = CheckDbNull(.Item("YellowPicturesRequired"), 0)
                Item.ruleGreenPicturesRequired = CheckDbNull(.Item("GreenPicturesRequired"), 0)
                Item.isVehicleImageRequired = .Item("IsVehicleImageRequired")
                Item.isVehicleImage = .Item("IsVehicleImage")
                ' Technician is assigned directly because the query already turned a missing value
                ' into an empty string.
                Item.Technician = .Item("Technician")
            End With
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Writes Decision, RecommendText and Note for one detail row. The Decision enum is sent as its
    ''' integer value, and the two texts go through Parameter before being placed inside quotes. {0}
    ''' is the key in the WHERE clause, and {1} to {3} are the SET values. The statement is sent
    ''' through ExecuteAsync rather than Execute.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"
        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))
        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub

    ''' <summary>
    ''' Removes the Recommendation row linked to a point. This method does not touch
    ''' BOT_Mobile_MPI_Detail, so the detail keeps its RecommendationID value.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        Dim RecommendationID As String = String.Empty
        If Point.Recommendation Is Nothing Then
            ' With no Recommendation object on the point, the ID is read from the detail row. A
            ' NULL becomes an empty string, and no delete is run.
            RecommendationID = CheckDbNull(_DatabaseConnection.Scalar("SELECT TOP 1 RecommendationID FROM BOT_Mobile_MPI_Detail WHERE MPIDetailID = " & Point.MPIDetailID), String.Empty)
        Else
            RecommendationID = Point.Recommendation.RecommendationID
        End If
        If RecommendationID <> String.Empty Then
            ' ODBC binds ? markers by position, so the parameter name has no effect on binding.
            Dim Command As New OdbcCommand("DELETE FROM Recommendation WHERE RecID = ?")
            Command.Parameters.AddWithValue("@RecommendationID", RecommendationID)
            _DatabaseConnection.Execute(Command)
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates the recommendation for one detail and links it, in a single batch.
    ''' VehicleID and the title come from the inspection header, and the title is cut to 50
    ''' characters. Inside the transaction, a missing recommendation gets a new Recommendation row
    ''' plus one RecLineItem; otherwise the existing row's date, text and category are updated. The
    ''' final SELECT returns the ID in use.
    ''' </summary>
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) _
       As RecommendationItem
        Dim SQL As String = String.Empty
        SQL &= "DECLARE @MPIDetailID int "
        SQL &= "DECLARE @RecTitle nvarchar(50) "
        SQL &= "DECLARE @RecText nvarchar(500) "
        SQL &= "DECLARE @RecommendationID int "
        SQL &= "DECLARE @CategoryID int "
        SQL &= "DECLARE @VehicleID int "
        SQL &= "DECLARE @RecommendDate datetime "
        SQL &= "         SET @MPIDetailID = {0}"
        SQL &= "         SET @CategoryID = {1}"
        ' The date is formatted as yyyy-MM-dd, so any time of day is dropped. The text has its
        ' single quotes doubled before being placed in the literal.
        SQL &= "         SET @RecommendDate = '{2}'"
        SQL &= "         SET @RecText = '{3}'"
        SQL &= "SET @VehicleID = (SELECT        BOT_Mobile_MPI_Header.VehicleID "
        SQL &= "                    FROM dbo.BOT_Mobile_MPI_Detail "
        SQL &= "					   INNER JOIN      dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID "
        SQL &= "                    WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "
        SQL &= "SET @RecTitle = (SELECT SUBSTRING(BOT_Mobile_MPI_Header.ReportTitle,1,50) "
        SQL &= "                   FROM dbo.BOT_Mobile_MPI_Detail "
        SQL &= " 				  INNER JOIN      dbo.BOT_Mobile_MPI_Header ON BOT_Mobile_MPI_Detail.MPIID = BOT_Mobile_MPI_Header.MPIID "
        SQL &= "                   WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "
        ' The INNER JOIN to Recommendation makes this NULL when the detail points at a RecID that
        ' no longer exists, for example after DeleteInspectionDetailRecommendation. In that case a
        ' new recommendation is inserted instead of updating a missing row.
        SQL &= "SET @RecommendationID = (SELECT        BOT_Mobile_MPI_Detail.RecommendationID "
        SQL &= "                           FROM dbo.BOT_Mobile_MPI_Detail "
        SQL &= "							  INNER JOIN dbo.Recommendation ON BOT_Mobile_MPI_Detail.RecommendationID = Recommendation.RecID "
        SQL &= "							  WHERE        (BOT_Mobile_MPI_Detail.MPIDetailID = @MPIDetailID)) "
        SQL &= "BEGIN TRAN "
        SQL &= "     IF @RecommendationID IS NULL "
        SQL &= "     BEGIN "
        SQL &= "			INSERT INTO [Recommendation] ([VehicleID],[Name],[Description],[Category],[UseFixedPrice],[PrintDetail],[Include],[ApplyHazmat],[ApplyShopSupplies],[RecommendedDate],[RecommendedMileage],[CreateFollowup], EstimateAmount) "
        SQL &= "			VALUES (@VehicleID, @RecTitle, @RecText, @CategoryID, 0, 1,1,1,1, @RecommendDate, 0, 0, 0) "
        ' SCOPE_IDENTITY returns the RecID created by the insert just above in this batch. That
        ' value becomes the parent key of the line item.
        SQL &= "			SET @RecommendationID = (SELECT SCOPE_IDENTITY()) "
        SQL &= "			INSERT INTO RecLineItem (RecID, LineType, LineNumber, Quantity, Notes, LineSubType, [Include]) "
        SQL &= "			VALUES (@RecommendationID, 111, 1, 1, @RecText, 0, 1) "
        SQL &= "     END "
        SQL &= "     ELSE "
        SQL &= "     BEGIN "
        SQL &= "         UPDATE dbo.Recommendation "
        SQL &= "         SET RecommendedDate = @RecommendDate, [Description] = @RecText, Category = @CategoryID "
        SQL &= "         WHERE RecID = @RecommendationID "
        SQL &= "     END "
        ' Runs after both branches, so the detail always stores the current text and the ID of the
        ' recommendation just inserted or updated.
        SQL &= "     UPDATE dbo.BOT_Mobile_MPI_Detail "
        SQL &= "     SET RecommendText = @RecText, RecommendationID = @RecommendationID "
        SQL &= "     WHERE MPIDetailID = @MPIDetailID "
        SQL &= " COMMIT TRAN "
        SQL &= " SELECT @RecommendationID AS RecommendationID "
        ' The argument order must match the placeholders: {0} is the detail ID, {1} the category,
        ' {2} the date and {3} the escaped text.
        SQL = String.Format(SQL, Point.MPIDetailID, Recommendation.CategoryID,
            Recommendation.RecommendDate.ToString("yyyy-MM-dd"), Recommendation.RecommendText.Replace("'", "''"))

        Dim RecommendationID As Object = _DatabaseConnection.Scalar(SQL)
        ' A DBNull result returns Nothing. Otherwise the caller's RecommendationItem is given the
        ' ID and the same object is returned.
        If Not IsDBNull(RecommendationID) Then
            Recommendation.RecommendationID = RecommendationID
        Else
            Recommendation = Nothing
        End If

        Return Recommendation
    End Function

    ''' <summary>
    ''' Returns a new FeatureSetCymeRio on every call.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetCymeRio()
    End Function

    ''' <summary>
    ''' First asks the server, via sys.dm_exec_connections, which address and port its connections
    ''' use, ignoring NULL and 169.254.x addresses. If no row is found, it sets
    ''' IsConfigOnDatabaseHostRequired, reads the TCP port of the CYMERIOSC instance from this
    ''' machine's registry and uses the local IP address.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim Item As New MobileConfigItem
        ' IsConnectRequired is False on both paths.
        Item.IsConnectRequired = False

        Dim SQL As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim Row As DataRow = _DatabaseConnection.FillDataRow(SQL)
        If Row IsNot Nothing Then
            Item.IPAddress = Row("local_net_address")
            Item.Port = Row("local_tcp_port")
        Else
            Item.IsConfigOnDatabaseHostRequired = True

            Try
                ' OpenSubKey returns Nothing for a missing key, so the next call in the chain
                ' throws. The empty Catch then leaves Port and IPAddress unset.
                Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Microsoft SQL Server").OpenSubKey("CYMERIOSC").OpenSubKey("MSSQLServer").OpenSubKey("SuperSocketNetLib").OpenSubKey("Tcp")

                Item.Port = SubKey.GetValue("TcpPort")

                SubKey.Close()

                Item.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
            Catch ex As Exception
            End Try
        End If

        Return Item
    End Function

    ''' <summary>
    ''' Shows the connection dialog. If it is cancelled, an empty string is returned. Otherwise an
    ''' ODBC DSN named BOT_CYMERIO is created with the chosen server and database and the stored
    ''' user name and password, and that name is returned.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim DSN As String = String.Empty
        Dim Prompt As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "ServiceCenter")
        Prompt.ShowDialog()
        If Prompt.IsCancelled = False Then
            DSN = "BOT_CYMERIO"
            OdbcHelper.CreateSQLServerODBC(DSN, Prompt.ServerName, Prompt.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
        End If

        Return DSN
    End Function

    ''' <summary>
    ''' No steps are performed here for this implementation.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
    End Sub

    ''' <summary>
    ''' Performs nothing for this implementation.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeWeekly()
    End Sub

    ''' <summary>
    ''' Returns auto-print rows stamped after LastDate for one computer, newest first. Both sides
    ''' are upper-cased, so the name match ignores case. LastDate is formatted only to whole
    ''' seconds. A LastDate of 10:00:00.500 becomes 10:00:00, so a row at 10:00:00.200 is returned
    ''' again.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim Items As New List(Of CloudPrintItem)
        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper))
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each Row As DataRow In Data.Rows
            Dim NewItem As New CloudPrintItem
            NewItem.PrintType = Row("PrintType")
            NewItem.VehicleID = Row("VehicleID")
            NewItem.CurrentMiles = Row("CurrentMiles")
            NewItem.SelectedInterval = Row("SelectedInterval")
            NewItem.ComputerName = Row("ComputerName")
            NewItem.DateTimeStamp = Row("DateTimeStamp")
            ' StickerData is the only column checked for NULL. The others are converted directly
            ' from the row.
            NewItem.StickerData = CheckDbNull(Row("StickerData"), String.Empty)

            Items.Add(NewItem)
        Next

        Return Items
    End Function
    ''' <summary>
    ''' Loads both review tables in full and builds one ReviewItem per summary row. For each
    ''' summary, every detail row is scanned and those with the same SourceID are attached. The cost
    ''' grows with summaries times details.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Items As New List(Of ReviewItem)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim DataDetail As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")
        For Each Row As DataRow In Data.Rows
            Dim Review As New ReviewItem
            Review.Source = Row("SourceID")
            Review.AverageRating = Row("AverageRating")
            Review.TotalRatings = Row("TotalRatings")
            ' Get all the details for the source id
            For Each DetailRow As DataRow In DataDetail.Rows
                If DetailRow("SourceID") = Review.Source Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)
                    ReviewDetail.Person = DetailRow("Person")
                    ReviewDetail.RatingValue = DetailRow("RatingValue")
                    ReviewDetail.ReviewText = DetailRow("ReviewText")
                    ReviewDetail.ReviewDate = DetailRow("ReviewDate")
                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next
            Items.Add(Review)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Appends one review detail. Source is converted with CInt, the text is cut to 3997 characters
    ''' and DateTimeStamp comes from the server clock. The parameters are added in the same order as
    ''' the ? markers.
    ''' </summary>
    Public Overrides Sub InsertReviewDetail(ReviewDetail As ReviewItem.ReviewDetailItem)
        ' Run sql
        Dim SQL As String = String.Empty
        SQL &= " 	INSERT INTO dbo.BOT_Text_ReviewDetail (SourceID, RatingValue, Person, ReviewText, ReviewDate, DateTimeStamp)"
        SQL &= " 	VALUES (?, ?, ?, ?, ?, getdate())"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SourceID", CInt(ReviewDetail.Source))
        Command.Parameters.AddWithValue("@RatingValue", ReviewDetail.RatingValue)
        Command.Parameters.AddWithValue("@Person", ReviewDetail.Person)
        Command.Parameters.AddWithValue("@ReviewText", Truncate(ReviewDetail.ReviewText, 3997))
        Command.Parameters.AddWithValue("@ReviewDate", ReviewDetail.ReviewDate)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Inserts a summary when none exists for the SourceID, otherwise updates it and its
    ''' DateTimeStamp. Either way, a row is then added to BOT_Text_ReviewSummaryLog. The three ?
    ''' markers are bound in order to SourceID, AverageRating and TotalRatings, which are added
    ''' below in that order.
    ''' </summary>
    Public Overrides Sub InsertOrUpdateReviewSummary(Review As ReviewItem)
        ' Run sql
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @SourceID int"
        SQL &= " DECLARE @AverageRating decimal(9,2)"
        SQL &= " DECLARE @TotalRatings int"
        SQL &= " SET @SourceID  = ? "
        SQL &= " SET @AverageRating = ? "
        SQL &= " SET @TotalRatings = ? "
        SQL &= " IF NOT EXISTS (SELECT TOP 1 ReviewSummaryID FROM dbo.BOT_Text_ReviewSummary WHERE SourceID = @SourceID)"
        SQL &= " 	BEGIN"
        SQL &= " 		INSERT INTO dbo.BOT_Text_ReviewSummary (SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        SQL &= " 	END"
        SQL &= " ELSE"
        SQL &= " 	BEGIN"
        SQL &= " 		UPDATE dbo.BOT_Text_ReviewSummary"
        SQL &= " 			SET SourceID = @SourceID,"
        SQL &= " 				AverageRating = @AverageRating,"
        SQL &= " 				TotalRatings = @TotalRatings,"
        SQL &= " 				DateTimeStamp = getdate()"
        SQL &= " 		WHERE SourceID = @SourceID"
        SQL &= " 	END"
        SQL &= " 		INSERT INTO dbo.BOT_Text_ReviewSummaryLog (SourceID, AverageRating, TotalRatings)"
        SQL &= " 		VALUES (@SourceID, @AverageRating, @TotalRatings)"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@SourceID", CInt(Review.Source))
        Command.Parameters.AddWithValue("@AverageRating", Review.AverageRating)
        Command.Parameters.AddWithValue("@TotalRatings", Review.TotalRatings)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Finds customers whose records were posted on the previous calendar day by the server clock.
    ''' Style 101 turns both dates into mm/dd/yyyy text, so the time of day is ignored. The LEFT
    ''' JOIN with QueueID IS NULL excludes any customer who already has a queue row of any type. The
    ''' name is the business name, or first plus last name when the business name is empty.
    ''' </summary>
    Public Overrides Sub InsertTextMessageQueueReviewRequests()
        ' Find out if there are any closed RO's from yesterday
        Dim SQL As String = String.Empty
        SQL &= " SELECT DISTINCT  ERCHistory.CustomerID AS CustID, "
        SQL &= " 		CASE WHEN ISNULL(ERCHistory.CustBusName, '') = '' THEN"
        SQL &= " 				ISNULL(ERCHistory.CustNameFirst, '') + ' ' + ISNULL(ERCHistory.CustNameLast, '') "
        SQL &= " 			ELSE ISNULL(ERCHistory.CustBusName, '')  END AS CustName"
        SQL &= " FROM ERCHistory LEFT OUTER JOIN"
        SQL &= " 	 dbo.BOT_Text_Queue ON dbo.ERCHistory.CustomerID = dbo.BOT_Text_Queue.CustID"
        SQL &= " WHERE ERCStatus =  'Posted' AND "
        SQL &= " 		convert(varchar(10),ERCHistory.PostedDate,101) = convert(varchar(10),dateadd(day, -1, getdate()),101) AND"
        SQL &= " 		ERCHistory.CustomerID IS NOT NULL AND"
        SQL &= " 		dbo.BOT_Text_Queue.QueueID IS NULL"
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Data.Rows.Count > 0 Then
            Dim TextMessage As String = CType(Settings("BOT.MessageManager.ReviewRequestMessage"), String)
            ' An empty ReviewRequestMessage setting queues nothing, even when customers were
            ' found.
            If TextMessage <> String.Empty Then
                For Each Row As DataRow In Data.Rows
                    Dim NewQueue As New TextMessageQueueItem
                    NewQueue.QueueTypeID = 1
                    NewQueue.Customer = New CustomerItem(Row("CustID"))
                    NewQueue.Customer.FullName = Row("CustName")
                    NewQueue.Message = TextMessage
                    NewQueue.IsSent = False
                    NewQueue.IsDeleted = False
                    ' Each customer is saved with its own insert through
                    ' InsertTextMessageQueueItem, and each is queued with QueueTypeID 1.
                    InsertTextMessageQueueItem(NewQueue)
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Inserts one queue row and returns the new identity through SCOPE_IDENTITY in the same batch.
    ''' The stored CustName comes from Customer.ToString, and DateTimeStamp from the server clock.
    ''' </summary>
    Public Overrides Function InsertTextMessageQueueItem(Queue As TextMessageQueueItem) As TextMessageQueueItem
        ' Run sql
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO dbo.BOT_Text_Queue (QueueTypeID, CustID, CustName, TextMessage, IsSent, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES (?, ?, ?, ?, ?, ?, getdate())  SELECT SCOPE_IDENTITY()"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@QueueTypeID", Queue.QueueTypeID)
        Command.Parameters.AddWithValue("@CustID", Queue.Customer.CustomerID)
        Command.Parameters.AddWithValue("@CustName", Queue.Customer.ToString)
        Command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        ' The identity returned by Scalar is stored on the caller's item, which is then returned.
        Queue.QueueID = _DatabaseConnection.Scalar(Command)

        Return Queue
    End Function

    Public Overrides Sub UpdateTextMessageQueueItem(Queue As TextMessageQueueItem)
        ' Run sql
        Dim SQL As String = String.Empty
        SQL &= " DECLARE @QueueID int"
        SQL &= " SET @QueueID = ?"
        SQL &= " UPDATE dbo.BOT_Text_Queue"
        SQL &= " 	SET  "
        SQL &= " 		TextMessage = ?,"
        SQL &= " 		IsSent = ?,"
        SQL &= " 		IsDeleted = ?"
        SQL &= " WHERE QueueID = @QueueID"
        Dim Command As New OdbcCommand(SQL)
        Command.Parameters.AddWithValue("@QueueID", Queue.QueueID)
        Command.Parameters.AddWithValue("@TextMessage", Queue.Message)
        Command.Parameters.AddWithValue("@IsSent", Queue.IsSent)
        Command.Parameters.AddWithValue("@IsDeleted", Queue.IsDeleted)
        _DatabaseConnection.Execute(Command)
    End Sub
End Class
