' Reads and writes the multipoint inspection tables, the kiosk job and upsell lists and customer
' rows for the ShopManagement base, each override building one SQL batch with String.Format and
' passing it to _DatabaseConnection through FillDataTable, Execute or Scalar. Read methods either
' turn DataRows into item objects or return the DataTable as it is. Insert methods that need the
' new key append SELECT SCOPE_IDENTITY() to the same batch and return that scalar. Inspection
' points are soft-deleted through an IsDeleted flag, and the point and canned item reads filter on
' it. The two canned job queries select the same columns so ParseCannedJobsDataTable can read
' either, and GetInspectionHeader builds its related objects through GetWorkOrder, GetCustomer,
' GetVehicle and GetEmployee.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    Public Overrides Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim Items As New List(Of InspectionCannedItem)

        ' Rows flagged IsDeleted = 1 are skipped, and a NULL IsDeleted also fails the <> 1 test in
        ' SQL, so those rows are left out too. Every mapped column is read without a null check,
        ' so each must hold a value.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each r As DataRow In dt.Rows
            Dim Item As New InspectionCannedItem
            With Item
                .MPIPointCannedItemID = r("MPIPointCannedItemID")
                .MPIPointID = r("MPIPointID")
                .Title = r("Title")
                .Description = r("Description")
                .CannedItemtype = r("CannedItemtype")
                .IsDefaultRed = r("IsDefaultRed")
                .IsDefaultYellow = r("IsDefaultYellow")
            End With
            Items.Add(Item)
        Next

        Return Items
    End Function

    Public Overrides Function GetInspectionPointCannedJobs(ByVal MPIPointID As Integer) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        ' Only jobs linked to this point through BOT_MPI_PointCannedJob come back, and the ISNULL
        ' test drops jobs with a null or empty description. The LEFT join keeps jobs that have no
        ' category. These columns match GetWelcomeStationPopularJobs so ParseCannedJobsDataTable
        ' can read both.
        SQL &= "                   SELECT        ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        SQL &= "                   FROM            ShopJob LEFT OUTER JOIN"
        SQL &= "                                            Category ON ShopJob.Category = Category.CategoryId INNER JOIN"
        SQL &= "          								  BOT_MPI_PointCannedJob ON ShopJob.ShopJobID = BOT_MPI_PointCannedJob.CannedJobId "
        SQL &= "                   WHERE ISNULL(ShopJob.Description, '') <> ''   AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL &= "                   ORDER BY ShopJob.Name, ShopJob.Description "
        SQL = String.Format(SQL, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Function GetInspectionPointDetails(ByVal MPIPointID As Integer) As InspectionPointItem
        Dim Point As New InspectionPointItem

        Dim SQL As String = String.Empty
        SQL &= " SELECT BOT_MPI_Point.*, ISNULL(Category.Description, '') AS Category"
        SQL &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL &= " 			 Category ON BOT_MPI_Point.CategoryID = Category.CategoryId"
        SQL &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        ' When the point is missing or soft-deleted the loop never runs, and a blank
        ' InspectionPointItem is returned rather than Nothing. If more than one row matched, the
        ' last row would win.
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        For Each r As DataRow In dt.Rows
            With Point
                .MPIPointID = r("MPIPointID")
                .Description = r("Description")
                .MonthInterval = r("MonthInterval")
                .MileInterval = r("MileInterval")
                .Category = Utilities.CheckDbNull(r("Category"), String.Empty)
                ' A null CategoryID becomes an empty string, so a point saved back through
                ' UpdateInspectionPoint passes an empty ID to CategoryIdLiteral.
                .CategoryID = Utilities.CheckDbNull(r("CategoryID"), String.Empty)
            End With
        Next

        Return Point
    End Function

    Public Overrides Function InsertInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        ' IsDeleted and DateTimeStamp are set here rather than by the caller. SCOPE_IDENTITY() in
        ' the same batch returns the key of this insert, which Scalar hands back.
        SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        ' The type and the two flags go in as unquoted numbers through CInt. If the flags are
        ' Boolean, VB gives -1 for True and 0 for False.
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        ' No check for an existing link is made here, so calling twice with the same pair sends
        ' two inserts.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID))
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing while the point is in use. Otherwise it sets IsDeleted
    ''' rather than removing the row, so GetInspectionPointDetails no longer finds it.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(ByVal MPIPointID As Integer) As Boolean
        Dim ret As Boolean = False

        'See if point is used
        Dim SQL As String = String.Empty
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL &= " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL &= "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL &= "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        ' Only uses under a group and header that are both not deleted are counted. A point whose
        ' every group or header is flagged deleted yields 0 and can be deleted. Group-point rows
        ' themselves carry no deleted filter here.
        SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

        Dim iCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))

        If iCount = 0 Then
            'Safe to delete point
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            ret = True
        End If

        Return ret
    End Function

    Public Overrides Sub UpdateInspectionPoint(ByVal Point As InspectionPointItem)
        ' {0} is the key in the WHERE clause and the intervals go in unquoted as numbers. {4} gets
        ' no quotes of its own because CategoryIdLiteral already returns a complete SQL literal.
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"

        'Dont forget category
        SQL = String.Format(SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryIdLiteral(Point.CategoryID))

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Builds the SQL text for a category ID after passing it through ReplaceIf with the empty
    ''' string and NULL. A result equal to the text NULL goes in bare so the column is set to null.
    ''' Any other value is wrapped in quotes, so "12" becomes '12'. A category ID that is literally
    ''' the text NULL is also emitted bare.
    ''' </summary>
    Private Shared Function CategoryIdLiteral(ByVal CategoryID As String) As String
        Dim Value As String = Utilities.ReplaceIf(CategoryID, String.Empty, "NULL")
        If Value = "NULL" Then Return Value
        Return "'" & Utilities.Parameter(Value) & "'"
    End Function

    Public Overrides Function InsertInspectionPoint(ByVal Point As InspectionPointItem) As Integer
        ' The argument list matches UpdateInspectionPoint so the placeholder numbers line up. {0}
        ' never appears in this text, so Point.MPIPointID is ignored and the new key comes from
        ' SCOPE_IDENTITY().
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "

        SQL = String.Format(SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryIdLiteral(Point.CategoryID))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub UpdateCustomer(ByVal Customer As CustomerItem)
        ' A null customer or a non-numeric CustomerID makes the call do nothing and raise no
        ' error. The IsNumeric test also keeps the unquoted {0} a number.
        If Not Customer Is Nothing Then
            If IsNumeric(Customer.CustomerID) Then
                Dim SQL As String = String.Empty
                SQL &= "         DECLARE @CustID int"
                SQL &= "         SET @CustID = {0} "

                SQL &= "         UPDATE Customer "
                ' All nine listed fields are overwritten, so a blank property clears the stored
                ' value. Columns not listed are left untouched.
                SQL &= " 			SET NameFirst = '{1}', NameLast = '{2}', EmailAddress = '{3}', BusName = '{4}', Address1 = '{5}', "
                SQL &= "                  City = '{6}', State = '{7}', Zip = '{8}'   "
                SQL &= " 		WHERE CustomerID = @CustID "

                SQL = String.Format(SQL, Customer.CustomerID, Utilities.Parameter(Customer.FirstName), Utilities.Parameter(Customer.LastName), Utilities.Parameter(Customer.Email), Utilities.Parameter(Customer.Company), Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))

                _DatabaseConnection.Execute(SQL)
            End If

        End If
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        ' Entries whose CannedJobId has no ShopJob row drop out through the inner join. Jobs with
        ' empty descriptions are filtered out the same way as in GetInspectionPointCannedJobs.
        SQL &= " SELECT        ShopJob.ShopJobID, ShopJob.Name, ShopJob.Description, Category.CategoryId, Category.Description AS Category"
        SQL &= " FROM            BOT_Kiosk_Joblist INNER JOIN "
        SQL &= " 				ShopJob  ON BOT_Kiosk_Joblist.CannedJobId = ShopJob.ShopJobID LEFT OUTER JOIN"
        SQL &= "                         Category ON ShopJob.Category = Category.CategoryId"
        SQL &= " WHERE ISNULL(ShopJob.Description, '') <> ''"
        SQL &= " ORDER BY ShopJob.Name, ShopJob.Description "

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        ' Removes every kiosk row for this job ID, so duplicates added by
        ' InsertWelcomeStationPopularJob all go at once.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = {0}", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim Upsells As New List(Of UpsellItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each r As DataRow In dt.Rows
            ' Columns are passed by position as ID, Title, Description and Key, and none of them
            ' is checked for null.
            Dim Upsell As New UpsellItem(r("ID"), r("Title"), r("Description"), r("Key"))

            Upsells.Add(Upsell)
        Next

        Return Upsells
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        ' No duplicate check is made here. A job inserted twice appears twice in
        ' GetWelcomeStationPopularJobs until DeleteWelcomeStationPopularJob removes both.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        SQL &= "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL &= " VALUES ('{0}', '{1}', '{2}')"
        ' The new row's ID is not read back, so the Upsell passed in keeps whatever ID it had.
        ' Reload it through GetWelcomeStationUpsells before deleting it with
        ' DeleteWelcomeStationUpsell.
        SQL = String.Format(SQL, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Function GetInspectionDetails(ByVal MPIID As Integer) As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)

        ' Rows come back in SequenceNo order, and the list keeps that order.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each r As DataRow In dt.Rows
            Dim Point As New InspectionPointItem
            With Point
                .MPIDetailID = r("MPIDetailID")
                .Category = r("Category")
                .GroupName = r("GroupName")
                .MonthInterval = r("MonthInterval")
                .MileInterval = r("MileInterval")
                .Description = r("Description")
                .RecommendText = r("RecommendText")
                .Note = r("Note")
                .Decision = r("Decision")
                .Sequence = r("SequenceNo")
                ' A null MPIPointID maps to -1. Every other column is read directly and must not
                ' be null.
                .MPIPointID = Utilities.CheckDbNull(r("MPIPointID"), -1)
            End With
            Points.Add(Point)
        Next

        Return Points
    End Function

    Public Overrides Function GetInspectionHeader(ByVal MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' Zero rows, or more than one, return an empty InspectionItem whose MPIID is left at its
        ' default.
        If dt.Rows.Count = 1 Then
            Dim r As DataRow = dt.Rows(0)

            With Inspection
                .MPIID = MPIID
                If Not IsDBNull(r("RepairOrderID")) Then
                    ' Related objects are loaded through separate GetWorkOrder, GetCustomer,
                    ' GetVehicle and GetEmployee calls, each seeded with just an ID. WorkOrder and
                    ' Technician stay unset when their IDs are null, but CustID and VehicleID are
                    ' read without that test.
                    .WorkOrder = GetWorkOrder(New WorkOrderItem(r("RepairOrderID")))
                End If
                .Customer = GetCustomer(New CustomerItem(r("CustID")))
                .Vehicle = GetVehicle(New VehicleItem(r("VehicleID")))

                If Not IsDBNull(r("TechnicianID")) Then
                    .Technician = GetEmployee(New EmployeeItem(r("TechnicianID")))
                End If
                ' MPIHeaderID is filled from the MPITypeID column.
                .MPIHeaderID = r("MPITypeID")
                .Odometer = r("Odometer")
                .DateTimeStamp = r("DateTimeStamp")
                .OrderTotalBeforeInspection = Utilities.CheckDbNull(r("OrderTotalBeforeInspection"), 0)

                .Title = r("ReportTitle")
                .Status = r("InspectionStatus")
                ' Null start or end times give Nothing, and a null OrderRevisionID gives an empty
                ' string.
                .StartDateTime = Utilities.CheckDbNull(r("StartDateTime"), Nothing)
                .EndDateTime = Utilities.CheckDbNull(r("EndDateTime"), Nothing)
                .OrderRevisionID = Utilities.CheckDbNull(r("OrderRevisionID"), String.Empty)
            End With

        End If
        Return Inspection
    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim headers As New List(Of InspectionItem)

        Dim SQL As String = String.Empty
        ' There is no WHERE or ORDER BY, so every header with matching Customer and Vehicle rows
        ' is returned in whatever order the server picks. Headers missing either row drop out of
        ' the inner joins. Style 101 turns the timestamp into mm/dd/yyyy text with no time part.
        SQL &= " SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                     BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL &= "                     ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        SQL &= "                     ISNULL(CONVERT(nvarchar(4), Vehicle.Year), '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake,"
        SQL &= "                             ISNULL(Vehicle.Model, '') AS VehicleModel, Vehicle.VehicleID, Customer.CustomerID AS CustID,"
        SQL &= "                             ISNULL(Customer.NameFirst, '') AS FirstName,ISNULL(Customer.NameLast, '') AS LastName,  ISNULL(Customer.BusName, '')  AS Company"
        SQL &= " FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                     Customer ON BOT_Mobile_MPI_Header.CustID = Customer.CustomerID INNER JOIN"
        SQL &= "                     Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VehicleId"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each r As DataRow In dt.Rows
            Dim inspection As New InspectionItem
            inspection.MPIID = r("MPIID")
            inspection.Title = r("ReportTitle")
            ' DateTimeStamp therefore holds only the date, converted back from that text.
            inspection.DateTimeStamp = r("InspectionDate")
            inspection.Status = r("InspectionStatus")
            inspection.GreenTotal = r("GreenTotal")
            inspection.YellowTotal = r("YellowTotal")
            inspection.RedTotal = r("RedTotal")

            ' These related objects are light shells filled from this one query, not the full
            ' lookups GetInspectionHeader makes. The technician gets only a name and the work
            ' order only its ID.
            inspection.Technician = New EmployeeItem
            inspection.Technician.Name = r("Technician")
            inspection.Customer = New CustomerItem
            inspection.Customer.CustomerID = r("CustID")
            inspection.Customer.FirstName = r("FirstName")
            inspection.Customer.LastName = r("LastName")
            inspection.Customer.Company = r("Company")

            inspection.Vehicle = New VehicleItem
            inspection.Vehicle.VehicleID = r("VehicleID")
            inspection.Vehicle.Year = r("VehicleYear")
            inspection.Vehicle.Make = r("VehicleMake")
            inspection.Vehicle.Model = r("VehicleModel")

            If Not IsDBNull(r("RepairOrderID")) Then
                inspection.WorkOrder = New WorkOrderItem(r("RepairOrderID"))
            End If

            headers.Add(inspection)
        Next

        Return headers
    End Function

    Public Overrides Function GetInspectionImages(ByVal MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)
        Dim SQL As String = String.Empty
        SQL &= " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' Image rows carry only MPIDetailID, so the join to BOT_Mobile_MPI_Detail is what limits
        ' them to this inspection. A null ImageUnique becomes an empty string.
        SQL &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SQL &= " FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= " WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            ' Every image from this query is tagged as an MPIDetail image.
            Images.Add(New ImageItem(r("MPIImageID"), r("MPIDetailID"), r("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return Images
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(ByVal MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty

        ' Returned as a raw DataTable for upload. A null SequenceNo comes back as 0, and no
        ' ordering is applied.
        SQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, " & _
        "        Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, " & _
        "        RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo  " & _
        " FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "
        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function GetInspectionHeaderForUpload(ByVal MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty

        ' Chr(39) & Chr(39) puts the empty SQL string literal '' into the text, and {0} is the
        ' only placeholder left for String.Format. ShopPhone is the phone of the first Shop row
        ' with parentheses, spaces and hyphens removed, so (555) 123-4567 becomes 5551234567.
        SQL = "DECLARE @MPIID int " & _
        "DECLARE @ShopPhone nvarchar(20) " & _
        "SET @MPIID = {0} " & _
        "SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE([Phone],'('," & Chr(39) & Chr(39) & "),' '," & Chr(39) & Chr(39) & "),'-'," & Chr(39) & Chr(39) & "),')'," & Chr(39) & Chr(39) & ") FROM dbo.Shop ) " & _
        "SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, " & _
        "		Hdr.CustID, Hdr.VehicleID, " & _
        "		Customer.NameFirst AS CustomerFirstName, Customer.NameLast AS CustomerLastName, " & _
        "		IsNull(Customer.BusName," & Chr(39) & Chr(39) & ") AS CustomerCompany, " & _
        "		ISNULL(Vehicle.Year, " & Chr(39) & Chr(39) & ") AS VehicleYear, IsNull(Vehicle.Make," & Chr(39) & Chr(39) & ") AS VehicleMake, IsNull(Vehicle.Model," & Chr(39) & Chr(39) & ") AS VehicleModel, " & _
        "		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, " & _
        "		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, @ShopPhone AS ShopPhone, " & _
        "		ISNULL(ReportTitle, " & Chr(39) & Chr(39) & ") AS ReportTitle, ISNULL(Vehicle.VIN, " & Chr(39) & Chr(39) & ") AS VIN, ISNULL(Vehicle.License, " & Chr(39) & Chr(39) & ") AS License " & _
        "FROM dbo.BOT_Mobile_MPI_Header Hdr INNER JOIN " & _
        "dbo.Customer ON Hdr.CustID = Customer.CustomerID INNER JOIN " & _
        "dbo.Vehicle ON Hdr.VehicleID = Vehicle.VehicleId " & _
        "WHERE        (Hdr.MPIID = @MPIID) "

        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean
        Dim SQL As String = String.Empty

        SQL &= " DECLARE @ERCID int "
        SQL &= " DECLARE @JobNumber int "
        SQL &= " DECLARE @JobID int "
        ' @URL and @ReportTitle are nvarchar(200), so longer values are cut to 200 characters when
        ' assigned.
        SQL &= " DECLARE @URL nvarchar(200) "
        SQL &= " DECLARE @MPIID int "
        SQL &= " DECLARE @TechnicianID int "
        SQL &= " DECLARE @ReportTitle nvarchar(200) "
        SQL &= " SET @MPIID = {0} "
        SQL &= " SET @URL = '{1}' "
        SQL &= " SELECT TOP 1 "
        SQL &= "			@ERCID =  RepairOrderID, "
        ' A null technician is stored as -1, and a null title is replaced by the default text.
        SQL &= "			@TechnicianID = ISNULL(TechnicianID, -1), "
        SQL &= "            @ReportTitle = IsNull(ReportTitle, 'AutoInsight Inspection') "
        SQL &= "  FROM BOT_Mobile_MPI_Header WHERE MPIID = @MPIID "
        SQL &= " IF EXISTS ( SELECT TOP 1 ERCID FROM ERC WHERE ERCID = @ERCID) "
        SQL &= "    BEGIN "
        ' This is the next job number on the order. Existing numbers 1, 2 and 3 give 4, and an
        ' order with no jobs gives 1.
        SQL &= "        SET @JobNumber = (SELECT ISNULL(MAX(JobNumber), 0) + 1  FROM JOB WHERE ERCID = @ERCID) "
        SQL &= "         INSERT INTO JOB (ERCID, TechnicianID, Name, Description,  UseFixedPrice, PrintDetail, Include, ApplyHazmat, ApplyShopSupplies, NewROJob, RevisedJob, JobNumber) "
        SQL &= "          SELECT @ERCID, @TechnicianID, 'Multipoint Inspection', '',  0, 1, 1, 0, 0, 0, 0, @JobNumber"

        ' SCOPE_IDENTITY() here is the key of the JOB row just inserted, which ties the line item
        ' to that job.
        SQL &= "         SET @JobID = (SELECT SCOPE_IDENTITY()) "
        SQL &= "		INSERT INTO ERCLineItem (ERCID, ShopJobID, LineType, LineNumber, Description, Quantity, Cost, Retail, Notes, TaxExempt, LineSubType, Include, JobID)"
        ' The job was just created and has no lines yet, so the CASE yields 1 for this line. The
        ' notes join the title and the URL with ': '.
        SQL &= "		SELECT @ERCID, -2, 111, CASE WHEN (SELECT MAX(LineNumber) FROM ERCLineItem WHERE JobID = @JobID) IS NULL THEN 1 ELSE (SELECT MAX(LineNumber)+1 FROM ERCLineItem WHERE JobID = @JobID) END, '', 0.00, 0.00, 0.00, @ReportTitle + ': ' + @URL, 0, 0, 1, @JobID"
        SQL &= " END "

        SQL = String.Format(SQL, MPIID, Utilities.Parameter(URL))
        _DatabaseConnection.Execute(SQL)
        Return True
    End Function

    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        ' Only the status and the four colour totals are written, and every other header field is
        ' left as it is. Status is quoted, and the totals go in as numbers.
        _DatabaseConnection.Execute(String.Format("UPDATE  BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal))
    End Sub

End Class
