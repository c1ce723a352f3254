' Reads and writes vehicle inspections, kiosk lists and setup data for ShopManagement through
' _DatabaseConnection, formatting each SQL statement as a string in which text values pass through
' Parameter and numeric IDs are inserted directly. An inspection is stored as a header row in
' BOT_Mobile_MPI_Header, point rows in BOT_Mobile_MPI_Detail keyed by MPIID, and image rows tied
' to points through MPIDetailID. The list, upload and work-order queries also join the customer,
' vehicle and repair-order tables and limit rows by GetLocationID. The score card totals the same
' point and image rows against rule values from SharedSettings. The setup methods find the SQL
' Server address for mobile clients and create the BOT_SELRATIX ODBC data source, which is the
' same name GetMobileConfigInfo reads back from the registry.
Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        ' Adds one canned job to the kiosk popular-job list; the ID is written as a quoted
        ' literal, so it passes through Parameter like the other text values.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{0}')", Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        Dim Command As String = String.Empty
        Command += "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        Command += " VALUES ('{0}', '{1}', '{2}')"
        ' The three Parameter results fill the quoted placeholders in column order, so the format
        ' indexes must stay matched to the column list on the line that names the columns.
        Command = String.Format(Command, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(Command)
    End Sub


    ''' <summary>
    ''' Returns the points of one inspection in SequenceNo order; an MPIID with no detail rows gives
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(ByVal MPIID As Integer) As System.Collections.Generic.List(Of InspectionPointItem)
        Dim Items As New List(Of InspectionPointItem)

        Dim Command As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
        For Each Row As DataRow In DT.Rows
            Dim Point As New InspectionPointItem
            ' These assignments rely on implicit conversion, so every column read here except
            ' MPIPointID must be non-NULL for the row to load.
            Point.MPIDetailID = Row("MPIDetailID")
            Point.Category = Row("Category")
            Point.GroupName = Row("GroupName")
            Point.MonthInterval = Row("MonthInterval")
            Point.MileInterval = Row("MileInterval")
            Point.Description = Row("Description")
            Point.RecommendText = Row("RecommendText")
            Point.Note = Row("Note")
            ' Decision is stored as a number and converted to Integer first, then cast to
            ' PointDecision; the cast does not reject a number that matches no named member.
            Point.Decision = CType(CInt(Row("Decision")), InspectionPointItem.PointDecision)
            Point.Sequence = Row("SequenceNo")
            ' A point with no MPIPointID gets -1, so callers can test for that value instead of
            ' handling DBNull.
            Point.MPIPointID = CheckDbNull(Row("MPIPointID"), -1)
            Items.Add(Point)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Returns an empty InspectionItem rather than Nothing when the MPIID matches zero rows or more
    ''' than one, so callers must check a field such as WorkOrder to tell whether it loaded.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(ByVal MPIID As Integer) As InspectionItem
        Dim Item As New InspectionItem
        Dim Command As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
        If DT.Rows.Count = 1 Then
            Dim Row As DataRow = DT.Rows(0)
            Item.MPIID = MPIID
            ' Work order, customer and vehicle are each loaded in full through their own Get
            ' method from the ID converted to text, so one header read runs several more queries.
            Item.WorkOrder = GetWorkOrder(New WorkOrderItem(Row("RepairOrderID").ToString))
            Item.Customer = GetCustomer(New CustomerItem(Row("CustID").ToString))
            Item.Vehicle = GetVehicle(New VehicleItem(Row("VehicleID").ToString))
            ' The technician is optional; when TechnicianID is NULL, Item.Technician is left
            ' unset.
            If Not IsDBNull(Row("TechnicianID")) Then
                Item.Technician = GetEmployee(New EmployeeItem(Row("TechnicianID").ToString))
            End If
            ' MPIHeaderID is filled from the MPITypeID column, not from a header key.
            Item.MPIHeaderID = Row("MPITypeID")
            Item.Odometer = Row("Odometer")
            Item.DateTimeStamp = Row("DateTimeStamp")
            ' NULL columns take these defaults: a total of 0, an empty title and status, no start or
            ' end time, and an empty revision ID.
            Item.OrderTotalBeforeInspection = CheckDbNull(Row("OrderTotalBeforeInspection"), 0)
            Item.Title = CheckDbNull(Row("ReportTitle"), String.Empty)
            Item.Status = CheckDbNull(Row("InspectionStatus"), String.Empty)
            Item.StartDateTime = CheckDbNull(Row("StartDateTime"), Nothing)
            Item.EndDateTime = CheckDbNull(Row("EndDateTime"), Nothing)
            Item.OrderRevisionID = CheckDbNull(Row("OrderRevisionID"), String.Empty)

        End If
        Return Item
    End Function

    ''' <summary>
    ''' Lists the inspection headers of the current location, with only the customer, vehicle and
    ''' technician fields needed for a list, not the full objects.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As System.Collections.Generic.List(Of InspectionItem)
        Dim Items As New List(Of InspectionItem)
        Dim Command As String = String.Empty
        ' CONVERT style 101 turns the timestamp into mm/dd/yyyy text, so DateTimeStamp later holds
        ' only the date, with the time of day dropped.
        Command += "          SELECT      BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        Command += "                      BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        Command += "                      ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        Command += "                      ISNULL(CONVERT(nvarchar(4), CustomerVehicle.WcYear), '') AS VehicleYear, ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake,"
        Command += "                              ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, CustomerVehicle.UniqueID AS VehicleID, CustomerMember.UniqueId AS CustID,"
        ' Company is always an empty string in this list.
        Command += "                              ISNULL(CustomerMember.NameFirst, '') AS FirstName, ISNULL(CustomerMember.NameLast, '') AS LastName,  ''  AS Company"
        Command += "          FROM        BOT_Mobile_MPI_Header INNER JOIN"
        ' Both joins are inner joins, so a header whose customer member or vehicle row is missing
        ' is left out of the list.
        Command += "                      CustomerMember ON BOT_Mobile_MPI_Header.CustID = CustomerMember.UniqueId INNER JOIN"
        Command += "                      CustomerVehicle ON BOT_Mobile_MPI_Header.VehicleID = CustomerVehicle.UniqueId"
        Command += "          WHERE  BOT_Mobile_MPI_Header.LocationID = {0} "

        Command = String.Format(Command, GetLocationID())
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
        For Each Row As DataRow In DT.Rows
            Dim Item As New InspectionItem
            Item.MPIID = Row("MPIID")
            Item.Title = Row("ReportTitle")
            ' InspectionDate arrives as date text and is converted implicitly when it is assigned.
            Item.DateTimeStamp = Row("InspectionDate")
            Item.Status = Row("InspectionStatus")
            Item.GreenTotal = Row("GreenTotal")
            Item.YellowTotal = Row("YellowTotal")
            Item.RedTotal = Row("RedTotal")

            ' Only the technician's name is known here, so the other EmployeeItem fields keep
            ' their defaults.
            Item.Technician = New EmployeeItem
            Item.Technician.Name = Row("Technician")
            Item.Customer = New CustomerItem
            Item.Customer.CustomerID = Row("CustID").ToString
            Item.Customer.FirstName = Row("FirstName")
            Item.Customer.LastName = Row("LastName")
            Item.Customer.Company = Row("Company")
            Item.Vehicle = New VehicleItem
            Item.Vehicle.VehicleID = Row("VehicleID").ToString
            Item.Vehicle.Year = Row("VehicleYear")
            Item.Vehicle.Make = Row("VehicleMake")
            Item.Vehicle.Model = Row("VehicleModel")
            ' A NULL RepairOrderID leaves WorkOrder unset; otherwise the WorkOrderItem holds only
            ' the ID, unlike GetInspectionHeader, which loads the whole order.
            If Not IsDBNull(Row("RepairOrderID")) Then
                Item.WorkOrder = New WorkOrderItem(Row("RepairOrderID").ToString)
            End If

            Items.Add(Item)
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Collects the images of every point of one inspection; images whose MPIDetailID has no detail
    ''' row are dropped by the inner join.
    ''' </summary>
    Public Overrides Function GetInspectionImages(ByVal MPIID As Integer) As System.Collections.Generic.List(Of ImageItem)
        Dim Items As New List(Of ImageItem)
        Dim Command As String = String.Empty
        Command += " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to text and becomes an empty string when NULL, so the CStr on
        ' it below cannot meet DBNull.
        Command += "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        Command += " FROM            BOT_Mobile_MPIImage INNER JOIN"
        Command += "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        Command += " WHERE MPIID = {0}"
        Command = String.Format(Command, MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
        For Each Row As DataRow In DT.Rows
            ' Each image is tagged as an MPIDetail image and carries the ID of its point, so
            ' callers can group images by point.
            Dim Item As New ImageItem(CStr(Row("MPIImageID")), CStr(Row("MPIDetailID")), CStr(Row("ImageUnique")), ImageItem.ImageType.MPIDetail)
            Items.Add(Item)
        Next
        Return Items
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(ByVal MPIID As Integer) As System.Data.DataTable
        Dim Command As String = String.Empty
        Command += "         DECLARE @MPIID int"
        Command += "         SET @MPIID = {0}"
        ' LastMiles and LastDate default to an empty string when NULL, which SQL Server converts
        ' to the column's own type.
        Command += "         SELECT     MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, Description, ISNULL(LastMiles,'') AS LastMiles, ISNULL(LastDate,'') AS LastDate, MilesPercent, DatePercent, FinalPercent, RecommendText,"
        Command += "         Note, Decision, CalculatedDecision, ISNULL(SequenceNo, 0) AS SequenceNo"
        Command += "         FROM         BOT_Mobile_MPI_Detail"
        ' There is no ORDER BY here, so unlike GetInspectionDetails the row order is not
        ' guaranteed; SequenceNo is returned, with NULL as 0, for callers to sort on.
        Command += "         WHERE MPIID = @MPIID"
        Command = String.Format(Command, MPIID)
        Return _DatabaseConnection.FillDataTable(Command)
    End Function

    ''' <summary>
    ''' Builds the single upload header row for one inspection, joining customer member, customer
    ''' and vehicle rows, and adds the shop phone of the current location.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(ByVal MPIID As Integer) As System.Data.DataTable
        Dim Command As String = String.Empty
        Command += "         DECLARE @MPIID int"
        Command += "         DECLARE @ShopPhone nvarchar(20)"
        Command += "         SET @MPIID = {0}"
        ' The phone has parentheses, spaces and hyphens removed, so "(555) 123-4567" becomes
        ' "5551234567"; placeholder {1} is the location ID and {0} the MPIID.
        Command += "         SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE(Phone, '(', '') , ')', '') , ' ', '') , '-', '') AS Phone FROM Location WHERE LocationId= {1})"
        Command += "         SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.MPITypeID, BOT_Mobile_MPI_Header.RepairNumber, BOT_Mobile_MPI_Header.RepairOrderId,"
        Command += "             CAST(BOT_Mobile_MPI_Header.CustID AS nvarchar(50)) AS CustID, CAST(BOT_Mobile_MPI_Header.VehicleID AS nvarchar(50)) AS VehicleID, ISNULL(CustomerMember.NameLast, '') AS CustomerLastName, ISNULL(CustomerMember.NameFirst, '') AS CustomerFirstName,"
        ' VehicleYear is not wrapped in ISNULL like the other text columns, so it can come back as
        ' DBNull.
        Command += "             ISNUll(Customer.CompanyName, '') AS CustomerCompany, CustomerVehicle.WcYear AS VehicleYear,"
        Command += "             ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake, ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, BOT_Mobile_MPI_Header.Odometer,"
        Command += "             BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal,"
        Command += "             ISNULL(BOT_Mobile_MPI_Header.TechnicianID,'') AS TechnicianID, ISNULL(BOT_Mobile_MPI_Header.Technician,'') AS Technician, BOT_Mobile_MPI_Header.DateTimeStamp, @ShopPhone AS ShopPhone,"
        Command += "             ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(CustomerVehicle.VIN, '') AS VIN, ISNULL(CustomerVehicle.Plate, '') AS License"
        Command += "         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        Command += "             CustomerMember ON BOT_Mobile_MPI_Header.CustID = CustomerMember.UniqueId INNER JOIN"
        ' All three joins are inner joins, so the header yields no row when any of the customer
        ' member, customer or vehicle rows is missing.
        Command += "             Customer ON CustomerMember.CustomerId = Customer.CustomerId INNER JOIN CustomerVehicle ON BOT_Mobile_MPI_Header.VehicleID = CustomerVehicle.UniqueId"
        Command += "         WHERE        (BOT_Mobile_MPI_Header.MPIID = @MPIID)"
        Command = String.Format(Command, MPIID, GetLocationID)
        Return _DatabaseConnection.FillDataTable(Command)
    End Function

    ''' <summary>
    ''' Appends the inspection link on a new line to the public comment of the repair order tied to
    ''' this inspection, within the current location.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean
        Dim Command As String = String.Empty
        Command += " 		DECLARE @MPIID int"
        Command += " 		DECLARE @InspectionLink nvarchar(1000)"
        ' The placeholders are used out of order: {0} is the location ID, {1} the MPIID and {2}
        ' the URL passed through Parameter.
        Command += " 		SET @MPIID = {1}"
        Command += " 		SET @InspectionLink = '{2}'"
        Command += " 		UPDATE srHeader"
        ' ISNULL keeps an empty comment from turning the whole concatenation into NULL, and
        ' CHAR(13)+CHAR(10) puts the link on its own line after existing text.
        Command += " 			SET PublicComment = ISNULL(PublicComment, '') + CHAR(13) + CHAR(10) + @InspectionLink"
        Command += " 		FROM srHeader"
        Command += " 				INNER JOIN BOT_Mobile_MPI_Header ON srHeader.SrOrderId = BOT_Mobile_MPI_Header.RepairOrderId"
        Command += " 		WHERE SrHeader.LocationID = {0}  AND BOT_Mobile_MPI_Header.MPIID =  @MPIID "
        Command = String.Format(Command, GetLocationID(), MPIID, Parameter(URL))
        _DatabaseConnection.Execute(Command)
        ' Returns True whether or not any work-order row matched; an exception from Execute
        ' reaches the caller instead.
        Return True
    End Function

    Public Overrides Sub UpdateInspectionHeader(ByVal Inspection As InspectionItem)
        ' Writes the status and the four colour totals of one header; only the status is quoted
        ' text, and the totals and MPIID are formatted as plain numbers.
        Dim Command As String = String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal,
                                                                         Inspection.GreenTotal, Inspection.NoneTotal)
        _DatabaseConnection.Execute(Command)
    End Sub

    ''' <summary>
    ''' Builds a score card for one inspection: counts of points by decision, how many have notes,
    ''' recommendations and images, and how many images the rules require.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(ByVal MPIID As Integer) As ScoreCardItem
        ' Stays Nothing unless the query returns exactly one row; the outer SELECT is an aggregate
        ' without GROUP BY, so it gives one row even for an inspection with no points.
        Dim Item As ScoreCardItem = Nothing

        Dim Command As String = String.Empty
        Command += " 			  DECLARE @MPIID int"
        Command += "                      DECLARE @IsPassedRuleCheckRequired bit"
        Command += "                      DECLARE @IsRedNoteRequired bit"
        Command += "                      DECLARE @IsRedRecRequired bit"
        Command += "                      DECLARE @RedPicturesRequired decimal(9,2)"
        Command += "                      DECLARE @IsYellowNoteRequired bit "
        Command += "                      DECLARE @IsYellowRecRequired bit "
        Command += "                      DECLARE @YellowPicturesRequired decimal(9,2)"
        Command += "                      DECLARE @GreenPicturesRequired decimal(9,2)"
        Command += "                      DECLARE @IsVehicleImageRequired bit"
        Command += "                      DECLARE @IsVehicleImage bit"
        Command += "                      DECLARE @Technician nvarchar(200)"
        Command += " 			  SET @MPIID = {0}"
        ' Each rule is read from SharedSettings, with a default when the key is missing: the rule
        ' check is off, the note, recommendation and vehicle-picture rules are on, and the picture
        ' ratios are 1.5 red, 0.5 yellow and 0.1 green.
        Command += "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        Command += "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        Command += "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        Command += "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        Command += "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        Command += "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        Command += "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        Command += "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        Command += "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' This flag is 1 when any image exists for the inspection's vehicle, not only images taken
        ' during this inspection.
        Command += "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        Command += "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        Command += "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        Command += "                                                                  WHERE MPIID = @MPIID), 0)"
        Command += "               SET @Technician  = ISNULL(("
        Command += "                                                   SELECT TOP 1 Technician"
        Command += "                                                   FROM BOT_Mobile_MPI_Header"
        Command += "                                                   WHERE MPIID = @MPIID"
        Command += "                                               ), '')"
        Command += "                      SELECT"
        Command += "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' Decision 3 is counted as red, 2 as yellow and 1 as green; other values fall into no
        ' total.
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END), 0) AS TotalRed,"
        ' LEN returns NULL for a NULL text and ignores trailing spaces, so a missing or blank-only
        ' note or recommendation is not counted.
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END), 0) AS TotalRedWithRecs,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END), 0) AS TotalRedWithNote,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END), 0) AS TotalRedPictures,"
        Command += "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        Command += "                              @IsRedRecRequired AS IsRedRecRequired,"
        ' Required pictures are the ratio times the point count, rounded up: 3 red points at 1.5
        ' need CEILING(4.5) = 5, 3 yellow at 0.5 need 2, 7 green at 0.1 need 1, and zero points
        ' need 0.
        Command += "                              CAST(CEILING(@RedPicturesRequired *  ISNULL(SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END), 0)) AS int)  AS RedPicturesRequired,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END), 0) AS TotalYellow,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END), 0) AS TotalYellowWithRecs,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END), 0) AS TotalYellowWithNote,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END), 0) AS TotalYellowPictures,"
        Command += "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
        Command += "                              @IsYellowRecRequired AS IsYellowRecRequired,"
        Command += "                              CAST(CEILING(@YellowPicturesRequired * ISNULL(SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END), 0)) AS int) AS YellowPicturesRequired,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END), 0) AS TotalGreen,"
        Command += "                              ISNULL(SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END), 0) AS TotalGreenPictures,"
        Command += "                              CAST(CEILING(@GreenPicturesRequired * ISNULL(SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END), 0)) AS int) AS GreenPicturesRequired,"
        Command += "                              @IsVehicleImage AS IsVehicleImage,"
        Command += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        Command += " 					@Technician As Technician"
        Command += "                       FROM ("
        ' The inner query gives one row per point with its image count; the LEFT OUTER JOIN keeps
        ' points without images at a count of 0, so they still add to the point totals.
        Command += "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        Command += "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        Command += "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        Command += "                              WHERE MPIID = @MPIID"
        Command += "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        Command += "                       ) t"

        Command = String.Format(Command, MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(Command)
        ' Each field is copied by implicit conversion; the bit columns become the rule flags, and
        ' the picture requirements come back as whole numbers because of the CAST to int.
        If DT.Rows.Count = 1 Then
            Item = New ScoreCardItem
            Dim Row As DataRow = DT.Rows(0)
            Item.isPassedRuleCheckRequired = Row("IsPassedRuleCheckRequired")
            Item.totalRed = Row("TotalRed")
            Item.totalRedWithRecs = Row("TotalRedWithRecs")
            Item.totalRedWithNotes = Row("TotalRedWithNote")
            Item.totalRedPictures = Row("TotalRedPictures")
            Item.totalYellow = Row("TotalYellow")
            Item.totalYellowWithRecs = Row("TotalYellowWithRecs")
            Item.totalYellowWithNotes = Row("TotalYellowWithNote")
            Item.totalYellowPictures = Row("TotalYellowPictures")
            Item.totalGreen = Row("TotalGreen")
            Item.totalGreenPictures = Row("TotalGreenPictures")
            Item.ruleRedNote = Row("IsRedNoteRequired")
            Item.ruleRedRec = Row("IsRedRecRequired")
            Item.ruleYellowNote = Row("IsYellowNoteRequired")
            Item.ruleYellowRec = Row("IsYellowRecRequired")
            Item.ruleRedPicturesRequired = Row("RedPicturesRequired")
            Item.ruleYellowPicturesRequired = Row("YellowPicturesRequired")
            Item.ruleGreenPicturesRequired = Row("GreenPicturesRequired")
            Item.isVehicleImageRequired = Row("IsVehicleImageRequired")
            Item.isVehicleImage = Row("IsVehicleImage")
            Item.Technician = Row("Technician")

        End If

        Return Item
    End Function

    ''' <summary>
    ''' Saves the decision, recommendation and note of one point, with the enum written as its
    ''' integer value.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(ByVal Point As InspectionPointItem)
        Dim Command As String = String.Empty
        Command += " 			 UPDATE BOT_Mobile_MPI_Detail"
        Command += " 						SET Decision = {1},"
        Command += " 							RecommendText = '{2}',"
        Command += " 							Note = '{3}'"
        Command += " 			WHERE MPIDetailID = {0}"
        Command = String.Format(Command, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))
        ' The update goes through ExecuteAsync rather than Execute, and nothing here waits on or
        ' checks its result.
        _DatabaseConnection.ExecuteAsync(Command)
    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(ByVal Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(ByVal Point As InspectionPointItem, ByVal Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new FeatureSetSelratix on each call, describing which features this implementation
    ''' supports.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Dim Result As New FeatureSetSelratix
        Return Result
    End Function

    ''' <summary>
    ''' Builds the connection details mobile clients use to reach this SQL Server, with the address
    ''' taken from the ODBC data source when possible and the port from the server itself.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim MC As New MobileConfigItem
        MC.IsConnectRequired = False


        ' Get the server name from the registry
        Dim OdbcServer As String = String.Empty
        Try
            ' GetValue returns "" when the value is missing and Nothing when the key is missing;
            ' in the second case Contains throws and the Catch ignores it, leaving the address
            ' unset.
            OdbcServer = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\BOT_SELRATIX", "SERVER", "")
            ' Only a server value containing a dot is taken as the address, so a plain machine
            ' name with no dot falls through to the server query.
            If OdbcServer.Contains(".") Then
                MC.IPAddress = OdbcServer
            End If
        Catch ex As Exception

        End Try
        ' If the IP address is not set yet, get the IP address of the SQL server the slow way
        Dim Command As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null  AND local_net_address NOT LIKE '169.254.%'"
        ' The query lists the server's local addresses and ports, leaving out link-local 169.254
        ' addresses; only the row returned by FillDataRow is used.
        Dim DR As DataRow = _DatabaseConnection.FillDataRow(Command)
        If DR IsNot Nothing Then
            ' An address found in the registry takes priority, but the port always comes from this
            ' row; in VB a Nothing string also equals String.Empty here.
            If MC.IPAddress = String.Empty Then
                MC.IPAddress = DR("local_net_address")
            End If
            MC.Port = DR("local_tcp_port")
        End If
        Return MC
    End Function

    ''' <summary>
    ''' Asks the user for a SQL Server and database, then creates the BOT_SELRATIX ODBC data source
    ''' with the user name and password from GetDatabaseConnectionSettings.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim Result As String = String.Empty

        Dim Connection As New SQLServerConnectionDialog(GetDatabaseConnectionSettings, String.Empty, "TWret")
        Connection.ShowDialog()
        ' A cancelled dialog returns an empty string and creates nothing, so callers can treat an
        ' empty result as no connection.
        If Connection.IsCancelled = False Then
            Result = "BOT_SELRATIX"
            OdbcHelper.CreateSQLServerODBC(Result, Connection.ServerName, Connection.Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
        End If

        Return Result
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub


End Class
