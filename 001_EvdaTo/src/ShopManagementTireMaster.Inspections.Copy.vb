' Reads multipoint-inspection data for the shop from SQL Server and turns it into the item objects
' returned by the ShopManagement overrides. Each method follows the same path: it builds a SQL
' string, fills in the id with String.Format, runs it through _DatabaseConnection.FillDataTable,
' and then maps the rows. Integer ids go into the text as they are. String values sit inside
' quoted literals and have their apostrophes doubled first. The only state the methods share is
' the connection, plus GetLocationID and GetShop from the base class, so they can be called in any
' order.
Imports Newtonsoft.Json

Imports System.Web

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

#Region "MPI"

#Region "Property Methods"

    ''' <summary>
    ''' Returns one InspectionItem per header row for the current location. The INNER JOINs match
    ''' the customer on CustID plus CustLocationID and the vehicle on VehicleID plus
    ''' VehicleLocationID, so a header with either row missing is left out of the list. The
    ''' customer's first and last names come back as empty literals, and the company name becomes
    ''' the customer's FullName.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

        Dim Inspections As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        SQL &= "                                 SELECT"
        SQL &= "                                     BOT_Mobile_MPI_Header.MPIID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.MPITypeID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate,"
        SQL &= "                                     BOT_Mobile_MPI_Header.InspectionStatus AS InspectionStatus,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RepairOrderId,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        SQL &= "                                     BOT_Mobile_MPI_Header.CustID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.CustLocationID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.VehicleID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.VehicleLocationID,"
        SQL &= "                                     ''  AS CustomerFirstName,"
        SQL &= "                                     ''  AS CustomerLastName,"
        SQL &= "                                     COALESCE(CUSTOMER.NAME, '') AS CustomerCompany,"
        SQL &= "                         		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
        SQL &= "                                     VEHICLE.MAKE AS VehicleMake,"
        SQL &= "                                     [VEHICLE].[MODEL] AS VehicleModel,"
        SQL &= "                                     BOT_Mobile_MPI_Header.Odometer,"
        SQL &= "                                     BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.YellowTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.RedTotal,"
        SQL &= "                                     BOT_Mobile_MPI_Header.NoneTotal,"
        SQL &= "                                     0 As TechnicianID,"
        SQL &= "                                     BOT_Mobile_MPI_Header.Technician,"
        SQL &= "                                     BOT_Mobile_MPI_Header.DateTimeStamp,"
        SQL &= "                                     ReportTitle, "
        SQL &= "                                     Vehicle.VIN, "
        SQL &= "                                     Vehicle.LICNO AS License"
        SQL &= "                             FROM     "
        SQL &= "                             			BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                             			CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUCD AND BOT_Mobile_MPI_Header.CustLocationID = CUSTOMER.SITENO INNER JOIN"
        SQL &= "                             			VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VHNO AND BOT_Mobile_MPI_Header.VehicleLocationID = VEHICLE.SITENO"
        SQL &= "                             WHERE  BOT_Mobile_MPI_Header.LocationID = {0}    "
        SQL = String.Format(SQL, GetLocationID)

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each rw As DataRow In _DataTable.Rows

            Dim Insp As New InspectionItem

            ' These columns are assigned without a DBNull check, so they must be non-null in every
            ' returned row. The nullable text columns below are passed to CheckDbNull with an
            ' empty-string fallback instead.
            Insp.MPIID = rw("MPIID")
            Insp.Title = rw("ReportTitle")
            Insp.DateTimeStamp = rw("InspectionDate")
            Insp.Status = rw("InspectionStatus")

            Insp.GreenTotal = rw("GreenTotal")
            Insp.YellowTotal = rw("YellowTotal")
            Insp.RedTotal = rw("RedTotal")

            Insp.Technician = New EmployeeItem
            Insp.Technician.Name = CheckDbNull(rw("Technician"), String.Empty)

            Insp.Customer = New CustomerItem
            Insp.Customer.CustomerID = rw("CustID")
            Insp.Customer.LocationID = rw("CustLocationID")
            Insp.Customer.FullName = CheckDbNull(rw("CustomerCompany"), String.Empty)

            Insp.Vehicle = New VehicleItem
            Insp.Vehicle.VehicleID = rw("VehicleID")
            Insp.Vehicle.LocationID = rw("VehicleLocationID")
            Insp.Vehicle.Year = CheckDbNull(rw("VehicleYear"), String.Empty)
            Insp.Vehicle.Make = CheckDbNull(rw("VehicleMake"), String.Empty)
            Insp.Vehicle.Model = CheckDbNull(rw("VehicleModel"), String.Empty)

            ' DataRow column lookup ignores case, so this finds the RepairOrderId column selected
            ' above. When the header has no repair order, WorkOrder stays Nothing, and callers
            ' must allow for that.
            If Not IsDBNull(rw("RepairOrderID")) Then
                Insp.WorkOrder = New WorkOrderItem(rw("RepairOrderID"), GetLocationID)
            End If

            Inspections.Add(Insp)

        Next

        Return Inspections

    End Function

    ''' <summary>
    ''' Lists the images attached to any detail line of the given inspection. Images have no
    ''' inspection id of their own, so the join through BOT_Mobile_MPI_Detail supplies MPIID. The
    ''' result is empty when the inspection has no images or does not exist.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)

        Dim Images As New List(Of ImageItem)
        Dim SQL As String = String.Empty

        SQL &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' The ImageUnique value is converted to nvarchar(40), and a NULL becomes an empty string,
        ' so each ImageItem receives text rather than DBNull.
        SQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SQL &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= " WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each rw As DataRow In _DataTable.Rows

            ' Every image found here is tagged as an MPIDetail image, which sets it apart from
            ' vehicle images.
            Images.Add(New ImageItem(rw("MPIImageID"), rw("MPIDetailID"), rw("ImageUnique"), ImageItem.ImageType.MPIDetail))

        Next

        Return Images

    End Function

    ''' <summary>
    ''' Gets a list of canned items for a specific inspection point in an MPI template.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

        ' Canned items come back in whatever order the database returns them, because the query
        ' has no ORDER BY.
        Dim CannedItems As New List(Of InspectionCannedItem)

        'CannedJobs will be handled separately
        Dim SQL As String = String.Format("SELECT * FROM  BOT_MPI_PointCannedItem " &
                                          "WHERE MPIPointID = {0} AND IsDeleted <> 1 ",
                                          MPIPointID)

        ' The filter IsDeleted <> 1 also drops rows whose IsDeleted is NULL, because comparing
        ' NULL to 1 is never true.
        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each rw As DataRow In _DataTable.Rows

            Dim CannedItem As New InspectionCannedItem

            With CannedItem

                ' Every field is assigned directly, so a NULL Title, Description or flag in a row
                ' fails here rather than falling back to a default.
                .MPIPointCannedItemID = rw("MPIPointCannedItemID")
                .MPIPointID = rw("MPIPointID")
                .Title = rw("Title")
                .Description = rw("Description")
                .CannedItemtype = rw("CannedItemtype")
                .IsDefaultRed = rw("IsDefaultRed")
                .IsDefaultYellow = rw("IsDefaultYellow")

            End With

            CannedItems.Add(CannedItem)

        Next

        Return CannedItems

    End Function

    ''' <summary>
    ''' Returns the canned jobs linked to an inspection point, together with their ADDONHDR
    ''' description. The INNER JOIN on ADDONHDR.SUB drops any link whose job id has no ADDONHDR row.
    ''' Turning the rows into objects is left to ParseCannedJobsDataTable.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT BOT_MPI_PointCannedJob.CannedJobID, ADDONHDR.DESCR  "
        SQL &= " FROM BOT_MPI_PointCannedJob INNER JOIN"
        SQL &= " 		ADDONHDR ON BOT_MPI_PointCannedJob.CannedJobID = ADDONHDR.SUB"
        SQL &= " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL = String.Format(SQL, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    ''' <summary>
    ''' Always returns an object. When the point does not exist or is deleted, the loop never runs
    ''' and the caller gets a default InspectionPointItem with no fields set.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem

        Dim InspectionPoint As New InspectionPointItem

        Dim SQL As String = String.Empty

        ' The LEFT OUTER JOIN keeps points that have no category or an unknown one, and COALESCE
        ' turns the missing category name into an empty string.
        SQL &= " SELECT BOT_MPI_Point.*, COALESCE(INVCAT.[NAME], '') AS Category"
        SQL &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL &= " 			 INVCAT ON BOT_MPI_Point.CategoryID = INVCAT.CAT"
        SQL &= " WHERE MPIPointID = {0} AND BOT_MPI_Point.IsDeleted <> 1 "

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))

        ' MPIPointID is expected to match at most one row. If several rows did match, each would
        ' overwrite the last, and the final row would win.
        For Each rw As DataRow In _DataTable.Rows

            With InspectionPoint

                .MPIPointID = rw("MPIPointID")
                .Description = rw("Description")
                .MonthInterval = rw("MonthInterval")
                .MileInterval = rw("MileInterval")

                .Category = CheckDbNull(rw("Category"), String.Empty)
                ' CategoryID comes from the point table and is not coalesced in SQL, so it can
                ' still be NULL here when the point has no category.
                .CategoryID = CheckDbNull(rw("CategoryID"), String.Empty)

            End With

        Next

        Return InspectionPoint

    End Function

    ''' <summary>
    ''' Returns lightweight items holding only the id and description, sorted by description. Here
    ''' the filter is IsDeleted = 0, so points whose IsDeleted is NULL are also excluded.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

        Dim Points As New List(Of InspectionPointItem)

        Dim SQL As String = "SELECT * FROM  BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]"

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each rw As DataRow In _DataTable.Rows

            Points.Add(New InspectionPointItem(rw("MPIPointID"), rw("Description")))

        Next

        Return Points

    End Function

    ''' <summary>
    ''' Builds one scorecard for an inspection. It counts red, yellow and green detail lines
    ''' together with their notes, recommendations and pictures, and compares them with the picture
    ''' and note rules stored in SharedSettings. A single batch reads the rules into variables and
    ''' then aggregates the detail lines in one SELECT.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

        Dim ScoreCard As ScoreCardItem = Nothing

        Dim SQL As String = String.Empty

        SQL &= "          			  DECLARE @MPIID int"
        SQL &= "                               DECLARE @IsPassedRuleCheckRequired bit"
        SQL &= "                               DECLARE @IsRedNoteRequired bit"
        SQL &= "                               DECLARE @IsRedRecRequired bit"
        SQL &= "                               DECLARE @RedPicturesRequired decimal(9,2)"
        SQL &= "                               DECLARE @IsYellowNoteRequired bit "
        SQL &= "                               DECLARE @IsYellowRecRequired bit "
        SQL &= "                               DECLARE @YellowPicturesRequired decimal(9,2)"
        SQL &= "                               DECLARE @GreenPicturesRequired decimal(9,2)"
        SQL &= "                               DECLARE @IsVehicleImageRequired bit"
        SQL &= "                               DECLARE @IsVehicleImage bit"
        SQL &= "                               DECLARE @Technician nvarchar(200)"
        ' {0} is the only format placeholder in the batch. The id is set once into @MPIID, and
        ' every later subquery reads that variable.
        SQL &= " 							 SET @MPIID = {0}"
        ' A boolean rule is 1 only when its stored Value equals 'True'. Any other stored text
        ' gives 0, and a missing key falls back to the default given in ISNULL: 0 for this rule
        ' and 1 for the other boolean rules.
        SQL &= "                               SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "                               SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "                               SET @IsRedRecRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        ' The stored text is assigned to a decimal(9,2) variable, so it must be numeric, and it is
        ' rounded to two places. With no key the default is 1.5, so 3 red lines need CEILING(4.5)
        ' = 5 pictures.
        SQL &= "                               SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL &= "                               SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "                               SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        ' The yellow rate defaults to 0.5 pictures per line. For example, 3 yellow lines need
        ' CEILING(1.5) = 2 pictures and 4 lines need 2.
        SQL &= "                               SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        ' A missing key gives 0.1; then 7 green points need CEILING(0.7) = 1 picture.
        SQL &= "                               SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL &= "                               SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' Is 1 when any vehicle image exists for the same vehicle id and vehicle location as the
        ' inspection's header, and 0 otherwise. The image does not have to belong to this
        ' particular inspection.
        SQL &= "                               SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        SQL &= "                                                                           FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                                                    BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL &= " 																															AND  BOT_Mobile_MPI_Header.VehicleLocationID = BOT_Mobile_VehicleImage.VehicleLocationID"
        SQL &= "                                                                           WHERE MPIID = @MPIID), 0)"
        ' Becomes an empty string when the header is missing or its Technician is NULL, so the
        ' Technician column is never NULL.
        SQL &= " 								SET @Technician  = ISNULL(("
        SQL &= "                                                            SELECT TOP 1 Technician"
        SQL &= "                                                            FROM  BOT_Mobile_MPI_Header"
        SQL &= "                                                            WHERE MPIID = @MPIID"
        SQL &= "                                                        ), '')"
        SQL &= "                               SELECT"
        SQL &= "                                       @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' Decision 3 is counted as red, 2 as yellow and 1 as green. A line with any other decision
        ' adds to none of the totals.
        SQL &= "                                       SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' LEN returns NULL for a NULL value and ignores trailing spaces, so a missing
        ' recommendation or one made only of spaces does not count as given. The same rule applies
        ' to notes.
        SQL &= "                                       SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "                                       SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL &= "                                       SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "                                       @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL &= "                                       @IsRedRecRequired AS IsRedRecRequired,"
        ' The per-line rate times the red count is rounded up to a whole number of pictures. When
        ' there are no detail lines, SUM gives NULL and so does this product, which the mapping
        ' below turns into 0.
        SQL &= "                                       CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        SQL &= "                                       SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL &= "                                       SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL &= "                                       SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL &= "                                       SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL &= "                                       @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SQL &= "                                       @IsYellowRecRequired AS IsYellowRecRequired,"
        SQL &= "                                       CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL &= "                                       SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL &= "                                       SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL &= "                                       CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL &= "                                       @IsVehicleImage AS IsVehicleImage,"
        SQL &= "                              @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL &= "          					@Technician As Technician"
        SQL &= "                                FROM ("
        ' The inner query produces one row per detail line. COUNT over the LEFT-joined image id
        ' skips NULLs, so a line with no pictures has an ImageCount of 0 instead of 1.
        SQL &= "                                       SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                                       FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                                               BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                                       WHERE MPIID = @MPIID"
        SQL &= "                                       GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "                                ) t"

        SQL = String.Format(SQL, MPIID)

        ' The outer SELECT is an aggregate without GROUP BY, so it returns exactly one row even
        ' when the inspection has no detail lines. In that case each SUM is NULL.
        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' The table has only one row
        If _DataTable.Rows.Count = 1 Then

            ScoreCard = New ScoreCardItem

            Dim rw As DataRow = _DataTable.Rows(0)
            ' The rule flags and the vehicle-image values come from ISNULL-guarded variables, so
            ' they are never NULL and are assigned directly. The totals go through CheckDbNull
            ' because the SUMs can be NULL.
            ScoreCard.isPassedRuleCheckRequired = rw("IsPassedRuleCheckRequired")

            ScoreCard.totalRed = CheckDbNull(rw("TotalRed"), 0)
            ScoreCard.totalRedWithRecs = CheckDbNull(rw("TotalRedWithRecs"), 0)
            ScoreCard.totalRedWithNotes = CheckDbNull(rw("TotalRedWithNote"), 0)
            ScoreCard.totalRedPictures = CheckDbNull(rw("TotalRedPictures"), 0)
            ScoreCard.totalYellow = CheckDbNull(rw("TotalYellow"), 0)
            ScoreCard.totalYellowWithRecs = CheckDbNull(rw("TotalYellowWithRecs"), 0)
            ScoreCard.totalYellowWithNotes = CheckDbNull(rw("TotalYellowWithNote"), 0)
            ScoreCard.totalYellowPictures = CheckDbNull(rw("TotalYellowPictures"), 0)
            ScoreCard.totalGreen = CheckDbNull(rw("TotalGreen"), 0)
            ScoreCard.totalGreenPictures = CheckDbNull(rw("TotalGreenPictures"), 0)

            ScoreCard.ruleRedNote = rw("IsRedNoteRequired")
            ScoreCard.ruleRedRec = rw("IsRedRecRequired")
            ScoreCard.ruleYellowNote = rw("IsYellowNoteRequired")
            ScoreCard.ruleYellowRec = rw("IsYellowRecRequired")

            ScoreCard.ruleRedPicturesRequired = CheckDbNull(rw("RedPicturesRequired"), 0)
            ScoreCard.ruleYellowPicturesRequired = CheckDbNull(rw("YellowPicturesRequired"), 0)
            ScoreCard.ruleGreenPicturesRequired = CheckDbNull(rw("GreenPicturesRequired"), 0)

            ScoreCard.isVehicleImageRequired = rw("IsVehicleImageRequired")
            ScoreCard.isVehicleImage = rw("IsVehicleImage")
            ScoreCard.Technician = rw("Technician")

        End If

        ' Nothing is returned only when the row count is not exactly 1.
        Return ScoreCard

    End Function

    ''' <summary>
    ''' Gets the head list of groups of inspection points for a given template.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        ' Each row of the INNER JOIN chain pairs a group with one of its points. A group with no
        ' linked points therefore yields no rows and does not appear in the result.
        Dim Groups As New List(Of InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL &= "                          BOT_MPI_Point.MileInterval, BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL &= " FROM            BOT_MPI_Header INNER JOIN"
        SQL &= "                          BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL &= "                          BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                          BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID"
        ' Apostrophes in MPIHeaderID are doubled before it is placed inside the quoted literal. A
        ' group is excluded only when its IsDeleted is not 0, while a point's NULL IsDeleted is
        ' treated as 0.
        SQL &= " WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL &= " ORDER BY GroupSequence, BOT_MPI_Group.MPIGroupID, PointSequence"

        ' This starting instance is never added to Groups. It only serves as the value the first
        ' row's group id is compared against.
        Dim CurrentGroup As New InspectionGroupItem

        Dim _DataTable As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Replace(MPIHeaderID, "'", "''")))

        For Each rw As DataRow In _DataTable.Rows

            ' Grouping depends on the ORDER BY keeping each group's rows adjacent. Two groups with
            ' the same SequenceNo are kept apart by their MPIGroupID.
            If CurrentGroup.MPIGroupID <> rw("MPIGroupID").ToString Then

                ' A new group is opened each time the group id changes from the previous row. It
                ' is added to the list at once, and the points of the following rows are appended
                ' to it.
                CurrentGroup = New InspectionGroupItem(rw("MPIGroupID"), rw("GroupName"), rw("GroupSequence"))
                Groups.Add(CurrentGroup)

            End If

            ' Description was coalesced to an empty string in SQL, so this comparison never meets
            ' DBNull. Points with an empty description are skipped, but their group is still
            ' created, so a group whose only point is blank comes back with zero points.
            If rw("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(rw("MPIPointID"), CurrentGroup.MPIGroupID, rw("Description"), rw("PointSequence")))
            End If

        Next
        Return Groups

    End Function

    ''' <summary>
    ''' Returns a flat table for publishing a template. It has one row per group point per canned
    ''' item, and every row carries the shop phone and the report title, so the caller does the
    ''' grouping. Groups and points are ordered by their SequenceNo values. Ties, and the canned
    ''' items within a point, are left in no defined order.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

        Dim SQL As String = String.Empty

        ' The phone is held in an nvarchar(20) variable, so a longer value is cut to its first 20
        ' characters.
        SQL &= " DECLARE @ShopPhone NVARCHAR(20)"
        SQL &= " SET @ShopPhone = '{0}'"
        SQL &= " SELECT        @ShopPhone AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description, BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval, "
        SQL &= "                          COALESCE(INVCAT.NAME, '') AS Category, "
        SQL &= " 						 COALESCE(BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, COALESCE(BOT_MPI_PointCannedItem.Title, '') AS Title, "
        SQL &= " 						 COALESCE(BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        SQL &= "                          COALESCE(BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, COALESCE(BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        SQL &= " FROM            BOT_MPI_Header INNER JOIN"
        SQL &= "                          BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL &= "                          BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                          BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        ' Produces one row per canned item of each point that is not deleted. A point with no such
        ' canned items still yields one row, with CannedItemType -1 and an empty title and description.
        SQL &= "                          BOT_MPI_PointCannedItem ON BOT_MPI_Point.MPIPointID = BOT_MPI_PointCannedItem.MPIPointID AND COALESCE(BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        ' The LEFT OUTER JOIN to INVCAT keeps points without a matching category, and their
        ' Category is an empty string.
        SQL &= "                          INVCAT ON BOT_MPI_Point.CategoryID = INVCAT.CAT"
        SQL &= " WHERE        (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0) AND BOT_MPI_Header.MPIHeaderID = '{1}'"
        SQL &= " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo"

        ' {0} takes the shop phone and {1} the template id. Both have their apostrophes doubled
        ' because each sits inside a quoted SQL literal.
        SQL = String.Format(SQL, Replace(GetShop.Phone, "'", "''"), Replace(MPIHeaderID, "'", "''"))

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

#End Region

#End Region

End Class
