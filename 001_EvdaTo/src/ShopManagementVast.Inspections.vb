' Implements the kiosk, multi-point inspection and mobile-configuration operations of
' ShopManagement against a SQL database reached through _DatabaseConnection, building each
' statement as a string with values formatted in. The kiosk methods read and edit the popular-job
' list and the upsell table. The inspection methods read header, detail and image rows keyed by
' MPIID, roll the details up into a score card, write decisions and totals back, and prepend a
' note to the linked estimate. GetInspectionHeader loads its related items through the shared
' GetWorkOrder, GetCustomer, GetVehicle and GetEmployee methods, while GetInspectionHeaders fills
' lighter items straight from one joined query. The upload methods hand back raw DataTables
' instead of items.
Partial Public Class ShopManagementVast
    Inherits ShopManagement

#Region "Kiosk"

    ''' <summary>
    ''' The inner join keeps only kiosk entries whose CannedJobID matches a CATPACKHD pack that is
    ''' not flagged deleted. The left join to CLASS keeps jobs whose PACK_CLASS has no match,
    ''' leaving CategoryID and Category null for them. The aliased columns are what
    ''' ParseCannedJobsDataTable receives, and rows arrive sorted by PACK_DESC, then PACK_NOTES.
    ''' </summary>
    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= "                   	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        SQL &= "                   			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
        SQL &= "                   	FROM	BOT_Kiosk_Joblist INNER JOIN"
        SQL &= "          					CATPACKHD ON BOT_Kiosk_Joblist.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        SQL &= "                   			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
        SQL &= "                   	WHERE CATPACKHD.DELETED = 0 "
        SQL &= "          			ORDER BY PACK_DESC, PACK_NOTES"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Removes every kiosk row carrying this CannedJobID, so if the same job was inserted
        ' twice, both rows go at once. The pack itself in CATPACKHD is left untouched.
        Dim SQL As String = String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{0}'", Utilities.Parameter(CannedJob.CannedJobID))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        ' ID is formatted in unquoted as a number, unlike the text columns in the insert below.
        Dim SQL As String = String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim Upsells As New List(Of UpsellItem)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")

        ' Each row is passed positionally to the UpsellItem constructor as ID, Title, Description,
        ' Key, with no DBNull handling. With no rows the list comes back empty.
        For Each Row As DataRow In Table.Rows
            Dim Upsell As New UpsellItem(Row("ID"), Row("Title"), Row("Description"), Row("Key"))
            Upsells.Add(Upsell)
        Next

        Return Upsells
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' No existence check is made before inserting, so calling this twice for one job adds a
        ' second row unless the table itself prevents it.
        Dim SQL As String = String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{0}')", Utilities.Parameter(CannedJob.CannedJobID))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        ' ID is not supplied and is not read back, so the passed UpsellItem keeps whatever ID it
        ' had. A fresh upsell must be reread through GetWelcomeStationUpsells before
        ' DeleteWelcomeStationUpsell can target it by ID.
        SQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL &= " VALUES ('{0}', '{1}', '{2}')"

        ' Each of the three values goes through Utilities.Parameter before landing between the
        ' single quotes around {0}, {1} and {2}.
        SQL = String.Format(SQL, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))

        _DatabaseConnection.Execute(SQL)
    End Sub

#End Region

    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Details As New List(Of InspectionPointItem)
        ' Points come back in SequenceNo order, and an MPIID with no detail rows yields an empty
        ' list.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Table.Rows
            Dim Detail As New InspectionPointItem

            ' Every column except MPIPointID is assigned straight from the row, so these columns
            ' are expected to hold values. A null in any of them would fail the assignment.
            Detail.MPIDetailID = Row("MPIDetailID")
            Detail.Category = Row("Category")
            Detail.GroupName = Row("GroupName")
            Detail.MonthInterval = Row("MonthInterval")
            Detail.MileInterval = Row("MileInterval")
            Detail.Description = Row("Description")

            Detail.RecommendText = Row("RecommendText")
            Detail.Note = Row("Note")
            ' Decision is the same integer that UpdateInspectionDetail writes back through CInt.
            ' The score card counts it as 1 green, 2 yellow, 3 red.
            Detail.Decision = Row("Decision")
            Detail.Sequence = Row("SequenceNo")
            ' A null MPIPointID becomes -1, so -1 is the value callers see for a detail not linked
            ' to a point.
            Detail.MPIPointID = Utilities.CheckDbNull(Row("MPIPointID"), -1)

            Details.Add(Detail)
        Next

        Return Details
    End Function


    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Header As New InspectionItem
        ' When the query does not return exactly one row, the new InspectionItem is returned with
        ' none of its fields set here, never Nothing.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)

        If Table.Rows.Count = 1 Then
            Dim Row As DataRow = Table.Rows(0)

            Header.MPIID = MPIID
            ' The work order and technician are optional and are looked up only when their id
            ' columns are not null. Customer and vehicle are always looked up, each through a
            ' separate call to the shared getters.
            If Not IsDBNull(Row("RepairOrderID")) Then
                Header.WorkOrder = GetWorkOrder(New WorkOrderItem(Row("RepairOrderID")))
            End If
            Header.Customer = GetCustomer(New CustomerItem(Row("CustID")))
            Header.Vehicle = GetVehicle(New VehicleItem(Row("VehicleID")))
            If Not IsDBNull(Row("TechnicianID")) Then
                Header.Technician = GetEmployee(New EmployeeItem(Row("TechnicianID")))
            End If
            ' MPIHeaderID is filled from the MPITypeID column, not from MPIID.
            Header.MPIHeaderID = Row("MPITypeID")
            Header.Odometer = Row("Odometer")
            Header.DateTimeStamp = Row("DateTimeStamp")
            ' A missing OrderTotalBeforeInspection reads as 0. Missing title, status and
            ' OrderRevisionID read as empty strings.
            Header.OrderTotalBeforeInspection = Utilities.CheckDbNull(Row("OrderTotalBeforeInspection"), 0)
            Header.Title = Utilities.CheckDbNull(Row("ReportTitle"), String.Empty)
            Header.Status = Utilities.CheckDbNull(Row("InspectionStatus"), String.Empty)
            Header.StartDateTime = Utilities.CheckDbNull(Row("StartDateTime"), Nothing)
            Header.EndDateTime = Utilities.CheckDbNull(Row("EndDateTime"), Nothing)
            Header.OrderRevisionID = Utilities.CheckDbNull(Row("OrderRevisionID"), String.Empty)
        End If

        Return Header
    End Function


    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Headers As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        ' There is no WHERE clause, so every header is listed. The inner joins drop any header
        ' whose CustID or VehicleID has no matching CUSTOMER or CAR row. Style 101 turns
        ' DateTimeStamp into mm/dd/yyyy text, so the time of day is gone before it reaches
        ' DateTimeStamp below.
        SQL &= " SELECT      BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "             BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL &= "             ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        ' The ISNULL wrappers turn nulls into empty strings, which is what lets the loop assign
        ' these columns directly without DBNull checks. Company is always an empty literal.
        SQL &= "             ISNULL(CONVERT(nvarchar(4), CAR.CAR_YEAR), '') AS VehicleYear, ISNULL(CAR.MAKE, '') AS VehicleMake,"
        SQL &= "                     ISNULL(CAR.MODEL, '') AS VehicleModel, CAR.CAR_NUMBER AS VehicleID, CUSTOMER.CUSTOMER_NUMBER AS CustID,"
        SQL &= "                     ISNULL(CUSTOMER.FIRST_NAME, '') AS FirstName, ISNULL(CUSTOMER.LAST_NAME, '') AS LastName,  ''  AS Company"
        SQL &= " FROM        BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "             CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUSTOMER_NUMBER INNER JOIN"
        SQL &= "             CAR ON BOT_Mobile_MPI_Header.VehicleID = CAR.CAR_NUMBER"

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Table.Rows
            Dim Header As New InspectionItem

            Header.MPIID = Row("MPIID")
            Header.Title = Row("ReportTitle")
            Header.DateTimeStamp = Row("InspectionDate")
            Header.Status = Row("InspectionStatus")
            ' GreenTotal, YellowTotal and RedTotal are not wrapped in ISNULL, so these assignments
            ' rely on the stored totals being non-null. NoneTotal is selected but not copied into
            ' the item.
            Header.GreenTotal = Row("GreenTotal")
            Header.YellowTotal = Row("YellowTotal")
            Header.RedTotal = Row("RedTotal")

            ' The technician here carries only the name text stored on the header.
            ' GetInspectionHeader, by contrast, loads the full employee through TechnicianID.
            Header.Technician = New EmployeeItem
            Header.Technician.Name = Row("Technician")

            Header.Customer = New CustomerItem
            Header.Customer.CustomerID = Row("CustID")
            Header.Customer.FirstName = Row("FirstName")
            Header.Customer.LastName = Row("LastName")
            Header.Customer.Company = Row("Company")

            Header.Vehicle = New VehicleItem
            Header.Vehicle.VehicleID = Row("VehicleID")
            Header.Vehicle.Year = Row("VehicleYear")
            Header.Vehicle.Make = Row("VehicleMake")
            Header.Vehicle.Model = Row("VehicleModel")

            ' Only the work order id is set; the order itself is not loaded, so callers needing
            ' its contents must fetch it separately.
            If Not IsDBNull(Row("RepairOrderID")) Then
                Header.WorkOrder = New WorkOrderItem(Row("RepairOrderID"))
            End If

            Headers.Add(Header)
        Next

        Return Headers
    End Function


    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim ImageFiles As New List(Of ImageItem)
        Dim SQL As String = String.Empty
        ' Images hang off detail rows, so the join through BOT_Mobile_MPI_Detail is what filters
        ' them to one inspection. Details without images contribute nothing.
        SQL &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to text of up to 40 characters, and a null becomes an empty
        ' string, so the ImageItem always receives a string.
        SQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SQL &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= " WHERE MPIID = {0}"

        SQL = String.Format(SQL, MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Table.Rows
            ' Every image is tagged ImageType.MPIDetail. Vehicle images from other tables are not
            ' included in this list.
            ImageFiles.Add(New ImageItem(Row("MPIImageID"), Row("MPIDetailID"), Row("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return ImageFiles
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        ' A null SequenceNo comes back as 0. No ORDER BY is given, so row order is whatever the
        ' server returns.
        SQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, " &
        "        Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, " &
        "        RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo  " &
        " FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "

        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        ' MPIID is formatted in once and then used through the @MPIID variable in the WHERE
        ' clause.
        SQL &= " DECLARE @MPIID int "
        SQL &= " SET @MPIID = {0} "
        SQL &= "          SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, "
        SQL &= "          		Hdr.CustID, Hdr.VehicleID, "
        SQL &= "          		CUSTOMER.FIRST_NAME AS CustomerFirstName, CUSTOMER.LAST_NAME AS CustomerLastName, "
        SQL &= "          		'' AS CustomerCompany, "
        SQL &= "          		ISNULL(CAR.CAR_YEAR, '') AS VehicleYear, IsNull(CAR.Make,'') AS VehicleMake, IsNull(CAR.Model,'') AS VehicleModel, "
        SQL &= "          		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, "
        ' {1} is filled with the shop phone from GetShop(), so every returned row carries the same
        ' ShopPhone constant. CustomerCompany is always an empty literal.
        SQL &= "          		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, '{1}' AS ShopPhone, "
        SQL &= "          		ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(CAR.VIN_NUMBER, '') AS VIN, ISNULL(CAR.LIC_NUMBER, '') AS License "
        SQL &= "          FROM        BOT_Mobile_MPI_Header Hdr INNER JOIN"
        SQL &= "             CUSTOMER ON Hdr.CustID = CUSTOMER.CUSTOMER_NUMBER INNER JOIN"
        SQL &= "             CAR ON Hdr.VehicleID = CAR.CAR_NUMBER"
        SQL &= "          WHERE        (Hdr.MPIID = @MPIID) "

        ' GetShop() is called on each invocation, so building the upload header costs one extra
        ' lookup besides this query.
        SQL = String.Format(SQL, MPIID, Utilities.Parameter(GetShop().Phone))
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty
        ' The estimate is found through the inspection's RepairOrderId. If the inspection has
        ' none, or no ESTMTEHDR row matches, @RepairOrderID stays null and the UPDATE changes no
        ' rows. The method returns True either way.
        SQL &= " 	DECLARE @RepairOrderID int"
        SQL &= " 	DECLARE @MPIID int"
        SQL &= " 	DECLARE @NoteText nvarchar(255)"
        SQL &= " 	SET @MPIID = {0}"
        ' @NoteText is declared nvarchar(255), so any URL text beyond 255 characters is cut off
        ' when assigned.
        SQL &= " 	SET @NoteText = '{1}'"
        SQL &= " 	SET @RepairOrderID = (SELECT TOP 1 ESTIMATE_NUMBER "
        SQL &= " 								FROM ESTMTEHDR INNER JOIN"
        SQL &= " 										BOT_Mobile_MPI_Header ON ESTMTEHDR.ESTIMATE_NUMBER = BOT_Mobile_MPI_Header.RepairOrderId"
        SQL &= " 									WHERE BOT_Mobile_MPI_Header.MPIID = @MPIID)"
        SQL &= " 	UPDATE ESTMTEHDR"
        ' A null or empty COMMENTS is replaced outright by the note. Otherwise the note goes in
        ' front, followed by CR LF and the old text. For example, COMMENTS 'Old' with URL 'X'
        ' becomes 'X', a line break, then 'Old'.
        SQL &= " 		SET COMMENTS = CASE WHEN COALESCE(COMMENTS, '') LIKE '' THEN @NoteText "
        SQL &= " 						ELSE @NoteText + CHAR(13) + CHAR(10) + CAST(COMMENTS AS nvarchar(MAX)) END"
        SQL &= " 	WHERE ESTMTEHDR.ESTIMATE_NUMBER = @RepairOrderID"

        SQL = String.Format(SQL, MPIID, Utilities.Parameter(URL))

        _DatabaseConnection.Execute(SQL)

        Return True
    End Function

    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        ' Status and all four color totals are written exactly as the caller supplies them. The
        ' totals are not recomputed here from the detail rows.
        Dim SQL As String = String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal)

        _DatabaseConnection.Execute(SQL)
    End Sub
    ''' <summary>
    ''' Returns Nothing only when the query does not yield exactly one row. An aggregate without
    ''' GROUP BY returns one row even when the inspection has no details, so in practice a score
    ''' card is built.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim scoreCard As ScoreCardItem = Nothing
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
        ' Each rule setting is read from SharedSettings by key, and the literal after ISNULL is
        ' the value used when the key is absent. For example, a missing RedPictures setting gives
        ' 1.5.
        SQL &= "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL &= "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL &= "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL &= "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL &= "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL &= "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' The flag is 1 when any image exists for the header's vehicle. The image is matched by
        ' VehicleID, not by this inspection, so a picture taken for an earlier inspection of the
        ' same vehicle also counts.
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
        ' Decision 3 is counted as red, 2 as yellow and 1 as green. Details with any other
        ' decision are not counted in any of these totals.
        SQL &= "                              SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' LEN ignores trailing spaces, so a recommendation or note made only of spaces counts as
        ' missing. A null gives a null LEN, which also fails the > 0 test.
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL &= "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL &= "                              @IsRedRecRequired AS IsRedRecRequired,"
        ' The required picture count is the rate times the point count, rounded up. For example, 3
        ' red points at the default rate of 1.5 gives 4.5, which becomes 5. Likewise, 7 green
        ' points at 0.1 gives 0.7, which becomes 1.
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
        SQL &= "                              @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL &= "                              @Technician AS Technician"
        SQL &= "                       FROM ("
        ' The inner query first counts images per detail. The left join makes a detail with no
        ' images count 0 instead of disappearing, and the outer SUMs then add those counts per
        ' color.
        SQL &= "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                              WHERE MPIID = @MPIID"
        SQL &= "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "                       ) t"
        SQL = String.Format(SQL, MPIID)
        Dim table As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If (table.Rows.Count = 1) Then
            scoreCard = New ScoreCardItem()
            Dim row As DataRow = table.Rows(0)
            scoreCard.isPassedRuleCheckRequired = row("IsPassedRuleCheckRequired")
            ' With no detail rows, SUM and CEILING both return null. CheckDbNull turns those into
            ' 0, giving an all-zero card that still carries the rule flags.
            scoreCard.totalRed = Utilities.CheckDbNull(row("TotalRed"), 0)
            scoreCard.totalRedWithRecs = Utilities.CheckDbNull(row("TotalRedWithRecs"), 0)
            scoreCard.totalRedWithNotes = Utilities.CheckDbNull(row("TotalRedWithNote"), 0)
            scoreCard.totalRedPictures = Utilities.CheckDbNull(row("TotalRedPictures"), 0)
            scoreCard.totalYellow = Utilities.CheckDbNull(row("TotalYellow"), 0)
            scoreCard.totalYellowWithRecs = Utilities.CheckDbNull(row("TotalYellowWithRecs"), 0)
            scoreCard.totalYellowWithNotes = Utilities.CheckDbNull(row("TotalYellowWithNote"), 0)
            scoreCard.totalYellowPictures = Utilities.CheckDbNull(row("TotalYellowPictures"), 0)
            scoreCard.totalGreen = Utilities.CheckDbNull(row("TotalGreen"), 0)
            scoreCard.totalGreenPictures = Utilities.CheckDbNull(row("TotalGreenPictures"), 0)
            ' The rule flags and vehicle-image flags are read without CheckDbNull because the
            ' ISNULL defaults in the query always give them a value.
            scoreCard.ruleRedNote = row("IsRedNoteRequired")
            scoreCard.ruleRedRec = row("IsRedRecRequired")
            scoreCard.ruleYellowNote = row("IsYellowNoteRequired")
            scoreCard.ruleYellowRec = row("IsYellowRecRequired")
            scoreCard.ruleRedPicturesRequired = Utilities.CheckDbNull(row("RedPicturesRequired"), 0)
            scoreCard.ruleYellowPicturesRequired = Utilities.CheckDbNull(row("YellowPicturesRequired"), 0)
            scoreCard.ruleGreenPicturesRequired = Utilities.CheckDbNull(row("GreenPicturesRequired"), 0)
            scoreCard.isVehicleImageRequired = row("IsVehicleImageRequired")
            scoreCard.isVehicleImage = row("IsVehicleImage")
            scoreCard.Technician = row("Technician")
        End If
        Return scoreCard
    End Function
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"
        ' Decision is written as its integer value through CInt, matching the 1, 2 and 3 that
        ' GetInspectionScoreCard counts. RecommendText and Note go through Utilities.Parameter
        ' before being placed between quotes.
        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
    End Sub
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetVast()
    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        ' IsConnectRequired is always False. IPAddress and Port are filled only when the server
        ' reports a connection address.
        Dim configInfo As New MobileConfigItem
        configInfo.IsConnectRequired = False

        ' sys.dm_exec_connections lists the server-side address and port of open connections. Null
        ' addresses and those beginning 169.254. are excluded, and DISTINCT collapses repeats from
        ' many connections to the same endpoint.
        Dim SQL As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        Dim Row As DataRow = _DatabaseConnection.FillDataRow(SQL)
        ' When no row qualifies, configInfo is returned with IPAddress and Port left unset.
        If Not Row Is Nothing Then
            configInfo.IPAddress = Row("local_net_address")
            configInfo.Port = Row("local_tcp_port")
        End If
        Return configInfo
    End Function

End Class
