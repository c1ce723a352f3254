' Reads multi-point inspection data from the shop database: inspection headers for the current
' location, an inspection's images and score card, a point's canned items, canned jobs and
' details, the list of active points, and a template's groups and publish rows. Each method builds
' one SQL string, puts its arguments into the {0}/{1} placeholders with String.Format, runs it
' through _DatabaseConnection.FillDataTable, and either maps the rows into item objects or returns
' the table as is. The methods share only the connection and the location and shop lookups, and
' each one runs its own query, so they can be called in any order.
Imports System.Drawing.Drawing2D
Imports System.Math
Imports EvdaTo.BOTServices
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Web

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    ''' <summary>
    ''' Returns one InspectionItem per inspection header at the current location, or an empty list
    ''' when there are none. Both joins are inner joins on an ID plus a site number, so a header
    ''' whose customer or vehicle row is missing for that site is dropped from the result.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

        Dim headers As New List(Of InspectionItem)

        Dim sql = String.Empty
        sql &= "                                 SELECT"
        sql &= "                                     BOT_Mobile_MPI_Header.MPIID,"
        sql &= "                                     BOT_Mobile_MPI_Header.MPITypeID,"
        sql &= "                                     BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate,"
        sql &= "                                     BOT_Mobile_MPI_Header.InspectionStatus AS InspectionStatus,"
        sql &= "                                     BOT_Mobile_MPI_Header.RepairOrderId,"
        sql &= "                                     BOT_Mobile_MPI_Header.RepairOrderId AS RepairNumber,"
        sql &= "                                     BOT_Mobile_MPI_Header.CustID,"
        sql &= "                                     BOT_Mobile_MPI_Header.CustLocationID,"
        sql &= "                                     BOT_Mobile_MPI_Header.VehicleID,"
        sql &= "                                     BOT_Mobile_MPI_Header.VehicleLocationID,"
        ' The first and last name columns are always empty strings. Only CUSTOMER.NAME reaches the
        ' item, and it is stored as the customer's FullName.
        sql &= "                                     ''  AS CustomerFirstName,"
        sql &= "                                     ''  AS CustomerLastName,"
        sql &= "                                     COALESCE(CUSTOMER.NAME, '') AS CustomerCompany,"
        sql &= "                         		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
        sql &= "                                     VEHICLE.MAKE AS VehicleMake,"
        sql &= "                                     [VEHICLE].[MODEL] AS VehicleModel,"
        sql &= "                                     BOT_Mobile_MPI_Header.Odometer,"
        sql &= "                                     BOT_Mobile_MPI_Header.GreenTotal,"
        sql &= "                                     BOT_Mobile_MPI_Header.YellowTotal,"
        sql &= "                                     BOT_Mobile_MPI_Header.RedTotal,"
        sql &= "                                     BOT_Mobile_MPI_Header.NoneTotal,"
        sql &= "                                     0 As TechnicianID,"
        sql &= "                                     BOT_Mobile_MPI_Header.Technician,"
        sql &= "                                     BOT_Mobile_MPI_Header.DateTimeStamp,"
        sql &= "                                     ReportTitle, "
        sql &= "                                     Vehicle.VIN, "
        sql &= "                                     Vehicle.LICNO AS License"
        sql &= "                             FROM     "
        sql &= "                             			BOT_Mobile_MPI_Header INNER JOIN"
        ' Customer and vehicle rows are keyed by ID and site together, so the header's location
        ' columns must match the SITENO of the same record.
        sql &= "                             			CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUCD AND BOT_Mobile_MPI_Header.CustLocationID = CUSTOMER.SITENO INNER JOIN"
        sql &= "                             			VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VHNO AND BOT_Mobile_MPI_Header.VehicleLocationID = VEHICLE.SITENO"
        sql &= "                             WHERE  BOT_Mobile_MPI_Header.LocationID = {0}    "
        ' The current location ID fills {0}, which limits the headers to inspections recorded at
        ' this location.
        sql = String.Format(sql, GetLocationID())
        Dim headerTbl As DataTable = _DatabaseConnection.FillDataTable(sql)

        For Each rw As DataRow In headerTbl.Rows
            Dim header As New InspectionItem
            ' These columns are assigned without a DBNull check, so the query must return a value
            ' for each of them. The text columns below go through CheckDbNull with an empty-string
            ' fallback.
            header.MPIID = rw("MPIID")
            header.Title = rw("ReportTitle")
            header.DateTimeStamp = rw("InspectionDate")
            header.Status = rw("InspectionStatus")
            header.GreenTotal = rw("GreenTotal")
            header.YellowTotal = rw("YellowTotal")
            header.RedTotal = rw("RedTotal")

            header.Technician = New EmployeeItem
            header.Technician.Name = CheckDbNull(rw("Technician"), String.Empty)
            header.Customer = New CustomerItem
            header.Customer.CustomerID = rw("CustID")
            header.Customer.LocationID = rw("CustLocationID")
            header.Customer.FullName = CheckDbNull(rw("CustomerCompany"), String.Empty)
            header.Vehicle = New VehicleItem
            header.Vehicle.VehicleID = rw("VehicleID")
            header.Vehicle.LocationID = rw("VehicleLocationID")
            header.Vehicle.Year = CheckDbNull(rw("VehicleYear"), String.Empty)
            header.Vehicle.Make = CheckDbNull(rw("VehicleMake"), String.Empty)
            header.Vehicle.Model = CheckDbNull(rw("VehicleModel"), String.Empty)
            ' A work order is attached only when the header has a repair order. Otherwise
            ' WorkOrder keeps its default.
            If IsDBNull(rw("RepairOrderID")) = False Then
                header.WorkOrder = New WorkOrderItem(rw("RepairOrderID"), GetLocationID)
            End If

            headers.Add(header)
        Next

        Return headers
    End Function

    ''' <summary>
    ''' Images belong to detail rows, not directly to the inspection. They are found by joining each
    ''' image to its detail and filtering on the detail's MPIID, so an inspection with no details or
    ''' no images gives an empty list.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)

        Dim Images As New List(Of ImageItem)
        Dim sql As String = String.Empty
        sql &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to text of at most 40 characters, and NULL becomes an empty
        ' string, so the ImageItem constructor always receives a string.
        sql &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        sql &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        sql &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        sql &= " WHERE MPIID = {0}"
        sql = String.Format(sql, MPIID)
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each rw As DataRow In tbl.Rows
            ' Every image here is tagged as an MPIDetail image and carries its detail ID, which
            ' ties it to the inspection point it was taken for.
            Images.Add(New ImageItem(rw("MPIImageID"), rw("MPIDetailID"), rw("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return Images

    End Function

    ''' <summary>
    ''' Returns the canned items of one point. Under SQL comparison rules a row whose IsDeleted is
    ''' NULL fails the &lt;&gt; 1 test as well, so only rows with a non-NULL flag other than 1 are
    ''' returned.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

        Dim items As New List(Of InspectionCannedItem)

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM  BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each rw As DataRow In tbl.Rows
            Dim item As New InspectionCannedItem()
            With item
                .MPIPointCannedItemID = rw("MPIPointCannedItemID")
                .MPIPointID = rw("MPIPointID")
                .Title = rw("Title")
                .Description = rw("Description")
                .CannedItemtype = rw("CannedItemtype")
                .IsDefaultRed = rw("IsDefaultRed")
                .IsDefaultYellow = rw("IsDefaultYellow")
            End With
            items.Add(item)
        Next

        Return items

    End Function

    ''' <summary>
    ''' Canned jobs are linked to a point in BOT_MPI_PointCannedJob and described by the ADDONHDR
    ''' row whose SUB equals the job ID. Because the join is inner, a link without a matching
    ''' ADDONHDR row is dropped before ParseCannedJobsDataTable turns the table into items.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim sql As String = String.Empty
        sql &= " SELECT BOT_MPI_PointCannedJob.CannedJobID, ADDONHDR.DESCR  "
        sql &= " FROM BOT_MPI_PointCannedJob INNER JOIN"
        sql &= " 		ADDONHDR ON BOT_MPI_PointCannedJob.CannedJobID = ADDONHDR.SUB"
        sql &= " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0}"
        sql = String.Format(sql, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sql))

    End Function

    ''' <summary>
    ''' Returns a new, unfilled InspectionPointItem when the point does not exist or is deleted. The
    ''' left join keeps a point that has no category, and COALESCE then gives it an empty category
    ''' name.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem

        Dim point As New InspectionPointItem
        Dim sql As String = String.Empty
        sql &= " SELECT BOT_MPI_Point.*, COALESCE(INVCAT.[NAME], '') AS Category"
        sql &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        sql &= " 			 INVCAT ON BOT_MPI_Point.CategoryID = INVCAT.CAT"
        sql &= " WHERE MPIPointID = {0} AND BOT_MPI_Point.IsDeleted <> 1 "
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, MPIPointID))
        ' A lookup by MPIPointID is expected to return at most one row. If it returns more, each
        ' row overwrites the same object and the last one wins.
        For Each rw As DataRow In tbl.Rows
            With point
                .MPIPointID = rw("MPIPointID")
                .Description = rw("Description")
                .MonthInterval = rw("MonthInterval")
                .MileInterval = rw("MileInterval")
                .Category = CheckDbNull(rw("Category"), String.Empty)
                .CategoryID = CheckDbNull(rw("CategoryID"), String.Empty)
            End With
        Next

        Return point

    End Function

    ''' <summary>
    ''' Only points whose IsDeleted is exactly 0 are listed, sorted by description. A NULL flag
    ''' fails the test, so those rows are left out as well.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

        Dim points As New List(Of InspectionPointItem)

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM  BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each rw As DataRow In tbl.Rows
            points.Add(New InspectionPointItem(rw("MPIPointID"), rw("Description")))
        Next

        Return points

    End Function

    ''' <summary>
    ''' Builds a single T-SQL batch that loads the rule settings, counts the inspection's red,
    ''' yellow and green results, and computes how many pictures each colour needs. An aggregate
    ''' SELECT with no GROUP BY always yields one row, so the card is built even for an inspection
    ''' with no details. In that case every SUM is NULL and falls back to 0 through CheckDbNull.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

        Dim scoreCard As ScoreCardItem = Nothing

        Dim sql As String = String.Empty
        ' The variables are all declared and set before the final SELECT, which reads them as
        ' constant columns next to the aggregates.
        sql &= "          			  DECLARE @MPIID int"
        sql &= "                               DECLARE @IsPassedRuleCheckRequired bit"
        sql &= "                               DECLARE @IsRedNoteRequired bit"
        sql &= "                               DECLARE @IsRedRecRequired bit"
        sql &= "                               DECLARE @RedPicturesRequired decimal(9,2)"
        sql &= "                               DECLARE @IsYellowNoteRequired bit "
        sql &= "                               DECLARE @IsYellowRecRequired bit "
        sql &= "                               DECLARE @YellowPicturesRequired decimal(9,2)"
        sql &= "                               DECLARE @GreenPicturesRequired decimal(9,2)"
        sql &= "                               DECLARE @IsVehicleImageRequired bit"
        sql &= "                               DECLARE @IsVehicleImage bit"
        sql &= "                               DECLARE @Technician nvarchar(200)"
        ' The method argument is formatted into the batch only here; every later reference uses
        ' @MPIID.
        sql &= " 							 SET @MPIID = {0}"
        ' A boolean rule becomes 1 only when its setting text is exactly 'True', and any other
        ' text gives 0. A missing key leaves the subquery NULL, so ISNULL supplies the default: 0
        ' for the pass-rule check and 1 for the note, recommendation and vehicle-picture rules.
        sql &= "                               SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        sql &= "                               SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        sql &= "                               SET @IsRedRecRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        ' Picture rules are rates per point of that colour, stored as decimal(9,2). With the 1.5
        ' default, 3 red points need CEILING(4.5) = 5 pictures; with the yellow default of 0.5, 3
        ' yellow points need CEILING(1.5) = 2.
        sql &= "                               SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        sql &= "                               SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        sql &= "                               SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        sql &= "                               SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        ' A missing key gives 0.1, and with 12 green points that asks for CEILING(1.2) = 2
        ' pictures.
        sql &= "                               SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        sql &= "                               SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 CASE WHEN [Value] = 'True' THEN 1 ELSE 0 END FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' Set to 1 when at least one vehicle image exists for the inspected vehicle, matched by
        ' both vehicle ID and vehicle location. Otherwise it is 0.
        sql &= "                               SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        sql &= "                                                                           FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sql &= "                                                                                                    BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        sql &= " 															AND  BOT_Mobile_MPI_Header.VehicleLocationID = BOT_Mobile_VehicleImage.VehicleLocationID"
        sql &= "                                                                           WHERE MPIID = @MPIID), 0)"
        ' Falls back to an empty string when the header is missing or has no technician, so the
        ' Technician column is never NULL.
        sql &= " 								SET @Technician  = ISNULL(("
        sql &= "                                                            SELECT TOP 1 Technician"
        sql &= "                                                            FROM  BOT_Mobile_MPI_Header"
        sql &= "                                                            WHERE MPIID = @MPIID"
        sql &= "                                                        ), '')"
        sql &= "                               SELECT"
        sql &= "                                       @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' Decision 3 is counted as red, 2 as yellow and 1 as green. A detail with any other
        ' decision value is counted in none of the totals.
        sql &= "                                       SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' A recommendation or note counts only when its text is non-empty. LEN of NULL is NULL,
        ' which fails the > 0 test, and LEN ignores trailing spaces, so text made only of spaces
        ' also counts as missing.
        sql &= "                                       SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        sql &= "                                       SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        sql &= "                                       SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        sql &= "                                       @IsRedNoteRequired AS IsRedNoteRequired,"
        sql &= "                                       @IsRedRecRequired AS IsRedRecRequired,"
        ' The rate is multiplied by the red count and rounded up, so any nonzero rate asks for at
        ' least one picture as soon as there is one red point.
        sql &= "                                       CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        sql &= "                                       SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        sql &= "                                       SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        sql &= "                                       SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        sql &= "                                       SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        sql &= "                                       @IsYellowNoteRequired AS IsYellowNoteRequired,"
        sql &= "                                       @IsYellowRecRequired AS IsYellowRecRequired,"
        sql &= "                                       CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        sql &= "                                       SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        sql &= "                                       SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        sql &= "                                       CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        sql &= "                                       @IsVehicleImage AS IsVehicleImage,"
        sql &= "                              @IsVehicleImageRequired AS IsVehicleImageRequired,"
        sql &= "          					@Technician As Technician"
        sql &= "                                FROM ("
        ' The inner query yields one row per detail together with its number of images. The left
        ' join keeps details that have no images, and COUNT on the image ID skips the NULLs, so
        ' those details get an ImageCount of 0.
        sql &= "                                       SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        sql &= "                                       FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        sql &= "                                               BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        sql &= "                                       WHERE MPIID = @MPIID"
        sql &= "                                       GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        sql &= "                                ) t"
        sql = String.Format(sql, MPIID)
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(sql)
        ' Returns Nothing unless exactly one row comes back, which the single aggregate row
        ' normally satisfies.
        If tbl.Rows.Count = 1 Then
            scoreCard = New ScoreCardItem
            Dim rw = tbl.Rows(0)
            ' The rule flags come from variables that ISNULL has already defaulted, so they are
            ' assigned without a DBNull check.
            scoreCard.isPassedRuleCheckRequired = rw("IsPassedRuleCheckRequired")
            scoreCard.totalRed = CheckDbNull(rw("TotalRed"), 0)
            scoreCard.totalRedWithRecs = CheckDbNull(rw("TotalRedWithRecs"), 0)
            scoreCard.totalRedWithNotes = CheckDbNull(rw("TotalRedWithNote"), 0)
            scoreCard.totalRedPictures = CheckDbNull(rw("TotalRedPictures"), 0)
            scoreCard.totalYellow = CheckDbNull(rw("TotalYellow"), 0)
            scoreCard.totalYellowWithRecs = CheckDbNull(rw("TotalYellowWithRecs"), 0)
            scoreCard.totalYellowWithNotes = CheckDbNull(rw("TotalYellowWithNote"), 0)
            scoreCard.totalYellowPictures = CheckDbNull(rw("TotalYellowPictures"), 0)
            scoreCard.totalGreen = CheckDbNull(rw("TotalGreen"), 0)
            scoreCard.totalGreenPictures = CheckDbNull(rw("TotalGreenPictures"), 0)
            scoreCard.ruleRedNote = rw("IsRedNoteRequired")
            scoreCard.ruleRedRec = rw("IsRedRecRequired")
            scoreCard.ruleYellowNote = rw("IsYellowNoteRequired")
            scoreCard.ruleYellowRec = rw("IsYellowRecRequired")
            ' CEILING of a NULL sum is NULL, which happens when the inspection has no details, so
            ' the required counts fall back to 0.
            scoreCard.ruleRedPicturesRequired = CheckDbNull(rw("RedPicturesRequired"), 0)
            scoreCard.ruleYellowPicturesRequired = CheckDbNull(rw("YellowPicturesRequired"), 0)
            scoreCard.ruleGreenPicturesRequired = CheckDbNull(rw("GreenPicturesRequired"), 0)
            scoreCard.isVehicleImageRequired = rw("IsVehicleImageRequired")
            scoreCard.isVehicleImage = rw("IsVehicleImage")
            ' Assigned directly because @Technician was already defaulted to an empty string.
            scoreCard.Technician = rw("Technician")
        End If

        Return scoreCard

    End Function

    ''' <summary>
    ''' The header ID arrives as a string and is converted with CLng before formatting, so a
    ''' non-numeric value throws before any query runs. Deleted groups are excluded. A NULL deleted
    ''' flag on a point is treated as 0, so those points are kept.
    ''' </summary>
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim groups As New List(Of InspectionGroupItem)

        Dim sql As String = String.Empty
        sql &= " SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID, ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sql &= "                          BOT_MPI_Point.MileInterval, BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sql &= " FROM            BOT_MPI_Header INNER JOIN"
        sql &= "                          BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN"
        sql &= "                          BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sql &= "                          BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID"
        sql &= " WHERE        (BOT_MPI_Header.MPIHeaderID = {0}) AND (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0)"
        sql &= " ORDER BY GroupSequence, BOT_MPI_Group.MPIGroupID, PointSequence"

        ' This placeholder is only used for the first comparison and is never added to the list.
        ' Only groups built from rows are returned.
        Dim currentSection As New InspectionGroupItem
        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(String.Format(sql, CLng(MPIHeaderID)))
        ' Rows arrive sorted by group sequence, group ID, then point sequence. A new group starts whenever
        ' the group ID differs from the previous row, so one group's rows must stay together.
        For Each rw As DataRow In tbl.Rows

            ' The group ID column is compared as text against the current group's MPIGroupID.
            If currentSection.MPIGroupID <> rw("MPIGroupID").ToString Then
                currentSection = New InspectionGroupItem(rw("MPIGroupID"), rw("GroupName"), rw("GroupSequence"))
                groups.Add(currentSection)
            End If

            ' ISNULL in the query turns a missing description into an empty string, and such
            ' points are skipped here. Their group is still created, so a group can be returned
            ' with no points.
            If rw("Description") <> String.Empty Then
                currentSection.Points.Add(New InspectionPointItem(rw("MPIPointID"), currentSection.MPIGroupID, rw("Description"), rw("PointSequence")))
            End If
        Next

        Return groups

    End Function

    ''' <summary>
    ''' Returns the raw rows used to publish a template: one row per group, point and canned item. A
    ''' point with no active canned items still gets one row, with CannedItemType -1 and an empty
    ''' title and description. Rows are ordered by group sequence and then by point sequence.
    ''' </summary>
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

        Dim sql As String = String.Empty
        sql &= " DECLARE @ShopPhone NVARCHAR(20)"
        ' The phone number is placed inside a quoted literal and stored in an NVARCHAR(20)
        ' variable, so text longer than 20 characters is cut off when it is assigned.
        sql &= " SET @ShopPhone = '{0}'"
        sql &= " SELECT        @ShopPhone AS ShopPhone, BOT_MPI_Header.ReportTitle, BOT_MPI_Group.GroupName, BOT_MPI_Point.Description, BOT_MPI_Point.MonthInterval, BOT_MPI_Point.MileInterval, "
        sql &= "                          COALESCE(INVCAT.NAME, '') AS Category, "
        sql &= " 						 COALESCE(BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, COALESCE(BOT_MPI_PointCannedItem.Title, '') AS Title, "
        sql &= " 						 COALESCE(BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        sql &= "                          COALESCE(BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, COALESCE(BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        sql &= " FROM            BOT_MPI_Header INNER JOIN"
        sql &= "                          BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID INNER JOIN"
        sql &= "                          BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sql &= "                          BOT_MPI_Point ON BOT_MPI_GroupPoint.MPIPointID = BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        sql &= "                          BOT_MPI_PointCannedItem ON BOT_MPI_Point.MPIPointID = BOT_MPI_PointCannedItem.MPIPointID AND (COALESCE(BOT_MPI_PointCannedItem.IsDeleted, 0) = 0) LEFT OUTER JOIN"
        sql &= "                          INVCAT ON BOT_MPI_Point.CategoryID = INVCAT.CAT"
        sql &= " WHERE        (BOT_MPI_Group.IsDeleted = 0) AND (COALESCE(BOT_MPI_Point.IsDeleted, 0) = 0) AND BOT_MPI_Header.MPIHeaderID = {1}"
        sql &= " ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_GroupPoint.SequenceNo"
        ' {0} receives the shop phone with each single quote doubled, so an apostrophe does not
        ' end the SQL literal early. {1} receives the header ID after CLng conversion.
        sql = String.Format(sql, Replace(GetShop.Phone, "'", "''"), CLng(MPIHeaderID))

        Return _DatabaseConnection.FillDataTable(sql)

    End Function

End Class
