' Reads and writes vehicle inspection data (headers, inspection points, images and a score card)
' and kiosk job and upsell rows, all on SQL Server. Each method builds its statement as a
' formatted string and runs it through _DatabaseConnection. Queries that list inspections, build
' upload headers or link an inspection to a repair order are limited to the current location
' through GetLocationID. The score card query combines rule settings from SharedSettings with
' per-decision counts, so callers can check required notes, recommendations and pictures.
' Install-time code creates the BOT_SELRATIX ODBC DSN, and GetMobileConfigInfo reads that DSN's
' registry entry before it falls back to SQL connection data.
Imports System.Data.Odbc
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


#Region "Mobile Structured Kiosk"
    ''' <summary>
    ''' Adds one kiosk popular-job row per call, keyed by the canned job ID. The ID is passed
    ''' through Utilities.Parameter and quoted as text. Nothing here checks for an existing row, so
    ''' calling this twice with the same job issues two inserts.
    ''' </summary>
    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)

        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{0}')", Utilities.Parameter(CannedJob.CannedJobID)))

    End Sub

    ''' <summary>
    ''' Inserts one kiosk upsell row. Title, description and key each go through Utilities.Parameter
    ''' and sit inside single quotes, so all three are sent as string literals in {0}, {1}, {2}
    ''' order.
    ''' </summary>
    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)

        Dim InsUpsell As String = String.Empty

        InsUpsell += "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        ' The fragments are joined with no separator, so this piece must begin with a space to
        ' keep "[key])" and "VALUES" apart.
        InsUpsell += " VALUES ('{0}', '{1}', '{2}')"

        InsUpsell = String.Format(InsUpsell, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))
        _DatabaseConnection.Execute(InsUpsell)

    End Sub

    ''' <summary>
    ''' Returns the points of one inspection in SequenceNo order. An MPIID with no detail rows gives
    ''' an empty list, not Nothing.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim result As New List(Of InspectionPointItem)

        Dim SelStatement As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim DetailTable As DataTable = _DatabaseConnection.FillDataTable(SelStatement)

        For Each row As DataRow In DetailTable.Rows
            Dim newPoint As New InspectionPointItem

            ' CInt throws on DBNull, so every row needs an MPIDetailID. The text columns use
            ' ToString, which turns DBNull into an empty string.
            newPoint.MPIDetailID = CInt(row.Item("MPIDetailID"))
            newPoint.Category = row.Item("Category").ToString
            newPoint.GroupName = row.Item("GroupName").ToString
            ' MonthInterval, MileInterval and SequenceNo are assigned as raw objects and depend on
            ' implicit conversion to the property types, so a DBNull in these columns fails at
            ' assignment.
            newPoint.MonthInterval = row.Item("MonthInterval")
            newPoint.MileInterval = row.Item("MileInterval")
            newPoint.Description = row.Item("Description").ToString
            newPoint.RecommendText = row.Item("RecommendText").ToString
            newPoint.Note = row.Item("Note").ToString
            ' The stored integer is cast straight to PointDecision. In GetInspectionScoreCard, 1,
            ' 2 and 3 are counted as green, yellow and red.
            newPoint.Decision = CType(row.Item("Decision"), InspectionPointItem.PointDecision)
            newPoint.Sequence = row.Item("SequenceNo")
            ' A null MPIPointID becomes -1 instead of DBNull.
            newPoint.MPIPointID = Utilities.CheckDbNull(row.Item("MPIPointID"), -1)


            result.Add(newPoint)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Loads one inspection header. When the query returns zero rows or more than one, a default
    ''' InspectionItem is returned rather than Nothing, so callers cannot use a Nothing check to
    ''' detect a missing inspection.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim result As New InspectionItem

        Dim SelStatement As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim HeadTable As DataTable = _DatabaseConnection.FillDataTable(SelStatement)

        If HeadTable.Rows.Count = 1 Then
            Dim row As DataRow = HeadTable.Rows(0)

            result.MPIID = MPIID
            ' Work order, customer and vehicle are each loaded with a separate base-class lookup.
            ' Each lookup receives a new item that carries only the ID string, and a technician
            ' adds a fourth lookup.
            result.WorkOrder = GetWorkOrder(New WorkOrderItem((row("RepairOrderID").ToString)))
            result.Customer = GetCustomer(New CustomerItem(row.Item("CustID").ToString))
            result.Vehicle = GetVehicle(New VehicleItem(row.Item("VehicleID").ToString))
            ' The technician is optional. A null TechnicianID leaves result.Technician at its
            ' default.
            If Not IsDBNull(row.Item("TechnicianID")) Then
                result.Technician = GetEmployee(New EmployeeItem(row.Item("TechnicianID").ToString))
            End If
            ' MPIHeaderID is filled from the MPITypeID column, not from the header's own MPIID.
            result.MPIHeaderID = row.Item("MPITypeID")
            result.Odometer = CInt(row.Item("Odometer"))
            result.DateTimeStamp = row.Item("DateTimeStamp")
            ' CheckDbNull substitutes the given fallback for DBNull. A null
            ' OrderTotalBeforeInspection becomes 0, and null title, status and revision become
            ' empty strings.
            result.OrderTotalBeforeInspection = Utilities.CheckDbNull(row("OrderTotalBeforeInspection"), 0)
            result.Title = CStr(Utilities.CheckDbNull(row.Item("ReportTitle"), ""))
            result.Status = CStr(Utilities.CheckDbNull(row.Item("InspectionStatus"), ""))
            ' When CheckDbNull returns Nothing for a null column, CDate turns it into Date's
            ' default value, 12:00:00 AM on 01/01/0001, instead of failing.
            result.StartDateTime = CDate(Utilities.CheckDbNull(row.Item("StartDateTime"), Nothing))
            result.EndDateTime = CDate(Utilities.CheckDbNull(row.Item("EndDateTime"), Nothing))
            result.OrderRevisionID = CStr(Utilities.CheckDbNull(row.Item("OrderRevisionID"), ""))


        End If

        Return result

    End Function

    ''' <summary>
    ''' Lists every inspection at the current location with summary counts. Customer, vehicle and
    ''' technician objects are built straight from the joined row instead of through the lookups
    ''' that GetInspectionHeader uses.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

        Dim result As New List(Of InspectionItem)

        Dim SelInspections As String = String.Empty
        SelInspections += "          SELECT      BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SelInspections += "                      BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SelInspections += "                      ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        SelInspections += "                      ISNULL(CONVERT(nvarchar(4), CustomerVehicle.WcYear), '') AS VehicleYear, ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake,"
        SelInspections += "                              ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, CustomerVehicle.UniqueID AS VehicleID, CustomerMember.UniqueId AS CustID,"
        ' Company is always selected as an empty string, so list entries never carry a company
        ' name.
        SelInspections += "                              ISNULL(CustomerMember.NameFirst, '') AS FirstName, ISNULL(CustomerMember.NameLast, '') AS LastName,  ''  AS Company"
        ' The INNER JOINs drop any inspection whose customer or vehicle row is missing.
        ' GetInspectionHeader has no such join, so an inspection can load by ID yet be absent from
        ' this list.
        SelInspections += "          FROM        BOT_Mobile_MPI_Header INNER JOIN"
        SelInspections += "                      CustomerMember ON BOT_Mobile_MPI_Header.CustID = CustomerMember.UniqueId INNER JOIN"
        SelInspections += "                      CustomerVehicle ON BOT_Mobile_MPI_Header.VehicleID = CustomerVehicle.UniqueId"
        SelInspections += "          WHERE  BOT_Mobile_MPI_Header.LocationID = {0} "
        ' GetLocationID is written without parentheses, and VB still calls it, so the location is
        ' read once per list request.
        SelInspections = String.Format(SelInspections, GetLocationID)

        Dim RecTable As DataTable = _DatabaseConnection.FillDataTable(SelInspections)

        For Each row As DataRow In RecTable.Rows
            Dim newRec As New InspectionItem
            newRec.MPIID = row.Item("MPIID")
            ' ISNULL in the SELECT makes the title, status, name and vehicle text columns
            ' non-null. GreenTotal, YellowTotal and RedTotal have no such wrapper and must hold
            ' values for these assignments to convert.
            newRec.Title = row.Item("ReportTitle")
            newRec.DateTimeStamp = row.Item("InspectionDate")
            newRec.Status = row.Item("InspectionStatus")
            newRec.GreenTotal = row.Item("GreenTotal")
            newRec.YellowTotal = row.Item("YellowTotal")
            newRec.RedTotal = row.Item("RedTotal")

            ' Only the technician's name text is available here, so the EmployeeItem carries no
            ' ID.
            newRec.Technician = New EmployeeItem
            newRec.Technician.Name = row.Item("Technician")

            newRec.Customer = New CustomerItem
            newRec.Customer.CustomerID = row.Item("CustID").ToString
            newRec.Customer.FirstName = row.Item("FirstName")
            newRec.Customer.LastName = row.Item("LastName")
            newRec.Customer.Company = row.Item("Company")

            newRec.Vehicle = New VehicleItem
            newRec.Vehicle.VehicleID = row.Item("VehicleID").ToString
            newRec.Vehicle.Year = row.Item("VehicleYear")
            newRec.Vehicle.Make = row.Item("VehicleMake")
            newRec.Vehicle.Model = row.Item("VehicleModel")

            ' The row may have no repair order. In that case WorkOrder stays unset instead of
            ' holding an item with an empty ID.
            If Not IsDBNull(row.Item("RepairOrderID")) Then
                newRec.WorkOrder = New WorkOrderItem(row.Item("RepairOrderID").ToString())
            End If

            result.Add(newRec)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns every image attached to any detail point of the inspection. The join reaches images
    ''' through their detail row, and each image is tagged as an MPIDetail image.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim result As New List(Of ImageItem)

        Dim SelImages As String = String.Empty

        SelImages += " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to text of up to 40 characters, and a null value becomes an
        ' empty string before it reaches the ImageItem constructor.
        SelImages += "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SelImages += " FROM            BOT_Mobile_MPIImage INNER JOIN"
        SelImages += "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SelImages += " WHERE MPIID = {0}"

        SelImages = String.Format(SelImages, MPIID)

        Dim ImageTable As DataTable = _DatabaseConnection.FillDataTable(SelImages)

        For Each row As DataRow In ImageTable.Rows
            result.Add(New ImageItem(row("MPIImageID"), row("MPIDetailID"), row("ImageUnique"), Model.ImageItem.ImageType.MPIDetail))

        Next

        Return result
    End Function
#End Region


#Region "Mobile Device Upload"
    ''' <summary>
    ''' Returns the raw detail rows for upload as a DataTable with no mapping. Unlike
    ''' GetInspectionDetails, no ORDER BY is applied, so row order is whatever SQL Server returns.
    ''' </summary>
    Public Overrides Function GetInspectionDetailsForUpload(ByVal MPIID As Integer) As DataTable

        Dim UpdHeaderStatement As String = String.Empty
        UpdHeaderStatement += "         DECLARE @MPIID int"
        UpdHeaderStatement += "         SET @MPIID = {0}"
        ' ISNULL returns the type of its first argument. If LastMiles or LastDate are numeric or
        ' date columns, the '' fallback is converted to that type rather than sent as empty text.
        UpdHeaderStatement += "         SELECT     MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, Description, ISNULL(LastMiles,'') AS LastMiles, ISNULL(LastDate,'') AS LastDate, MilesPercent, DatePercent, FinalPercent, RecommendText,"
        UpdHeaderStatement += "         Note, Decision, CalculatedDecision, ISNULL(SequenceNo, 0) AS SequenceNo"
        UpdHeaderStatement += "         FROM         BOT_Mobile_MPI_Detail"
        UpdHeaderStatement += "         WHERE MPIID = @MPIID"

        UpdHeaderStatement = String.Format(UpdHeaderStatement, MPIID)

        Return _DatabaseConnection.FillDataTable(UpdHeaderStatement)

    End Function

    ''' <summary>
    ''' Returns a single-row table combining the header, customer, company, vehicle, technician and
    ''' shop phone for upload.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(ByVal MPIID As Integer) As DataTable

        Dim UpdHeaderStatement As String = String.Empty
        UpdHeaderStatement += "         DECLARE @MPIID int"
        UpdHeaderStatement += "         DECLARE @ShopPhone nvarchar(20)"
        UpdHeaderStatement += "         SET @MPIID = {0}"
        ' The shop phone has parentheses, spaces and hyphens removed, so "(555) 123-4567" becomes
        ' "5551234567". TOP 1 without ORDER BY picks any row for the location, and when no
        ' location matches, @ShopPhone stays null.
        UpdHeaderStatement += "         SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE(Phone, '(', '') , ')', '') , ' ', '') , '-', '') AS Phone FROM Location WHERE LocationId= {1})"
        UpdHeaderStatement += "         SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.MPITypeID, BOT_Mobile_MPI_Header.RepairNumber, BOT_Mobile_MPI_Header.RepairOrderId,"
        UpdHeaderStatement += "             CAST(BOT_Mobile_MPI_Header.CustID AS nvarchar(50)) AS CustID, CAST(BOT_Mobile_MPI_Header.VehicleID AS nvarchar(50)) AS VehicleID, ISNULL(CustomerMember.NameLast, '') AS CustomerLastName, ISNULL(CustomerMember.NameFirst, '') AS CustomerFirstName,"
        UpdHeaderStatement += "             ISNUll(Customer.CompanyName, '') AS CustomerCompany, CustomerVehicle.WcYear AS VehicleYear,"
        UpdHeaderStatement += "             ISNULL(CustomerVehicle.WcMakeText, '') AS VehicleMake, ISNULL(CustomerVehicle.WcModelText, '') AS VehicleModel, BOT_Mobile_MPI_Header.Odometer,"
        UpdHeaderStatement += "             BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal,"
        UpdHeaderStatement += "             ISNULL(BOT_Mobile_MPI_Header.TechnicianID,'') AS TechnicianID, ISNULL(BOT_Mobile_MPI_Header.Technician,'') AS Technician, BOT_Mobile_MPI_Header.DateTimeStamp, @ShopPhone AS ShopPhone,"
        UpdHeaderStatement += "             ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(CustomerVehicle.VIN, '') AS VIN, ISNULL(CustomerVehicle.Plate, '') AS License"
        UpdHeaderStatement += "         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        UpdHeaderStatement += "             CustomerMember ON BOT_Mobile_MPI_Header.CustID = CustomerMember.UniqueId INNER JOIN"
        ' This query also joins through Customer to reach the company name, so a header with a
        ' missing customer, customer record or vehicle produces an empty table.
        UpdHeaderStatement += "             Customer ON CustomerMember.CustomerId = Customer.CustomerId INNER JOIN CustomerVehicle ON BOT_Mobile_MPI_Header.VehicleID = CustomerVehicle.UniqueId"
        UpdHeaderStatement += "         WHERE        (BOT_Mobile_MPI_Header.MPIID = @MPIID)"

        ' {0} is the MPIID and {1} is the current location ID.
        UpdHeaderStatement = String.Format(UpdHeaderStatement, MPIID, GetLocationID())

        Return _DatabaseConnection.FillDataTable(UpdHeaderStatement)

    End Function

    ''' <summary>
    ''' Appends the URL on a new line to the public comment of the repair order tied to the
    ''' inspection, within the current location. The method returns True after Execute regardless of
    ''' how many rows were updated.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean

        Dim UpdStatement As String = String.Empty
        UpdStatement += " 		DECLARE @MPIID int"
        UpdStatement += " 		DECLARE @InspectionLink nvarchar(1000)"
        UpdStatement += " 		SET @MPIID = {1}"
        UpdStatement += " 		SET @InspectionLink = '{2}'"
        UpdStatement += " 		UPDATE srHeader"
        ' ISNULL keeps a null comment from turning the whole concatenation null. CHAR(13)+CHAR(10)
        ' adds a CRLF line break, and each call appends the link again. @InspectionLink holds at
        ' most 1000 characters.
        UpdStatement += " 			SET PublicComment = ISNULL(PublicComment, '') + CHAR(13) + CHAR(10) + @InspectionLink"
        UpdStatement += " 		FROM srHeader"
        UpdStatement += " 				INNER JOIN BOT_Mobile_MPI_Header ON srHeader.SrOrderId = BOT_Mobile_MPI_Header.RepairOrderId"
        UpdStatement += " 		WHERE SrHeader.LocationID = {0}  AND BOT_Mobile_MPI_Header.MPIID =  @MPIID "

        UpdStatement = String.Format(UpdStatement, GetLocationID, MPIID, Utilities.Parameter(URL))
        _DatabaseConnection.Execute(UpdStatement)

        Return True
    End Function

    ''' <summary>
    ''' Only InspectionStatus is written, keyed by MPIID. This sub goes through ExecuteAsync and
    ''' does nothing with its result.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)

        _DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status)))

    End Sub

    ''' <summary>
    ''' Builds the score card in one batch. An aggregate SELECT without GROUP BY yields exactly one
    ''' row even when the inspection has no points, and ISNULL then turns every total into 0. Any
    ''' other row count leaves Result as Nothing.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim Result As ScoreCardItem = Nothing

        Dim SelStatement As String = String.Empty
        SelStatement += " 			  DECLARE @MPIID int"
        SelStatement += "                      DECLARE @IsPassedRuleCheckRequired bit"
        SelStatement += "                      DECLARE @IsRedNoteRequired bit"
        SelStatement += "                      DECLARE @IsRedRecRequired bit"
        SelStatement += "                      DECLARE @RedPicturesRequired decimal(9,2)"
        SelStatement += "                      DECLARE @IsYellowNoteRequired bit "
        SelStatement += "                      DECLARE @IsYellowRecRequired bit "
        SelStatement += "                      DECLARE @YellowPicturesRequired decimal(9,2)"
        SelStatement += "                      DECLARE @GreenPicturesRequired decimal(9,2)"
        SelStatement += "                      DECLARE @IsVehicleImageRequired bit"
        SelStatement += "                      DECLARE @IsVehicleImage bit"
        SelStatement += "                      DECLARE @Technician nvarchar(200)"
        SelStatement += " 			  SET @MPIID = {0}"
        ' Each rule is read from SharedSettings by key, with a default when the key is missing:
        ' pass check 0, note and recommendation flags 1, pictures per red point 1.5, per yellow
        ' 0.5, per green 0.1, vehicle picture 1.
        SelStatement += "                      SET @IsPassedRuleCheckRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SelStatement += "                      SET @IsRedNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SelStatement += "                      SET @IsRedRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SelStatement += "                      SET @RedPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SelStatement += "                      SET @IsYellowNoteRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SelStatement += "                      SET @IsYellowRecRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SelStatement += "                      SET @YellowPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SelStatement += "                      SET @GreenPicturesRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SelStatement += "                      SET @IsVehicleImageRequired = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' @IsVehicleImage becomes 1 when any vehicle image exists for the inspection's vehicle,
        ' whichever inspection it was taken for.
        SelStatement += "                      SET @IsVehicleImage = ISNULL((SELECT     TOP 1   1"
        SelStatement += "                                                                  FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SelStatement += "                                                                                           BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SelStatement += "                                                                  WHERE MPIID = @MPIID), 0)"
        SelStatement += "               SET @Technician  = ISNULL(("
        SelStatement += "                                                   SELECT TOP 1 Technician"
        SelStatement += "                                                   FROM BOT_Mobile_MPI_Header"
        SelStatement += "                                                   WHERE MPIID = @MPIID"
        SelStatement += "                                               ), '')"
        SelStatement += "                      SELECT"
        SelStatement += "                              @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END), 0) AS TotalRed,"
        ' LEN ignores trailing spaces, so text made only of spaces counts as missing. A null
        ' RecommendText or Note gives a null LEN, which fails the CASE test.
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END), 0) AS TotalRedWithRecs,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END), 0) AS TotalRedWithNote,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END), 0) AS TotalRedPictures,"
        SelStatement += "                              @IsRedNoteRequired AS IsRedNoteRequired,"
        SelStatement += "                              @IsRedRecRequired AS IsRedRecRequired,"
        ' Required pictures are the per-point ratio times the point count, rounded up. For
        ' example, 3 red points at 1.5 give CEILING(4.5) = 5, 3 yellow points at 0.5 give 2, and a
        ' single green point at 0.1 still requires 1. Zero points require 0.
        SelStatement += "                              CAST(CEILING(@RedPicturesRequired *  ISNULL(SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END), 0)) AS int)  AS RedPicturesRequired,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END), 0) AS TotalYellow,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END), 0) AS TotalYellowWithRecs,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END), 0) AS TotalYellowWithNote,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END), 0) AS TotalYellowPictures,"
        SelStatement += "                              @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SelStatement += "                              @IsYellowRecRequired AS IsYellowRecRequired,"
        SelStatement += "                              CAST(CEILING(@YellowPicturesRequired * ISNULL(SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END), 0)) AS int) AS YellowPicturesRequired,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END), 0) AS TotalGreen,"
        SelStatement += "                              ISNULL(SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END), 0) AS TotalGreenPictures,"
        SelStatement += "                              CAST(CEILING(@GreenPicturesRequired * ISNULL(SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END), 0)) AS int) AS GreenPicturesRequired,"
        SelStatement += "                              @IsVehicleImage AS IsVehicleImage,"
        SelStatement += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SelStatement += " 					@Technician As Technician"
        SelStatement += "                       FROM ("
        ' The inner query pairs each detail point with its image count. The LEFT JOIN keeps points
        ' without images, and COUNT skips the null MPIImageID, so those points get 0.
        SelStatement += "                              SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SelStatement += "                              FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SelStatement += "                                      BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SelStatement += "                              WHERE MPIID = @MPIID"
        SelStatement += "                              GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SelStatement += "                       ) t"
        SelStatement = String.Format(SelStatement, MPIID)

        Dim CheckTable As DataTable = _DatabaseConnection.FillDataTable(SelStatement)

        If CheckTable.Rows.Count = 1 Then
            Result = New ScoreCardItem
            Dim row As DataRow = CheckTable.Rows(0)
            ' The rule flags come from bit values and are assigned without CBool. IsVehicleImage
            ' is the only flag converted explicitly.
            Result.isPassedRuleCheckRequired = row.Item("IsPassedRuleCheckRequired")
            Result.totalRed = CInt(row.Item("TotalRed"))
            Result.totalRedWithRecs = CInt(row.Item("TotalRedWithRecs"))
            Result.totalRedWithNotes = CInt(row.Item("TotalRedWithNote"))
            Result.totalRedPictures = CInt(row.Item("TotalRedPictures"))
            Result.totalYellow = CInt(row.Item("TotalYellow"))
            Result.totalYellowWithRecs = CInt(row.Item("TotalYellowWithRecs"))
            Result.totalYellowWithNotes = CInt(row.Item("TotalYellowWithNote"))
            Result.totalYellowPictures = CInt(row.Item("TotalYellowPictures"))
            Result.totalGreen = CInt(row.Item("TotalGreen"))
            Result.totalGreenPictures = CInt(row.Item("TotalGreenPictures"))
            Result.ruleRedNote = row.Item("IsRedNoteRequired")
            Result.ruleRedRec = row.Item("IsRedRecRequired")
            Result.ruleYellowNote = row.Item("IsYellowNoteRequired")
            Result.ruleYellowRec = row.Item("IsYellowRecRequired")
            Result.ruleRedPicturesRequired = CInt(row.Item("RedPicturesRequired"))
            Result.ruleYellowPicturesRequired = CInt(row.Item("YellowPicturesRequired"))
            Result.ruleGreenPicturesRequired = CInt(row.Item("GreenPicturesRequired"))
            Result.isVehicleImageRequired = row.Item("IsVehicleImageRequired")
            Result.isVehicleImage = CBool(row.Item("IsVehicleImage"))
            Result.Technician = row.Item("Technician")
        End If

        Return Result
    End Function

#End Region

#Region "Mobile MPI Edit"


    ''' <summary>
    ''' Saves the decision, recommendation and note for one point by MPIDetailID. Decision is stored
    ''' as its integer value, which GetInspectionDetails casts back to PointDecision.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)

        Dim UpdStatement As String = String.Empty
        UpdStatement += " 			 UPDATE BOT_Mobile_MPI_Detail"
        UpdStatement += " 						SET Decision = {1},"
        UpdStatement += " 							RecommendText = '{2}',"
        UpdStatement += " 							Note = '{3}'"
        UpdStatement += " 			WHERE MPIDetailID = {0}"
        UpdStatement = String.Format(UpdStatement, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(UpdStatement)

    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        ' Not currently used or implemented since this isn't a Mobile Device
    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        ' Not currently used or implemented since this isn't a Mobile Device

        Return Nothing
    End Function
#End Region


#Region "BOT Features"

    ''' <summary>
    ''' Creates a new FeatureSetSelratix on each call instead of reusing one instance.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetSelratix
    End Function
#End Region


#Region "Mobile Config"

    ''' <summary>
    ''' Collects the address and port that mobile devices use to reach SQL Server, with
    ''' IsConnectRequired set to False. The address comes from the DSN when it holds a dotted value;
    ''' otherwise it comes from SQL.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim Result As New MobileConfigItem
        Result.IsConnectRequired = False
        Dim hklmServerName As String = String.Empty
        Try
            ' This reads the SERVER value of the BOT_SELRATIX DSN that CreateDatabaseConnection
            ' writes. Only a value containing a dot is taken as the address, so a plain machine
            ' name falls through to the SQL lookup.
            hklmServerName = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\BOT_SELRATIX", "SERVER", String.Empty))

            ' A null registry value would make CStr return Nothing and Contains throw. The Catch
            ' below absorbs that, leaving IPAddress unset.
            If hklmServerName.Contains(".") Then
                Result.IPAddress = hklmServerName
            End If
        Catch ex As Exception
            ' Just ignore an error, there is a SQLServerConnectionDialog validation test it runs later
        End Try


        ' if previous step didn't get a valid IP address, get it dynamically from SQL
        Dim GetConnStmnt = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null " & _
            " AND local_net_address NOT LIKE '169.254.%'"    ' skip link-local addresses
        ' DISTINCT can return one row per local address and port pair, and only the row that
        ' FillDataRow hands back is used.
        Dim CheckTable = _DatabaseConnection.FillDataRow(GetConnStmnt)

        If Not CheckTable Is Nothing Then
            ' VB string equality treats Nothing as equal to String.Empty, so an IPAddress that was
            ' never set also takes the SQL address. The port is always taken from SQL, even when
            ' the address came from the registry.
            If Result.IPAddress = String.Empty Then Result.IPAddress = CheckTable("local_net_address")
            Result.Port = CStr(CheckTable("local_tcp_port"))
        End If

        Return Result

    End Function
#End Region


#Region "Install Time"
    ''' <summary>
    ''' Shows the SQL Server connection dialog. If the user confirms, it creates the BOT_SELRATIX
    ''' DSN from the chosen server and database plus the credentials from
    ''' GetDatabaseConnectionSettings, and returns the DSN name. On cancel it returns an empty
    ''' string and creates no DSN.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim Result As String = String.Empty

        Dim phConnection As New SQLServerConnectionDialog(Me.GetDatabaseConnectionSettings, "", "TWret")
        phConnection.ShowDialog()
        If Not phConnection.IsCancelled Then
            Result = "BOT_SELRATIX"
            OdbcHelper.CreateSQLServerODBC(Result, phConnection.ServerName, phConnection.Database, Me.GetDatabaseConnectionSettings.UserName, Me.GetDatabaseConnectionSettings.Password)
        End If

        Return Result
    End Function
#End Region

    ''' <summary>
    ''' No post-install work is done for this back end.
    ''' </summary>
    Public Overrides Sub PerformPostInstallSteps(ByVal InstallationInfo As Model.InstallationInfoItem)
    End Sub

End Class
