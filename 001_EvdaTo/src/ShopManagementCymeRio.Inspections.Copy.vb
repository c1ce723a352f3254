' Reads and writes the shop's inspection data in SQL: the catalog of inspection points with their
' canned items and canned jobs, the welcome-station popular jobs and upsells, recorded inspections
' (header, detail lines, images), a customer's contact fields, and the hand-off of an inspection
' onto its work order. Every method builds one SQL batch with String.Format, runs it through the
' inherited _DatabaseConnection (FillDataTable for reads, Scalar when a new identity is wanted,
' Execute or ExecuteAsync for writes), and copies row columns into EvdaTo items. The methods share
' no state beyond that connection, and each call stands alone. Catalog points are soft-deleted by
' setting IsDeleted, and the catalog reads filter on that flag.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    Public Overrides Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer) As List(Of EvdaTo.InspectionCannedItem)
        ' Only canned items whose IsDeleted is not 1 come back. A NULL IsDeleted also drops out,
        ' because NULL <> 1 is not true in SQL. An unknown point yields an empty list.
        Dim List As New List(Of EvdaTo.InspectionCannedItem)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each RowObj As DataRow In Table.Rows
            Dim CannedItem As New InspectionCannedItem
            With CannedItem
                .MPIPointCannedItemID = RowObj.Item("MPIPointCannedItemID")
                .MPIPointID = RowObj.Item("MPIPointID")
                .Title = RowObj.Item("Title")
                .Description = RowObj.Item("Description")
                .CannedItemtype = RowObj.Item("CannedItemtype")
                .IsDefaultRed = RowObj.Item("IsDefaultRed")
                .IsDefaultYellow = RowObj.Item("IsDefaultYellow")
            End With
            List.Add(CannedItem)
        Next
        Return List
    End Function

    ''' <summary>
    ''' The LEFT join keeps jobs that have no category, while the INNER join to
    ''' BOT_MPI_PointCannedJob keeps only jobs linked to this point. Jobs with a NULL or blank
    ''' Description are excluded. The column list matches GetWelcomeStationPopularJobs, so both
    ''' methods can hand their table to ParseCannedJobsDataTable.
    ''' </summary>
    Public Overrides Function GetInspectionPointCannedJobs(ByVal MPIPointID As Integer) As List(Of CannedJobItem)
        Dim sSQL As String = String.Empty
        sSQL &= "                   SELECT        ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        sSQL &= "                   FROM            ShopJob LEFT OUTER JOIN"
        sSQL &= "                                            Category ON ShopJob.Category = Category.CategoryId INNER JOIN"
        sSQL &= "          								  BOT_MPI_PointCannedJob ON ShopJob.ShopJobID = BOT_MPI_PointCannedJob.CannedJobId "
        sSQL &= "                   WHERE ISNULL(ShopJob.Description, '') <> ''   AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        sSQL &= "                   ORDER BY ShopJob.Name, ShopJob.Description "
        sSQL = String.Format(sSQL, MPIPointID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        Return ParseCannedJobsDataTable(Table)
    End Function

    Public Overrides Function GetInspectionPointDetails(ByVal MPIPointID As Integer) As EvdaTo.InspectionPointItem
        Dim InspectionPoint As New InspectionPointItem
        Dim sSQL As String = String.Empty
        sSQL &= " SELECT BOT_MPI_Point.*, ISNULL(Category.Description, '') AS Category"
        sSQL &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        sSQL &= " 			 Category ON BOT_MPI_Point.CategoryID = Category.CategoryId"
        sSQL &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        ' Each row overwrites the same item, so if several rows matched, the last one would win.
        ' If none match, the caller gets a fresh InspectionPointItem with default values.
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(String.Format(sSQL, MPIPointID))
        For Each Row As DataRow In Table.Rows
            With InspectionPoint
                .MPIPointID = Row.Item("MPIPointID")
                .Description = Row.Item("Description")
                .MonthInterval = Row.Item("MonthInterval")
                .MileInterval = Row.Item("MileInterval")
                ' Category is already ISNULL'd to '' in SQL. CategoryID can still be NULL from the
                ' LEFT join, so both go through CheckDbNull with String.Empty as the fallback.
                .Category = CheckDbNull(Row.Item("Category"), String.Empty)
                .CategoryID = CheckDbNull(Row.Item("CategoryID"), String.Empty)
            End With
        Next
        Return InspectionPoint
    End Function

    Public Overrides Function InsertInspectionPointCannedItem(ByVal CannedItem As EvdaTo.InspectionCannedItem) As Integer
        Dim sSQL As String = String.Empty
        ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so Scalar returns the identity
        ' created by this insert. New rows always start with IsDeleted = 0 and the server's
        ' current time.
        sSQL &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        sSQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"

        ' Only Title and Description are quoted text and go through Parameter. The type and the
        ' two default flags are converted with CInt and written as bare numbers.
        sSQL = String.Format(sSQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return _DatabaseConnection.Scalar(sSQL)
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As EvdaTo.CannedJobItem)
        ' Nothing here checks for an existing link, so linking the same job twice to a point
        ' stores two rows.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID))
    End Sub

    ''' <summary>
    ''' A point counts as in use only when one of its group-point rows sits under a group and a
    ''' header that both have IsDeleted = 0. For example, a point whose only group belongs to a
    ''' deleted header gives a count of 0 and is soft-deleted. Any live use leaves the row untouched
    ''' and returns False.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(ByVal MPIPointID As Integer) As Boolean
        Dim Deleted As Boolean = False
        Dim sSQL As String = String.Empty
        sSQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        sSQL &= " FROM            BOT_MPI_GroupPoint INNER JOIN"
        sSQL &= "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        sSQL &= "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        sSQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim Uses As Integer = _DatabaseConnection.Scalar(String.Format(sSQL, MPIPointID))

        If Uses = 0 Then
            ' not used in any point do can delete
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Deleted = True
        End If
        Return Deleted
    End Function

    Public Overrides Sub UpdateInspectionPoint(ByVal Point As EvdaTo.InspectionPointItem)
        ' Placeholder {0} is the key in the WHERE clause. {4} receives either a plain integer or
        ' the bare word NULL, so it is written without quotes.
        Dim sSQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        sSQL = String.Format(sSQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, IntegerOrNullLiteral(CStr(Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))))
        _DatabaseConnection.Execute(sSQL)
    End Sub

    ''' <summary>
    ''' Turns a category id string into SQL literal text. Nothing, or "NULL" in any case and with
    ''' surrounding spaces, gives NULL. Any other value must parse as an Int32 under the invariant
    ''' culture and is written back out: " +42 " becomes "42". Text like "abc" throws
    ''' FormatException, and out-of-range digits throw OverflowException, before any SQL is sent.
    ''' </summary>
    Private Shared Function IntegerOrNullLiteral(ByVal Value As String) As String
        If Value Is Nothing OrElse String.Equals(Value.Trim(), "NULL", StringComparison.OrdinalIgnoreCase) Then Return "NULL"
        Return Integer.Parse(Value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function InsertInspectionPoint(ByVal Point As EvdaTo.InspectionPointItem) As Integer
        ' The template has no {0}, so the MPIPointID in the shared argument list is ignored and
        ' the new key comes from the identity. The argument list matches UpdateInspectionPoint so
        ' that placeholders {1} to {4} line up in both statements.
        Dim sSQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        sSQL = String.Format(sSQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, IntegerOrNullLiteral(CStr(Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))))
        ' Scalar's result, the SCOPE_IDENTITY value, is returned as the new point's id.
        Return _DatabaseConnection.Scalar(sSQL)
    End Function

    Public Overrides Sub UpdateCustomer(ByVal Customer As EvdaTo.CustomerItem)
        ' A Nothing customer or a non-numeric CustomerID makes the call do nothing, with no error
        ' raised.
        If Customer IsNot Nothing Then
            If IsNumeric(Customer.CustomerID) Then
                Dim sSQL As String = String.Empty
                sSQL &= "         DECLARE @CustID int"
                sSQL &= "         SET @CustID = {0} "
                sSQL &= "         UPDATE Customer "
                ' The item-to-column mapping is not one-to-one by name: Email goes to
                ' EmailAddress, Company to BusName, and Address to Address1. All of them are
                ' overwritten, including with empty values.
                sSQL &= " 			SET NameFirst = '{1}', NameLast = '{2}', EmailAddress = '{3}', BusName = '{4}', Address1 = '{5}', "
                sSQL &= "                  City = '{6}', State = '{7}', Zip = '{8}'   "
                sSQL &= " 		WHERE CustomerID = @CustID "
                sSQL = String.Format(sSQL, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Company), _
                                                                        Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
                _DatabaseConnection.Execute(sSQL)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns only jobs listed in BOT_Kiosk_Joblist, with the same columns and filters as the
    ''' point canned-job query. Jobs with a blank Description are hidden even if they are listed.
    ''' </summary>
    Public Overrides Function GetWelcomeStationPopularJobs() As System.Collections.Generic.List(Of EvdaTo.CannedJobItem)
        Dim sSQL As String = String.Empty
        sSQL &= " SELECT        ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        sSQL &= " FROM            BOT_Kiosk_Joblist INNER JOIN "
        sSQL &= " 				ShopJob  ON BOT_Kiosk_Joblist.CannedJobId = ShopJob.ShopJobID LEFT OUTER JOIN"
        sSQL &= "                         Category ON ShopJob.Category = Category.CategoryId"
        sSQL &= " WHERE ISNULL(ShopJob.Description, '') <> ''"
        sSQL &= " ORDER BY ShopJob.Name, ShopJob.Description "

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        Return ParseCannedJobsDataTable(Table)
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(ByVal CannedJob As EvdaTo.CannedJobItem)
        ' Deletes by job id rather than by row key, so every listing of that job is removed at
        ' once.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = {0}", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(ByVal Upsell As EvdaTo.UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As System.Collections.Generic.List(Of EvdaTo.UpsellItem)
        Dim List As New List(Of UpsellItem)
        ' Ordered by Title. The row values go straight into the UpsellItem constructor in the
        ' order ID, Title, Description, Key.
        Dim Table As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each RowObj As DataRow In Table.Rows
            Dim Upsell As New UpsellItem(RowObj.Item("ID"), RowObj.Item("Title"), RowObj.Item("Description"), RowObj.Item("Key"))
            List.Add(Upsell)
        Next
        Return List
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As EvdaTo.CannedJobItem)
        ' As with point links, there is no duplicate check here. A second insert lists the job
        ' twice until DeleteWelcomeStationPopularJob removes both rows.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As EvdaTo.UpsellItem)
        Dim sSQL As String = String.Empty
        sSQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        sSQL &= " VALUES ('{0}', '{1}', '{2}')"
        sSQL = String.Format(sSQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(sSQL)
    End Sub

    Public Overrides Function GetInspectionDetails(ByVal MPIID As Integer) As List(Of EvdaTo.InspectionPointItem)
        Dim List As New List(Of InspectionPointItem)
        ' Rows come back in SequenceNo order, so the list keeps the order the inspection recorded.
        Dim sSQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each RowObj As DataRow In Table.Rows
            Dim MPIItem As New InspectionPointItem
            With MPIItem
                .MPIDetailID = RowObj.Item("MPIDetailID")
                .Category = RowObj.Item("Category")
                .GroupName = RowObj.Item("GroupName")
                .MonthInterval = RowObj.Item("MonthInterval")
                .MileInterval = RowObj.Item("MileInterval")
                .Description = RowObj.Item("Description")
                .RecommendText = RowObj.Item("RecommendText")
                .Note = RowObj.Item("Note")
                .Decision = RowObj.Item("Decision")
                .Sequence = RowObj.Item("SequenceNo")
                ' A detail line may not refer to a catalog point, so a NULL MPIPointID is given -1
                ' as the CheckDbNull fallback. Every other column is read as-is.
                .MPIPointID = CheckDbNull(RowObj.Item("MPIPointID"), -1)
            End With

            List.Add(MPIItem)
        Next
        Return List
    End Function

    Public Overrides Function GetInspectionHeader(ByVal MPIID As Integer) As EvdaTo.InspectionItem
        Dim Inspection As New InspectionItem
        Dim sSQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        ' Filled only when exactly one header matches. Otherwise the returned item keeps its
        ' defaults, and even MPIID is left unset.
        If Table.Rows.Count = 1 Then
            Dim Row As DataRow = Table.Rows(0)
            Inspection.MPIID = MPIID
            ' Each referenced entity is loaded through its own Get method, so one header read fans
            ' out into several further lookups.
            If IsDBNull(Row.Item("RepairOrderID")) = False Then Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(Row.Item("RepairOrderID")))
            Inspection.Customer = GetCustomer(New CustomerItem(Row.Item("CustID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(Row.Item("VehicleID")))
            ' The work order and the technician are optional. The other looked-up columns are read
            ' without a NULL check.
            If IsDBNull(Row.Item("TechnicianID")) = False Then Inspection.Technician = GetEmployee(New EmployeeItem(Row.Item("TechnicianID")))
            ' The header's MPITypeID column is stored in MPIHeaderID.
            Inspection.MPIHeaderID = Row.Item("MPITypeID")
            Inspection.Odometer = Row.Item("Odometer")
            Inspection.DateTimeStamp = Row.Item("DateTimeStamp")
            Inspection.OrderTotalBeforeInspection = CheckDbNull(Row.Item("OrderTotalBeforeInspection"), 0)
            Inspection.Title = Row.Item("ReportTitle")
            Inspection.Status = Row.Item("InspectionStatus")
            ' StartDateTime and EndDateTime use Nothing as their fallback, and OrderRevisionID
            ' uses String.Empty.
            Inspection.StartDateTime = CheckDbNull(Row.Item("StartDateTime"), Nothing)
            Inspection.EndDateTime = CheckDbNull(Row.Item("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = CheckDbNull(Row.Item("OrderRevisionID"), String.Empty)
        End If

        Return Inspection
    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of EvdaTo.InspectionItem)
        Dim List As New List(Of EvdaTo.InspectionItem)
        Dim sSql As String = String.Empty
        ' There is no WHERE clause, so every header is listed. The INNER joins drop any header
        ' whose customer or vehicle row is missing. The date is style 101 text (mm/dd/yyyy), and
        ' text columns are ISNULL'd to '' so that the assignments below receive no DBNull.
        sSql &= " SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        sSql &= "                     BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        sSql &= "                     ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        sSql &= "                     ISNULL(CONVERT(nvarchar(4), Vehicle.Year), '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake,"
        sSql &= "                             ISNULL(Vehicle.Model, '') AS VehicleModel, Vehicle.VehicleID, Customer.CustomerID AS CustID,"
        sSql &= "                             ISNULL(Customer.NameFirst, '') AS FirstName,ISNULL(Customer.NameLast, '') AS LastName,  ISNULL(Customer.BusName, '')  AS Company"
        sSql &= " FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sSql &= "                     Customer ON BOT_Mobile_MPI_Header.CustID = Customer.CustomerID INNER JOIN"
        sSql &= "                     Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VehicleId"
        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSql)
        For Each RowObj As DataRow In Table.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIID = RowObj.Item("MPIID")
            Inspection.Title = RowObj.Item("ReportTitle")
            Inspection.DateTimeStamp = RowObj.Item("InspectionDate")
            Inspection.Status = RowObj.Item("InspectionStatus")
            Inspection.GreenTotal = RowObj.Item("GreenTotal")
            Inspection.YellowTotal = RowObj.Item("YellowTotal")
            Inspection.RedTotal = RowObj.Item("RedTotal")
            ' Unlike GetInspectionHeader, no further lookups are made here. The technician,
            ' customer and vehicle are partial items built from the joined columns. The technician
            ' carries only its stored name, and NoneTotal is selected but not copied.
            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = RowObj.Item("Technician")
            Inspection.Customer = New CustomerItem
            Inspection.Customer.CustomerID = RowObj.Item("CustID")
            Inspection.Customer.FirstName = RowObj.Item("FirstName")
            Inspection.Customer.LastName = RowObj.Item("LastName")
            Inspection.Customer.Company = RowObj.Item("Company")
            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = RowObj.Item("VehicleID")
            Inspection.Vehicle.Year = RowObj.Item("VehicleYear")
            Inspection.Vehicle.Make = RowObj.Item("VehicleMake")
            Inspection.Vehicle.Model = RowObj.Item("VehicleModel")
            ' Only the work-order id is set. A header without a repair order leaves WorkOrder
            ' unset.
            If IsDBNull(RowObj.Item("RepairOrderID")) = False Then Inspection.WorkOrder = New WorkOrderItem(RowObj.Item("RepairOrderID"))

            List.Add(Inspection)
        Next
        Return List
    End Function

    Public Overrides Function GetInspectionImages(ByVal MPIID As Integer) As List(Of EvdaTo.ImageItem)
        Dim List As New List(Of ImageItem)
        Dim sSQL As String = String.Empty
        ' The join through BOT_Mobile_MPI_Detail is what ties each image to an inspection, since
        ' the filter is on the detail's MPIID. ImageUnique is turned into text, or '' when it is
        ' NULL.
        sSQL &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        sSQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        sSQL &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        sSQL &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        sSQL &= " WHERE MPIID = {0}"
        sSQL = String.Format(sSQL, MPIID)

        Dim Table As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        For Each RowObj As DataRow In Table.Rows
            ' Each image is tagged ImageType.MPIDetail and keyed by the detail line it belongs to.
            List.Add(New ImageItem(RowObj.Item("MPIImageID"), RowObj.Item("MPIDetailID"), RowObj.Item("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next
        Return List
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(ByVal MPIID As Integer) As System.Data.DataTable
        Dim sSQL As String = String.Empty
        ' Returns the raw table, column for column, for the caller to send on. A NULL SequenceNo
        ' becomes 0, and rows are not sorted.
        sSQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, " & _
            "        Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, " & _
            "        RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo " & _
            "  FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "
        sSQL = String.Format(sSQL, MPIID)
        Return _DatabaseConnection.FillDataTable(sSQL)
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(ByVal MPIID As Integer) As System.Data.DataTable
        Dim sSQL As String = String.Empty

        sSQL = "DECLARE @MPIID int " & _
        "DECLARE @ShopPhone nvarchar(20) " & _
        "SET @MPIID = {0} " & _
        "SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE([Phone],'(',''),' ',''),'-',''),')','') FROM dbo.Shop ) " & _
        "SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, " & _
        "		Hdr.CustID, Hdr.VehicleID, " & _
        "		Customer.NameFirst AS CustomerFirstName, Customer.NameLast AS CustomerLastName, " & _
        "		IsNull(Customer.BusName,'') AS CustomerCompany, " & _
        "		ISNULL(Vehicle.Year, '') AS VehicleYear, IsNull(Vehicle.Make,'') AS VehicleMake, IsNull(Vehicle.Model,'') AS VehicleModel, " & _
        "		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, " & _
        "		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, @ShopPhone AS ShopPhone, " & _
        "		ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicle.VIN, '') AS VIN, ISNULL(Vehicle.License, '') AS License " & _
        "FROM dbo.BOT_Mobile_MPI_Header Hdr INNER JOIN dbo.Customer ON Hdr.CustID = Customer.CustomerID INNER JOIN dbo.Vehicle ON Hdr.VehicleID = Vehicle.VehicleId " & _
        "WHERE        (Hdr.MPIID = @MPIID) "
        ' Only {0} is a placeholder. The SQL is filled in once and then uses @MPIID throughout.
        sSQL = String.Format(sSQL, MPIID)
        Return _DatabaseConnection.FillDataTable(sSQL)
    End Function

    Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean
        Dim sSQL As String = String.Empty
        ' The batch does its work only if the header's RepairOrderID names an existing ERC row. If
        ' the header is missing, @ERCID stays NULL, EXISTS is false, and nothing is inserted, yet
        ' the method still returns True.
        sSQL &= " DECLARE @ERCID int "
        sSQL &= " DECLARE @JobNumber int "
        sSQL &= " DECLARE @JobID int "
        ' Assigning a value longer than 200 characters to @URL silently cuts it to fit, and the
        ' same applies to @ReportTitle.
        sSQL &= " DECLARE @URL nvarchar(200) "
        sSQL &= " DECLARE @MPIID int "
        sSQL &= " DECLARE @TechnicianID int "
        sSQL &= " DECLARE @ReportTitle nvarchar(200) "
        sSQL &= " SET @MPIID = {0} "
        sSQL &= " SET @URL = '{1}' "
        sSQL &= " SELECT TOP 1 "
        sSQL &= "			@ERCID =  RepairOrderID, "
        ' A missing technician is written as -1, and a missing title falls back to the fixed text
        ' shown.
        sSQL &= "			@TechnicianID = ISNULL(TechnicianID, -1), "
        sSQL &= "            @ReportTitle = IsNull(ReportTitle, 'AutoInsight Inspection') "
        sSQL &= "  FROM BOT_Mobile_MPI_Header WHERE MPIID = @MPIID "
        sSQL &= " IF EXISTS ( SELECT TOP 1 ERCID FROM ERC WHERE ERCID = @ERCID) "
        sSQL &= "    BEGIN "
        ' The new job is numbered one past the highest job on the order. With existing jobs 1 to 3
        ' it becomes 4, and on an order with no jobs ISNULL gives 0 + 1 = 1.
        sSQL &= "        SET @JobNumber = (SELECT ISNULL(MAX(JobNumber), 0) + 1  FROM JOB WHERE ERCID = @ERCID) "
        sSQL &= "         INSERT INTO JOB (ERCID, TechnicianID, Name, Description,  UseFixedPrice, PrintDetail, Include, ApplyHazmat, ApplyShopSupplies, NewROJob, RevisedJob, JobNumber) "
        sSQL &= "          SELECT @ERCID, @TechnicianID, 'Multipoint Inspection', '',  0, 1, 1, 0, 0, 0, 0, @JobNumber"
        sSQL &= "         SET @JobID = (SELECT SCOPE_IDENTITY()) "
        sSQL &= "		INSERT INTO ERCLineItem (ERCID, ShopJobID, LineType, LineNumber, Description, Quantity, Cost, Retail, Notes, TaxExempt, LineSubType, Include, JobID)"
        ' The job was created just above, so it has no lines yet and MAX is NULL, which gives
        ' LineNumber 1. The Notes field carries "title: url", the link the work order shows for
        ' the inspection.
        sSQL &= "		SELECT @ERCID, -2, 111, CASE WHEN (SELECT MAX(LineNumber) FROM ERCLineItem WHERE JobID = @JobID) IS NULL THEN 1 ELSE (SELECT MAX(LineNumber)+1 FROM ERCLineItem WHERE JobID = @JobID) END, '', 0.00, 0.00, 0.00, @ReportTitle + ': ' + @URL, 0, 0, 1, @JobID"
        sSQL &= " END "
        sSQL = String.Format(sSQL, MPIID, Parameter(URL))
        _DatabaseConnection.Execute(sSQL)
        Return True
    End Function

    Public Overrides Sub UpdateInspectionHeader(ByVal Inspection As EvdaTo.InspectionItem)
        ' Only InspectionStatus is written. Unlike the other writers, this call goes through
        ' ExecuteAsync instead of Execute.
        _DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Parameter(Inspection.Status)))

    End Sub
End Class
