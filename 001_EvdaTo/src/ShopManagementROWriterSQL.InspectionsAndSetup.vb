' Implements the inspection, report, setup and print-queue members of the shop-management class
' against the shop database. Every query is a SQL string with values spliced in by String.Format,
' and is run through the shared _DatabaseConnection as a table, a single row or a command.
' Inspection methods read and update the BOT_Mobile_MPI header and detail tables, and link a
' finished inspection back to an open repair order. Setup methods work out how mobile clients can
' reach the database, create the ODBC data source, and register a toolbar button and the store
' record after installation.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports EvdaTo.ShopManagementSQLScripts.ROWriterSQL
Imports Microsoft.Win32

Partial Class ShopManagementROWriterSQL
    Inherits ShopManagement

    ''' <summary>
    ''' Builds one flat row for the inspection with id MPIID, joining the header to its customer and
    ''' vehicle. TechnicianID is always 0 and ShopPhone is the current shop phone written into the
    ''' SQL as a literal. An unknown MPIID gives an empty table, not an error.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty

        SQL = "               SELECT"
        SQL &= "                   BOT_Mobile_MPI_Header.MPIID,"
        SQL &= "                   BOT_Mobile_MPI_Header.MPITypeID,"
        SQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId,"
        SQL &= "                   BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        SQL &= "                   BOT_Mobile_MPI_Header.CustID,"
        SQL &= "                   BOT_Mobile_MPI_Header.VehicleID,"
        SQL &= "                   [CUSTOMER].[FNAME]  AS CustomerFirstName,"
        SQL &= "                   [CUSTOMER].[LNAME]  AS CustomerLastName,"
        ' The company column is blanked when BNAME is just "LNAME, FNAME", so a person filed under
        ' their own name does not also show as a business.
        SQL &= "                   IIF([CUSTOMER].[LNAME] + ', ' + [CUSTOMER].[FNAME] = [CUSTOMER].[BNAME], '', [CUSTOMER].[BNAME]) AS CustomerCompany,"
        SQL &= "                   [VEHICLE].[YEAR] AS VehicleYear,"
        SQL &= "                   [VEHICLE].[TMAKE] AS VehicleMake,"
        SQL &= "                   [VEHICLE].[TMODEL] AS VehicleModel,"
        SQL &= "                   BOT_Mobile_MPI_Header.Odometer,"
        SQL &= "                   BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.YellowTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.RedTotal,"
        SQL &= "                   BOT_Mobile_MPI_Header.NoneTotal,"
        SQL &= "                   0 As TechnicianID,"
        SQL &= "                   BOT_Mobile_MPI_Header.Technician,"
        SQL &= "                   BOT_Mobile_MPI_Header.DateTimeStamp,"
        SQL &= "                   '{1}' AS ShopPhone,"
        SQL &= "                   ReportTitle, Vehicle.VIN, Vehicle.License"
        SQL &= "           FROM          Vehicle INNER JOIN (Customer INNER JOIN BOT_Mobile_MPI_Header ON Customer.CUST_NO = BOT_Mobile_MPI_Header.CustID) ON Vehicle.VEH_NO = BOT_Mobile_MPI_Header.VehicleID"
        SQL &= "           WHERE BOT_Mobile_MPI_Header.MPIID = {0}"


        ' {0} takes the numeric MPIID and {1} takes the shop phone, so GetShop is read each time
        ' this is called.
        SQL = String.Format(SQL, MPIID, GetShop.Phone)

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    ''' <summary>
    ''' Appends URL as a new line to the comments of the work order tied to the inspection, and
    ''' returns True whether or not any row matched.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty

        ' Lookup order: an open RO (REC_Status = 1) whose RO_NO equals the header's RepairOrderId,
        ' then an open RO whose ORIG_NO equals it, then an open ERO by ORIG_NO. Only the first
        ' match found is updated. COALESCE keeps a NULL comment from turning the whole result
        ' NULL. @Comments is nvarchar(200), so a longer URL is cut to 200 characters on
        ' assignment.
        SQL = "

                DECLARE @MPIID int
                DECLARE @Comments nvarchar(200)
                SET @MPIID = {0}
                SET @Comments = '{1}'

                DECLARE @RepairOrderId nvarchar(25)
                SET @RepairOrderId = (SELECT TOP 1 RepairOrderId FROM BOT_Mobile_MPI_Header WHERE MPIID = @MPIID)

                DECLARE @RO_NO nvarchar(25)
                SET @RO_NO = (SELECT TOP 1 RO_NO FROM RO WHERE REC_Status = 1 AND RO_NO = @RepairOrderId)

                IF @RO_NO IS NULL
                BEGIN
	                SET @RO_NO = (SELECT TOP 1 RO_NO FROM RO WHERE REC_Status = 1 AND ORIG_NO = @RepairOrderId)
                END

                IF @RO_NO IS NOT NULL
	                BEGIN
		                UPDATE RO
			                SET COMMENTS = COALESCE(COMMENTS, '') + CHAR(13) + CHAR(10) + @Comments
		                WHERE RO_NO = @RO_NO
	                END
                ELSE
	                BEGIN
		                SET @RO_NO = (SELECT TOP 1 RO_NO FROM ERO WHERE REC_Status = 1 AND ORIG_NO = @RepairOrderId)
		                IF @RO_NO IS NOT NULL
			                BEGIN
				                UPDATE ERO
					                SET COMMENTS = COALESCE(COMMENTS, '') + CHAR(13) + CHAR(10) + @Comments
				                WHERE RO_NO = @RO_NO
			                END
	                END

            "

        ' {0} is the inspection id and {1} is the URL after Parameter, placed inside the quoted
        ' '{1}' literal.
        SQL = String.Format(SQL, MPIID, Parameter(URL))

        _DatabaseConnection.Execute(SQL)

        Return True

    End Function

    ''' <summary>
    ''' Writes the status and the four colour totals from the item back to its header row. Status is
    ''' turned into a string and quoted, and the totals go in as numbers.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID,
                                                    Parameter(Convert.ToString(Inspection.Status)),
                                                    Inspection.RedTotal,
                                                    Inspection.YellowTotal,
                                                    Inspection.GreenTotal,
                                                    Inspection.NoneTotal))

    End Sub

    ''' <summary>
    ''' Returns the pass-rule figures for one inspection: counts of red (Decision 3), yellow (2) and
    ''' green (1) points, how many have notes, recommendations and pictures, and the picture counts
    ''' the rules require. It returns Nothing only if the query does not give exactly one row.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim SQL As String = String.Empty
        Dim ScoreCard As ScoreCardItem = Nothing

        SQL &= " 			  DECLARE @MPIID int"
        SQL &= "                      DECLARE @IsPassedRuleCheckRequired bit"
        SQL &= "                      DECLARE @IsRedNoteRequired bit"
        SQL &= "                      DECLARE @IsRedRecRequired bit"
        SQL &= "                      DECLARE @RedPicturesRequired decimal(9,2)"

        SQL &= "                      DECLARE @IsYellowNoteRequired bit "
        SQL &= "                      DECLARE @IsYellowRecRequired bit "
        SQL &= "                      DECLARE @YellowPicturesRequired decimal(9,2)"

        SQL &= "                      DECLARE @GreenPicturesRequired decimal(9,2)"

        SQL &= "                      DECLARE @IsVehicleImageRequired bit"
        SQL &= "                      DECLARE @IsVehicleImage bit"
        SQL &= "                      DECLARE @Technician nvarchar(200)"

        SQL &= " 			  SET @MPIID = {0}"
        ' Each rule is read from SharedSettings by key, with a default when the key is missing.
        ' Pass-rule checking defaults to off, notes and recommendations default to required, and
        ' the picture factors default to 1.5 for red, 0.5 for yellow and 0.1 for green.
        SQL &= "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL &= "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"

        SQL &= "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL &= "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"

        SQL &= "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"

        SQL &= "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' This is 1 when any vehicle image row exists for the vehicle on this inspection's header,
        ' and 0 otherwise.
        SQL &= "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        SQL &= "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL &= "                                                                  WHERE MPIID = @MPIID), 0)"

        SQL &= "               SET @Technician  = ISNULL(("
        SQL &= "                                                   SELECT TOP 1 Technician"
        SQL &= "                                                   FROM  BOT_Mobile_MPI_Header"
        SQL &= "                                                   WHERE MPIID = @MPIID"
        SQL &= "                                               ), '')"

        SQL &= "                      SELECT"
        SQL &= "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' LEN ignores trailing spaces and is NULL for NULL text, so text made only of spaces, or
        ' NULL text, does not count as a recommendation or note.
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL &= "                              @IsRedRecRequired AS IsRedRecRequired,"
        ' The required picture count is the factor times the number of points, rounded up. With
        ' the default 1.5 and 3 red points, 4.5 becomes 5; with 0.1 and 7 green points, 0.7
        ' becomes 1.
        SQL &= "                              CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        SQL &= "                              SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL &= "                              SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL &= "                              SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL &= "                              SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL &= "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SQL &= "                              @IsYellowRecRequired AS IsYellowRecRequired,"
        SQL &= "                              CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL &= "                              SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL &= "                              SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL &= "                              CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL &= "                              @IsVehicleImage AS IsVehicleImage,"
        SQL &= "                                @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL &= " 					            @Technician As Technician"
        SQL &= "                       FROM ("
        ' The inner query makes one row per detail point with its image count. The LEFT JOIN gives
        ' points without images a count of 0 instead of dropping them.
        SQL &= "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                              WHERE MPIID = @MPIID"
        SQL &= "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "                       ) t"

        SQL = String.Format(SQL, MPIID)

        ' An aggregate with no GROUP BY returns one row even when the inspection has no detail
        ' points. In that case the SUMs and the CEILING results are NULL, which CheckDbNull below
        ' turns into 0.
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If DT.Rows.Count = 1 Then
            ScoreCard = New ScoreCardItem

            Dim R As DataRow = DT.Rows(0)
            ' The rule flags come from non-NULL bit variables and are converted directly; only the
            ' aggregate columns need the DBNull fallback.
            ScoreCard.isPassedRuleCheckRequired = CBool(R("IsPassedRuleCheckRequired"))
            ScoreCard.totalRed = CInt(CheckDbNull(R("TotalRed"), 0))
            ScoreCard.totalRedWithRecs = CInt(CheckDbNull(R("TotalRedWithRecs"), 0))
            ScoreCard.totalRedWithNotes = CInt(CheckDbNull(R("TotalRedWithNote"), 0))
            ScoreCard.totalRedPictures = CInt(CheckDbNull(R("TotalRedPictures"), 0))

            ScoreCard.totalYellow = CInt(CheckDbNull(R("TotalYellow"), 0))
            ScoreCard.totalYellowWithRecs = CInt(CheckDbNull(R("TotalYellowWithRecs"), 0))
            ScoreCard.totalYellowWithNotes = CInt(CheckDbNull(R("TotalYellowWithNote"), 0))
            ScoreCard.totalYellowPictures = CInt(CheckDbNull(R("TotalYellowPictures"), 0))

            ScoreCard.totalGreen = CInt(CheckDbNull(R("TotalGreen"), 0))
            ScoreCard.totalGreenPictures = CInt(CheckDbNull(R("TotalGreenPictures"), 0))

            ScoreCard.ruleRedNote = CBool(R("IsRedNoteRequired"))
            ScoreCard.ruleRedRec = CBool(R("IsRedRecRequired"))
            ScoreCard.ruleYellowNote = CBool(R("IsYellowNoteRequired"))
            ScoreCard.ruleYellowRec = CBool(R("IsYellowRecRequired"))

            ScoreCard.ruleRedPicturesRequired = CInt(CheckDbNull(R("RedPicturesRequired"), 0))
            ScoreCard.ruleYellowPicturesRequired = CInt(CheckDbNull(R("YellowPicturesRequired"), 0))
            ScoreCard.ruleGreenPicturesRequired = CInt(CheckDbNull(R("GreenPicturesRequired"), 0))

            ScoreCard.isVehicleImageRequired = CBool(R("IsVehicleImageRequired"))
            ScoreCard.isVehicleImage = CBool(R("IsVehicleImage"))

            ScoreCard.Technician = CStr(R("Technician"))
        End If

        Return ScoreCard
    End Function

    ''' <summary>
    ''' Saves one point's decision (as its integer value), recommendation text and note, keyed by
    ''' MPIDetailID. Both text values pass through Utilities.Parameter before going inside quotes.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim SQL As String = String.Empty

        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"

        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub


    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem


        Return Nothing
    End Function

    ''' <summary>
    ''' Returns placeholder/value pairs for the report: which RO, labor and parts table family holds
    ''' the work order, the disclaimer text, and the customer id when it is numeric. A Nothing work
    ''' order gives an empty list.
    ''' </summary>
    Public Overrides Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))

        Dim Parameters As New List(Of KeyValuePair(Of String, String))

        If WorkOrder IsNot Nothing Then
            Dim SQL As String = String.Empty

            ' Counts how often the work order id appears in each of the four order tables. The
            ' disclaimers are read in the same query from the System table.
            SQL = "            SELECT (SELECT COUNT(RO_NO) FROM RO WHERE RO_NO = '{0}') AS ROCount, "
            SQL &= "                     (SELECT Count(RO_NO) FROM hRO WHERE RO_NO = '{0}') AS hROCount, "

            SQL &= "                     (SELECT COUNT(RO_NO) FROM eRO WHERE RO_NO = '{0}') AS eROCount, "
            SQL &= "                     (SELECT COUNT(RO_NO) FROM ehRO WHERE RO_NO = '{0}') AS ehROCount, "

            ' The disclaimer is lines L1–L9, L11 and L12 joined with spaces, with NULL lines taken
            ' as empty, and cut to 3000 characters.
            SQL &= "               LEFT(COALESCE(L1, '') + ' ' "
            SQL &= "              		+ COALESCE(L2, '') + ' ' "
            SQL &= "              		+ COALESCE(L3, '') + ' ' "
            SQL &= "              		+ COALESCE(L4, '') + ' ' "
            SQL &= "              		+ COALESCE(L5, '') + ' ' "
            SQL &= "              		+ COALESCE(L6, '') + ' ' "
            SQL &= "              		+ COALESCE(L7, '') + ' ' "
            SQL &= "              		+ COALESCE(L8, '') + ' ' "
            SQL &= "              		+ COALESCE(L9, '') + ' ' "
            SQL &= "              		+ COALESCE(L11, '') + ' ' "
            SQL &= "              		+ COALESCE(L12, ''),3000) "
            SQL &= "                AS RODisclaimer, "

            SQL &= "              LEFT(COALESCE(eL1, '') + ' ' "
            SQL &= "              		+ COALESCE(eL2, '') + ' ' "
            SQL &= "              		+ COALESCE(eL3, '') + ' ' "
            SQL &= "              		+ COALESCE(eL4, '') + ' ' "
            SQL &= "              		+ COALESCE(eL5, '') + ' ' "
            SQL &= "              		+ COALESCE(eL6, '') + ' ' "
            SQL &= "              		+ COALESCE(eL7, '') + ' ' "
            SQL &= "              		+ COALESCE(eL8, '') + ' ' "
            SQL &= "              		+ COALESCE(eL9, '') + ' ' "
            SQL &= "              		+ COALESCE(eL11, '') + ' ' "
            SQL &= "              		+ COALESCE(eL12, ''),3000) "
            SQL &= "                AS EstDisclaimer, "

            SQL &= "                COALESCE(SepDisclaimer, 0) AS SepDisclaimFlag "

            SQL &= "                 FROM System "

            SQL = String.Format(SQL, Parameter(WorkOrder.WorkOrderID))

            ' FillDataRow yields one row of the System table. If none comes back, only the
            ' customer pair below can be added.
            Dim R As DataRow = _DatabaseConnection.FillDataRow(SQL)

            If R IsNot Nothing Then
                If WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate Then
                    ' DataRow lookup falls back to a case-insensitive match, so "EROCount" finds
                    ' the eROCount alias.
                    Dim ERO As Integer = CInt(R("EROCount"))
                    Dim EHRO As Integer = CInt(R("EHROCount"))

                    ' A tie, including 0 and 0, picks the ERO tables. For example, an estimate
                    ' found only in ehRO gives 0 >= 1, which is false, so the EH tables are used.
                    If ERO >= EHRO Then
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "ERO"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "ELabor"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EParts"))
                    Else
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "EHRO"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "EHLabor"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EHParts"))
                    End If

                    ' An estimate uses the estimate disclaimer unless it is blank after trimming,
                    ' in which case it falls back to the RO disclaimer.
                    Parameters.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", If(Trim(CStr(R("EstDisclaimer"))) = String.Empty, R("RODisclaimer"), R("EstDisclaimer"))))
                Else
                    Dim RO As Integer = CInt(R("ROCount"))
                    Dim HRO As Integer = CInt(R("HROCount"))

                    If RO >= HRO Then
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "RO"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "Labor"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "Parts"))
                    Else
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "HRO"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "HLabor"))
                        Parameters.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "HParts"))
                    End If

                    Parameters.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", R("RODisclaimer")))
                End If

            End If

        End If

        ' This check is separate from the table check, so the customer pair is added even when the
        ' System row was not found.
        If WorkOrder IsNot Nothing AndAlso WorkOrder.Customer IsNot Nothing AndAlso IsNumeric(WorkOrder.Customer.CustomerID) Then
            Parameters.Add(New KeyValuePair(Of String, String)("@@CustomerID@@", WorkOrder.Customer.CustomerID))
        End If

        Return Parameters

    End Function

    ''' <summary>
    ''' Returns a new feature-set object on each call.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetROWriterSQL
    End Function

    ''' <summary>
    ''' Works out the address, port and instance that mobile clients should use to reach the
    ''' database. It first asks the server through its connection view, and otherwise reads local
    ''' registry settings and sets IsConfigOnDatabaseHostRequired.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem

        Dim MobileConfig As New MobileConfigItem
        Dim DR As DataRow = Nothing
        Dim SQL As String

        MobileConfig.IsConnectRequired = False

        'See if we can use the connection info from this PC
        SQL = "select distinct local_net_address, local_tcp_port, @@servicename AS InstanceName from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"

        Try
            DR = _DatabaseConnection.FillDataRow(SQL)

        Catch ex As Exception

        End Try

        If DR IsNot Nothing Then
            'Use the local_net_address value as the ip address
            MobileConfig.IPAddress = CStr(DR("local_net_address"))
            MobileConfig.Port = CStr(DR("local_tcp_port"))
            MobileConfig.Instance = CStr(DR("InstanceName"))
        Else
            MobileConfig.IsConfigOnDatabaseHostRequired = True

            Try
                ' Each OpenSubKey returns Nothing when the key is missing, so the next call in the
                ' chain throws. The Catch then leaves Instance and Port unset from this branch.
                Dim Key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software").OpenSubKey("Progressive Automotive Systems").OpenSubKey("R.O. Writer")

                Try
                    MobileConfig.Instance = CStr(Key.GetValue("ServerName"))
                Catch ex As Exception
                End Try
                If MobileConfig.Instance Is Nothing Then MobileConfig.Instance = String.Empty

                ' Strips a host prefix from the server name. For example, "HOST\SQLEXPRESS" has
                ' Slash = 4, which leaves "SQLEXPRESS". A name with no backslash is used whole as
                ' the instance.
                Dim Slash As Integer = MobileConfig.Instance.IndexOf("\")
                If Slash > 0 Then
                    MobileConfig.Instance = MobileConfig.Instance.Substring(Slash + 1, MobileConfig.Instance.Length - Slash - 1)
                End If

                ' An empty or missing server name falls back to the instance name "SQLEXPRESS".
                If MobileConfig.Instance = String.Empty Then
                    MobileConfig.Instance = "SQLEXPRESS"
                End If

                ' The TCP port is read from the SQL Server registry branch for the named instance
                ' under LocalMachine.
                Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("Microsoft").OpenSubKey("Microsoft SQL Server").OpenSubKey(MobileConfig.Instance).OpenSubKey("MSSQLServer").OpenSubKey("SuperSocketNetLib").OpenSubKey("Tcp")

                MobileConfig.Port = CStr(Key.GetValue("TcpPort"))

                Key.Close()
            Catch ex As Exception
            End Try

            Try
                ' The address is taken from this machine, which is why
                ' IsConfigOnDatabaseHostRequired was set above.
                MobileConfig.IPAddress = NetworkComputerHelper.GetLocalIPAddress
            Catch ex As Exception
            End Try
        End If

        Return MobileConfig

    End Function

    ''' <summary>
    ''' Shows the connection dialog. Unless the user cancels, it creates a data source named
    ''' BOT_ROWSQL from the chosen server and database plus the stored user name and password. It
    ''' returns that name, or an empty string when cancelled.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String

        Dim ODBCName As String = String.Empty

        Dim DatabaseConnectionDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, "", "ROWriter")
        DatabaseConnectionDialog.ShowDialog()

        If DatabaseConnectionDialog.IsCancelled = False Then
            ODBCName = "BOT_ROWSQL"
            OdbcHelper.CreateSQLServerODBC(ODBCName, DatabaseConnectionDialog.ServerName, DatabaseConnectionDialog.Database, GetDatabaseConnectionSettings().UserName, GetDatabaseConnectionSettings().Password)
        End If

        Return ODBCName
    End Function

    ''' <summary>
    ''' Writes toolbar slot 1 values so the host application shows a button that runs
    ''' bot_launcher.exe from AppPath. The key is opened writable. If any key in the path is
    ''' missing, RegKey stays Nothing and only the store update runs.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

        Dim RegKey As RegistryKey = Nothing

        Try
            RegKey = Registry.CurrentUser.OpenSubKey("Software").OpenSubKey("Progressive Automotive Systems").OpenSubKey("R.O. Writer").OpenSubKey("Toolbar", True)
        Catch ex As Exception
        End Try

        If RegKey IsNot Nothing Then
            RegKey.SetValue("AppWindowTitle1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ButtonCaption1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ButtonTooltip1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ImageFile1", "", RegistryValueKind.String)
            RegKey.SetValue("ProgToRun1", AppPath() & "bot_launcher.exe", RegistryValueKind.String)
            RegKey.SetValue("ShowButton1", "1", RegistryValueKind.String)
        End If

        UpdateShop(InstallationInfo.Shop)


    End Sub

    ''' <summary>
    ''' Writes the shop's phone, name and address into StoreInfo, inserting a row when the table is
    ''' empty and otherwise updating it. The UPDATE has no WHERE, so every existing row gets the
    ''' same values.
    ''' </summary>
    Private Sub UpdateShop(Shop As ShopItem)

        Dim Phone As String = RemoveNonNumeric(Shop.Phone)

        ' Only a 10-digit phone is written. For example, 5551234567 becomes AC1 "555" and Phone
        ' "123-4567"; any other length leaves StoreInfo unchanged.
        If Phone.Length = 10 Then
            Dim AreaCode As String = Phone.Substring(0, 3)
            Dim Digits As String = Phone.Substring(3, 3) & "-" & Phone.Substring(6, 4)
            Dim SQL As String = String.Empty

            If _DatabaseConnection.FillDataTable("SELECT * FROM StoreInfo").Rows.Count = 0 Then
                SQL = " INSERT INTO StoreInfo (AC1, Phone, StoreName, Street, City, State, Zip) "
                SQL &= " SELECT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}' "
            Else
                SQL = " UPDATE StoreInfo  "
                SQL &= " SET AC1 =  '{0}', Phone =  '{1}', StoreName = '{2}', Street = '{3}', City = '{4}', State = '{5}', Zip = '{6}'"
            End If

            SQL = String.Format(SQL, Parameter(AreaCode), Parameter(Digits), Parameter(Shop.Name), Parameter(Shop.Address), Parameter(Shop.City), Parameter(Shop.State), Parameter(Shop.Zip))

            _DatabaseConnection.Execute(SQL)
        End If

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub


    ''' <summary>
    ''' Returns the queued print jobs for one computer that are strictly newer than LastDate, newest
    ''' first.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)

        Dim CloudPrintItems As New List(Of CloudPrintItem)

        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        ' The date is written to the second, so any fraction of a second in LastDate is dropped.
        ' Both sides of the name comparison are upper-cased, so the match ignores case.
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper))
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each R As DataRow In DT.Rows

            Dim CloudPrintItem As New CloudPrintItem

            ' PrintType is stored as an integer and cast to the enum. Only StickerData has a NULL
            ' fallback; a NULL in any other column makes the conversion throw.
            CloudPrintItem.PrintType = CType(CInt(R("PrintType")), CloudPrintItem.PrintTypes)
            CloudPrintItem.VehicleID = CStr(R("VehicleID"))
            CloudPrintItem.CurrentMiles = CInt(R("CurrentMiles"))
            CloudPrintItem.SelectedInterval = CInt(R("SelectedInterval"))
            CloudPrintItem.ComputerName = CStr(R("ComputerName"))
            CloudPrintItem.DateTimeStamp = CStr(R("DateTimeStamp"))
            CloudPrintItem.StickerData = CStr(CheckDbNull(R("StickerData"), String.Empty))

            CloudPrintItems.Add(CloudPrintItem)
        Next
        Return CloudPrintItems
    End Function
End Class
