' Implements the shop-management overrides against a Firebird shop database. It reads and updates
' multipoint-inspection headers, details, images and scorecards, appends an inspection link to a
' repair-order note, registers an ODBC data source, and reads pending auto-print requests. Each
' method builds its SQL as text, places values with String.Format after running string values
' through Utilities.Parameter, and sends it through the shared _DatabaseConnection field. Reads
' copy DataRow values into item objects or return the DataTable as is.
Imports System.Data
Imports EvdaTo.DataTableExtension

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement


#Region "Inspections"

    'Gets a list of inspection headers from the local shop database
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)

        ' Returns one item per header with no filter, so an empty table gives an empty list. The
        ' inner joins drop any header whose customer or vehicle row is missing.
        Dim items As New List(Of InspectionItem)


        Dim SQL As String = String.Empty
        ' Text columns are wrapped in COALESCE because the loop assigns them straight to String
        ' properties, and a DBNull cannot convert to String. MPIID, the three totals, CUSTID and
        ' VEHID are read unwrapped, so those columns are expected to hold values.
        SQL &= "          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        SQL &= "                              BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, COALESCE(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        SQL &= "                              COALESCE(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, COALESCE(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        SQL &= "                                                           COALESCE(VEH.MODELYEAR, '') AS VehicleYear, COALESCE(VEH.MAKE, '') AS VehicleMake,"
        SQL &= "                                      COALESCE(VEH.MODEL, '') AS VehicleModel, VEH.VEHID AS VehicleID, Customer.CUSTID,"
        SQL &= "                                      COALESCE(Customer.FIRSTNAME, '') AS FirstName,COALESCE(Customer.LASTNAME, '') AS LastName,  COALESCE(Customer.COMPANY, '')  AS Company"
        SQL &= "          FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                              CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUSTID INNER JOIN"
        SQL &= "                              VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID"

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In DT.Rows
            Dim item As New InspectionItem
            item.MPIID = row("MPIID")

            item.Title = row("ReportTitle")
            item.DateTimeStamp = row("InspectionDate")
            item.Status = row("InspectionStatus")
            item.GreenTotal = row("GreenTotal")
            item.YellowTotal = row("YellowTotal")
            item.RedTotal = row("RedTotal")

            item.Technician = New EmployeeItem
            item.Technician.Name = row("Technician")

            item.Customer = New CustomerItem
            item.Customer.CustomerID = row("CustID")
            item.Customer.FirstName = row("FirstName")
            item.Customer.LastName = row("LastName")
            item.Customer.Company = row("Company")

            item.Vehicle = New VehicleItem
            item.Vehicle.VehicleID = row("VehicleID")
            item.Vehicle.Year = row("VehicleYear")
            item.Vehicle.Make = row("VehicleMake")
            item.Vehicle.Model = row("VehicleModel")

            ' WorkOrder stays Nothing when the header has no repair order, so callers must check
            ' it. The lookup "RepairOrderID" finds the column aliased RepairOrderId because
            ' DataTable column names match case-insensitively.
            If Not IsDBNull(row("RepairOrderID")) Then
                item.WorkOrder = New WorkOrderItem(row("RepairOrderID"))
            End If

            items.Add(item)
        Next

        Return items
    End Function

    'Gets the inspection images from the main shop
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim items As New List(Of ImageItem)

        Dim SQL As String = String.Empty
        ' Images attach to detail rows rather than to the header, so the join through
        ' BOT_Mobile_MPI_Detail is what limits the result to one inspection.
        SQL &= "          SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        SQL &= "                                     MPIID, COALESCE(BOT_Mobile_MPIImage.ImageUnique, '') AS ImageUnique"
        SQL &= "          FROM            BOT_Mobile_MPIImage INNER JOIN"
        SQL &= "                                   BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        SQL &= "          WHERE MPIID = {0}"

        SQL = String.Format(SQL, MPIID)


        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In DT.Rows
            ' Every image is tagged as a detail image. A NULL ImageUnique arrives as an empty
            ' string because of the COALESCE above.
            items.Add(New ImageItem(row("MPIImageID"), row("MPIDetailID"), row("ImageUnique"), ImageItem.ImageType.MPIDetail))
        Next

        Return items
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable

        Dim SQL As String = String.Empty
        ' Returns the raw detail rows for the inspection. SequenceNo is forced to 0 when NULL, so
        ' consumers can sort on it without a null check.
        SQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, " &
            "        Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, " &
            "        RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo" &
            "   FROM BOT_Mobile_MPI_Detail" &
            " WHERE MPIID = {0} ; "

        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty

        ' Returns a single header row (or none) flattened with customer, vehicle and shop data.
        ' TechnicianID is a constant 0 because the header stores only the technician name. The
        ' model year is cast to varchar(4) so it can be coalesced to ''.
        SQL = "SELECT	BOT_Mobile_MPI_Header.MPIID, " &
"			BOT_Mobile_MPI_Header.MPITypeID, " &
"			BOT_Mobile_MPI_Header.RepairNumber, " &
"			BOT_Mobile_MPI_Header.RepairOrderId, " &
"			BOT_Mobile_MPI_Header.CustID, " &
"			BOT_Mobile_MPI_Header.VehicleID, " &
"			coalesce(Cust.FirstName,'') AS CustomerFirstName, " &
"			coalesce(Cust.LastName,'') AS CustomerLastName, " &
"			coalesce(cust.company, '') AS CustomerCompany, " &
"			coalesce(Cast(Veh.MODELYEAR as varchar(4)),'')  AS VehicleYear, " &
"			Veh.Make AS VehicleMake, Veh.MODEL AS VehicleModel, " &
"			BOT_Mobile_MPI_Header.Odometer, " &
"			BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, " &
"			BOT_Mobile_MPI_Header.RedTotal,  BOT_Mobile_MPI_Header.NoneTotal, " &
"			0 AS TechnicianID, BOT_Mobile_MPI_Header.Technician, BOT_Mobile_MPI_Header.DateTimeStamp, " &
"            (select REPLACE(REPLACE(REPLACE(REPLACE(coalesce( dealer.phone,''), '-', '') , ' ', '') , ')', '') , '(', '')  from dealer)" &
" AS ShopPhone, " &
"            coalesce(ReportTitle, '') AS ReportTitle, coalesce(Veh.VIN, '') AS VIN, coalesce(Veh.LICENSENUM, '') AS License" &
"   FROM BOT_Mobile_MPI_Header  " &
" INNER JOIN Customer Cust ON BOT_Mobile_MPI_Header.CustID = Cust.CustId   " &
" INNER JOIN Veh ON BOT_Mobile_MPI_Header.VehicleID = Veh.VEHID  " &
" WHERE   BOT_Mobile_MPI_Header.MPIID = {0}; "

        SQL = String.Format(SQL, MPIID)

        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim SQL As String = String.Empty

        'Update Work Order notes
        SQL &= "UPDATE ROH "
        SQL &= "    SET RONOTE = coalesce(RONOTE,'') || ASCII_CHAR(13) || ASCII_CHAR(10)  || "
        SQL &= "                (SELECT coalesce(ReportTitle, 'AutoInsight Inspection') || ': ' || '{1}' "
        SQL &= "                    FROM BOT_Mobile_MPI_Header Hdr Where Hdr.mpiid = {0}) "
        ' The target repair order comes from the header's RepairOrderID. When that is NULL the
        ' comparison matches nothing, and no note changes.
        SQL &= " WHERE ROH.ROID = (SELECT RepairOrderID FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}); "

        _DatabaseConnection.Execute(String.Format(SQL, MPIID, Utilities.Parameter(URL)))
        ' True is returned without checking how many rows the update touched.
        Return True
    End Function



    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        ' Writes back the status and the four colour totals in one statement. The status is the
        ' only quoted value, and {0} selects the header by MPIID.
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal))
    End Sub


    'Get Inspection ScoreCard
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        ' Builds the rule-check scorecard with a single aggregate query over the inspection's
        ' detail rows. Decision codes are read as 1 green, 2 yellow and 3 red. The method returns
        ' Nothing if the query does not produce exactly one row.
        Dim oScoreCard As ScoreCardItem = Nothing

        Dim SQL As String = String.Empty
        SQL &= "    SELECT"

        'RULES
        SQL &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1) * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        SQL &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5) * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        SQL &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5) *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        ' The rule flags are coalesced to defaults, 0 here and 1 for the note, recommendation and
        ' vehicle-picture rules. This lets the mapping below read them without CheckDbNull.
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.Required'), 0) AS IsPassedRuleCheckRequired,"

        SQL &= "      SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' CHAR_LENGTH(...) > 0 counts only non-empty text. A NULL RecommendText or Note makes the
        ' test unknown, so that item is not counted.
        SQL &= "      SUM(CASE WHEN Decision = 3 AND CHAR_LENGTH(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        SQL &= "      SUM(CASE WHEN Decision = 3 AND CHAR_LENGTH(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        ' ImageCount is per detail row from the derived table below, so this sums the pictures
        ' attached to red items.
        SQL &= "      SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedNote'), 1) AS IsRedNoteRequired,"
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1) AS IsRedRecRequired,"

        SQL &= "      SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        SQL &= "      SUM(CASE WHEN Decision = 2 AND CHAR_LENGTH(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        SQL &= "      SUM(CASE WHEN Decision = 2 AND CHAR_LENGTH(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        SQL &= "      SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowNote'), 1) AS IsYellowNoteRequired,"
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1) AS IsYellowRecRequired,"

        SQL &= "      SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        SQL &= "      SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        SQL &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1) AS IsVehicleImageRequired,"
        ' This column is 1 when any vehicle image exists for the inspection's vehicle and 0
        ' otherwise.
        SQL &= "      COALESCE((SELECT     FIRST 1   1"
        SQL &= "                                          FROM            BOT_Mobile_MPI_Header INNER JOIN"
        SQL &= "                                                                   BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        SQL &= "                                          WHERE MPIID = {0}), 0) AS IsVehicleImage,"
        ' Yields '' when the header is missing or has no technician, matching the string
        ' assignment in the mapping.
        SQL &= "      COALESCE((SELECT     FIRST 1   Technician"
        SQL &= "                                          FROM            BOT_Mobile_MPI_Header "
        SQL &= "                                          WHERE MPIID = {0}), '') AS Technician"
        SQL &= " FROM ("

        ' Produces one row per detail with its picture count. The LEFT OUTER JOIN keeps details
        ' without images, and COUNT of the image id ignores the NULLs, giving 0. Note and
        ' RecommendText are grouped too so they can be selected, which still leaves one row per
        ' MPIDetailID.
        SQL &= "      SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        SQL &= "      FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        SQL &= "              BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        SQL &= "      WHERE MPIID = {0}"
        SQL &= "      GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        SQL &= " ) t"

        ' Every {0} placeholder, in the derived table and in the subqueries, receives the same
        ' MPIID.
        SQL = String.Format(SQL, MPIID)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)
        ' An aggregate without GROUP BY returns one row even when the inspection has no details.
        ' In that case the SUMs come back NULL, and CheckDbNull turns them into 0.
        If DT.Rows.Count = 1 Then
            oScoreCard = New ScoreCardItem
            With DT.Rows(0)
                oScoreCard.isPassedRuleCheckRequired = .Item("IsPassedRuleCheckRequired")
                oScoreCard.totalRed = CheckDbNull(.Item("TotalRed"), 0)
                oScoreCard.totalRedWithRecs = CheckDbNull(.Item("TotalRedWithRecs"), 0)
                oScoreCard.totalRedWithNotes = CheckDbNull(.Item("TotalRedWithNote"), 0)
                oScoreCard.totalRedPictures = CheckDbNull(.Item("TotalRedPictures"), 0)
                oScoreCard.totalYellow = CheckDbNull(.Item("TotalYellow"), 0)
                oScoreCard.totalYellowWithRecs = CheckDbNull(.Item("TotalYellowWithRecs"), 0)
                oScoreCard.totalYellowWithNotes = CheckDbNull(.Item("TotalYellowWithNote"), 0)
                oScoreCard.totalYellowPictures = CheckDbNull(.Item("TotalYellowPictures"), 0)
                oScoreCard.totalGreen = CheckDbNull(.Item("TotalGreen"), 0)
                oScoreCard.totalGreenPictures = CheckDbNull(.Item("TotalGreenPictures"), 0)
                oScoreCard.ruleRedNote = .Item("IsRedNoteRequired")
                oScoreCard.ruleRedRec = .Item("IsRedRecRequired")
                oScoreCard.ruleYellowNote = .Item("IsYellowNoteRequired")
                oScoreCard.ruleYellowRec = .Item("IsYellowRecRequired")

                ' With no items of a colour, the required-picture product is NULL, and it maps to
                ' 0 here.
                oScoreCard.ruleRedPicturesRequired = CheckDbNull(.Item("RedPicturesRequired"), 0)
                oScoreCard.ruleYellowPicturesRequired = CheckDbNull(.Item("YellowPicturesRequired"), 0)
                oScoreCard.ruleGreenPicturesRequired = CheckDbNull(.Item("GreenPicturesRequired"), 0)

                oScoreCard.isVehicleImageRequired = .Item("IsVehicleImageRequired")
                ' IsVehicleImage is 1 or 0 from the FIRST 1 subquery, so it needs no null
                ' handling.
                oScoreCard.isVehicleImage = .Item("IsVehicleImage")

                oScoreCard.Technician = .Item("Technician")
            End With
        End If

        Return oScoreCard
    End Function

    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim SQL As String = String.Empty

        ' Overwrites the decision, recommendation and note of one detail row identified by
        ' MPIDetailID.
        SQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        SQL &= " 						SET Decision = {1},"
        SQL &= " 							RecommendText = '{2}',"
        SQL &= " 							Note = '{3}'"
        SQL &= " 			WHERE MPIDetailID = {0}"

        ' The Decision enum is written as its integer value, which must line up with the 1/2/3
        ' codes the scorecard query counts.
        SQL = String.Format(SQL, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem

        Return Nothing
    End Function

#End Region

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetSoldemex
    End Function


    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        ' Reports this machine's local IP and a fixed port. It states that no connect step is
        ' needed and that configuration must happen on the database host.
        Dim oMobileConfig As New MobileConfigItem
        oMobileConfig.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
        oMobileConfig.Port = "3050"
        oMobileConfig.IsConnectRequired = False
        oMobileConfig.IsConfigOnDatabaseHostRequired = True
        Return oMobileConfig
    End Function

    Public Overrides Function CreateDatabaseConnection() As String

        ' Returns the DSN name "BOT_SOLDEMEX" once a file is picked. Cancelling, or an empty file
        ' name, returns an empty string and creates no ODBC entry.
        Dim ODBC As String = String.Empty
        ' The dialog opens in the default database folder and lists only .fdb files.
        Dim ofd As New OpenFileDialog
        ofd.Title = "Select your SOLDEMEX database"
        ofd.Filter = "SOLDEMEX Database files|*.fdb"
        ofd.InitialDirectory = "c:\soldemex\tracs\db"
        If ofd.ShowDialog() = DialogResult.OK Then
            If Not String.IsNullOrEmpty(ofd.FileName) Then
                ODBC = "BOT_SOLDEMEX"
                ' Registers an ODBC entry named BOT_SOLDEMEX pointing at the chosen file. It uses
                ' the user name and password from GetDatabaseConnectionSettings.
                OdbcHelper.CreateFireBirdODBC(ODBC, ofd.FileName, GetDatabaseConnectionSettings().UserName, GetDatabaseConnectionSettings().Password)
            End If
        End If
        Return ODBC
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub


    Private Sub UpgradeLegacyInspection()

        Dim SQL As String

        ' Converts the report-category tables into the MPI header, group, point and group-point
        ' tables. This first step creates the header from the generator, and RETURNING hands the
        ' new id back through Scalar. The title is the first ReportTitle found, or NULL if that
        ' table is empty.
        SQL = "INSERT INTO BOT_MPI_Header(MPIHeaderId, ReportTitle) " +
                "    VALUES (NEXT VALUE FOR BOT_MPI_HEADER_GEN, " +
                "           (SELECT FIRST 1 ReportTitle FROM BOT_Report_CategoryInterval) ) " +
                " RETURNING MPIHeaderId; "
        Dim NextHeaderId As String = _DatabaseConnection.Scalar(SQL)

        'Get a list of report groups
        Dim DT As DataTable = _DatabaseConnection.FillDataTable("SELECT DISTINCT GroupName, 0 AS SequenceNo FROM BOT_Report_Category ORDER BY GroupName ")

        'Add ReportGroup
        If DT.Rows.Count > 0 Then
            ' Numbers the groups 0, 1, 2… in GroupName order, so Brakes, Engine and Tires get 0, 1
            ' and 2. The numbering happens in the DataTable before any insert.
            Dim Counter As Integer = 0
            For Each Row As DataRow In DT.Rows
                Row("SequenceNo") = Counter
                Counter += 1
            Next

            Dim SB As New Text.StringBuilder
            For Each Row As DataRow In DT.Rows
                ' The builder is cleared for each group, so every Execute runs exactly one INSERT
                ' tied to the new header id.
                SB.Length = 0
                SB.AppendLine("INSERT INTO BOT_MPI_Group(MPIGroupId, MPIHeaderID, GroupName, SequenceNo) ")
                SB.AppendLine("VALUES (NEXT VALUE FOR BOT_MPI_Group_GEN, ")
                SB.AppendLine("       " + NextHeaderId.ToString + ", '" + Utilities.Parameter(Row("GroupName")) + "', " + Row("SequenceNo").ToString + " ); ")
                _DatabaseConnection.Execute(SB.ToString)
            Next

            'Add ReportPoints
            SQL = "INSERT INTO BOT_MPI_Point (MPIPointID, Description, MonthInterval, MileInterval, CategoryID) " +
                " SELECT  NEXT VALUE FOR BOT_MPI_Point_GEN, " +
                "        BOT_Report_Category.Description, BOT_Report_Category.MonthInterval, " +
                "        BOT_Report_Category.MileInterval, Category.Category    FROM BOT_Report_Category " +
                "   LEFT OUTER JOIN Category ON BOT_Report_Category.Category = Category.Category "

            _DatabaseConnection.Execute(SQL)

            Dim GroupPointQuery As New Text.StringBuilder
            GroupPointQuery.AppendLine("SELECT BOT_MPI_Group.MPIGroupID, BOT_MPI_Point.MPIPointID, 0 AS SequenceNo  ")
            GroupPointQuery.AppendLine("        FROM BOT_MPI_Point ")
            ' Points have no link back to their source row, so they are re-matched by description
            ' and both intervals. Two category rows with identical values would therefore pair
            ' each point more than once.
            GroupPointQuery.AppendLine("        INNER JOIN BOT_Report_Category ON BOT_MPI_Point.Description = BOT_Report_Category.Description ")
            GroupPointQuery.AppendLine("                                      AND BOT_MPI_Point.MonthInterval = BOT_Report_Category.MonthInterval ")
            GroupPointQuery.AppendLine("                                      AND BOT_MPI_Point.MileInterval = BOT_Report_Category.MileInterval ")
            GroupPointQuery.AppendLine("        INNER JOIN BOT_MPI_Group ON BOT_Report_Category.GroupName = BOT_MPI_Group.GroupName ")
            GroupPointQuery.AppendLine("        ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description ")

            Dim GroupPoints As DataTable = _DatabaseConnection.FillDataTable(GroupPointQuery.ToString)
            If GroupPoints.Rows.Count > 0 Then

                ' The ORDER BY groups each MPIGroupID's rows together, and the counter restarts at
                ' 0 whenever the id changes. For example, three Brakes points get 0, 1, 2, then
                ' two Engine points get 0, 1.
                Dim CurrentGroup As Integer = GroupPoints.Rows(0).Item("MPIGroupID")
                Dim PointSequenceNo As Integer = 0
                For Each Row As DataRow In GroupPoints.Rows
                    If CurrentGroup <> Row("MPIGroupID") Then
                        PointSequenceNo = 0
                        CurrentGroup = Row("MPIGroupID")
                    End If
                    Row("SequenceNo") = PointSequenceNo
                    PointSequenceNo += 1
                Next

                Dim GroupPointInsert As New Text.StringBuilder
                For Each Row As DataRow In GroupPoints.Rows
                    GroupPointInsert.Length = 0
                    GroupPointInsert.AppendLine("INSERT INTO BOT_MPI_GroupPoint (MPIGroupPointId, MPIGroupID, MPIPointID, SequenceNo) ")
                    GroupPointInsert.AppendLine("VALUES (NEXT VALUE FOR BOT_MPI_GroupPoint_GEN, ")
                    ' Numeric ids and the sequence number are concatenated directly, so no quoting
                    ' is needed.
                    GroupPointInsert.AppendLine("     " & Row("MPIGroupID") & ", " & Row("MPIPointID") & ", " & Row("SequenceNo") & ");")
                    _DatabaseConnection.Execute(GroupPointInsert.ToString)
                Next
            End If
        End If

    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()
    End Sub

    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim items As New List(Of CloudPrintItem)

        ' Selects print requests stamped strictly after LastDate for one computer, newest first.
        ' Both sides of the name comparison are upper-cased, so the match ignores case.
        Dim SQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"

        ' LastDate is written to the second, so any fraction of a second in it is dropped from the
        ' comparison.
        SQL = String.Format(SQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Utilities.Parameter(ComputerName.ToUpper))

        Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each row As DataRow In DT.Rows
            Dim item As New CloudPrintItem
            item.PrintType = row("PrintType")
            item.VehicleID = row("VehicleID")
            item.CurrentMiles = row("CurrentMiles")
            item.SelectedInterval = row("SelectedInterval")
            item.ComputerName = row("ComputerName")
            item.DateTimeStamp = row("DateTimeStamp")
            ' StickerData is the only column here guarded against DBNull. The other columns are
            ' assigned directly and are expected to hold values.
            item.StickerData = Utilities.CheckDbNull(row("StickerData"), String.Empty)

            items.Add(item)
        Next

        Return items
    End Function

End Class
