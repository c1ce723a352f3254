' Reads and writes inspection data, the inspection score card, report parameters, mobile
' connection details and install-time settings against the shop database and the Windows registry.
' Most methods build one SQL string with String.Format, filling numbered placeholders with values
' that, except for numeric IDs and the date, go through Parameter first, and then run it on the
' shared _DatabaseConnection. The inspection methods share the Decision codes 1, 2 and 3, which
' the score card counts as green, yellow and red. The registry work goes through OpenRegistryPath,
' and every caller of it closes the key it gets back.
Imports System.ComponentModel
Imports System.Linq
Imports System.Text.RegularExpressions
Imports EvdaTo.BOLT_MobileWS
Imports Microsoft.Win32

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    ''' <summary>
    ''' Returns one inspection header joined to its customer and vehicle. The inner joins mean a
    ''' header whose CustID or VehicleID has no matching Customer or Vehicle row gives an empty
    ''' table. RepairOrderId is returned twice, once as RepairNumber. TechnicianID is always the
    ''' constant 0. CustomerCompany comes back blank when BNAME equals "LNAME, FNAME": for example,
    ''' LNAME "Smith", FNAME "Ann" and BNAME "Smith, Ann" give '', while BNAME "Smith Auto" is kept.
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
        ' Placeholder {0} takes the inspection ID and {1} takes the shop phone, which is written
        ' into the query as a literal column value rather than read from a table.
        SQL = String.Format(SQL, MPIID, GetShop().Phone)

        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    ''' <summary>
    ''' Appends a line break and the given URL to the COMMENTS of the order that the inspection
    ''' points to. COALESCE turns a NULL COMMENTS into '' first, because in SQL Server NULL plus
    ''' text yields NULL and the URL would be lost. The method returns True whether or not any row
    ''' changed.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty
        SQL &= "  UPDATE [{2}]"
        SQL &= " 	SET COMMENTS = COALESCE(COMMENTS, '') + CHAR(13) + CHAR(10) + '{1}'"
        SQL &= " FROM [{2}] INNER JOIN"
        SQL &= " 	BOT_Mobile_MPI_Header ON [{2}].RO_NO = BOT_Mobile_MPI_Header.RepairOrderID"
        SQL &= " WHERE MPIID = {0} "

        ' The same statement runs once with RO and once with ERO as the {2} table name. A table
        ' with no row matching the header's RepairOrderID is left untouched, so an order found in
        ' only one of the tables is updated only there.
        _DatabaseConnection.Execute(String.Format(SQL, MPIID, Parameter(URL), "RO"))
        _DatabaseConnection.Execute(String.Format(SQL, MPIID, Parameter(URL), "ERO"))

        Return True
    End Function

    ''' <summary>
    ''' Writes the inspection's Status as text into InspectionStatus. The result of ExecuteAsync is
    ''' not used, so nothing here reports whether the update took effect.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        _DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Inspection.Status))
    End Sub

    ''' <summary>
    ''' Builds the score card in a single batch. It reads each rule from SharedSettings and falls
    ''' back to a default when the key is missing. The inner query then counts images for each
    ''' detail point, and the outer query sums the points by Decision, where 3 is red, 2 is yellow
    ''' and 1 is green. Required picture counts are the rule factor times the number of points,
    ''' rounded up. For example, three red points at 1.5 give CEILING(4.5) = 5, three yellow points
    ''' at 0.5 give 2, and twelve green points at 0.1 give 2.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim ScoreCard As ScoreCardItem = Nothing

        Dim SQL As String = String.Empty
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
        SQL &= "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL &= "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL &= "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL &= "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL &= "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL &= "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' Set to 1 when any image exists for the vehicle on this inspection's header, otherwise 0.
        ' The image is matched by VehicleID, so an image stored for the same vehicle under another
        ' inspection also counts.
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
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL &= "                              @IsRedRecRequired AS IsRedRecRequired,"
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
        ' The LEFT OUTER JOIN keeps points that have no images, and COUNT of the image ID gives
        ' them 0 rather than dropping them. This keeps their red, yellow or green totals right.
        SQL &= "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                              WHERE MPIID = @MPIID"
        SQL &= "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "                       ) t"
        SQL = String.Format(SQL, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' An aggregate with no GROUP BY returns one row even when the inspection has no detail
        ' points. The score card is therefore normally built, and Nothing comes back only if the
        ' query returns some other row count.
        If (dt.Rows.Count = 1) Then
            ScoreCard = New ScoreCardItem()

            Dim dr = dt.Rows(0)

            ' The rule flags and Technician are read without CheckDbNull because the batch already
            ' wraps each of them in ISNULL with a default.
            ScoreCard.isPassedRuleCheckRequired = dr("IsPassedRuleCheckRequired")
            ' With no detail points every SUM is NULL, and so is each CEILING product. CheckDbNull
            ' turns these into 0, so an empty inspection reads as zero points needing zero
            ' pictures.
            ScoreCard.totalRed = Utilities.CheckDbNull(dr("TotalRed"), 0)
            ScoreCard.totalRedWithRecs = Utilities.CheckDbNull(dr("TotalRedWithRecs"), 0)
            ScoreCard.totalRedWithNotes = Utilities.CheckDbNull(dr("TotalRedWithNote"), 0)
            ScoreCard.totalRedPictures = Utilities.CheckDbNull(dr("TotalRedPictures"), 0)
            ScoreCard.totalYellow = Utilities.CheckDbNull(dr("TotalYellow"), 0)
            ScoreCard.totalYellowWithRecs = Utilities.CheckDbNull(dr("TotalYellowWithRecs"), 0)
            ScoreCard.totalYellowWithNotes = Utilities.CheckDbNull(dr("TotalYellowWithNote"), 0)
            ScoreCard.totalYellowPictures = Utilities.CheckDbNull(dr("TotalYellowPictures"), 0)
            ScoreCard.totalGreen = Utilities.CheckDbNull(dr("TotalGreen"), 0)
            ScoreCard.totalGreenPictures = Utilities.CheckDbNull(dr("TotalGreenPictures"), 0)
            ScoreCard.ruleRedNote = dr("IsRedNoteRequired")
            ScoreCard.ruleRedRec = dr("IsRedRecRequired")
            ScoreCard.ruleYellowNote = dr("IsYellowNoteRequired")
            ScoreCard.ruleYellowRec = dr("IsYellowRecRequired")
            ScoreCard.ruleRedPicturesRequired = Utilities.CheckDbNull(dr("RedPicturesRequired"), 0)
            ScoreCard.ruleYellowPicturesRequired = Utilities.CheckDbNull(dr("YellowPicturesRequired"), 0)
            ScoreCard.ruleGreenPicturesRequired = Utilities.CheckDbNull(dr("GreenPicturesRequired"), 0)
            ScoreCard.isVehicleImageRequired = dr("IsVehicleImageRequired")
            ScoreCard.isVehicleImage = dr("IsVehicleImage")
            ScoreCard.Technician = dr("Technician")
        End If

        Return ScoreCard
    End Function

    ''' <summary>
    ''' Overwrites the point's decision, recommendation and note in one statement. Decision is
    ''' stored as the integer value of the enum, which is the code the score card groups on (1, 2 or
    ''' 3).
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
    ''' Does nothing for this database.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        'N/A
    End Sub

    ''' <summary>
    ''' Does nothing for this database and always returns Nothing, so callers must allow for a
    ''' missing recommendation.
    ''' </summary>
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        'N/A
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds token and value pairs for a report. It counts rows with this order number in the
    ''' current and history tables, for both orders and estimates, and picks the table set that
    ''' holds the order. It also reads the disclaimer text from the System table, with the text
    ''' columns joined by single spaces and cut to 3000 characters. A null WorkOrder, or a count
    ''' query that returns no row, gives no table tokens.
    ''' </summary>
    Public Overrides Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
        Dim ReportProParams As New List(Of KeyValuePair(Of String, String))

        If (WorkOrder IsNot Nothing) Then
            ' SQL Server 2005 doesn't know CONCAT_WS. It's 2012 only. Must concatenate the hard way.
            Dim SQL As String = String.Empty
            SQL &= "            SELECT (SELECT COUNT(RO_NO) FROM RO WHERE RO_NO = '{0}') AS ROCount, "
            SQL &= "                     (SELECT Count(RO_NO) FROM hRO WHERE RO_NO = '{0}') AS hROCount, "
            SQL &= "                     (SELECT COUNT(RO_NO) FROM eRO WHERE RO_NO = '{0}') AS eROCount, "
            SQL &= "                     (SELECT COUNT(RO_NO) FROM ehRO WHERE RO_NO = '{0}') AS ehROCount, "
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

            Dim drROCountCheck = _DatabaseConnection.FillDataRow(SQL)

            If (drROCountCheck IsNot Nothing) Then
                If (WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate) Then
                    ' The aliases are eROCount and ehROCount. DataRow lookup finds them by these
                    ' differently cased names because column names fall back to case-insensitive
                    ' matching.
                    Dim EROCount As Integer = drROCountCheck("EROCount")
                    Dim EHROCount As Integer = drROCountCheck("EHROCount")

                    ' A tie goes to the current tables. When both counts are 0 the order uses ERO,
                    ' ELabor and EParts. Only ehROCount 1 with eROCount 0 switches the order to
                    ' the EH tables.
                    If (EROCount >= EHROCount) Then
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "ERO"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "ELabor"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EParts"))
                    Else
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "EHRO"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "EHLabor"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EHParts"))
                    End If

                    ' Estimates use the estimate disclaimer unless it is blank after trimming. In
                    ' that case they use the order disclaimer, so an estimate always gets some
                    ' disclaimer text when either one is set.
                    ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", If(Trim(drROCountCheck("EstDisclaimer")) = String.Empty, drROCountCheck("RODisclaimer"), drROCountCheck("EstDisclaimer"))))
                Else
                    Dim ROCount As Integer = drROCountCheck("ROCount")
                    Dim HROCount As Integer = drROCountCheck("HROCount")

                    ' Same choice for repair orders. For example, ROCount 0 and HROCount 1 picks
                    ' HRO, HLabor and HParts.
                    If (ROCount >= HROCount) Then
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "RO"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "Labor"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "Parts"))
                    Else
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "HRO"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "HLabor"))
                        ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "HParts"))
                    End If

                    ReportProParams.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", drROCountCheck("RODisclaimer")))
                End If
            End If
        End If

        ' Checked apart from the count query, so the customer token is still added when that query
        ' returned no row. It is skipped when CustomerID is not numeric.
        If (WorkOrder IsNot Nothing AndAlso WorkOrder.Customer IsNot Nothing AndAlso IsNumeric(WorkOrder.Customer.CustomerID)) Then
            ReportProParams.Add(New KeyValuePair(Of String, String)("@@CustomerID@@", WorkOrder.Customer.CustomerID))
        End If

        Return ReportProParams
    End Function

    ''' <summary>
    ''' Returns a new feature set object on every call, so no state is shared between callers.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetROWriterSQL()
    End Function

    ''' <summary>
    ''' Finds the address, TCP port and instance name that a mobile client needs to reach this
    ''' database. It asks the server directly first. If that fails or returns nothing, it falls back
    ''' to the local registry and this machine's IP address and sets IsConfigOnDatabaseHostRequired.
    ''' Any failure leaves the related field unset rather than throwing.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim MobileConfig As New MobileConfigItem()
        MobileConfig.IsConnectRequired = False

        ' Link-local 169.254 addresses are excluded, and so are connections with no network
        ' address, such as shared-memory ones. A local-only connection therefore yields no row and
        ' triggers the fallback.
        Dim SQL As String = "select distinct local_net_address, local_tcp_port, @@servicename AS InstanceName from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim dr As DataRow = Nothing

        ' Errors from the server query are ignored on purpose, so any failure leads to the
        ' registry fallback.
        Try
            dr = _DatabaseConnection.FillDataRow(SQL)
        Catch ex As Exception
        End Try

        If (dr IsNot Nothing) Then
            MobileConfig.IPAddress = dr("local_net_address")
            MobileConfig.Port = dr("local_tcp_port")
            MobileConfig.Instance = dr("InstanceName")
        Else
            'Lookup the local SQL Instance and Port in the registry.
            MobileConfig.IsConfigOnDatabaseHostRequired = True

            ' Check for the InstanceName Override
            Try
                Dim objSubKey As RegistryKey = OpenRegistryPath(Registry.CurrentUser, False, "Software", "Progressive Automotive Systems", "R.O. Writer")
                Try
                    ' If the key path is missing, objSubKey is Nothing and GetValue throws. The
                    ' inner catch leaves Instance Nothing, and the next lines turn that into an
                    ' empty string.
                    MobileConfig.Instance = objSubKey.GetValue("ServerName")
                Catch ex As Exception
                End Try
                If (objSubKey IsNot Nothing) Then objSubKey.Close()
                If (MobileConfig.Instance Is Nothing) Then MobileConfig.Instance = String.Empty

                ' Keeps only the part after the first backslash. For example, "HOST\INST" gives
                ' "INST". A name with no backslash (index -1), or one that starts with a backslash
                ' (index 0), is kept whole.
                Dim i As Integer = MobileConfig.Instance.IndexOf("\")
                If (i > 0) Then MobileConfig.Instance = MobileConfig.Instance.Substring(i + 1, MobileConfig.Instance.Length - i - 1)

                ' With no instance name found, the default SQLEXPRESS instance is assumed for the
                ' port lookup that follows.
                If (MobileConfig.Instance = String.Empty) Then
                    MobileConfig.Instance = "SQLEXPRESS"
                End If

                ' If any key along this chain is missing, objSubKey is Nothing and the
                ' next call throws. The catch then leaves Port unset.
                objSubKey = OpenRegistryPath(Registry.LocalMachine, False, "Software", "Microsoft", "Microsoft SQL Server", MobileConfig.Instance, "MSSQLServer", "SuperSocketNetLib", "Tcp")
                MobileConfig.Port = objSubKey.GetValue("TcpPort")
                objSubKey.Close()
            Catch ex As Exception
            End Try

            Try
                ' Uses this computer's own address, which matches only when the database runs on
                ' the same machine.
                MobileConfig.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
            Catch ex As Exception
            End Try
        End If

        Return MobileConfig
    End Function

    ''' <summary>
    ''' Lets the user pick a server and database in a dialog. Cancelling returns an empty string.
    ''' Otherwise it creates an ODBC data source with a fixed name, using the chosen server and
    ''' database with the stored user name and password, and returns that name.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim DatabaseConnectionODBC As String = String.Empty

        Dim SSCDialog As New SQLServerConnectionDialog(GetDatabaseConnectionSettings(), String.Empty, "ROWriter")

        SSCDialog.ShowDialog()

        If (Not SSCDialog.IsCancelled) Then
            DatabaseConnectionODBC = "BOT_ROWSQL"

            OdbcHelper.CreateSQLServerODBC(DatabaseConnectionODBC, SSCDialog.ServerName, SSCDialog.Database, GetDatabaseConnectionSettings().UserName, GetDatabaseConnectionSettings().Password)
        End If

        Return DatabaseConnectionODBC
    End Function

    ''' <summary>
    ''' Adds a toolbar button entry under the current user's registry, then saves the shop's phone
    ''' and address through UpdateShop. The registry step is skipped when the key cannot be opened,
    ''' but the shop update still runs.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
        Dim RegKey As RegistryKey = Nothing

        Try
            ' The key is opened writable so SetValue can work. If any key in the path is
            ' missing, RegKey stays Nothing and the toolbar step is skipped, but the shop record
            ' is still updated.
            RegKey = OpenRegistryPath(Registry.CurrentUser, True, "Software", "Progressive Automotive Systems", "R.O. Writer", "Toolbar")
        Catch ex As Exception
        End Try

        If (RegKey IsNot Nothing) Then
            ' The suffix 1 marks the first button slot. Each value is written as a string,
            ' including ShowButton1, and ProgToRun1 points at the launcher in the application
            ' folder.
            RegKey.SetValue("AppWindowTitle1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ButtonCaption1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ButtonTooltip1", "Pro Pack", RegistryValueKind.String)
            RegKey.SetValue("ImageFile1", "", RegistryValueKind.String)
            RegKey.SetValue("ProgToRun1", AppPath() + "bot_launcher.exe", RegistryValueKind.String)
            RegKey.SetValue("ShowButton1", "1", RegistryValueKind.String)
            RegKey.Close()
        End If

        UpdateShop(InstallationInfo.Shop)
    End Sub

    ''' <summary>
    ''' Opens a registry path one level at a time and returns the last key, or Nothing if any level
    ''' is missing. Each intermediate key is closed as soon as its child is open, and Finally closes
    ''' it even when OpenSubKey throws. Root is never closed. Only the last level is opened for
    ''' writing when Writable is set. With no names, Root itself is returned. The caller owns the
    ''' key it gets back and must close it.
    ''' </summary>
    Private Shared Function OpenRegistryPath(Root As RegistryKey, Writable As Boolean, ParamArray Names As String()) As RegistryKey
        Dim Key As RegistryKey = Root
        For i As Integer = 0 To Names.Length - 1
            Dim NextKey As RegistryKey = Nothing
            Try
                NextKey = Key.OpenSubKey(Names(i), Writable AndAlso i = Names.Length - 1)
            Finally
                If (Key IsNot Root) Then Key.Close()
            End Try
            If (NextKey Is Nothing) Then Return Nothing
            Key = NextKey
        Next
        Return Key
    End Function

    ''' <summary>
    ''' Stores the shop's name, address and phone only when the phone has exactly 10 digits. For
    ''' example, "(555) 123-4567" gives digits "5551234567", area code "555" and phone "123-4567". A
    ''' number with 7 or 11 digits writes nothing.
    ''' </summary>
    Private Sub UpdateShop(Shop As ShopItem)
        Dim PhoneDigits As String = RemoveNonNumeric(Shop.Phone)

        If (PhoneDigits.Length() = 10) Then
            Dim AC As String = PhoneDigits.Substring(0, 3)
            Dim Phone As String = PhoneDigits.Substring(3, 3) + "-" + PhoneDigits.Substring(6, 4)

            Dim SQL As String = String.Empty
            Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM StoreInfo")

            ' An empty StoreInfo table gets one new row. Otherwise the UPDATE has no WHERE clause
            ' and sets every existing row to the same values.
            If (dt.Rows.Count() = 0) Then
                SQL = " INSERT INTO StoreInfo (AC1, Phone, StoreName, Street, City, State, Zip) "
                SQL &= " SELECT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}' "
            Else

                SQL = " UPDATE StoreInfo  "
                SQL &= " SET AC1 =  '{0}', Phone =  '{1}', StoreName = '{2}', Street = '{3}', City = '{4}', State = '{5}', Zip = '{6}'"
            End If

            SQL = String.Format(SQL, Parameter(AC), Parameter(Phone), Parameter(Shop.Name), Parameter(Shop.Address), Parameter(Shop.City), Parameter(Shop.State), Parameter(Shop.Zip))

            _DatabaseConnection.Execute(SQL)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for this database.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeWeekly()
        'N/A
    End Sub

    ''' <summary>
    ''' Returns print requests for one computer that are newer than LastDate, newest first. The
    ''' match is case-insensitive because both sides are upper-cased. LastDate is formatted to whole
    ''' seconds, so a LastDate of 10:00:00.700 compares as 10:00:00, and a row stamped 10:00:00.500
    ''' is returned again.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim CloudPrint As New List(Of CloudPrintItem)

        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper()))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each dr As DataRow In dt.Rows
            Dim LSPPrint As New CloudPrintItem()

            LSPPrint.PrintType = dr("PrintType")
            LSPPrint.VehicleID = dr("VehicleID")
            LSPPrint.CurrentMiles = dr("CurrentMiles")
            LSPPrint.SelectedInterval = dr("SelectedInterval")
            LSPPrint.ComputerName = dr("ComputerName")
            LSPPrint.DateTimeStamp = dr("DateTimeStamp")
            ' StickerData is the only column allowed to be NULL here. A NULL in any of the other
            ' columns makes its assignment throw.
            LSPPrint.StickerData = CheckDbNull(dr("StickerData"), String.Empty)
            CloudPrint.Add(LSPPrint)
        Next

        Return CloudPrint
    End Function

    ''' <summary>
    ''' Loads all review summaries and all details once, then attaches each detail to the summary
    ''' with the same SourceID by scanning the whole detail table for each summary. A summary with
    ''' no matching details is still returned, with no detail entries added to it. Details whose
    ''' SourceID has no summary are dropped.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim Reviews As New List(Of ReviewItem)()

        Dim dtSummary As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim dtDetail As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")

        For Each dr As DataRow In dtSummary.Rows
            Dim Review As New ReviewItem()
            Review.Source = dr("SourceID")
            Review.AverageRating = dr("AverageRating")
            Review.TotalRatings = dr("TotalRatings")

            For Each drReviewDetail As DataRow In dtDetail.Rows
                ' Review.Source is converted with CInt so the comparison is numeric against the
                ' SourceID column value.
                If (drReviewDetail("SourceID") = CInt(Review.Source)) Then
                    Dim ReviewDetail As New ReviewItem.ReviewDetailItem(Review.Source)
                    ReviewDetail.Person = drReviewDetail("Person")
                    ReviewDetail.RatingValue = drReviewDetail("RatingValue")
                    ReviewDetail.ReviewText = drReviewDetail("ReviewText")
                    ReviewDetail.ReviewDate = drReviewDetail("ReviewDate")
                    Review.ReviewDetails.Add(ReviewDetail)
                End If
            Next

            Reviews.Add(Review)
        Next

        Return Reviews
    End Function
End Class
