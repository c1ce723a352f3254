' Reads and writes shop data by building SQL text and running it on the shared
' _DatabaseConnection. It covers inspection templates (headers, groups, points, and each point's
' canned items and canned jobs), customer edits, the welcome-station popular-job and upsell lists,
' and completed inspections with their details and images. Each method builds its statement with
' String.Format or concatenation, passing most text values through Parameter before placing them
' inside quoted literals, then calls Execute, Scalar or FillDataTable. Reads map DataRow columns
' onto item objects, using CheckDbNull fallbacks for nullable columns. Point and canned-item
' deletes are soft, setting IsDeleted = 1, and the reads of those tables filter such rows out.
Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement


#Region "InspectionTemplate"
    ''' <summary>
    ''' Links a template point into a group at a given position. The group id is quoted as text
    ''' while the point id and sequence are written as bare numbers.
    ''' </summary>
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL += " VALUES ('{0}', {1}, {2} )"
        SQL = String.Format(SQL, Parameter(CStr(Point.MPIGroupID)), Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Empty
        ' The placeholders are numbered out of textual order: {0} is the group id in the WHERE
        ' clause, and {1} and {2} are the new name and sequence. SequenceNo is written as a quoted
        ' literal.
        SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = '{0}'"
        SQL = String.Format(SQL, Parameter(CStr(Group.MPIGroupID)), Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Moves a point between groups and resequences it in one statement. The row is located by the
    ''' group it belongs to now (OldMPIGroupID, {0}) plus the point id ({1}), and Point.MPIGroupID
    ''' ({2}) is the destination. Swapping those arguments would match no row, or the wrong one.
    ''' </summary>
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = '{2}', SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"
        SQL = String.Format(SQL, Parameter(OldMPIGroupID), Point.MPIPointID, Parameter(CStr(Point.MPIGroupID)), Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        Dim SQL As String = String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Parameter(Inspection.MPIHeaderID), Parameter(Inspection.Title))
        _DatabaseConnection.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Returns only live points, sorted by description, filling just the id and description. Use
    ''' GetInspectionPointDetails for the intervals and category.
    ''' </summary>
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Items As New List(Of InspectionPointItem)

        Dim SQL As String = "SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]"

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Items.Add(New InspectionPointItem(CInt(DR("MPIPointID")), CStr(DR("Description"))))
        Next


        Return Items
    End Function

    ''' <summary>
    ''' Soft delete: the row stays in the table, and GetInspectionPointCannedItems skips it because
    ''' of its IsDeleted &lt;&gt; 1 filter.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        Dim SQL As String = String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Hard delete of a single point-to-job link. Matching on both CannedJobID and MPIPointID
    ''' leaves the same job attached to any other points.
    ''' </summary>
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        Dim SQL As String = String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim Items As New List(Of InspectionCannedItem)

        ' In SQL, a NULL IsDeleted makes "<> 1" unknown rather than true, so such rows are
        ' excluded along with deleted ones.
        Dim SQL As String = String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID)

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            ' Every column except the id is read with a plain cast, so a NULL Title or Description
            ' raises an exception instead of producing an empty string.
            Dim Item As New InspectionCannedItem
            With Item
                .MPIPointCannedItemID = CInt(DR("MPIPointCannedItemID"))
                .MPIPointID = CInt(DR("MPIPointID"))
                .Title = CStr(DR("Title"))
                .Description = CStr(DR("Description"))
                ' The stored integer is cast straight to the ItemType enum;
                ' InsertInspectionPointCannedItem writes it back with CInt.
                .CannedItemtype = CType(DR("CannedItemtype"), InspectionCannedItem.ItemType)
                .IsDefaultRed = CBool(DR("IsDefaultRed"))
                .IsDefaultYellow = CBool(DR("IsDefaultYellow"))
            End With

            Items.Add(Item)
        Next
        Return Items
    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        ' The aliases CannedJobID, Name, Description, CategoryID and Category match those in
        ' GetWelcomeStationPopularJobs, so ParseCannedJobsDataTable can read the results of either
        ' query.
        SQL += "          SELECT Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP AS Name, Labor_Op.DESC_LINES AS Description, Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        SQL += "          FROM BOT_MPI_PointCannedJob INNER JOIN"
        ' The inner join drops links whose Labor_Op row no longer exists. The left join to
        ' Catagory keeps jobs that have no category, with NULL category columns.
        SQL += " 					Labor_Op ON BOT_MPI_PointCannedJob.CannedJobID = Labor_Op.row_GUID LEFT OUTER JOIN"
        SQL += "                     Catagory ON Labor_Op.Catagory = Catagory.Catagory "
        ' Jobs with an empty DESC_LINES are left out even when they are linked to the point.
        SQL += " 		 WHERE (((Labor_Op.DESC_LINES)<>'')) AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL += "          ORDER BY Labor_Op.LABOR_OP, Labor_Op.DESC_LINES "

        SQL = String.Format(SQL, MPIPointID)


        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    ''' <summary>
    ''' Starts from a default InspectionPointItem and overwrites it for each returned row. If the
    ''' point is missing or soft-deleted, the caller gets that default object back; if several rows
    ''' came back, the last one would win.
    ''' </summary>
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim Item As New InspectionPointItem
        Dim SQL As String = String.Empty
        ' COALESCE turns a missing category description into an empty string, and the CheckDbNull
        ' call below covers the case where the column is still NULL.
        SQL += " SELECT BOT_MPI_Point.*, COALESCE(CATAGORY.Descript, '') AS Category"
        SQL += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL += " 			 CATAGORY ON BOT_MPI_Point.CategoryID = CATAGORY.CATAGORY"
        SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        For Each DR As DataRow In DT.Rows
            With Item
                .MPIPointID = CInt(DR("MPIPointID"))
                .Description = CStr(DR("Description"))
                .MonthInterval = CInt(DR("MonthInterval"))
                .MileInterval = CInt(DR("MileInterval"))
                .Category = CStr(CheckDbNull(DR("Category"), String.Empty))
                .CategoryID = CStr(CheckDbNull(DR("CategoryID"), String.Empty))


            End With
        Next

        Return Item
    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        ' New rows always start undeleted and take their DateTimeStamp from the server's
        ' getdate(), not from the client clock.
        SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())  "

        ' CInt on a VB Boolean yields -1 for True and 0 for False, so the two default flags are
        ' written as -1 or 0. The enum type is written as its underlying integer.
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Parameter(CannedItem.Title), Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        ' SCOPE_IDENTITY() runs in the same batch as the INSERT, so Scalar returns the new
        ' MPIPointCannedItemID.
        Return CInt(_DatabaseConnection.Scalar(SQL & " SELECT SCOPE_IDENTITY() "))
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        Dim SQL As String = String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Parameter(CannedJob.CannedJobID))
        _DatabaseConnection.Execute(SQL)
    End Sub

    ''' <summary>
    ''' Returns False and changes nothing while the point is still in use. Only links inside a live
    ''' group of a live header count as use. For example, a point linked from two live groups gives
    ''' UseCount 2, so the method returns False. A point linked only from deleted groups gives 0, so
    ''' it is soft-deleted and the method returns True.
    ''' </summary>
    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Result As Boolean = False

        Dim SQL As String = String.Empty
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        SQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim IsUsed As Integer = CInt(_DatabaseConnection.Scalar(String.Format(SQL, MPIPointID)))

        If IsUsed = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If


        Return Result
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        ' An empty CategoryID becomes the unquoted SQL keyword NULL. Any other value becomes the
        ' Parameter result wrapped in single quotes, so {4} in the template must stay unquoted.
        Dim CatID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CatID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim CatID As String = If(Point.CategoryID = String.Empty, "NULL", "'" & Parameter(Point.CategoryID) & "'")
        ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so Scalar returns the identity
        ' value generated for the new row, and the function returns it.
        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3}, {4} ) SELECT SCOPE_IDENTITY() "
        SQL = String.Format(SQL, Point.MPIPointID, Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CatID)
        Return CInt(_DatabaseConnection.Scalar(SQL))

    End Function

#End Region


#Region "Customer"

    ''' <summary>
    ''' Does nothing when Customer is Nothing or CustomerID isn't numeric, and gives no signal in
    ''' either case. CUST_NO is compared as a quoted literal.
    ''' </summary>
    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        If Not Customer Is Nothing Then
            If IsNumeric(Customer.CustomerID) Then
                Dim SQL As String = String.Empty
                SQL += "         UPDATE Customer "
                SQL += " 			SET FNAME = '{1}', LNAME = '{2}', EMAIL = '{3}', BusName = '{4}', [ADDRESS] = '{5}', "
                SQL += "                  City = '{6}', [State] = '{7}', Zip = '{8}'   "
                SQL += " 		WHERE CUST_NO = '{0}' "

                SQL = String.Format(SQL, Customer.CustomerID, Parameter(Customer.FirstName), Parameter(Customer.LastName), Parameter(Customer.Email), Parameter(Customer.Company), Parameter(Customer.Address), Parameter(Customer.City), Parameter(Customer.State), Parameter(Customer.Zip))
                _DatabaseConnection.Execute(SQL)
            End If
        End If
    End Sub

#End Region

#Region "Welcome Station"

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += "  SELECT  Labor_Op.row_GUID AS CannedJobID, Labor_Op.LABOR_OP As [Name], Labor_Op.DESC_LINES AS [Description], Catagory.CATAGORY AS CategoryID, Catagory.DESCRIPT AS Category"
        ' The RIGHT JOIN keeps every listed Labor_Op job even when it has no category. The inner
        ' join limits the results to jobs present in BOT_Kiosk_Joblist.
        SQL += "  FROM Catagory RIGHT JOIN (Labor_Op INNER JOIN BOT_Kiosk_Joblist ON Labor_Op.row_GUID = BOT_Kiosk_Joblist.CannedJobId) ON Catagory.CATAGORY = Labor_Op.CATAGORY"
        SQL += "  WHERE   Labor_Op.DESC_LINES <> ''"
        SQL += "  ORDER BY Labor_Op.Labor_OP, Labor_OP.DESC_LINES"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' The id is wrapped in braces so it matches the "{guid}" form that
        ' InsertWelcomeStationPopularJob stores.
        _DatabaseConnection.Execute("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{" & Parameter(CannedJob.CannedJobID) & "}'")
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = '{0}'", Parameter(Upsell.ID)))
    End Sub

    ''' <summary>
    ''' Accepts only the 36-character hyphenated form ("D" format, with no braces) and returns the
    ''' input unchanged. Anything else, such as a braced id or a bare run of 32 digits, throws
    ''' ArgumentException before any SQL runs.
    ''' </summary>
    Private Shared Function GuidText(Value As String) As String
        Dim Parsed As Guid
        If Not Guid.TryParseExact(Value, "D", Parsed) Then
            Throw New ArgumentException("Invalid canned job identifier.", "Value")
        End If
        Return Value
    End Function

    Public Overrides Function GetWelcomeStationUpsells() As System.Collections.Generic.List(Of UpsellItem)
        Dim Items As New List(Of UpsellItem)
        ' Upsells come back ordered by Title. A NULL in ID, Title, Description or Key would make
        ' its CStr throw.
        Dim DT As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each DR As DataRow In DT.Rows
            Dim Item As New UpsellItem(CStr(DR("ID")), CStr(DR("Title")), CStr(DR("Description")), CStr(DR("Key")))
            Items.Add(Item)
        Next
        Return Items
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(CannedJob As CannedJobItem)
        ' GuidText rejects a malformed id before the braces are added, so the stored value has the
        ' form '{xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx}'.
        _DatabaseConnection.Execute("INSERT INTO BOT_Kiosk_Joblist (CannedJobID) VALUES ('{" & GuidText(CannedJob.CannedJobID) & "}')")
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        SQL += "INSERT INTO BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL += " VALUES ('{0}', '{1}', '{2}')"
        ' ID is not in the column list, so the statement supplies no value for it.
        SQL = String.Format(SQL, Parameter(Upsell.Title), Parameter(Upsell.Description), Parameter(Upsell.Key))
        _DatabaseConnection.Execute(SQL)

    End Sub
#End Region

#Region "Inspection"
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim Items As New List(Of InspectionPointItem)
        ' Details come back in SequenceNo order, which is the order the inspection was laid out
        ' in.
        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ORDER BY SequenceNo", MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim Item As New InspectionPointItem

            Item.MPIDetailID = CInt(DR("MPIDetailID"))
            Item.Category = CStr(DR("Category"))
            Item.GroupName = CStr(DR("GroupName"))
            Item.MonthInterval = CInt(DR("MonthInterval"))
            Item.MileInterval = CInt(DR("MileInterval"))
            Item.Description = CStr(DR("Description"))
            Item.RecommendText = CStr(DR("RecommendText"))
            Item.Note = CStr(DR("Note"))
            ' The stored Decision integer is cast straight to the PointDecision enum.
            Item.Decision = CType(DR("Decision"), InspectionPointItem.PointDecision)
            Item.Sequence = CInt(DR("SequenceNo"))
            ' A NULL MPIPointID becomes -1, which marks a detail row with no linked template
            ' point.
            Item.MPIPointID = CInt(CheckDbNull(DR("MPIPointID"), -1))


            Items.Add(Item)
        Next
        Return Items
    End Function

    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim Header As New InspectionItem

        Dim SQL As String = String.Format("SELECT * FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' Fills the header only when exactly one row matches. Otherwise the returned
        ' InspectionItem stays default, with MPIID not set.
        If DT.Rows.Count = 1 Then
            With DT.Rows(0)
                Header.MPIID = MPIID
                If Not IsDBNull(.Item("RepairOrderID")) Then
                    ' Work order, customer, vehicle and technician are each loaded by a separate
                    ' Get* call, so one header costs several more queries. RepairOrderID and
                    ' TechnicianID are optional, while CustID and VehicleID must be present.
                    Header.WorkOrder = GetWorkOrder(New WorkOrderItem(CStr(.Item("RepairOrderID"))))
                End If
                Header.Customer = GetCustomer(New CustomerItem(CStr(.Item("CustID"))))
                Header.Vehicle = GetVehicle(New VehicleItem(CStr(.Item("VehicleID"))))
                If Not IsDBNull(.Item("TechnicianID")) Then
                    Header.Technician = GetEmployee(New EmployeeItem(CStr(.Item("TechnicianID"))))
                End If
                ' MPITypeID holds the id of the template header the inspection was built from,
                ' which is why it is stored in MPIHeaderID.
                Header.MPIHeaderID = CStr(.Item("MPITypeID"))
                Header.Odometer = CInt(.Item("Odometer"))
                Header.DateTimeStamp = CDate(.Item("DateTimeStamp"))
                Header.OrderTotalBeforeInspection = CDec(CheckDbNull(.Item("OrderTotalBeforeInspection"), 0))
                Header.Title = CStr(.Item("ReportTitle"))
                Header.Status = CStr(.Item("InspectionStatus"))
                ' CDate(Nothing) yields the default Date value, so a NULL start or end time comes
                ' back as Date.MinValue rather than as an error.
                Header.StartDateTime = CDate(CheckDbNull(.Item("StartDateTime"), Nothing))
                Header.EndDateTime = CDate(CheckDbNull(.Item("EndDateTime"), Nothing))
                Header.OrderRevisionID = CStr(CheckDbNull(.Item("OrderRevisionID"), String.Empty))
            End With
        End If

        Return Header
    End Function

    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim Items As New List(Of InspectionItem)

        Dim SQL As String = String.Empty

        SQL += "          SELECT        "
        SQL += " 			BOT_Mobile_MPI_Header.MPIID, "
        SQL += " 			 BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, "
        SQL += " 			BOT_Mobile_MPI_Header.GreenTotal,"
        SQL += " 			BOT_Mobile_MPI_Header.YellowTotal, "
        SQL += " 			BOT_Mobile_MPI_Header.RedTotal, "
        SQL += " 			BOT_Mobile_MPI_Header.NoneTotal, "
        SQL += " 			COALESCE(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL += " 			COALESCE(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, "
        SQL += " 			COALESCE(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        SQL += " 			COALESCE(Vehicle.[Year], '') AS VehicleYear, "
        ' COALESCE prefers TMake and TModel, falls back to Make and Model, and otherwise gives an
        ' empty string.
        SQL += " 			COALESCE(Vehicle.TMake, Vehicle.Make, '') AS VehicleMake,"
        SQL += " 			COALESCE(Vehicle.TModel, Vehicle.Model, '') AS VehicleModel,"
        SQL += " 			Vehicle.VEH_NO AS VehicleID, "
        SQL += " 			Customer.CUST_NO AS CustID,"
        SQL += " 			COALESCE(Customer.FNAME, '') AS FirstName,"
        SQL += " 			COALESCE(Customer.LNAME, '') AS LastName,  "
        SQL += " 			COALESCE(Customer.BNAME, '')  AS Company"
        ' There is no WHERE and no ORDER BY, so every inspection is returned in whatever order the
        ' server chooses. The inner joins omit inspections whose customer or vehicle row is
        ' missing.
        SQL += "          FROM BOT_Mobile_MPI_Header INNER JOIN"
        SQL += " 				CUSTOMER ON BOT_Mobile_MPI_Header.CustID = Customer.CUST_NO INNER JOIN"
        SQL += " 				VEHICLE ON BOT_Mobile_MPI_Header.VehicleID = VEHICLE.VEH_NO "

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIID = CInt(DR("MPIID"))
            Inspection.Title = CStr(DR("ReportTitle"))
            Inspection.DateTimeStamp = CDate(DR("InspectionDate"))
            Inspection.Status = CStr(DR("InspectionStatus"))
            Inspection.GreenTotal = CInt(CheckDbNull(DR("GreenTotal"), 0))
            Inspection.YellowTotal = CInt(CheckDbNull(DR("YellowTotal"), 0))
            Inspection.RedTotal = CInt(CheckDbNull(DR("RedTotal"), 0))
            ' Technician is only the stored name text, so the EmployeeItem built here carries just
            ' Name and no id.
            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = CStr(DR("Technician"))

            Inspection.Customer = New CustomerItem
            Inspection.Customer.CustomerID = CStr(DR("CustID"))
            Inspection.Customer.FirstName = CStr(CheckDbNull(DR("FirstName"), String.Empty))
            Inspection.Customer.LastName = CStr(CheckDbNull(DR("LastName"), String.Empty))
            Inspection.Customer.Company = CStr(CheckDbNull(DR("Company"), String.Empty))

            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = CStr(DR("VehicleID"))
            Inspection.Vehicle.Year = CStr(CheckDbNull(DR("VehicleYear"), String.Empty))
            Inspection.Vehicle.Make = CStr(CheckDbNull(DR("VehicleMake"), String.Empty))
            Inspection.Vehicle.Model = CStr(CheckDbNull(DR("VehicleModel"), String.Empty))
            ' Only the order id is set here; the full work order is loaded only by
            ' GetInspectionHeader.
            If Not IsDBNull(DR("RepairOrderID")) Then
                Inspection.WorkOrder = New WorkOrderItem(CStr(DR("RepairOrderID")))
            End If


            Items.Add(Inspection)
        Next
        Return Items
    End Function

    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim Images As New List(Of ImageItem)

        Dim SQL As String = String.Empty
        SQL += "   SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        ' The CAST turns the ImageUnique value into text so that ToString gives its string form.
        ' MPIID comes from the detail table through the join.
        SQL += "                             MPIID,  CAST(BOT_Mobile_MPIImage.ImageUnique AS nvarchar(50))  AS ImageUnique"
        SQL += "  FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL += "                           BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        ' Images whose ImageUnique is NULL are skipped, so every returned ImageItem has a key.
        SQL += " WHERE MPIID = {0} AND BOT_Mobile_MPIImage.ImageUnique IS NOT NULL"

        SQL = String.Format(SQL, MPIID)

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each DR As DataRow In DT.Rows
            Images.Add(New ImageItem(CStr(DR("MPIImageID")), CStr(DR("MPIDetailID")), DR("ImageUnique").ToString, ImageItem.ImageType.MPIDetail))
        Next

        Return Images
    End Function


    ''' <summary>
    ''' Returns the raw DataTable instead of item objects. LastMiles is forced to 0 when NULL, while
    ''' LastDate and the percent columns keep their NULLs.
    ''' </summary>
    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL = "         SELECT     t.MPIDetailID, t.MPIID, t.Category, t.GroupName, t.MonthInterval, t.MileInterval, t.Description, IIF(t.LastMiles IS NULL, 0, t.LastMiles) AS LastMiles, t.LastDate, t.MilesPercent, t.DatePercent, t.FinalPercent, t.RecommendText,"
        SQL += "        t.Note, t.Decision, t.CalculatedDecision, t.SequenceNo"
        SQL += "        FROM         BOT_Mobile_MPI_Detail t"
        SQL += "         WHERE MPIID = {0}"

        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

#End Region

End Class
