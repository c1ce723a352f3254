' Reads and writes shop data for inspections, customers and the welcome-station kiosk. Each method
' builds SQL text with String.Format and hands it to the shared _DatabaseConnection, whose
' Execute, Scalar and FillDataTable calls do all of the work. Inspection points live in
' BOT_MPI_Point and are soft-deleted only while no live group uses them. Kiosk popular jobs and
' upsells are simple list, insert and delete operations on their own tables. The mobile-technician
' methods read an inspection's header, detail rows and images by MPIID, and GetInspectionHeader
' fills its linked objects through GetWorkOrder, GetCustomer, GetVehicle and GetEmployee.
Imports System.Linq
Imports System.Net.Mail

Partial Public Class ShopManagementMKey
    Inherits ShopManagement

    ''' <summary>
    ''' Links one canned job to one point by its CannedJobID; nothing here checks whether the pair
    ''' already exists before inserting.
    ''' </summary>
    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID))
    End Sub

    ''' <summary>
    ''' Returns True only when the point was marked deleted; False means a group still uses it, and
    ''' in that case nothing is written.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Result As Boolean = False
        Dim Sql As String = String.Empty
        ' Counts group-point links for this point whose group and header both have IsDeleted = 0.
        ' Links under deleted groups or headers are ignored, so a point used only by deleted
        ' inspections can still be removed.
        Sql = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        Sql += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        Sql += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        Sql += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        Sql += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = CInt(_DatabaseConnection.Scalar(String.Format(Sql, MPIPointID)))
        If UseCount = 0 Then
            ' Soft delete: the row is kept and only IsDeleted is set to 1, so existing references
            ' to MPIPointID stay valid.
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If
        Return Result
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        ' Placeholder {0} is the key in the WHERE clause and {1} to {4} are the new values. Only
        ' Description goes through Utilities.Parameter before it is placed in quotes; the two
        ' intervals are written as plain numbers.
        Dim Sql As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}  " & _
                            " WHERE MPIPointID = {0}"
        ' CategoryID goes through QuotedOrNull, so an empty category is stored as SQL NULL rather
        ' than as an empty string.
        Sql = String.Format(Sql, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, QuotedOrNull(Point.CategoryID))
        _DatabaseConnection.Execute(Sql)
    End Sub

    ''' <summary>
    ''' Turns a string into a SQL literal. An empty string, or Nothing, since VB treats it as equal
    ''' to String.Empty, gives the bare word NULL. Anything else gives the Utilities.Parameter
    ''' result wrapped in single quotes, so "7" becomes '7'.
    ''' </summary>
    Private Shared Function QuotedOrNull(Value As String) As String
        If Value = String.Empty Then Return "NULL"
        Return "'" & Utilities.Parameter(Value) & "'"
    End Function

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        ' The batch inserts the row and then selects SCOPE_IDENTITY(), so the Scalar result is the
        ' key created by this insert. Point.MPIPointID is passed as {0} but the text never uses
        ' it, which keeps the argument order the same as in UpdateInspectionPoint.
        Dim Sql As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID )" & _
                            " VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        Sql = String.Format(Sql, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, QuotedOrNull(Point.CategoryID))
        Return _DatabaseConnection.Scalar(Sql)
    End Function

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        ' A Nothing customer is ignored and no update is sent.
        If Customer IsNot Nothing Then
            ' Builds the combined NAME column from the non-empty parts, with a single space only
            ' when both are present. For example, "Ann" and "Lee" give "Ann Lee", only "Lee" gives
            ' "Lee", and two empty names give an empty string.
            Dim CustomerName As String = String.Empty
            If Customer.FirstName <> String.Empty Then CustomerName = Customer.FirstName
            If Customer.LastName <> String.Empty Then
                If CustomerName <> String.Empty Then CustomerName += " "
                CustomerName += Customer.LastName
            End If
            Dim Sql As String = String.Empty
            Sql += "         UPDATE Customer "
            Sql += " 			SET cust_FName = '{1}', cust_LName = '{2}', cust_email = '{3}', [NAME] = '{4}', [ADDRESS] = '{5}', "
            Sql += "                  City = '{6}', State = '{7}', Zip_Code = '{8}'   "
            Sql += " 		WHERE ID = {0} "
            ' CustomerID fills {0} for the WHERE clause; every text value, including the combined
            ' name, goes through Utilities.Parameter and is then quoted by the template.
            Sql = String.Format(Sql, Customer.CustomerID, Utilities.Parameter(Customer.FirstName), Utilities.Parameter(Customer.LastName), Utilities.Parameter(Customer.Email), Utilities.Parameter(CustomerName), _
                                Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))
            _DatabaseConnection.Execute(Sql)
        End If
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim Sql As String = String.Empty
        ' Returns one row per BOT_Kiosk_Joblist entry, joined to its SalesPackage and to a derived
        ' category t1.
        Sql += " 	     SELECT        sp.SalesPackageID, sp.SalesPackageName, sp.Description, t1.ID AS CategoryID, t1.Descr AS Category"
        Sql += "          FROM            BOT_Kiosk_Joblist INNER JOIN "
        Sql += " 						SalesPackage sp ON BOT_Kiosk_Joblist.CannedJobID = sp.SalesPackageID LEFT OUTER JOIN"
        ' Within each package, row_number numbers the items that have a LineClass by ListIndex,
        ' and only roworder = 1 is kept. The category is therefore the line class of the
        ' lowest-ListIndex classed item. Because of the LEFT join, packages with no classed item
        ' come back with NULL CategoryID and Category.
        Sql += "          				(select  SalesPackageID, ID,  Descr"
        Sql += "          					from ("
        Sql += "          						select SalesPackageItem.SalesPackageID, LineClass.ID, LineClass.Descr ,row_number() "
        Sql += "          							over(partition by SalesPackageItem.SalesPackageID order by SalesPackageItem.ListIndex) as roworder"
        Sql += "          						FROM LineClass INNER JOIN"
        Sql += "          								SalesPackageItem ON LineClass.ID = SalesPackageItem.LineClass"
        Sql += "          						WHERE SalesPackageItem.LineClass IS NOT NULL"
        Sql += "          					) temp"
        Sql += "          					where roworder = 1"
        Sql += "          					 ) t1 ON sp.SalesPackageID = t1.SalesPackageID"
        Sql += "          ORDER BY sp.SalesPackageName, sp.Description"
        ' Turning the rows into CannedJobItem objects is left to ParseCannedJobsDataTable.
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(Sql))
    End Function

    ''' <summary>
    ''' Deletes by CannedJobID, so every kiosk row for that job is removed at once, including
    ''' duplicates.
    ''' </summary>
    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = {0}", _
                                                  CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", _
                                                  Upsell.ID))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim Upsells As New List(Of UpsellItem)
        ' Rows come back sorted by Title and are read by column name: ID, Title, Description and
        ' Key.
        Dim UpsellTable As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each Row As DataRow In UpsellTable.Rows
            Dim Upsell As New UpsellItem(Row.Item("ID"), Row.Item("Title"), Row.Item("Description"), Row.Item("Key"))
            Upsells.Add(Upsell)
        Next
        Return Upsells
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", _
                                                  CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        ' ID is not supplied and is left to the table; each of the three text values goes through
        ' Utilities.Parameter before it is quoted.
        Dim Sql As String = String.Empty
        Sql += "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        Sql += " VALUES ('{0}', '{1}', '{2}')"
        Sql = String.Format(Sql, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))
        _DatabaseConnection.Execute(Sql)
    End Sub

#Region "Mobile Techician"
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Details As New List(Of InspectionPointItem)
        ' Detail rows come back in SequenceNo order, so the list matches the inspection's display
        ' sequence.
        Dim Sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim DetailTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In DetailTable.Rows
            Dim ItemDetail As New InspectionPointItem
            ItemDetail.MPIDetailID = Row.Item("MPIDetailID")
            ItemDetail.Category = Row.Item("Category")
            ItemDetail.GroupName = Row.Item("GroupName")
            ItemDetail.MonthInterval = Row.Item("MonthInterval")
            ItemDetail.MileInterval = Row.Item("MileInterval")
            ItemDetail.Description = Row.Item("Description")
            ItemDetail.RecommendText = Row.Item("RecommendText")
            ItemDetail.Note = Row.Item("Note")
            ItemDetail.Decision = Row.Item("Decision")
            ItemDetail.Sequence = Row.Item("SequenceNo")
            ' MPIPointID is the only column here guarded against DBNull; a detail that has no
            ' inspection point gets -1.
            ItemDetail.MPIPointID = Utilities.CheckDbNull(Row.Item("MPIPointID"), -1)
            Details.Add(ItemDetail)
        Next
        Return Details
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        ' A fresh InspectionItem is returned unchanged, with MPIID not set, when the query finds
        ' zero rows or more than one.
        Dim Inspection As New InspectionItem
        Dim Sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim HeaderTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
        If HeaderTable.Rows.Count = 1 Then
            Dim Row As DataRow = HeaderTable.Rows(0)
            Inspection.MPIID = MPIID
            ' The work order and technician are looked up only when their IDs are not NULL and
            ' stay unset otherwise. The customer and vehicle are always looked up, each through
            ' its own Get method.
            If Not IsDBNull(Row.Item("RepairOrderID")) Then Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(Row.Item("RepairOrderID")))
            Inspection.Customer = GetCustomer(New CustomerItem(Row.Item("CustID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(Row.Item("VehicleID")))
            If Not IsDBNull(Row.Item("TechnicianID")) Then Inspection.Technician = GetEmployee(New EmployeeItem(Row.Item("TechnicianID")))
            ' The MPITypeID column is what goes into MPIHeaderID.
            Inspection.MPIHeaderID = Row.Item("MPITypeID")
            Inspection.Odometer = Row.Item("Odometer")
            Inspection.DateTimeStamp = Row.Item("DateTimeStamp")
            ' Nullable columns fall back through CheckDbNull: 0 for the order total, an empty
            ' string for the text fields and Nothing for the two times.
            Inspection.OrderTotalBeforeInspection = Utilities.CheckDbNull(Row.Item("OrderTotalBeforeInspection"), 0)
            Inspection.Title = Utilities.CheckDbNull(Row.Item("ReportTitle"), String.Empty)
            Inspection.Status = Utilities.CheckDbNull(Row.Item("InspectionStatus"), String.Empty)
            Inspection.StartDateTime = Utilities.CheckDbNull(Row.Item("StartDateTime"), Nothing)
            Inspection.EndDateTime = Utilities.CheckDbNull(Row.Item("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = Utilities.CheckDbNull(Row.Item("OrderRevisionID"), String.Empty)
        End If
        Return Inspection
    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Headers As New List(Of InspectionItem)
        Dim Sql As String = String.Empty
        ' ISNULL turns NULL text columns into '' so they can be assigned directly below, and
        ' Company is always ''. CONVERT style 101 makes InspectionDate a mm/dd/yyyy string, which
        ' is the value given to DateTimeStamp.
        Sql += " 		          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        Sql += "                              BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        Sql += "                              ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        Sql += "                              ISNULL(CONVERT(nvarchar(4), Vehicle.veh_year), '') AS VehicleYear, ISNULL(Vehicle.Make, '') AS VehicleMake,"
        Sql += "                                      ISNULL(Vehicle.Model, '') AS VehicleModel, Vehicle.vehicle_id AS VehicleID, customer_table.id AS CustID,"
        Sql += "                                      ISNULL(customer_table.cust_FName, '') AS FirstName, ISNULL(customer_table.cust_LName, '') AS LastName,  ''  AS Company"
        ' Inner joins drop any header whose customer or vehicle row is missing. There is no WHERE
        ' or ORDER BY, so every remaining header is returned in whatever order the server
        ' produces.
        Sql += "          FROM            BOT_Mobile_MPI_Header INNER JOIN"
        Sql += "                              customer_table ON BOT_Mobile_MPI_Header.CustID = customer_table.id INNER JOIN"
        ' Vehicle is joined on Vehicle.id, while the VehicleID column returned above comes from
        ' Vehicle.vehicle_id.
        Sql += "                              Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.id"
        Dim InspectionTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In InspectionTable.Rows
            Dim MPI As New InspectionItem
            MPI.MPIID = Row.Item("MPIID")
            MPI.Title = Row.Item("ReportTitle")
            MPI.DateTimeStamp = Row.Item("InspectionDate")
            MPI.Status = Row.Item("InspectionStatus")
            MPI.GreenTotal = Row.Item("GreenTotal")
            MPI.YellowTotal = Row.Item("YellowTotal")
            MPI.RedTotal = Row.Item("RedTotal")
            ' Technician, Customer and Vehicle are built only from the columns in this row, with
            ' no further Get calls as in GetInspectionHeader; the technician gets only a Name.
            MPI.Technician = New EmployeeItem
            MPI.Technician.Name = Row.Item("Technician")
            MPI.Customer = New CustomerItem
            MPI.Customer.CustomerID = Row.Item("CustID")
            MPI.Customer.FirstName = Row.Item("FirstName")
            MPI.Customer.LastName = Row.Item("LastName")
            MPI.Customer.Company = Row.Item("Company")
            MPI.Vehicle = New VehicleItem
            MPI.Vehicle.VehicleID = Row.Item("VehicleID")
            MPI.Vehicle.Year = Row.Item("VehicleYear")
            MPI.Vehicle.Make = Row.Item("VehicleMake")
            MPI.Vehicle.Model = Row.Item("VehicleModel")
            ' The WorkOrderItem is built from RepairOrderID alone and only when that value is not
            ' NULL.
            If Not IsDBNull(Row.Item("RepairOrderID")) Then MPI.WorkOrder = New WorkOrderItem(Row.Item("RepairOrderID"))
            Headers.Add(MPI)
        Next
        Return Headers
    End Function

#End Region

#Region "Mobile Tech w/ images"

    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)
        Dim Sql As String = String.Empty
        ' Images are reached through their detail row, so MPIID here filters on
        ' BOT_Mobile_MPI_Detail.
        Sql += " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is converted to nvarchar(40) text, and ISNULL turns a missing value into ''.
        Sql += "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        Sql += " FROM            BOT_Mobile_MPIImage INNER JOIN"
        Sql += "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        Sql += " WHERE MPIID = {0}"
        Sql = String.Format(Sql, MPIID)
        Dim ImgTable As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In ImgTable.Rows
            ' Every image found is tagged ImageItem.ImageType.MPIDetail and keyed to its
            ' MPIDetailID.
            Images.Add(New ImageItem(Row.Item("MPIImageID"), Row.Item("MPIDetailID"), Row.Item("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next
        Return Images
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim Sql As String = String.Empty
        ' Columns are listed explicitly, and coalesce turns a NULL SequenceNo into 0. The rows are
        ' returned unsorted, unlike in GetInspectionDetails.
        Sql = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval," & _
    "         Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent," & _
    "         RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo" & _
    "   FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "
        Sql = String.Format(Sql, MPIID)
        Return _DatabaseConnection.FillDataTable(Sql)
    End Function


    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim Sql As String = String.Empty
        ' MPIID is assigned once to the T-SQL variable @MPIID, which the WHERE clause then uses.
        Sql += " DECLARE @MPIID int "
        Sql += " SET @MPIID = {0} "
        Sql += " SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairNumber, Hdr.RepairOrderId, "
        Sql += " 		Hdr.CustID, Hdr.VehicleID, "
        Sql += " 		customer_table.cust_FName AS CustomerFirstName, customer_table.cust_LName AS CustomerLastName, "
        Sql += " 		'' AS CustomerCompany, "
        Sql += " 		ISNULL(CONVERT(nvarchar(4), Vehicle.veh_year), '') AS VehicleYear, IsNull(Vehicle.Make,'') AS VehicleMake, IsNull(Vehicle.Model,'') AS VehicleModel, "
        Sql += " 		Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal, "
        ' The shop phone from GetShop() is written into the text as the literal column ShopPhone,
        ' so the same value appears on every returned row. CustomerCompany is always ''.
        Sql += " 		Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, '{1}' AS ShopPhone, "
        Sql += " 		ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicle.VIN, '') AS VIN, ISNULL(Vehicle.TAG_NUMBER, '') AS License "
        Sql += " FROM  BOT_Mobile_MPI_Header Hdr "
        Sql += " INNER JOIN dbo.customer_table ON Hdr.CustID = customer_table.ID "
        Sql += " INNER JOIN dbo.Vehicle ON Hdr.VehicleID = Vehicle.id "
        Sql += " WHERE        (Hdr.MPIID = @MPIID) "
        ' GetShop() is called on every use of this method so that {1} can be filled.
        Sql = String.Format(Sql, MPIID, Utilities.Parameter(GetShop().Phone))
        Return _DatabaseConnection.FillDataTable(Sql)
    End Function
#End Region

End Class
