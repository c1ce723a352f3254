' Persists and reads inspection data in SQL Server through the shared _DatabaseConnection. It
' covers inspection templates (headers, groups and group points), the point catalogue with its
' canned items and canned jobs, welcome-station popular jobs and upsells, one customer update, and
' completed mobile inspections with their details and images. Methods build SQL text with
' String.Format or concatenation, passing most string values through Parameter first. They then
' call Execute for writes, Scalar for counts and for inserts that return SCOPE_IDENTITY(), and
' FillDataTable for reads, and most readers map each DataRow onto item objects. Points and canned
' items are soft-deleted through IsDeleted, which the point readers filter on, while group-point
' links, canned-job links, popular jobs and upsells are deleted outright.
Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    ''' <summary>
    ''' Links a catalogue point to a template group at the given sequence; all three values go into
    ''' the text unquoted, so they are written as numeric literals.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim Sql As String = String.Empty
        Sql += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        Sql += " VALUES ({0}, {1}, {2} )"
        Sql = String.Format(Sql, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(Sql)
    End Sub
    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim Sql As String = String.Empty
        ' Placeholders follow String.Format argument order rather than their position in the text:
        ' {0} is the group ID used in WHERE, {1} the name and {2} the sequence.
        Sql += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = '{0}'"
        Sql = String.Format(Sql, Parameter(CStr(Group.MPIGroupID)), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(Sql)
    End Sub
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        ' The link row is found by the old group ID plus the point ID, so OldMPIGroupID must be
        ' the group the link belonged to before Point.MPIGroupID was changed; passing the new ID
        ' matches no row and updates nothing.
        Dim Sql As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = '{2}', SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"
        Sql = String.Format(Sql, Parameter(OldMPIGroupID), Point.MPIPointID, Parameter(CStr(Point.MPIGroupID)), Point.Sequence)
        _DatabaseConnection.Execute(Sql)
    End Sub
    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        ' Changes only the report title of the template header matched by MPIHeaderID; groups and
        ' points under it are untouched.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Parameter(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)
        ' Returns every point not flagged deleted, sorted by description, and fills only the ID
        ' and description of each item.
        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each Row As DataRow In Data.Rows
            Points.Add(New InspectionPointItem(CType(Row.Item("MPIPointID"), Integer), CType(Row.Item("Description"), String)))
        Next
        Return Points
    End Function
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        ' Soft-deletes by setting IsDeleted, so GetInspectionPointCannedItems stops returning the
        ' item while the row itself stays in the table.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' Removes only the link between this point and this canned job; the job in Labor_Op and
        ' its links to other points are kept.
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim CannedItems As New List(Of InspectionCannedItem)
        ' IsDeleted <> 1 is unknown for NULL in SQL, so rows whose IsDeleted is NULL are left out
        ' along with deleted ones.
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each Row As DataRow In Data.Rows
            ' CannedItemtype is read as a number and cast straight to the ItemType enum, the same
            ' integer form InsertInspectionPointCannedItem writes with CInt.
            Dim CI As New InspectionCannedItem With {.MPIPointCannedItemID = CType(Row.Item("MPIPointCannedItemID"), Integer),
                .MPIPointID = CType(Row.Item("MPIPointID"), Integer),
                .Title = CType(Row.Item("Title"), String),
                .Description = CType(Row.Item("Description"), String),
                .CannedItemtype = CType(Row.Item("CannedItemtype"), InspectionCannedItem.ItemType),
                .IsDefaultRed = CType(Row.Item("IsDefaultRed"), Boolean),
                .IsDefaultYellow = CType(Row.Item("IsDefaultYellow"), Boolean)}
            CannedItems.Add(CI)
        Next
        Return CannedItems
    End Function
    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim Sql As String = String.Empty
        ' These aliases must match the columns ParseCannedJobsDataTable reads, since
        ' GetWelcomeStationPopularJobs feeds it the same shape of table.
        Sql += "          SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        Sql += "          FROM BOT_MPI_PointCannedJob INNER JOIN"
        Sql += " 					Labor_Op ON BOT_MPI_PointCannedJob.CannedJobID = Labor_Op.row_GUID LEFT OUTER JOIN"
        ' The LEFT OUTER JOIN keeps jobs with no matching category, which then carry NULL
        ' CategoryID and Category; the INNER JOIN drops link rows whose job is gone from Labor_Op.
        Sql += "                     Catagory ON Labor_Op.Catagory = Catagory.Catagory "
        ' Jobs whose DESC_LINES is empty are left out, as in GetWelcomeStationPopularJobs.
        Sql += " 		 WHERE (((Labor_Op.DESC_LINES)<>'')) AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        Sql += "          ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES "
        Sql = String.Format(Sql, MPIPointID)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        Return ParseCannedJobsDataTable(Data)
    End Function
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        ' Created before the query, so when no undeleted row has this ID the caller gets an item
        ' with its default values rather than Nothing.
        Dim Point As New InspectionPointItem
        Dim Sql As String = String.Empty
        ' COALESCE turns a missing category description into an empty string, while CategoryID can
        ' still be NULL and is mapped through CheckDbNull below.
        Sql += " SELECT BOT_MPI_Point.*, COALESCE(CATAGORY.Descript, '') AS Category"
        Sql += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        Sql += " 			 CATAGORY ON BOT_MPI_Point.CategoryID = CATAGORY.CATAGORY"
        Sql += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(Sql, MPIPointID))
        ' Each returned row is copied onto the same object, so if more than one row came back the
        ' last one would win.
        For Each Row As DataRow In Data.Rows
            With Point
                .MPIPointID = CType(Row.Item("MPIPointID"), Integer)
                .Description = CType(Row.Item("Description"), String)
                .MonthInterval = CType(Row.Item("MonthInterval"), Integer)
                .MileInterval = CType(Row.Item("MileInterval"), Integer)
                .Category = CType(CheckDbNull(Row.Item("Category"), String.Empty), String)
                .CategoryID = CType(CheckDbNull(Row.Item("CategoryID"), String.Empty), String)
            End With
        Next
        Return Point
    End Function
    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim Sql As String = String.Empty
        Sql += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        ' Both statements run as one batch: SCOPE_IDENTITY() yields the identity created by this
        ' insert, and Scalar hands it back for the conversion to Integer below.
        Sql += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())  SELECT SCOPE_IDENTITY() "
        ' Booleans are written with CInt, where True gives -1 and False gives 0, so the flag
        ' columns receive -1 or 0.
        Sql = String.Format(Sql, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return CType(_DatabaseConnection.Scalar(Sql), Integer)
    End Function
    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        ' No check is made for an existing link, so calling this twice for the same pair adds a
        ' second row unless the table forbids it.
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Parameter(CannedJob.CannedJobID)))
    End Sub
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        ' Assigning the function name first means the path where the point is still in use falls
        ' out of the function returning False.
        DeleteInspectionPoint = False
        Dim Sql As String = String.Empty
        ' Counts links to the point that sit in a group and a header that are both not deleted;
        ' links under deleted groups or headers are not counted, so a point used only by deleted
        ' templates can still be removed.
        Sql = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        Sql += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        Sql += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        Sql += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        Sql += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim Uses As Integer = CType(_DatabaseConnection.Scalar(String.Format(Sql, MPIPointID)), Integer)
        ' Example: one live group link gives Uses = 1, so no update runs and the result is False;
        ' with zero links the point is flagged deleted and True is returned.
        If Uses = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Return True
        End If
    End Function
    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        ' An empty CategoryID becomes the unquoted literal NULL, which clears the column; any
        ' other value is quoted after Parameter, so "A1" becomes 'A1' in the statement.
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        Dim Sql As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        Sql = String.Format(Sql, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        _DatabaseConnection.Execute(Sql)
    End Sub
    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        ' Same CategoryID handling as UpdateInspectionPoint; the new MPIPointID comes from the
        ' identity column and is returned through SCOPE_IDENTITY().
        Dim CategoryID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        Dim Sql As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3}, {4} ) SELECT SCOPE_IDENTITY() "
        Sql = String.Format(Sql, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryID)
        Return CType(_DatabaseConnection.Scalar(Sql), Integer)
    End Function
    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        Dim Sql As String
        ' Exits without writing for a missing customer or a CustomerID that is not numeric, so
        ' only numeric customer numbers reach the WHERE clause.
        If Customer Is Nothing Then Exit Sub
        If Not IsNumeric(Customer.CustomerID) Then Exit Sub
        Sql = String.Empty
        Sql += "         UPDATE Customer "
        Sql += " 			SET FNAME = '{1}', LNAME = '{2}', EMAIL = '{3}', BusName = '{4}', [ADDRESS] = '{5}', "
        Sql += "                  City = '{6}', [State] = '{7}', Zip = '{8}'   "
        Sql += " 		WHERE CUST_NO = '{0}' "
        ' CustomerID is placed in the quotes as it stands, while every other field passes through
        ' Parameter.
        Sql = String.Format(Sql, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
        _DatabaseConnection.Execute(Sql)
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim Sql As String = String.Empty
        Sql += "  SELECT  Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP As [Name], Labor_Op.DESC_LINES AS [Description], Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        ' The RIGHT JOIN keeps listed jobs that have no Catagory row, and the INNER JOIN drops
        ' list entries whose job is missing from Labor_Op.
        Sql += "  FROM Catagory RIGHT JOIN (Labor_Op INNER JOIN BOT_Kiosk_Joblist ON Labor_Op.row_GUID = BOT_Kiosk_Joblist.CannedJobId) ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        Sql += "  WHERE   Labor_Op.DESC_LINES <> ''"
        Sql += "  ORDER BY Labor_Op.Labor_OP, Labor_OP.DESC_LINES"
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        Return ParseCannedJobsDataTable(Data)
    End Function
    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Braces are added inside the quotes, the same form InsertWelcomeStationPopularJob writes,
        ' so an ID of abc is matched as '{abc}'.
        _DatabaseConnection.Execute("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{" & Parameter(CannedJob.CannedJobID) & "}'")
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = '{0}'", Parameter(Upsell.ID)))
    End Sub
    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim Upsells As New List(Of UpsellItem)
        ' Returns every upsell sorted by title; there is no deleted flag, since
        ' DeleteWelcomeStationUpsell removes rows outright.
        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each Row As DataRow In Data.Rows
            ' Every column, ID included, is cast to String, matching the string ID that
            ' DeleteWelcomeStationUpsell later puts into its WHERE clause.
            Dim Upsell As New UpsellItem(CType(Row.Item("ID"), String), CType(Row.Item("Title"), String),
                CType(Row.Item("Description"), String), CType(Row.Item("Key"), String))
            Upsells.Add(Upsell)
        Next
        Return Upsells
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' Writes the ID wrapped in braces, the form DeleteWelcomeStationPopularJob matches on.
        _DatabaseConnection.Execute("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{" & Parameter(CannedJob.CannedJobID) & "}')")
    End Sub
    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim Sql As String = String.Empty
        ' No ID is supplied, so the table provides it; the new ID is not returned, so a caller
        ' that needs it has to reload through GetWelcomeStationUpsells.
        Sql += "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        Sql += " VALUES ('{0}', '{1}', '{2}')"
        Sql = String.Format(Sql, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(Sql)
    End Sub
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)
        ' Returns the recorded detail lines of one mobile inspection in SequenceNo order, one item
        ' per line.
        Dim Sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In Data.Rows
            Dim Point As New InspectionPointItem()
            Point.MPIDetailID = CType(Row.Item("MPIDetailID"), Integer)
            Point.Category = CType(Row.Item("Category"), String)
            Point.GroupName = CType(Row.Item("GroupName"), String)
            Point.MonthInterval = CType(Row.Item("MonthInterval"), Integer)
            Point.MileInterval = CType(Row.Item("MileInterval"), Integer)
            Point.Description = CType(Row.Item("Description"), String)
            Point.RecommendText = CType(Row.Item("RecommendText"), String)
            Point.Note = CType(Row.Item("Note"), String)
            ' Decision is read as a number and cast straight to the PointDecision enum.
            Point.Decision = CType(Row.Item("Decision"), InspectionPointItem.PointDecision)
            Point.Sequence = CType(Row.Item("SequenceNo"), Integer)
            ' MPIPointID is the one column given a fallback: CheckDbNull with -1 makes -1 stand
            ' for a NULL point ID, while the other columns are cast directly.
            Point.MPIPointID = CType(CheckDbNull(Row.Item("MPIPointID"), -1), Integer)
            Points.Add(Point)
        Next
        Return Points
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Inspection As New InspectionItem()
        Dim Sql As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        ' The header is filled only when exactly one row matches; zero rows or several rows both
        ' return an InspectionItem with its default values.
        If Data.Rows.Count = 1 Then
            Dim Row As DataRow = Data.Rows(0)
            Inspection.MPIID = MPIID
            ' RepairOrderID and TechnicianID may be NULL and are then skipped, leaving WorkOrder
            ' and Technician unset, whereas CustID and VehicleID are cast without a check.
            If Not IsDBNull(Row.Item("RepairOrderID")) Then
                ' Each related object comes from a further lookup given an item that holds only
                ' its ID, so reading one header can cost up to four more queries.
                Inspection.WorkOrder = GetWorkOrder(New WorkOrderItem(CType(Row.Item("RepairOrderID"), String)))
            End If
            Inspection.Customer = GetCustomer(New CustomerItem(CType(Row.Item("CustID"), String)))
            Inspection.Vehicle = GetVehicle(New VehicleItem(CType(Row.Item("VehicleID"), String)))
            If Not IsDBNull(Row.Item("TechnicianID")) Then
                Inspection.Technician = GetEmployee(New EmployeeItem(CType(Row.Item("TechnicianID"), String)))
            End If
            ' MPITypeID holds the template header ID, so it fills MPIHeaderID and ties the
            ' inspection to its template.
            Inspection.MPIHeaderID = CType(Row.Item("MPITypeID"), String)
            Inspection.Odometer = CType(Row.Item("Odometer"), Integer)
            Inspection.DateTimeStamp = CType(Row.Item("DateTimeStamp"), Date)
            Inspection.OrderTotalBeforeInspection = CType(CheckDbNull(Row.Item("OrderTotalBeforeInspection"), 0), Decimal)
            Inspection.Title = CType(Row.Item("ReportTitle"), String)
            Inspection.Status = CType(Row.Item("InspectionStatus"), String)
            ' A NULL time becomes Nothing, which CType turns into the default Date value instead
            ' of raising an error.
            Inspection.StartDateTime = CType(CheckDbNull(Row.Item("StartDateTime"), Nothing), Date)
            Inspection.EndDateTime = CType(CheckDbNull(Row.Item("EndDateTime"), Nothing), Date)
            Inspection.OrderRevisionID = CType(CheckDbNull(Row.Item("OrderRevisionID"), String.Empty), String)
        End If
        Return Inspection
    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Inspections As New List(Of InspectionItem)
        Dim Sql As String = String.Empty
        Sql += "          SELECT        "
        Sql += " 			BOT_Mobile_MPI_Header.MPIID, "
        Sql += " 			 BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, "
        Sql += " 			BOT_Mobile_MPI_Header.GreenTotal,"
        Sql += " 			BOT_Mobile_MPI_Header.YellowTotal, "
        Sql += " 			BOT_Mobile_MPI_Header.RedTotal, "
        Sql += " 			BOT_Mobile_MPI_Header.NoneTotal, "
        Sql += " 			COALESCE(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        Sql += " 			COALESCE(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, "
        Sql += " 			COALESCE(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        Sql += " 			COALESCE(Vehicle.[Year], '') AS VehicleYear, "
        ' COALESCE prefers TMake and TModel, falls back to Make and Model, and then to an empty
        ' string.
        Sql += " 			COALESCE(Vehicle.TMake, Vehicle.Make, '') AS VehicleMake,"
        Sql += " 			COALESCE(Vehicle.TModel, Vehicle.Model, '') AS VehicleModel,"
        Sql += " 			Vehicle.VEH_NO AS VehicleID, "
        Sql += " 			Customer.CUST_NO AS CustID,"
        Sql += " 			COALESCE(Customer.FNAME, '') AS FirstName,"
        Sql += " 			COALESCE(Customer.LNAME, '') AS LastName,  "
        Sql += " 			COALESCE(Customer.BNAME, '')  AS Company"
        ' The INNER JOINs drop any header whose customer or vehicle row is missing, and with no
        ' ORDER BY the rows come back in whatever order the database chooses.
        Sql += "          FROM BOT_Mobile_MPI_Header INNER JOIN"
        Sql += " 				CUSTOMER ON BOT_Mobile_MPI_Header.CustID = Customer.CUST_NO INNER JOIN"
        Sql += " 				VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VEH_NO "
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In Data.Rows
            Dim Inspection As New InspectionItem
            With Inspection
                .MPIID = CType(Row.Item("MPIID"), Integer)
                .Title = CType(Row.Item("ReportTitle"), String)
                .DateTimeStamp = CType(Row.Item("InspectionDate"), Date)
                .Status = CType(Row.Item("InspectionStatus"), String)
                .GreenTotal = CType(CheckDbNull(Row.Item("GreenTotal"), 0), Integer)
                .YellowTotal = CType(CheckDbNull(Row.Item("YellowTotal"), 0), Integer)
                .RedTotal = CType(CheckDbNull(Row.Item("RedTotal"), 0), Integer)
                ' Technician, Customer and Vehicle are built from the joined columns without
                ' further lookups, so each holds only the fields set here, and WorkOrder carries
                ' only its ID.
                .Technician = New EmployeeItem
                .Technician.Name = CType(Row.Item("Technician"), String)
                .Customer = New CustomerItem
                .Customer.CustomerID = CType(Row.Item("CustID"), String)
                .Customer.FirstName = CType(CheckDbNull(Row.Item("FirstName"), String.Empty), String)
                .Customer.LastName = CType(CheckDbNull(Row.Item("LastName"), String.Empty), String)
                .Customer.Company = CType(CheckDbNull(Row.Item("Company"), String.Empty), String)
                .Vehicle = New VehicleItem
                .Vehicle.VehicleID = CType(Row.Item("VehicleID"), String)
                .Vehicle.Year = CType(CheckDbNull(Row.Item("VehicleYear"), String.Empty), String)
                .Vehicle.Make = CType(CheckDbNull(Row.Item("VehicleMake"), String.Empty), String)
                .Vehicle.Model = CType(CheckDbNull(Row.Item("VehicleModel"), String.Empty), String)
                If Not IsDBNull(Row.Item("RepairOrderID")) Then
                    .WorkOrder = New WorkOrderItem(CType(Row.Item("RepairOrderID"), String))
                End If
            End With
            Inspections.Add(Inspection)
        Next
        Return Inspections
    End Function

    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)
        Dim Sql As String = String.Empty
        Sql += "   SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' ImageUnique is cast to nvarchar(50) in SQL so it arrives as text, and rows where it is
        ' NULL are left out by the WHERE clause.
        Sql += "                             MPIID,  CAST(BOT_Mobile_MPIImage.ImageUnique AS nvarchar(50))  AS ImageUnique"
        Sql += "  FROM            BOT_Mobile_MPIImage INNER JOIN"
        Sql += "                           BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        Sql += " WHERE MPIID = {0} AND BOT_Mobile_MPIImage.ImageUnique IS NOT NULL"
        Sql = String.Format(Sql, MPIID)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Sql)
        For Each Row As DataRow In Data.Rows
            ' The numeric IDs are cast to String for ImageItem, and each image is marked as an
            ' MPIDetail image belonging to its detail line.
            Images.Add(New ImageItem(CType(Row.Item("MPIImageID"), String), CType(Row.Item("MPIDetailID"), String), Row.Item("ImageUnique").ToString(), ImageItem.ImageType.MPIDetail))
        Next
        Return Images
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim Sql As String = String.Empty
        ' Returns the raw rows instead of items, including computed columns such as MilesPercent,
        ' FinalPercent and CalculatedDecision that GetInspectionDetails does not map; IIF turns a
        ' NULL LastMiles into 0.
        Sql = "         SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, IIF(t.LastMiles IS NULL, 0, t.LastMiles) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        Sql += "        t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        Sql += "        FROM         BOT_Mobile_MPI_Detail t"
        Sql += "         WHERE MPIID = {0}"
        Sql = String.Format(Sql, MPIID)
        Return _DatabaseConnection.FillDataTable(Sql)
    End Function

End Class
