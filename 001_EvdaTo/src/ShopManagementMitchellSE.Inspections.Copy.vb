' Reads and writes multi-point inspection records in the shop management database for this
' ShopManagement implementation. Each method builds a T-SQL batch as a string, puts the inspection
' ID (and sometimes a text value) into it with String.Format, and runs it through the shared
' _DatabaseConnection. Results are either mapped onto InspectionItem, ImageItem and ScoreCardItem
' objects or returned as raw DataTables for upload. GetInspectionHeader fills the related work
' order, customer, vehicle and technician through the class's own lookup methods, while
' GetInspectionHeaders builds lighter objects straight from joined columns.
' InsertInspectionToWorkOrder and UpdateInspectionHeader are the only writers, and
' GetInspectionScoreCard totals the detail decisions against rule settings read from
' SM.SharedSettings.
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml.XPath
Imports System.Web.HttpUtility


Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "Inspections"

    ''' <summary>
    ''' Loads one header by ID. If zero rows or more than one row match, the returned InspectionItem
    ''' keeps its defaults, with MPIID left unset, rather than being Nothing. Only RepairOrderID and
    ''' TechnicianID are checked for DBNull. CustID, VehicleID, MPITypeID, Odometer,
    ''' OrderTotalBeforeInspection, ReportTitle and InspectionStatus are assigned directly, so a
    ''' null in any of them fails the conversion.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem

        ' MPIID is an Integer, so the formatted text is only digits.
        Dim SQL As String = String.Format("SELECT * FROM SM.BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count = 1 Then
            Dim Row = dt.Rows(0)
            Inspection.MPIID = MPIID
            ' Each of these lookups runs its own query, so one header can cost up to four further
            ' round trips beyond this SELECT.
            If Not IsDBNull(Row("RepairOrderID")) Then Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(Row("RepairOrderID")))
            Inspection.Customer = GetCustomer(New CustomerItem(Row("CustID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(Row("VehicleID")))

            If Not IsDBNull(Row("TechnicianID")) Then Inspection.Technician = GetEmployee(New EmployeeItem(Row("TechnicianID")))
            Inspection.MPIHeaderID = Row("MPITypeID")
            Inspection.Odometer = Row("Odometer")
            ' Null timestamps become the 1900-01-01 sentinel. Start and end times fall back to
            ' Nothing, and the revision ID falls back to an empty string.
            Inspection.DateTimeStamp = CheckDbNull(Row("DateTimeStamp"), CDate("1900-01-01"))
            Inspection.OrderTotalBeforeInspection = Row("OrderTotalBeforeInspection")
            Inspection.Title = Row("ReportTitle")
            Inspection.Status = Row("InspectionStatus")
            Inspection.StartDateTime = CheckDbNull(Row("StartDateTime"), Nothing)
            Inspection.EndDateTime = CheckDbNull(Row("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = CheckDbNull(Row("OrderRevisionID"), String.Empty)
        End If

        Return Inspection
    End Function

    ''' <summary>
    ''' Returns every header with no filter. The inner joins drop any header whose customer or
    ''' vehicle row is missing. Related objects are built from the joined columns instead of by
    ''' calling GetCustomer and the other lookups.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Inspections As New List(Of InspectionItem)

        Dim SQL As String = String.Empty

        ' Each fragment begins with spaces so the concatenated statement keeps its tokens apart.
        ' Text columns are wrapped in ISNULL so string assignments below never receive DBNull. The
        ' colour totals are not wrapped. Year is converted to nvarchar(4) so that a null year
        ' reads as ''.
        SQL &= "                                           SELECT        SM.BOT_Mobile_MPI_Header.MPIID, SM.BOT_Mobile_MPI_Header.RepairOrderId, SM.BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, SM.BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                                                                   SM.BOT_Mobile_MPI_Header.YellowTotal, SM.BOT_Mobile_MPI_Header.RedTotal, SM.BOT_Mobile_MPI_Header.NoneTotal, ISNULL(SM.BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL &= "                                                                   ISNULL(SM.BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(SM.BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        SQL &= "                                                                   ISNULL(CONVERT(nvarchar(4), SM.Vehicle.Year), '') AS VehicleYear, SM.VehicleMakeName(SM.Vehicle.VehicleId) AS VehicleMake,"
        SQL &= "                                                                           SM.VehicleModelName(SM.Vehicle.VehicleId) AS VehicleModel, ISNULL(SM.Vehicle.UnitNo, '') AS UnitNo, Vehicle.VehicleID,Customers.CustId,"
        SQL &= "                                                                           ISNULL(SM.Customers.FirstName, '') AS FirstName,ISNULL(SM.Customers.LastName, '') AS LastName,  SM.fnGetCompanyNameByCustId(Customers.CustID)  AS Company"
        SQL &= "                                          FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                   SM.Customers ON SM.BOT_Mobile_MPI_Header.CustID = SM.Customers.CustId INNER JOIN"
        SQL &= "                                                                   SM.Vehicle ON SM.BOT_Mobile_MPI_Header.VehicleID = SM.Vehicle.VehicleId"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In dt.Rows

            Dim Inspection As New InspectionItem

            Inspection.MPIID = Row("MPIID")
            Inspection.Title = Row("ReportTitle")
            Inspection.DateTimeStamp = CheckDbNull(Row("InspectionDate"), CDate("1900-01-01"))
            Inspection.Status = Row("InspectionStatus")
            Inspection.GreenTotal = Row("GreenTotal")
            Inspection.YellowTotal = Row("YellowTotal")
            Inspection.RedTotal = Row("RedTotal")
            ' The technician carries only the name text stored on the header, not an employee
            ' lookup.
            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = Row("Technician")

            Inspection.Customer = New CustomerItem
            Inspection.Customer.CustomerID = Row("CustID")
            Inspection.Customer.FirstName = Row("FirstName")
            Inspection.Customer.LastName = Row("LastName")
            Inspection.Customer.Company = Row("Company")


            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = Row("VehicleID")
            Inspection.Vehicle.Year = Row("VehicleYear")
            Inspection.Vehicle.Make = Row("VehicleMake")
            Inspection.Vehicle.Model = Row("VehicleModel")
            Inspection.Vehicle.UnitNumber = Row("UnitNo")

            ' Only the repair order ID is set here, unlike GetInspectionHeader, which loads the
            ' full work order.
            If Not IsDBNull(Row("RepairOrderID")) Then Inspection.WorkOrder = New WorkOrderItem(Row("RepairOrderID"))


            Inspections.Add(Inspection)

        Next

        Return Inspections
    End Function

    ''' <summary>
    ''' MPIID lives on the detail table, so images are joined to their detail rows in order to
    ''' filter by inspection. A null IsVideo is read as 0. ImageUnique is converted to text, and a
    ''' null value becomes ''. Every image is tagged as an MPIDetail image.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim ImageList As New List(Of ImageItem)

        Dim SQL As String = String.Empty
        SQL &= " SELECT        SM.BOT_Mobile_MPIImage.MPIImageID, SM.BOT_Mobile_MPIImage.MPIDetailID, ISNULL(IsVideo, 0) AS IsVideo,"
        SQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), SM.BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SQL &= " FROM            SM.BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                          SM.BOT_Mobile_MPI_Detail ON SM.BOT_Mobile_MPIImage.MPIDetailID = SM.BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= " WHERE MPIID = {0}"

        SQL = String.Format(SQL, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In dt.Rows

            Dim Image As ImageItem = New ImageItem(Row("MPIImageID"), Row("MPIDetailID"), Row("ImageUnique"), ImageItem.ImageType.MPIDetail, Row("IsVideo"))
            ImageList.Add(Image)

        Next

        Return ImageList

    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty

        SQL &= "         DECLARE @MPIID int"
        SQL &= "         SET @MPIID = {0}"

        SQL &= "         SELECT     MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, RecommendText,"
        SQL &= "         Note, Decision, CalculatedDecision, ISNULL(SequenceNo, 0) AS SequenceNo"
        SQL &= "         FROM         SM.BOT_Mobile_MPI_Detail"
        SQL &= "         WHERE MPIID = @MPIID"

        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    ''' <summary>
    ''' Returns a single-row (or empty) DataTable for upload. A header whose customer or vehicle row
    ''' is missing yields no row because of the inner joins.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable

        Dim SQL As String = String.Empty

        SQL &= "         DECLARE @MPIID int"
        SQL &= "         DECLARE @ShopPhone nvarchar(20)"
        SQL &= "         SET @MPIID = {0}"
        ' The shop phone is cast to nvarchar(20), which cuts longer values, and then stripped of
        ' '(', ' ', '-' and ')'. For example, "(555) 123-4567" becomes "5551234567". A missing
        ' setting leaves @ShopPhone null.
        SQL &= "         SET @ShopPhone = (SELECT REPLACE(REPLACE(REPLACE(REPLACE(CAST([Value] AS nvarchar(20)),'(',''),' ',''),'-',''),')','') FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Phone')"

        SQL &= "         SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.MPITypeID, BOT_Mobile_MPI_Header.RepairNumber, BOT_Mobile_MPI_Header.RepairOrderId,"
        SQL &= "         BOT_Mobile_MPI_Header.CustID, BOT_Mobile_MPI_Header.VehicleID, Customers.FirstName AS CustomerFirstName, Customers.LastName AS CustomerLastName,"
        SQL &= "         SM.fnGetCompanyNameByCustId(BOT_Mobile_MPI_Header.CustID) AS CustomerCompany, ISNULL(CONVERT(nvarchar(4), Vehicle.Year), '') AS VehicleYear,"
        SQL &= "         SM.VehicleMakeName(Vehicle.VehicleId) AS VehicleMake, SM.VehicleModelName(Vehicle.VehicleId) AS VehicleModel, BOT_Mobile_MPI_Header.Odometer,"
        SQL &= "         BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal,"
        ' Style 120 turns the timestamp into "yyyy-mm-dd hh:mi:ss" text, so the upload receives a
        ' fixed string format rather than a DateTime.
        SQL &= "         BOT_Mobile_MPI_Header.TechnicianID, BOT_Mobile_MPI_Header.Technician, convert(varchar,BOT_Mobile_MPI_Header.DateTimeStamp,120) AS DateTimeStamp, @ShopPhone AS ShopPhone, ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicle.VIN, '') AS VIN, ISNULL(Vehicle.License, '') AS License"
        SQL &= "         FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "         SM.Customers ON BOT_Mobile_MPI_Header.CustID = Customers.CustId INNER JOIN"
        SQL &= "         SM.Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VehicleId"
        SQL &= "         WHERE        (BOT_Mobile_MPI_Header.MPIID = @MPIID)"

        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    ''' <summary>
    ''' Adds a note line item carrying the title and URL to the repair order linked to the
    ''' inspection. Returns True only when that insert ran. It returns False when the header has no
    ''' repair order, when that ID has no SM.RepairOrder row, or when the order is locked.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty

        SQL &= "                              DECLARE @MPIID int"
        SQL &= "                              DECLARE @RepairOrderID int"
        SQL &= "                              DECLARE @LineItemID int"
        SQL &= "                              DECLARE @NoteText nvarchar(255)"
        SQL &= "                              DECLARE @Sequence int"
        SQL &= "                              DECLARE @ReportTitle nvarchar(200)"
        SQL &= " 							  DECLARE @IsSuccess bit = 0"

        SQL &= "                              SET @MPIID = {0}"
        SQL &= "                              SET @ReportTitle = (SELECT TOP 1 ReportTitle FROM SM.BOT_Mobile_MPI_Header WHERE MPIID = @MPIID)"
        ' A missing title falls back to a fixed default. Because @NoteText is nvarchar(255), a
        ' long title plus URL is cut to 255 characters when assigned.
        SQL &= "                              SET @ReportTitle = ISNULL(@ReportTitle, 'AutoInsight Inspection')"
        SQL &= "                              SET @NoteText = @ReportTitle + ': {1}'"
        ' The inner join with SM.RepairOrder means a header pointing at a repair order that no
        ' longer exists leaves @RepairOrderID null, and nothing is inserted.
        SQL &= "                              SET @RepairOrderID = (SELECT TOP 1 BOT_Mobile_MPI_Header.RepairOrderID FROM SM.BOT_Mobile_MPI_Header INNER JOIN SM.RepairOrder ON BOT_Mobile_MPI_Header.RepairOrderID = RepairOrder.RepairOrderID  WHERE MPIID = @MPIID)"
        SQL &= "                              SET @Sequence = (SELECT ISNULL(MAX(Sequence),0) + 10 FROM SM.RepairOrderLineItemSequence WHERE RepairOrderID = @RepairOrderID)"

        SQL &= "                              IF (@RepairOrderID IS NOT NULL)"
        SQL &= "                              BEGIN"

        ' Any lock row for the order whose ComputerName has no ':' blocks the insert. Lock rows
        ' containing ':' are ignored by this check.
        SQL &= " 								IF NOT EXISTS(SELECT TOP 1 LockID FROM SM.Lock WHERE RepairOrderId = @RepairOrderID AND ComputerName NOT LIKE '%:%')"
        SQL &= " 									BEGIN"
        ' The LineItem row is inserted first so that SCOPE_IDENTITY returns its ID. The note and
        ' sequence rows that follow both reference that ID. The sequence row places the note at
        ' -999.
        SQL &= " 										INSERT INTO [SM].[LineItem] ([AcctClassId], [CategoryId], [Description], [Cost], [Sale], [TaxExempt], [NoCommission], [FixedCommission], [CannedJobId], [OrderRevisionId])"
        SQL &= " 										VALUES		(NULL, NULL, @Notetext,0,0,0,0,0,NULL,NULL);"
        SQL &= " 										SET @LineItemID = (SELECT SCOPE_IDENTITY())"
        SQL &= " 										EXEC [SM].[NoteItemInsert] @LineItemID,@NoteText,1"
        SQL &= " 										INSERT INTO SM.RepairOrderLineItemSequence (LineItemId, Sequence, RepairOrderId)"
        SQL &= " 										VALUES		(@LineItemID, -999, @RepairOrderId)"
        SQL &= " 										SET @IsSuccess = 1"
        SQL &= " 									END "
        SQL &= "                              END"
        SQL &= " 							 SELECT @IsSuccess AS IsSuccess"

        ' URL goes inside the quoted literal '{1}', so its single quotes are doubled to keep the
        ' batch well formed. For example, it's becomes it''s.
        SQL = String.Format(SQL, MPIID, Replace(URL, "'", "''"))

        ' The batch ends by selecting the @IsSuccess bit, and the scalar 1 or 0 is converted to
        ' the Boolean result.
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    ''' <summary>
    ''' Writes only the status column. Every other header field stays as stored. Quotes in the
    ''' status are doubled because the value sits inside a SQL string literal.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        Dim SQL As String = String.Format("UPDATE SM.BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Replace(Inspection.Status, "'", "''"))
        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub

    ''' <summary>
    ''' Builds red, yellow and green counts and picture requirements for one inspection. The outer
    ''' SELECT is an aggregate without GROUP BY, so it always yields exactly one row. An inspection
    ''' with no details therefore still returns a ScoreCardItem, with null sums read as 0 below.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem

        Dim ScoreCard As ScoreCardItem = Nothing

        Dim SQL As String = String.Empty
        SQL &= "             DECLARE @MPIID int = {0}"
        ' Each rule comes from SM.SharedSettings with a default when the key is missing. By
        ' default the overall rule check is off, notes and recommendations are required, and the
        ' picture ratios are 1.5 for red, 0.5 for yellow and 0.1 for green.
        SQL &= "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL &= "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL &= "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL &= "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL &= "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL &= "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL &= "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL &= "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL &= "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SM.SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"

        ' This is 1 when any vehicle image row exists for the inspection's vehicle, and 0
        ' otherwise, including when the header itself is missing.
        SQL &= "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        SQL &= "                                                         FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                                  SM.BOT_Mobile_VehicleImage ON SM.BOT_Mobile_MPI_Header.VehicleID = SM.BOT_Mobile_VehicleImage.VehicleID"
        SQL &= "                                                         WHERE MPIID = @MPIID), 0)"


        SQL &= "             DECLARE @Technician nvarchar(200) = ISNULL(("
        SQL &= "                                                 SELECT TOP 1 Technician"
        SQL &= "                                                 FROM SM.BOT_Mobile_MPI_Header"
        SQL &= "                                                 WHERE MPIID = @MPIID"
        SQL &= "                                             ), '')"



        ' Decision 3 counts as red, 2 as yellow and 1 as green, and other values fall in no
        ' bucket. Required pictures equal CEILING(ratio × item count). For example, 3 red items ×
        ' 1.5 = 4.5, which gives 5; 3 green items × 0.1 = 0.3, which gives 1; and 0 items gives 0.
        SQL &= "             SELECT"
        SQL &= "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SQL &= "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' A null Note or RecommendText makes LEN null, so the comparison fails and the item is not
        ' counted. Because LEN ignores trailing spaces, text made only of spaces also counts as
        ' empty.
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
        ' The inner query yields one row per detail with its image count. The LEFT JOIN gives
        ' details without images a count of 0, since COUNT skips the null image IDs. The grouping
        ' keeps a detail with several images from being counted several times in the colour
        ' totals.
        SQL &= "              FROM ("
        SQL &= "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "                     FROM SM.BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "                             SM.BOT_Mobile_MPIImage ON SM.BOT_Mobile_MPI_Detail.MPIDetailID = SM.BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "                     WHERE MPIID = @MPIID"
        SQL &= "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= "              ) t"

        SQL = String.Format(SQL, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If dt.Rows.Count = 1 Then

            ScoreCard = New ScoreCardItem

            Dim Row As DataRow = dt.Rows(0)
            ' The rule flags and Technician are read without CheckDbNull because ISNULL in the
            ' batch guarantees they are set. The SUM-based columns go through CheckDbNull because
            ' they are null when the inspection has no detail rows.
            ScoreCard.isPassedRuleCheckRequired = Row("IsPassedRuleCheckRequired")

            ScoreCard.totalRed = CheckDbNull(Row("TotalRed"), 0)
            ScoreCard.totalRedWithRecs = CheckDbNull(Row("TotalRedWithRecs"), 0)
            ScoreCard.totalRedWithNotes = CheckDbNull(Row("TotalRedWithNote"), 0)
            ScoreCard.totalRedPictures = CheckDbNull(Row("TotalRedPictures"), 0)

            ScoreCard.totalYellow = CheckDbNull(Row("TotalYellow"), 0)
            ScoreCard.totalYellowWithRecs = CheckDbNull(Row("TotalYellowWithRecs"), 0)
            ScoreCard.totalYellowWithNotes = CheckDbNull(Row("TotalYellowWithNote"), 0)
            ScoreCard.totalYellowPictures = CheckDbNull(Row("TotalYellowPictures"), 0)

            ScoreCard.totalGreen = CheckDbNull(Row("TotalGreen"), 0)
            ScoreCard.totalGreenPictures = CheckDbNull(Row("TotalGreenPictures"), 0)

            ScoreCard.ruleRedNote = Row("IsRedNoteRequired")
            ScoreCard.ruleRedRec = Row("IsRedRecRequired")
            ScoreCard.ruleYellowNote = Row("IsYellowNoteRequired")
            ScoreCard.ruleYellowRec = Row("IsYellowRecRequired")

            ScoreCard.ruleRedPicturesRequired = CheckDbNull(Row("RedPicturesRequired"), 0)
            ScoreCard.ruleYellowPicturesRequired = CheckDbNull(Row("YellowPicturesRequired"), 0)
            ScoreCard.ruleGreenPicturesRequired = CheckDbNull(Row("GreenPicturesRequired"), 0)

            ScoreCard.isVehicleImageRequired = Row("IsVehicleImageRequired")
            ScoreCard.isVehicleImage = Row("IsVehicleImage")

            ScoreCard.Technician = Row("Technician")

        End If

        Return ScoreCard

    End Function


#End Region

End Class
