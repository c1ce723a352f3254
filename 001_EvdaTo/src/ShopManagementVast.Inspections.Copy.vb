' Implements the shop-management operations for one database layout by building SQL text, running
' it through the inherited _DatabaseConnection, and mapping the returned DataTable rows into the
' program's item objects. The kiosk lists, popular canned jobs and upsells, are read, inserted and
' deleted with single statements. Inspection data spans a header table, a per-point detail table
' and an image table keyed by detail ID; the score card aggregates details and images against
' thresholds read from SharedSettings. Values are embedded directly in the query text, and string
' values first pass through Utilities.Parameter and then go inside single quotes.
' GetInspectionHeader fills its result by calling other lookups on the same class for the work
' order, customer, vehicle and technician.
Partial Public Class ShopManagementVast
    Inherits ShopManagement

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)

        Dim Query As String = String.Empty

        ' The inner join keeps only kiosk entries whose CannedJobID matches a pack name in
        ' CATPACKHD, and the WHERE clause drops deleted packs. The left join to CLASS keeps packs
        ' that have no matching class, so CategoryID and Category can come back NULL for them.
        ' Column aliases rename the pack columns to the names that ParseCannedJobsDataTable reads.
        Query &= "                   	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        Query &= "                   			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
        Query &= "                   	FROM	BOT_Kiosk_Joblist INNER JOIN"
        Query &= "          					CATPACKHD ON BOT_Kiosk_Joblist.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        Query &= "                   			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
        Query &= "                   	WHERE CATPACKHD.DELETED = 0 "
        ' Ordering by description and then notes gives a stable alphabetical list even when two
        ' packs share the same description.
        Query &= "          			ORDER BY PACK_DESC, PACK_NOTES"

        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)

        Return ParseCannedJobsDataTable(Results)

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

        ' Removes every kiosk row with this CannedJobID, so duplicates added by
        ' InsertWelcomeStationPopularJob are all removed together. The ID is quoted because the
        ' column is compared as text.
        _DatabaseConnection.Execute($"DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{Utilities.Parameter(CannedJob.CannedJobID)}'")

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        ' The upsell ID is numeric and is embedded without quotes or Utilities.Parameter.
        _DatabaseConnection.Execute($"DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {Upsell.ID}")
    End Sub


    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)

        Dim List As New List(Of UpsellItem)

        ' Rows are read by column name, so the SELECT * result must contain ID, Title, Description
        ' and Key. Sorting by Title sets the display order of the returned list.
        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")

        For Each Row As DataRow In ReturnData.Rows
            ' The four row values go to the constructor positionally in the order ID, Title,
            ' Description, Key.
            Dim Upsell As New UpsellItem(Row("ID"), Row("Title"), Row("Description"), Row("Key"))
            List.Add(Upsell)
        Next

        Return List

    End Function


    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)

        ' Nothing checks whether the job is already listed, so calling this twice for one
        ' CannedJobID leaves two rows. The kiosk query would then return that pack twice.
        _DatabaseConnection.Execute($"INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{Utilities.Parameter(CannedJob.CannedJobID)}')")

    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)

        Dim Query As String = String.Empty

        ' ID is not part of the column list, so the row is stored without a caller-supplied ID and
        ' Upsell.ID is ignored here.
        Query &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        Query &= " VALUES ('{0}', '{1}', '{2}')"
        ' Placeholders {0}, {1} and {2} map to Title, Description and Key in that order. Each
        ' value is passed through Utilities.Parameter before being placed inside its quotes.
        Query = String.Format(Query, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))

        _DatabaseConnection.Execute(Query)

    End Sub


    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)

        Dim List As New List(Of InspectionPointItem)

        ' Points come back in SequenceNo order, which sets the order of the returned list.
        Dim Query As String = $"SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {MPIID} ORDER BY SequenceNo"
        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each Row As DataRow In ReturnData.Rows
            Dim Point As New InspectionPointItem
            ' These fields are assigned straight from the row with no DBNull check, so a NULL in
            ' any of these columns fails the implicit conversion. Only MPIPointID below is
            ' null-tolerant.
            Point.MPIDetailID = Row("MPIDetailID")
            Point.Category = Row("Category")
            Point.GroupName = Row("GroupName")
            Point.MonthInterval = Row("MonthInterval")
            Point.MileInterval = Row("MileInterval")
            Point.Description = Row("Description")
            Point.RecommendText = Row("RecommendText")
            Point.Note = Row("Note")
            Point.Decision = Row("Decision")
            Point.Sequence = Row("SequenceNo")
            ' A NULL MPIPointID becomes -1, so callers can tell a point with no linked point ID
            ' from a real ID.
            Point.MPIPointID = CInt(Utilities.CheckDbNull(Row("MPIPointID"), -1))
            List.Add(Point)
        Next

        Return List

    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem

        Dim Query As String = $"SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {MPIID}"
        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable(Query)

        ' Any other row count, zero or more than one, returns a blank InspectionItem whose MPIID
        ' is left unset. Callers can detect a missing header from that.
        If ReturnData.Rows.Count = 1 Then
            Dim Row As DataRow = ReturnData.Rows(0)
            Inspection.MPIID = MPIID
            If Not IsDBNull(Row("RepairOrderID")) Then
                ' The work order, customer, vehicle and technician are each loaded through a
                ' separate lookup, so one header costs up to four further queries. The work order
                ' and technician are skipped when their IDs are NULL and stay Nothing.
                Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(Row("RepairOrderID")))
            End If
            Inspection.Customer = GetCustomer(New CustomerItem(Row("CustID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(Row("VehicleID")))
            If Not IsDBNull(Row("TechnicianID")) Then
                Inspection.Technician = GetEmployee(New EmployeeItem(Row("TechnicianID")))
            End If
            ' MPIHeaderID receives the MPITypeID column, not the header's own ID.
            Inspection.MPIHeaderID = Row("MPITypeID")
            Inspection.Odometer = Row("Odometer")
            Inspection.DateTimeStamp = Row("DateTimeStamp")
            Inspection.OrderTotalBeforeInspection = CDec(Utilities.CheckDbNull(Row("OrderTotalBeforeInspection"), 0))
            Inspection.Title = CStr(Utilities.CheckDbNull(Row("ReportTitle"), String.Empty))
            Inspection.Status = CStr(Utilities.CheckDbNull(Row("InspectionStatus"), String.Empty))
            ' CDate(Nothing) gives Date's default value, so an inspection with no start or end
            ' time reports DateTime.MinValue rather than Nothing.
            Inspection.StartDateTime = CDate(Utilities.CheckDbNull(Row("StartDateTime"), Nothing))
            Inspection.EndDateTime = CDate(Utilities.CheckDbNull(Row("EndDateTime"), Nothing))
            Inspection.OrderRevisionID = CStr(Utilities.CheckDbNull(Row("OrderRevisionID"), String.Empty))

        End If

        Return Inspection

    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

        Dim List As New List(Of InspectionItem)

        Dim Query As String = String.Empty

        ' The SQL handles NULL text columns with ISNULL so they arrive as empty strings and can be
        ' assigned without checks. The date is sent as mm/dd/yyyy text (style 101) and converted
        ' back when assigned to DateTimeStamp, so the time of day is lost.
        Query &= " SELECT      BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        Query &= "             BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        Query &= "             ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        ' CAR_YEAR is turned into at most four characters of text so that ISNULL can substitute an
        ' empty string for a missing year.
        Query &= "             ISNULL(CONVERT(nvarchar(4), CAR.CAR_YEAR), '') AS VehicleYear, ISNULL(CAR.MAKE, '') AS VehicleMake,"
        Query &= "                     ISNULL(CAR.MODEL, '') AS VehicleModel, CAR.CAR_NUMBER AS VehicleID, CUSTOMER.CUSTOMER_NUMBER AS CustID,"
        ' Company is always the empty string because this query has no company source.
        Query &= "                     ISNULL(CUSTOMER.FIRST_NAME, '') AS FirstName, ISNULL(CUSTOMER.LAST_NAME, '') AS LastName,  ''  AS Company"
        ' There is no WHERE clause, so every header is returned. The inner joins drop headers
        ' whose customer or car no longer exists.
        Query &= " FROM        BOT_Mobile_MPI_Header INNER JOIN"
        Query &= "             CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUSTOMER_NUMBER INNER JOIN"
        Query &= "             CAR ON BOT_Mobile_MPI_Header.VehicleID = CAR.CAR_NUMBER"

        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each Row As DataRow In ReturnData.Rows
            Dim Inspection As New InspectionItem()
            Inspection.MPIID = Row("MPIID")
            Inspection.Title = Row("ReportTitle")
            Inspection.DateTimeStamp = Row("InspectionDate")
            Inspection.Status = Row("InspectionStatus")
            Inspection.GreenTotal = Row("GreenTotal")
            Inspection.YellowTotal = Row("YellowTotal")
            Inspection.RedTotal = Row("RedTotal")
            ' Technician, customer and vehicle are shallow objects filled from this row only. No
            ' further lookups run, unlike GetInspectionHeader.
            Inspection.Technician = New EmployeeItem()
            Inspection.Technician.Name = Row("Technician")
            Inspection.Customer = New CustomerItem()
            Inspection.Customer.CustomerID = Row("CustID")
            Inspection.Customer.FirstName = Row("FirstName")
            Inspection.Customer.LastName = Row("LastName")
            Inspection.Customer.Company = Row("Company")
            Inspection.Vehicle = New VehicleItem()
            Inspection.Vehicle.VehicleID = Row("VehicleID")
            Inspection.Vehicle.Year = Row("VehicleYear")
            Inspection.Vehicle.Make = Row("VehicleMake")
            Inspection.Vehicle.Model = Row("VehicleModel")
            If Not IsDBNull(Row("RepairOrderID")) Then
                ' Only the ID is set on the work order; its other details are not loaded.
                Inspection.WorkOrder = New WorkOrderItem(Row("RepairOrderID"))
            End If
            List.Add(Inspection)
        Next

        Return List

    End Function

    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)

        Dim List As New List(Of ImageItem)

        Dim Query As String = String.Empty

        Query &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to text of up to 40 characters, and a NULL becomes an empty
        ' string.
        Query &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        Query &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        ' Images are linked to an inspection only through their detail point, so an image whose
        ' MPIDetailID has no detail row is not returned.
        Query &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        Query &= " WHERE MPIID = {0}"
        Query = String.Format(Query, MPIID)

        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable(Query)

        For Each Row As DataRow In ReturnData.Rows
            ' Every image from this query is tagged as an MPIDetail image.
            List.Add(New ImageItem(Row("MPIImageID"), Row("MPIDetailID"), Row("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return List

    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable

        Dim Query As String = String.Empty

        ' The detail rows are returned as a raw DataTable. SequenceNo is coalesced to 0 so the
        ' column never holds NULL.
        Query = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval,         Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent,         RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo   FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "
        Query = String.Format(Query, MPIID)


        Return _DatabaseConnection.FillDataTable(Query)

    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable

        Dim Query As String = String.Empty

        ' The MPIID is placed once into a T-SQL variable, and the query uses that variable in its
        ' WHERE clause.
        Query &= " DECLARE @MPIID int "
        Query &= " SET @MPIID = {0} "
        Query &= "          SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, "
        Query &= "          		Hdr.CustID, Hdr.VehicleID, "
        Query &= "          		CUSTOMER.FIRST_NAME AS CustomerFirstName, CUSTOMER.LAST_NAME AS CustomerLastName, "
        Query &= "          		'' AS CustomerCompany, "
        Query &= "          		ISNULL(CAR.CAR_YEAR, '') AS VehicleYear, IsNull(CAR.Make,'') AS VehicleMake, IsNull(CAR.Model,'') AS VehicleModel, "
        Query &= "          		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, "
        ' The shop's phone number is not stored with the inspection. It comes from GetShop at call
        ' time and is returned as a constant column, so it matches the shop's current phone.
        Query &= "          		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, '{1}' AS ShopPhone, "
        ' VIN and licence fall back to empty strings. Customer first and last names are not
        ' wrapped in ISNULL and can be NULL.
        Query &= "          		ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(CAR.VIN_NUMBER, '') AS VIN, ISNULL(CAR.LIC_NUMBER, '') AS License "
        Query &= "          FROM        BOT_Mobile_MPI_Header Hdr INNER JOIN"
        Query &= "             CUSTOMER ON Hdr.CustID = CUSTOMER.CUSTOMER_NUMBER INNER JOIN"
        Query &= "             CAR ON Hdr.VehicleID = CAR.CAR_NUMBER"
        Query &= "          WHERE        (Hdr.MPIID = @MPIID) "
        ' {0} is the MPIID and {1} is the phone number passed through Utilities.Parameter. A
        ' header whose customer or car is missing yields no rows because of the inner joins.
        Query = String.Format(Query, MPIID, Utilities.Parameter(GetShop.Phone))

        Return _DatabaseConnection.FillDataTable(Query)

    End Function

    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean

        Dim Query As String = String.Empty

        Query &= " 	DECLARE @RepairOrderID int"
        Query &= " 	DECLARE @MPIID int"
        ' The note variable holds 255 characters, so a longer URL is truncated to that length when
        ' assigned.
        Query &= " 	DECLARE @NoteText nvarchar(255)"
        Query &= " 	SET @MPIID = {0}"
        Query &= " 	SET @NoteText = '{1}'"
        ' The repair order is found by matching the header's RepairOrderId to an ESTIMATE_NUMBER.
        ' If no estimate matches, the variable is NULL and the UPDATE changes no rows.
        Query &= " 	SET @RepairOrderID = (SELECT TOP 1 ESTIMATE_NUMBER "
        Query &= " 								FROM ESTMTEHDR INNER JOIN"
        Query &= " 										BOT_Mobile_MPI_Header ON ESTMTEHDR.ESTIMATE_NUMBER = BOT_Mobile_MPI_Header.RepairOrderId"
        Query &= " 									WHERE BOT_Mobile_MPI_Header.MPIID = @MPIID)"
        Query &= " 	UPDATE ESTMTEHDR"
        ' An empty or NULL comment is replaced by the note. Otherwise the note is put first,
        ' followed by a line break and the old text. For example, COMMENTS 'Old' with URL 'X'
        ' becomes 'X', then CRLF, then 'Old'.
        Query &= " 		SET COMMENTS = CASE WHEN COALESCE(COMMENTS, '') LIKE '' THEN @NoteText "
        Query &= " 						ELSE @NoteText + CHAR(13) + CHAR(10) + CAST(COMMENTS AS nvarchar(MAX)) END"
        Query &= " 	WHERE ESTMTEHDR.ESTIMATE_NUMBER = @RepairOrderID"

        ' The URL passes through Utilities.Parameter before being embedded as the note text.
        _DatabaseConnection.Execute(String.Format(Query, MPIID, Utilities.Parameter(URL)))

        ' True is returned whether or not an estimate was found and updated.
        Return True

    End Function

    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

        ' Only InspectionStatus is written. The other fields of the InspectionItem are not saved
        ' by this method.
        Dim Query As String = $"UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{Utilities.Parameter(Inspection.Status)}' WHERE MPIID = {Inspection.MPIID}"
        _DatabaseConnection.ExecuteAsync(Query)

    End Sub

    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

        ' The score card stays Nothing unless the query returns exactly one row.
        Dim ScoreCard As ScoreCardItem = Nothing

        Dim Query As String = String.Empty

        Query &= " 			  DECLARE @MPIID int"
        Query &= "                      DECLARE @IsPassedRuleCheckRequired bit"
        Query &= "                      DECLARE @IsRedNoteRequired bit"
        Query &= "                      DECLARE @IsRedRecRequired bit"
        Query &= "                      DECLARE @RedPicturesRequired decimal(9,2)"
        Query &= "                      DECLARE @IsYellowNoteRequired bit "
        Query &= "                      DECLARE @IsYellowRecRequired bit "
        Query &= "                      DECLARE @YellowPicturesRequired decimal(9,2)"
        Query &= "                      DECLARE @GreenPicturesRequired decimal(9,2)"
        Query &= "                      DECLARE @IsVehicleImageRequired bit"
        Query &= "                      DECLARE @IsVehicleImage bit"
        Query &= "                      DECLARE @Technician nvarchar(200)"
        Query &= " 			  SET @MPIID = {0}"
        ' Each rule comes from SharedSettings by key, and the ISNULL default applies only when the
        ' key is missing. Picture rules are ratios per point, with defaults of 1.5 for red, 0.5
        ' for yellow and 0.1 for green.
        Query &= "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        Query &= "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        Query &= "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        Query &= "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        Query &= "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        Query &= "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        Query &= "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        Query &= "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        Query &= "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' This flag is 1 when any vehicle image exists for the inspection's vehicle, and 0
        ' otherwise.
        Query &= "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        Query &= "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        Query &= "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        Query &= "                                                                  WHERE MPIID = @MPIID), 0)"
        Query &= "               SET @Technician  = ISNULL(("
        Query &= "                                                   SELECT TOP 1 Technician"
        Query &= "                                                   FROM  BOT_Mobile_MPI_Header"
        Query &= "                                                   WHERE MPIID = @MPIID"
        Query &= "                                               ), '')"
        ' This aggregate has no GROUP BY, so it yields one row even when the inspection has no
        ' points. In that case the SUM and picture columns come back NULL and are read as 0.
        Query &= "                      SELECT"
        Query &= "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' Decision 3, 2 and 1 are counted under the red, yellow and green aliases. A point counts
        ' as having a recommendation or note only if that text has nonzero length.
        Query &= "                              SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        Query &= "                              SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        Query &= "                              SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        Query &= "                              SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        Query &= "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        Query &= "                              @IsRedRecRequired AS IsRedRecRequired,"
        ' Required pictures are the ratio times the point count, rounded up. For example, 3 red
        ' points at 1.5 gives CEILING(4.5) = 5, 3 yellow points at 0.5 gives 2, and 5 green points
        ' at 0.1 gives 1.
        Query &= "                              CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        Query &= "                              SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        Query &= "                              SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        Query &= "                              SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        Query &= "                              SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        Query &= "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
        Query &= "                              @IsYellowRecRequired AS IsYellowRecRequired,"
        Query &= "                              CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        Query &= "                              SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        Query &= "                              SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        Query &= "                              CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        Query &= "                              @IsVehicleImage AS IsVehicleImage,"
        Query &= "                              @IsVehicleImageRequired AS IsVehicleImageRequired,"
        Query &= "                              @Technician AS Technician"
        Query &= "                       FROM ("
        ' The inner query counts images per detail point. The left join keeps points with no
        ' images, with ImageCount = 0, so their picture totals are still added correctly.
        Query &= "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        Query &= "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        Query &= "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        Query &= "                              WHERE MPIID = @MPIID"
        Query &= "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        Query &= "                       ) t"
        Query = String.Format(Query, MPIID)
        Dim ReturnData As DataTable = _DatabaseConnection.FillDataTable(Query)

        If ReturnData.Rows.Count = 1 Then
            ScoreCard = New ScoreCardItem()
            Dim Row As DataRow = ReturnData.Rows(0)
            ' The rule flags and the technician are read without CheckDbNull. They are already
            ' non-NULL because of the ISNULL defaults set above.
            ScoreCard.isPassedRuleCheckRequired = Row("IsPassedRuleCheckRequired")
            ScoreCard.totalRed = Utilities.CheckDbNull(Row("TotalRed"), 0)
            ScoreCard.totalRedWithRecs = Utilities.CheckDbNull(Row("TotalRedWithRecs"), 0)
            ScoreCard.totalRedWithNotes = Utilities.CheckDbNull(Row("TotalRedWithNote"), 0)
            ScoreCard.totalRedPictures = Utilities.CheckDbNull(Row("TotalRedPictures"), 0)
            ScoreCard.totalYellow = Utilities.CheckDbNull(Row("TotalYellow"), 0)
            ScoreCard.totalYellowWithRecs = Utilities.CheckDbNull(Row("TotalYellowWithRecs"), 0)
            ScoreCard.totalYellowWithNotes = Utilities.CheckDbNull(Row("TotalYellowWithNote"), 0)
            ScoreCard.totalYellowPictures = Utilities.CheckDbNull(Row("TotalYellowPictures"), 0)
            ScoreCard.totalGreen = Utilities.CheckDbNull(Row("TotalGreen"), 0)
            ScoreCard.totalGreenPictures = Utilities.CheckDbNull(Row("TotalGreenPictures"), 0)
            ScoreCard.ruleRedNote = Row("IsRedNoteRequired")
            ScoreCard.ruleRedRec = Row("IsRedRecRequired")
            ScoreCard.ruleYellowNote = Row("IsYellowNoteRequired")
            ScoreCard.ruleYellowRec = Row("IsYellowRecRequired")
            ScoreCard.ruleRedPicturesRequired = Utilities.CheckDbNull(Row("RedPicturesRequired"), 0)
            ScoreCard.ruleYellowPicturesRequired = Utilities.CheckDbNull(Row("YellowPicturesRequired"), 0)
            ScoreCard.ruleGreenPicturesRequired = Utilities.CheckDbNull(Row("GreenPicturesRequired"), 0)
            ScoreCard.isVehicleImageRequired = Row("IsVehicleImageRequired")
            ScoreCard.isVehicleImage = Row("IsVehicleImage")
            ScoreCard.Technician = Row("Technician")
        End If

        Return ScoreCard

    End Function

    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)

        Dim Query As String = String.Empty

        Query &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        Query &= " 						SET Decision = {1},"
        Query &= " 							RecommendText = '{2}',"
        Query &= " 							Note = '{3}'"
        Query &= " 			WHERE MPIDetailID = {0}"

        ' {0} is the detail ID and {1} is the decision as an integer. The text values go through
        ' Utilities.Parameter and replace the stored recommendation and note entirely.
        Query = String.Format(Query, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        ' The update is passed to ExecuteAsync rather than Execute.
        _DatabaseConnection.ExecuteAsync(Query)

    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem

        Return Nothing

    End Function

    Public Overrides Function IsFeatureAvailable() As IFeatureSet

        ' A new FeatureSetVast is built on each call.
        Return New FeatureSetVast

    End Function

    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem

        Dim Config As New MobileConfigItem

        ' This layout reports that no connect step is needed for mobile clients.
        Config.IsConnectRequired = False

        ' The query reads the server-side address and port from active connections. Addresses
        ' beginning 169.254. are excluded, and so are connections without a network address.
        Dim Query As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"

        ' FillDataRow yields a single row, so when several address and port pairs exist, one of
        ' them is used.
        Dim Row As DataRow = _DatabaseConnection.FillDataRow(Query)

        ' If no row is found, the address and port keep their default values and only
        ' IsConnectRequired is set.
        If Row IsNot Nothing Then
            Config.IPAddress = Row("local_net_address")
            Config.Port = Row("local_tcp_port")
        End If

        Return Config

    End Function

End Class
