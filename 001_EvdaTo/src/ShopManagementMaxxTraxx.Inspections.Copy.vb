' Implements the inspection, inspection-point, customer and welcome-station overrides of
' ShopManagement against a SQL Server database. Each method builds a T-SQL batch with
' String.Format and sends it through the shared _DatabaseConnection, using Scalar, Execute,
' ExecuteAsync or FillDataTable. Text values go through Parameter before they are placed inside
' quoted literals, while numbers are formatted straight into the text. Read methods map DataTable
' rows onto InspectionItem, InspectionPointItem, ImageItem and ScoreCardItem objects, and
' CheckDbNull supplies defaults for nullable columns. GetInspectionHeader fills related objects by
' calling GetWorkOrder, GetCustomer, GetVehicle and GetEmployee, whereas GetInspectionHeaders
' builds lightweight objects from joined columns.
Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

    ''' <summary>
    ''' Inserts a canned item for an inspection point and returns its new key. The batch ends with
    ''' SELECT SCOPE_IDENTITY(), so Scalar reads the identity created by this insert in this scope.
    ''' IsDeleted is always written as 0 and DateTimeStamp as the server's getdate().
    ''' </summary>
    Public Overrides Function InsertInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty

        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        ' CInt turns the type and the two flags into numeric literals for the unquoted slots; for
        ' a Boolean flag that means 0 for False and -1 for True.
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        ' Links a canned job to a point by CannedJobID and returns nothing. No existing link is
        ' checked, so calling this twice with the same pair sends two inserts.
        Dim SQL As String = String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Soft-deletes a point only when nothing live still uses it, and returns whether the flag was
    ''' set.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Status As Boolean = False
        Dim SQL As String = String.Empty

        'can only delete point if point is not a part of a group
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        ' A group-point row counts only when both its group and that group's header are not
        ' deleted. A point used only by deleted groups or headers can therefore still be removed.
        SQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        SQL = String.Format(SQL, MPIPointID)

        Dim UseCount As Integer = _DatabaseConnection.Scalar(SQL)

        ' Example: a point used in one live group gives UseCount 1, so the update is skipped and
        ' False is returned. With UseCount 0 the row is flagged IsDeleted = 1 rather than removed,
        ' so references to the MPIPointID still find a row.
        If UseCount = 0 Then
            SQL = String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID)
            _DatabaseConnection.Execute(SQL)
            Status = True
        End If

        Return Status
    End Function

    ''' <summary>
    ''' Rewrites the description, intervals and category of the point named by MPIPointID.
    ''' Placeholder {0} is the key in the WHERE clause, and {1} to {4} fill the SET list.
    ''' </summary>
    Public Overrides Sub UpdateInspectionPoint(ByVal Point As InspectionPointItem)
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        ' CategoryID passes through ReplaceIf with String.Empty and "NULL" before
        ' IntegerOrNullLiteral, which accepts only the exact text NULL or a whole number. The
        ' unquoted {4} slot therefore gets either SQL NULL or an integer literal.
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, IntegerOrNullLiteral(ReplaceIf(Point.CategoryID, String.Empty, "NULL")))

        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Produces text for an unquoted SQL slot. The exact text NULL is returned unchanged. Anything
    ''' else must parse as a Long under the invariant culture and is written back out in that
    ''' culture. Example: "42" and " -7 " give 42 and -7, because NumberStyles.Integer allows
    ''' surrounding white space and a sign. "4.5", "abc", Nothing or empty text make Long.Parse
    ''' throw, and a value outside Long's range throws OverflowException, so no statement is built.
    ''' </summary>
    Private Shared Function IntegerOrNullLiteral(ByVal Value As Object) As String
        Dim Text As String = Convert.ToString(Value, System.Globalization.CultureInfo.InvariantCulture)
        If Text = "NULL" Then Return Text
        Return Long.Parse(Text, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Inserts a new point and returns its identity from SELECT SCOPE_IDENTITY(). Point.MPIPointID
    ''' is still passed as argument {0}, but the text never references {0}, so its value has no
    ''' effect here.
    ''' </summary>
    Public Overrides Function InsertInspectionPoint(ByVal Point As InspectionPointItem) As Integer
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        ' CategoryID follows the same NULL-or-integer path as in UpdateInspectionPoint.
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, IntegerOrNullLiteral(ReplaceIf(Point.CategoryID, String.Empty, "NULL")))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    ''' <summary>
    ''' Writes the customer's name, contact and address fields plus a derived SortName. A Nothing
    ''' customer, or a CustomerID that IsNumeric rejects, sends no statement and raises no error.
    ''' </summary>
    Public Overrides Sub UpdateCustomer(ByVal Customer As CustomerItem)
        If Customer IsNot Nothing Then
            ' CustomerID is the one value formatted unquoted into SET @CustID = {0}, so only
            ' numeric text gets this far.
            If IsNumeric(Customer.CustomerID) Then
                ' SortName is the company when one is present, otherwise "Last, First", with the
                ' comma only when both parts exist. Examples: an empty company with Smith and Jane
                ' gives "Smith, Jane"; only Smith gives "Smith"; only Jane gives "Jane". VB's =
                ' treats Nothing as equal to String.Empty, so a Nothing company also falls through
                ' to the name.
                Dim SortName As String = Customer.Company
                If SortName = String.Empty Then
                    SortName = Customer.LastName
                    If SortName <> String.Empty AndAlso Customer.FirstName <> String.Empty Then SortName &= ", "
                    SortName &= Customer.FirstName
                End If

                Dim SQL As String = String.Empty
                SQL += "         DECLARE @CustID int"
                SQL += "         SET @CustID = {0} "
                SQL += "         UPDATE Customers "
                SQL += " 			SET Firstname = '{1}', LastName = '{2}', Email = '{3}', CompanyName = '{4}', Address1 = '{5}', "
                SQL += "                  City = '{6}', State = '{7}', Zip = '{8}', SortName = '{9}'   "
                SQL += " 		WHERE ID = @CustID "
                ' The item's Address fills the Address1 column. Argument {9} is the computed
                ' SortName, also passed through Parameter.
                SQL = String.Format(SQL, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip), Parameter(SortName))

                _DatabaseConnection.Execute(SQL)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns Nothing rather than an empty list, so callers must test for Nothing before
    ''' iterating.
    ''' </summary>
    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Return Nothing
    End Function

    ''' <summary>
    ''' No-op for this database; no table is touched.
    ''' </summary>
    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty list, like GetWelcomeStationPopularJobs.
    ''' </summary>
    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Return Nothing
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
    End Sub

    ''' <summary>
    ''' Loads one inspection's detail rows in SequenceNo order and maps each row to an
    ''' InspectionPointItem. An inspection with no rows yields an empty list, not Nothing.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim InspectionPoints As New List(Of InspectionPointItem)
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim Point As New InspectionPointItem
            ' Only MPIPointID is read through CheckDbNull, and it becomes -1 when null. The other
            ' columns are assigned as they come, so they are expected to hold values.
            Point.MPIDetailID = DR("MPIDetailID")
            Point.Category = DR("Category")
            Point.GroupName = DR("GroupName")
            Point.MonthInterval = DR("MonthInterval")
            Point.MileInterval = DR("MileInterval")
            Point.Description = DR("Description")
            Point.RecommendText = DR("RecommendText")
            Point.Note = DR("Note")
            Point.Decision = DR("Decision")
            Point.Sequence = DR("SequenceNo")
            Point.MPIPointID = CheckDbNull(DR("MPIPointID"), -1)

            InspectionPoints.Add(Point)
        Next

        Return InspectionPoints

    End Function

    ''' <summary>
    ''' Builds a full InspectionItem for one MPIID. It passes new items carrying just the key
    ''' columns into GetWorkOrder, GetCustomer, GetVehicle and GetEmployee. Unless the query returns
    ''' exactly one row, the item is returned with nothing set, including MPIID, rather than
    ''' Nothing.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem

        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        If DT.Rows.Count = 1 Then
            Dim DR As DataRow = DT.Rows(0)

            Inspection.MPIID = MPIID
            ' RepairOrderID and TechnicianID may be null, and then WorkOrder and Technician stay
            ' unset. CustID and VehicleID are used without a null check.
            If IsDBNull(DR("RepairOrderID")) = False Then Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(DR("RepairOrderID")))
            Inspection.Customer = GetCustomer(New CustomerItem(DR("CustID")))
            Inspection.Vehicle = GetVehicle(New VehicleItem(DR("VehicleID")))
            If IsDBNull(DR("TechnicianID")) = False Then Inspection.Technician = GetEmployee(New EmployeeItem(DR("TechnicianID")))
            ' The header type comes from the MPITypeID column and is stored in MPIHeaderID.
            Inspection.MPIHeaderID = DR("MPITypeID")
            Inspection.Odometer = DR("Odometer")
            Inspection.DateTimeStamp = DR("DateTimeStamp")
            Inspection.OrderTotalBeforeInspection = CheckDbNull(DR("OrderTotalBeforeInspection"), 0)
            Inspection.Title = DR("ReportTitle")
            Inspection.Status = DR("InspectionStatus")
            ' For null columns, StartDateTime and EndDateTime get the Nothing default,
            ' OrderRevisionID gets String.Empty, and the order total above gets 0.
            Inspection.StartDateTime = CheckDbNull(DR("StartDateTime"), Nothing)
            Inspection.EndDateTime = CheckDbNull(DR("EndDateTime"), Nothing)
            Inspection.OrderRevisionID = CheckDbNull(DR("OrderRevisionID"), String.Empty)

        End If

        Return Inspection
    End Function

    ''' <summary>
    ''' Lists every inspection header joined to its customer and vehicle, with no filter and no
    ''' ORDER BY. Row order is whatever the database returns, and the inner joins drop headers whose
    ''' customer or vehicle row is missing. ISNULL turns null text into empty strings, which is why
    ''' most fields are assigned without CheckDbNull.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Inspections As New List(Of InspectionItem)
        Dim SQL As String = String.Empty
        ' CONVERT style 101 renders DateTimeStamp as mm/dd/yyyy text, so the InspectionDate later
        ' assigned to DateTimeStamp carries no time of day.
        SQL += " SELECT        BOT_Mobile_MPI_Header.MPIID , BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SQL += "                     BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL += "                     ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        ' The year is converted to nvarchar(4) before ISNULL, so a null year becomes empty text
        ' like the other vehicle fields.
        SQL += "                     ISNULL(CONVERT(nvarchar(4), Vehicles.Year), '') AS VehicleYear, ISNULL(Vehicles.Make, '') AS VehicleMake,"
        SQL += "                             ISNULL(Vehicles.Model, '') AS VehicleModel, Vehicles.ID AS VehicleID, Customers.ID AS CustID,"
        SQL += "                             ISNULL(Customers.FirstName, '') AS FirstName,ISNULL(Customers.LastName, '') AS LastName,  ISNULL(Customers.CompanyName, '')  AS Company"
        SQL += " FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL += "                     Customers ON BOT_Mobile_MPI_Header.CustID = Customers.ID INNER JOIN"
        SQL += "                     Vehicles ON BOT_Mobile_MPI_Header.VehicleID = Vehicles.ID "

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each DR As DataRow In DT.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIID = DR("MPIID")
            Inspection.Title = DR("ReportTitle")
            Inspection.DateTimeStamp = DR("InspectionDate")
            Inspection.Status = DR("InspectionStatus")
            Inspection.GreenTotal = DR("GreenTotal")
            Inspection.YellowTotal = DR("YellowTotal")
            Inspection.RedTotal = DR("RedTotal")
            ' Technician, Customer and Vehicle are new items filled only from joined columns,
            ' unlike GetInspectionHeader, which loads them through the Get methods. Technician
            ' receives just the name stored on the header.
            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = DR("Technician")
            Inspection.Customer = New CustomerItem
            ' CStr converts the integer key, because CustomerID holds text.
            Inspection.Customer.CustomerID = CStr(DR("CustID"))
            Inspection.Customer.FirstName = DR("FirstName")
            Inspection.Customer.LastName = DR("LastName")
            Inspection.Customer.Company = DR("Company")
            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = DR("VehicleID")
            Inspection.Vehicle.Year = DR("VehicleYear")
            Inspection.Vehicle.Make = DR("VehicleMake")
            Inspection.Vehicle.Model = DR("VehicleModel")
            ' A WorkOrderItem is created only for a non-null repair order, and it is built from
            ' the ID alone.
            If IsDBNull(DR("RepairOrderID")) = False Then Inspection.WorkOrder = New WorkOrderItem(DR("RepairOrderID"))
            Inspections.Add(Inspection)
        Next

        Return Inspections
    End Function


    ''' <summary>
    ''' Collects the images attached to any detail row of the inspection by joining images to
    ''' details and filtering on MPIID. ImageUnique is converted to nvarchar(40) text, with an empty
    ''' string for null, before being handed to ImageItem. Each result is tagged
    ''' ImageItem.ImageType.MPIDetail.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        SQL += "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        SQL += " FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL += "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"

        SQL += " WHERE MPIID = {0}"
        SQL = String.Format(SQL, MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each DR As DataRow In DT.Rows
            Images.Add(New ImageItem(DR("MPIImageID"), DR("MPIDetailID"), DR("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return Images
    End Function

    ''' <summary>
    ''' Returns the raw detail rows as a DataTable, including the last-service and percentage
    ''' columns that GetInspectionDetails does not map. Coalesce turns a null SequenceNo into 0, and
    ''' the query has no ORDER BY.
    ''' </summary>
    Public Overrides Function GetInspectionDetailsForUpload(ByVal MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval,         Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent,         RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo   " &
                "FROM dbo.BOT_Mobile_MPI_Detail " &
                "WHERE MPIID = {0} "
        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the header row for one MPIID as a DataTable, with customer and vehicle fields and
    ''' the shop phone. The phone is Phone1 from the TOP 1 Setup row with parentheses, spaces and
    ''' dashes removed, so "(555) 123-4567" becomes "5551234567". With no ORDER BY, any Setup row
    ''' may supply it.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(ByVal MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL += "  DECLARE @MPIID int  "
        SQL += " DECLARE @ShopPhone nvarchar(20)  "
        ' {0} is substituted once, into @MPIID, and the WHERE clause then uses the variable.
        SQL += " SET @MPIID = {0}  "
        SQL += " SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE([Phone1],'(',''),' ',''),'-',''),')','') FROM dbo.Setup )  "
        ' RepairOrderId is returned twice, once under the alias RepairNumber.
        SQL += " SELECT  Hdr.MPIID, Hdr.MPITypeID, Hdr.RepairOrderId AS RepairNumber, Hdr.RepairOrderId,  "
        SQL += "         Hdr.CustID, Hdr.VehicleID,  "
        SQL += "         Customers.FirstName AS CustomerFirstName, Customers.LastName AS CustomerLastName,  "
        SQL += "         IsNull(Customers.CompanyName,'') AS CustomerCompany,  "
        SQL += "         ISNULL(Vehicles.Year, '') AS VehicleYear, IsNull(Vehicles.Make,'') AS VehicleMake, IsNull(Vehicles.Model,'') AS VehicleModel,  "
        SQL += "         Hdr.Odometer, Hdr.GreenTotal, Hdr.YellowTotal, Hdr.RedTotal, Hdr.NoneTotal,  "
        SQL += "         Hdr.TechnicianID, Hdr.Technician, Hdr.DateTimeStamp, @ShopPhone AS ShopPhone,  "
        SQL += "         ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicles.VIN, '') AS VIN, ISNULL(Vehicles.License, '') AS License  "
        SQL += " FROM dbo.BOT_Mobile_MPI_Header Hdr  "
        SQL += " INNER JOIN dbo.Customers ON Hdr.CustID = Customers.ID  "
        SQL += " INNER JOIN dbo.Vehicles ON Hdr.VehicleID = Vehicles.ID  "
        SQL += " WHERE        (Hdr.MPIID = @MPIID) "

        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function


    ''' <summary>
    ''' Appends the URL on a new line (CHAR(13)+CHAR(10)) to the notes of the repair order linked to
    ''' the inspection, and sets PrintRONotes to 1. Notes are cast to nvarchar(max) and coalesced
    ''' with an empty string, so a null note becomes just the line break and the URL. When no
    ''' invoice matches, no row changes, but the method still returns True.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(ByVal MPIID As Integer, ByVal URL As String) As Boolean
        Dim SQL As String = String.Empty

        SQL += " UPDATE InvoiceHeader"
        SQL += " SET Notes = COALESCE(CAST(Notes AS nvarchar(max)), '') + CHAR(13) + CHAR(10) + '{1}',"
        SQL += " 	PrintRONotes = 1"
        SQL += " FROM InvoiceHeader INNER JOIN"
        SQL += " 	BOT_Mobile_MPI_Header ON InvoiceHeader.ID = BOT_Mobile_MPI_Header.RepairOrderId"
        SQL += " WHERE MPIID = {0}"
        ' Doubling each single quote keeps the URL inside the '{1}' literal: a'b becomes a''b,
        ' which SQL Server reads back as a'b. A Nothing URL throws on Replace.
        SQL = String.Format(SQL, MPIID, URL.Replace("'", "''"))

        _DatabaseConnection.Execute(SQL)

        Return True
    End Function

    ''' <summary>
    ''' Writes only InspectionStatus. The return value of ExecuteAsync is discarded, so nothing here
    ''' observes when or whether the update finishes.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        _DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Parameter(Inspection.Status)))
    End Sub

    ''' <summary>
    ''' Computes in one batch how the inspection's points measure up against the note,
    ''' recommendation and picture rules. Each rule is read from SharedSettings by key, with a
    ''' built-in default when the key is absent. Decisions 3, 2 and 1 feed the red, yellow and green
    ''' totals.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim ScoreCard As ScoreCardItem = Nothing
        Dim SQL As String = String.Empty

        SQL += "             DECLARE @MPIID int = {0}"
        ' Defaults when a key is missing: the rule check is 0; red and yellow notes and
        ' recommendations and the vehicle image are 1; pictures per point are 1.5 for red, 0.5 for
        ' yellow and 0.1 for green.
        SQL += "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        SQL += "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        SQL += "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        SQL += "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        SQL += "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        SQL += "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        SQL += "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        SQL += "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        SQL += "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' @IsVehicleImage is 1 when the header's vehicle has any row in BOT_Mobile_VehicleImage,
        ' and 0 otherwise.
        SQL += "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        SQL += "                                                         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL += "                                                                                  BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL += "                                                         WHERE MPIID = @MPIID), 0)"
        SQL += "               DECLARE @Technician nvarchar(200) = ISNULL(("
        SQL += "                                                   SELECT TOP 1 Technician"
        SQL += "                                                   FROM  BOT_Mobile_MPI_Header"
        SQL += "                                                   WHERE MPIID = @MPIID"
        SQL += "                                               ), '')"
        ' The outer SELECT aggregates without GROUP BY, so it returns exactly one row even for an
        ' inspection with no details. In that case every SUM is NULL, which is why those columns
        ' are mapped below through CheckDbNull with 0.
        SQL += "             SELECT"
        SQL += "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        SQL += "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' LEN ignores trailing spaces, so a note or recommendation made only of spaces has length
        ' 0 and is not counted. A null one gives NULL and is not counted either.
        SQL += "                     SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL += "                     SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        SQL += "                     SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL += "                     @IsRedNoteRequired AS IsRedNoteRequired,"
        SQL += "                     @IsRedRecRequired AS IsRedRecRequired,"
        ' The required picture count is the rate times the number of points, rounded up. Example:
        ' 3 red points at 1.5 give CEILING(4.5) = 5; 1 yellow point at 0.5 gives 1; 12 green
        ' points at 0.1 give CEILING(1.2) = 2.
        SQL += "                     CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        SQL += "                     SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL += "                     SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL += "                     SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL += "                     SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL += "                     @IsYellowNoteRequired AS IsYellowNoteRequired,"
        SQL += "                     @IsYellowRecRequired AS IsYellowRecRequired,"
        SQL += "                     CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL += "                     SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL += "                     SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL += "                     CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL += "                     @IsVehicleImage AS IsVehicleImage,"
        SQL += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        SQL += " 					@Technician As Technician"
        SQL += "              FROM ("
        ' Yields one row per detail with its image count. The LEFT OUTER JOIN keeps details
        ' without images, where COUNT of the null image IDs gives 0, so those details still count
        ' toward the totals.
        SQL += "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL += "                     FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL += "                             BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL += "                     WHERE MPIID = @MPIID"
        SQL += "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL += "              ) t"

        SQL = String.Format(SQL, MPIID)

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        ' The rule flags and Technician are read without CheckDbNull because their ISNULL defaults
        ' keep them non-null. If no single row comes back, Nothing is returned.
        If DT.Rows.Count = 1 Then
            ScoreCard = New ScoreCardItem
            Dim DR As DataRow = DT.Rows(0)
            ScoreCard.isPassedRuleCheckRequired = DR("IsPassedRuleCheckRequired")
            ScoreCard.totalRed = CheckDbNull(DR("TotalRed"), 0)
            ScoreCard.totalRedWithRecs = CheckDbNull(DR("TotalRedWithRecs"), 0)
            ScoreCard.totalRedWithNotes = CheckDbNull(DR("TotalRedWithNote"), 0)
            ScoreCard.totalRedPictures = CheckDbNull(DR("TotalRedPictures"), 0)
            ScoreCard.totalYellow = CheckDbNull(DR("TotalYellow"), 0)
            ScoreCard.totalYellowWithRecs = CheckDbNull(DR("TotalYellowWithRecs"), 0)
            ScoreCard.totalYellowWithNotes = CheckDbNull(DR("TotalYellowWithNote"), 0)
            ScoreCard.totalYellowPictures = CheckDbNull(DR("TotalYellowPictures"), 0)
            ScoreCard.totalGreen = CheckDbNull(DR("TotalGreen"), 0)
            ScoreCard.totalGreenPictures = CheckDbNull(DR("TotalGreenPictures"), 0)
            ScoreCard.ruleRedNote = DR("IsRedNoteRequired")
            ScoreCard.ruleRedRec = DR("IsRedRecRequired")
            ScoreCard.ruleYellowNote = DR("IsYellowNoteRequired")
            ScoreCard.ruleYellowRec = DR("IsYellowRecRequired")
            ScoreCard.ruleRedPicturesRequired = CheckDbNull(DR("RedPicturesRequired"), 0)
            ScoreCard.ruleYellowPicturesRequired = CheckDbNull(DR("YellowPicturesRequired"), 0)
            ScoreCard.ruleGreenPicturesRequired = CheckDbNull(DR("GreenPicturesRequired"), 0)
            ScoreCard.isVehicleImageRequired = DR("IsVehicleImageRequired")
            ScoreCard.isVehicleImage = DR("IsVehicleImage")
            ScoreCard.Technician = DR("Technician")
        End If

        Return ScoreCard
    End Function

    ''' <summary>
    ''' Saves the decision, recommendation and note for one detail row. CInt writes Decision as a
    ''' number, which GetInspectionScoreCard later counts by value. The ExecuteAsync result is
    ''' discarded, as in UpdateInspectionHeader.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(ByVal Point As InspectionPointItem)
        Dim SQL As String = String.Empty

        SQL += " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL += " 						SET Decision = {1},"
        SQL += " 							RecommendText = '{2}',"
        SQL += " 							Note = '{3}'"
        SQL += " 			WHERE MPIDetailID = {0}"

        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(SQL)
    End Sub


End Class
