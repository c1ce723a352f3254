' Reads and writes inspection data in a Firebird shop database, plus cloud-print jobs and reviews.
' Every method builds SQL text with String.Format and runs it through the shared
' _DatabaseConnection. Query methods map DataTable rows onto item objects, while the upload
' methods hand back the raw DataTable. Write methods change the inspection header, detail rows and
' the linked repair order note. Setup methods pick the database file and register an ODBC source,
' and a private routine copies legacy report categories into group and point tables in a fixed
' order because later steps read rows the earlier ones inserted.
Imports EvdaTo.RalroVexDatabaseEngine

Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

#Region "MPI"

    ''' <summary>
    ''' Returns every inspection header with no filter. The INNER JOINs drop any header whose
    ''' customer or vehicle row is missing.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        'Pre-Condition(s)
        'Condition(s)
        Dim retVal As New List(Of InspectionItem)

        Dim sql$ = String.Empty
        ' Text columns are wrapped in COALESCE so the CStr calls below never meet DBNull. The
        ' count columns have no fallback, so they must hold values for CInt to succeed.
        sql &= "          SELECT        BOT_Mobile_MPI_Header.MPIID,  BOT_Mobile_MPI_Header.RepairOrderId, BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        sql &= "                              BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, COALESCE(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        sql &= "                              COALESCE(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, COALESCE(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        sql &= "                                                           COALESCE(VEH.MODELYEAR, '') AS VehicleYear, COALESCE(VEH.MAKE, '') AS VehicleMake,"
        sql &= "                                      COALESCE(VEH.MODEL, '') AS VehicleModel, VEH.VEHID AS VehicleID, Customer.CUSTID,"
        sql &= "                                      COALESCE(Customer.FIRSTNAME, '') AS FirstName,COALESCE(Customer.LASTNAME, '') AS LastName,  COALESCE(Customer.COMPANY, '')  AS Company"
        sql &= "          FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sql &= "                              CUSTOMER ON BOT_Mobile_MPI_Header.CustID = CUSTOMER.CUSTID INNER JOIN"
        sql &= "                              VEH ON BOT_Mobile_MPI_Header.VehicleID = VEH.VEHID"

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)
        ' Each row gets its own new Technician, Customer and Vehicle objects, so no nested item is
        ' shared between inspections.
        For Each row As DataRow In data.Rows
            Dim mpi As New InspectionItem
            mpi.MPIID = CInt(row("MPIID"))
            mpi.Title = CStr(row("ReportTitle"))
            mpi.DateTimeStamp = CDate(row("InspectionDate"))
            mpi.Status = CStr(row("InspectionStatus"))
            mpi.GreenTotal = CInt(row("GreenTotal"))
            mpi.YellowTotal = CInt(row("YellowTotal"))
            mpi.RedTotal = CInt(row("RedTotal"))
            mpi.Technician = New EmployeeItem
            mpi.Technician.Name = CStr(row("Technician"))
            mpi.Customer = New CustomerItem
            mpi.Customer.CustomerID = CStr(row("CustID"))
            mpi.Customer.FirstName = CStr(row("FirstName"))
            mpi.Customer.LastName = CStr(row("LastName"))
            mpi.Customer.Company = CStr(row("Company"))
            mpi.Vehicle = New VehicleItem
            mpi.Vehicle.VehicleID = CStr(row("VehicleID"))
            mpi.Vehicle.Year = CStr(row("VehicleYear"))
            mpi.Vehicle.Make = CStr(row("VehicleMake"))
            mpi.Vehicle.Model = CStr(row("VehicleModel"))
            ' The query names this column RepairOrderId, and DataRow lookup by name ignores case,
            ' so this read finds it. A NULL here means the inspection has no repair order, and
            ' WorkOrder is left unset.
            If Not IsDBNull(row("RepairOrderID")) Then
                mpi.WorkOrder = New WorkOrderItem(CStr(row("RepairOrderID")))
            End If
            retVal.Add(mpi)
        Next

        'Post-Conditions and Return
        Return retVal
    End Function

    ''' <summary>
    ''' Images hang off detail rows, so the join to the detail table is what limits the result to
    ''' one inspection's images.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        'Pre-Condition(s)
        'Condition(s)
        Dim retVal As New List(Of ImageItem)

        Dim sql As String = String.Empty
        sql &= "          SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        sql &= "                                     MPIID, COALESCE(BOT_Mobile_MPIImage.ImageUnique, '') AS ImageUnique"
        sql &= "          FROM            BOT_Mobile_MPIImage INNER JOIN"
        sql &= "                                   BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        sql &= "          WHERE MPIID = {0}"
        sql = String.Format(sql, MPIID)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In data.Rows
            ' Each image row becomes an ImageItem tagged as a detail image. ImageUnique is
            ' coalesced to an empty string when it is NULL.
            retVal.Add(New ImageItem(CStr(row.Item("MPIImageID")), CStr(row.Item("MPIDetailID")), CStr(row.Item("ImageUnique")), ImageItem.ImageType.MPIDetail))
        Next

        'Post-Conditions and Return
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the detail rows of one inspection unmapped, for upload. A NULL SequenceNo comes back
    ''' as 0.
    ''' </summary>
    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        'Pre-Condition(s)
        'Condition(s)
        Dim sql As String = String.Empty
        sql = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval," & _
                                "         Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent," & _
                                "         RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo" & _
                                "   FROM BOT_Mobile_MPI_Detail WHERE MPIID = {0} ; "
        sql = String.Format(sql, MPIID)

        'Post-Conditions and Return
        Return _DatabaseConnection.FillDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns one inspection's header as a raw table for upload, joined to its customer and
    ''' vehicle. An empty table means no header matched that MPIID.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        'Pre-Condition(s)

        'Condition(s)
        Dim sql As String = String.Empty
        ' TechnicianID is always sent as 0, and the model year is cast to a four-character string.
        ' ShopPhone removes '-', ' ', ')' and '(' from the dealer phone, so "(555) 123-4567"
        ' becomes "5551234567". The singleton subquery reads dealer without a filter, so that
        ' table is expected to hold one row.
        sql = "SELECT	BOT_Mobile_MPI_Header.MPIID, " & _
                            "			BOT_Mobile_MPI_Header.MPITypeID, " & _
                            "			BOT_Mobile_MPI_Header.RepairNumber, " & _
                            "			BOT_Mobile_MPI_Header.RepairOrderId, " & _
                            "			BOT_Mobile_MPI_Header.CustID, " & _
                            "			BOT_Mobile_MPI_Header.VehicleID, " & _
                            "			coalesce(Cust.FirstName,'') AS CustomerFirstName, " & _
                            "			coalesce(Cust.LastName,'') AS CustomerLastName, " & _
                            "			coalesce(cust.company, '') AS CustomerCompany, " & _
                            "			coalesce(Cast(Veh.MODELYEAR as varchar(4)),'')  AS VehicleYear, " & _
                            "			Veh.Make AS VehicleMake, Veh.MODEL AS VehicleModel, " & _
                            "			BOT_Mobile_MPI_Header.Odometer, " & _
                            "			BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, " & _
                            "			BOT_Mobile_MPI_Header.RedTotal, " & _
                            " BOT_Mobile_MPI_Header.NoneTotal, " & _
                            "			0 AS TechnicianID, BOT_Mobile_MPI_Header.Technician, " & _
                            "BOT_Mobile_MPI_Header.DateTimeStamp, " & _
                             "            (select REPLACE(REPLACE(REPLACE(REPLACE(coalesce( dealer.phone,''), '-', '') , ' ', '') , ')', '') , '(', ''" & _
                             ")  from dealer) AS ShopPhone, " & _
                            "            coalesce(ReportTitle, '') AS ReportTitle, coalesce(Veh.VIN, '') AS VIN, coalesce(Veh.LICENSENUM, '') AS License  " & _
                            " FROM BOT_Mobile_MPI_Header  " & _
                            " INNER JOIN Customer Cust ON BOT_Mobile_MPI_Header.CustID = Cust.CustId   " & _
                            " INNER JOIN Veh ON BOT_Mobile_MPI_Header.VehicleID = Veh.VEHID  " & _
                            " WHERE  " & _
                            " BOT_Mobile_MPI_Header.MPIID = {0}; "

        sql = String.Format(sql, MPIID)

        'Post-Conditions and Return
        Return _DatabaseConnection.FillDataTable(sql)
    End Function

    ''' <summary>
    ''' Appends a line to the note of the repair order that the inspection is linked to. The method
    ''' reports True whether or not any row was changed.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        'Pre-Condition(s)
        'Condition(s)
        Dim sql As String = String.Empty
        sql &= "UPDATE ROH "
        ' coalesce turns a NULL note into an empty string before concatenation, since joining
        ' anything to NULL gives NULL in SQL. For example, a note "Brakes" becomes "Brakes", then
        ' CR LF, then "<title>: <URL>". A NULL ReportTitle falls back to a fixed default title.
        sql &= "    SET RONOTE = coalesce(RONOTE,'') || ASCII_CHAR(13) || ASCII_CHAR(10)  || "
        sql &= "                (SELECT coalesce(ReportTitle, 'AutoInsight Inspection') || ': ' || '{1}' "
        sql &= "                    FROM BOT_Mobile_MPI_Header Hdr Where Hdr.mpiid = {0}) "
        ' {0} fills both subqueries. If the header has no RepairOrderID, this WHERE matches
        ' nothing and the update does nothing.
        sql &= " WHERE ROH.ROID = (SELECT RepairOrderID FROM BOT_Mobile_MPI_Header WHERE MPIID = {0}); "
        _DatabaseConnection.Execute(String.Format(sql, MPIID, Parameter(URL)))

        'Post-Conditions and Return
        Return True
    End Function

    ''' <summary>
    ''' Only InspectionStatus is written; the other fields of the item are ignored. The ExecuteAsync
    ''' result is neither awaited nor returned, so this method gives callers no completion or error
    ''' signal.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        'Pre-Condition(s)
        'Condition(s)
        _DatabaseConnection.ExecuteAsync(String.Format("UPDATE BOT_Mobile_MPI_Header SET InspectionStatus = '{1}' WHERE MPIID = {0}", Inspection.MPIID, Parameter(Inspection.Status)))

        'Post-Conditions and Return
    End Sub

    ''' <summary>
    ''' Builds the rule check for one inspection. Decision values 1, 2 and 3 are counted as green,
    ''' yellow and red, matching the column aliases. The setting lookups fall back to fixed defaults
    ''' when SharedSettings has no matching key.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        'Pre-Condition(s)

        'Condition(s)
        Dim retVal As ScoreCardItem = Nothing
        Dim sql As String = String.Empty
        sql &= "    SELECT"
        ' Required pictures equal CEIL(ratio × points of that colour), and the ratio defaults to
        ' 0.1, 0.5 or 1.5. For example, 7 yellow points give CEIL(3.5) = 4, 3 red points give
        ' CEIL(4.5) = 5, and 5 green points give CEIL(0.5) = 1.
        sql &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1) * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        sql &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5) * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        sql &= "      CAST(CEIL(COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5) *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.Required'), 0) AS IsPassedRuleCheckRequired,"

        sql &= "      SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        ' CHAR_LENGTH > 0 counts only non-empty text. A NULL note or recommendation makes the
        ' comparison unknown, so it falls to ELSE 0.
        sql &= "      SUM(CASE WHEN Decision = 3 AND CHAR_LENGTH(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        sql &= "      SUM(CASE WHEN Decision = 3 AND CHAR_LENGTH(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        sql &= "      SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedNote'), 1) AS IsRedNoteRequired,"
        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1) AS IsRedRecRequired,"

        sql &= "      SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        sql &= "      SUM(CASE WHEN Decision = 2 AND CHAR_LENGTH(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        sql &= "      SUM(CASE WHEN Decision = 2 AND CHAR_LENGTH(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        sql &= "      SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowNote'), 1) AS IsYellowNoteRequired,"
        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1) AS IsYellowRecRequired,"

        sql &= "      SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        sql &= "      SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"

        sql &= "      COALESCE((SELECT FIRST 1 MyValue FROM SharedSettings WHERE MyKey = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1) AS IsVehicleImageRequired,"
        ' Yields 1 when any vehicle image exists for the inspection's vehicle, otherwise 0 through
        ' COALESCE.
        sql &= "      COALESCE((SELECT     FIRST 1   1"
        sql &= "                                          FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sql &= "                                                                   BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        sql &= "                                          WHERE MPIID = {0}), 0) AS IsVehicleImage,"
        sql &= "      COALESCE((SELECT     FIRST 1   Technician"
        sql &= "                                          FROM            BOT_Mobile_MPI_Header "
        sql &= "                                          WHERE MPIID = {0}), '') AS Technician"
        ' The derived table t has one row per detail point with its image count. The LEFT JOIN
        ' keeps points that have no images, with a count of 0.
        sql &= " FROM ("
        sql &= "      SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        sql &= "      FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        sql &= "              BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        sql &= "      WHERE MPIID = {0}"
        sql &= "      GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        sql &= " ) t"
        sql = String.Format(sql, MPIID)

        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)
        ' An aggregate query with no GROUP BY returns exactly one row, even when the inspection
        ' has no details. The retVal = Nothing result is therefore only a guard.
        If data.Rows.Count = 1 Then
            retVal = New ScoreCardItem
            Dim row As DataRow = data.Rows(0)
            ' The setting values are turned into flags with CBool, so 0 means off and any other
            ' number means on.
            retVal.isPassedRuleCheckRequired = CBool(row.Item("IsPassedRuleCheckRequired"))

            ' With no detail rows, SUM returns NULL, so each count falls back to 0 through
            ' CheckDbNull.
            retVal.totalRed = CInt(CheckDbNull(row.Item("TotalRed"), 0))
            retVal.totalRedWithRecs = CInt(CheckDbNull(row.Item("TotalRedWithRecs"), 0))
            retVal.totalRedWithNotes = CInt(CheckDbNull(row.Item("TotalRedWithNote"), 0))
            retVal.totalRedPictures = CInt(CheckDbNull(row.Item("TotalRedPictures"), 0))

            retVal.totalYellow = CInt(CheckDbNull(row.Item("TotalYellow"), 0))
            retVal.totalYellowWithRecs = CInt(CheckDbNull(row.Item("TotalYellowWithRecs"), 0))
            retVal.totalYellowWithNotes = CInt(CheckDbNull(row.Item("TotalYellowWithNote"), 0))
            retVal.totalYellowPictures = CInt(CheckDbNull(row.Item("TotalYellowPictures"), 0))


            retVal.totalGreen = CInt(CheckDbNull(row.Item("TotalGreen"), 0))
            retVal.totalGreenPictures = CInt(CheckDbNull(row.Item("TotalGreenPictures"), 0))

            retVal.ruleRedNote = CBool(row.Item("IsRedNoteRequired"))
            retVal.ruleRedRec = CBool(row.Item("IsRedRecRequired"))
            retVal.ruleYellowNote = CBool(row.Item("IsYellowNoteRequired"))
            retVal.ruleYellowRec = CBool(row.Item("IsYellowRecRequired"))

            ' CEIL of a NULL sum stays NULL, so the required-picture counts also need the 0
            ' fallback.
            retVal.ruleRedPicturesRequired = CInt(CheckDbNull(row.Item("RedPicturesRequired"), 0))
            retVal.ruleYellowPicturesRequired = CInt(CheckDbNull(row.Item("YellowPicturesRequired"), 0))
            retVal.ruleGreenPicturesRequired = CInt(CheckDbNull(row.Item("GreenPicturesRequired"), 0))

            retVal.isVehicleImageRequired = CBool(row.Item("IsVehicleImageRequired"))
            retVal.isVehicleImage = CBool(row.Item("IsVehicleImage"))
            retVal.Technician = CStr(row.Item("Technician"))
        End If

        'Post-Conditions and Return
        Return retVal
    End Function

    ''' <summary>
    ''' Overwrites the decision, recommendation and note of one detail row, found by MPIDetailID.
    ''' Decision is written as its integer value.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        'Pre-Condition(s)
        'Condition(s)
        Dim sql As String = String.Empty
        sql &= " 			 UPDATE BOT_Mobile_MPI_Detail"
        sql &= " 						SET Decision = {1},"
        sql &= " 							RecommendText = '{2}',"
        sql &= " 							Note = '{3}'"
        sql &= " 			WHERE MPIDetailID = {0}"
        sql = String.Format(sql, Point.MPIDetailID, CInt(Point.Decision), Parameter(Point.RecommendText), Parameter(Point.Note))
        _DatabaseConnection.Execute(sql)

        'Post-Conditions and Return
    End Sub

    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)

    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        'Pre-Condition(s)
        'Condition(s)

        'Post-Conditions and Return
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Returns a new FeatureSetSoldemex on every call.
    ''' </summary>
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        'Pre-Condition(s)

        'Condition(s)
        'Post-Conditions and Return
        Return New FeatureSetSoldemex
    End Function

#Region "Import and install"

    ''' <summary>
    ''' Reports where mobile clients should reach the database. The address comes from the local IP
    ''' helper, the port is fixed, no connect step is needed, and setup must happen on the database
    ''' host.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        'Pre-Condition(s)

        'Condition(s)
        Dim retVal As New MobileConfigItem
        retVal.IPAddress = NetworkComputerHelper.GetLocalIPAddress
        retVal.Port = "3050"
        retVal.IsConnectRequired = False
        retVal.IsConfigOnDatabaseHostRequired = True

        'Post-Conditions and Return
        Return retVal
    End Function

    ''' <summary>
    ''' Lets the user pick a database file and registers an ODBC source under a fixed name. It
    ''' returns that name, or an empty string when the dialog is cancelled or no file is chosen.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        'Pre-Condition(s)

        'Condition(s)
        'Post-Conditions and Return
        '*** For Soldemex
        Dim _odbcName As String = String.Empty
        ' OpenFileDialog is modal, and in WinForms it must run on an STA UI thread.
        Dim DialogBox As OpenFileDialog = New OpenFileDialog
        DialogBox.Title = "Select your SOLDEMEX database"
        DialogBox.Filter = "SOLDEMEX Database files|*.fdb"
        DialogBox.InitialDirectory = "c:\soldemex\tracs\db"
        Dim DialogResult As DialogResult = DialogBox.ShowDialog()
        Dim FilNam As String = DialogBox.FileName

        If DialogResult = DialogResult.OK Then
            If Not String.IsNullOrEmpty(FilNam) Then
                _odbcName = "BOT_SOLDEMEX"
                ' The file path and the configured user name and password are passed to the
                ' helper. The source is created only after the user confirms a file.
                OdbcHelper.CreateFireBirdODBC(_odbcName, FilNam, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
            End If
        End If

        Return _odbcName
        '*** For Soldemex
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)

    End Sub

#End Region

    ''' <summary>
    ''' Copies legacy report categories into a new header, its groups and points, and the
    ''' group-point links. Each step reads what the step before it inserted.
    ''' </summary>
    Private Sub UpgradeLegacyInspection()
        'Pre-Condition(s)
        'Condition(s)
        Dim sql$ = "INSERT INTO BOT_MPI_Header(MPIHeaderId, ReportTitle)" & _
                    "     VALUES (NEXT VALUE FOR BOT_MPI_HEADER_GEN, " & _
                    "           (SELECT FIRST 1 ReportTitle FROM BOT_Report_CategoryInterval) )  " & _
                    "RETURNING MPIHeaderId; "
        ' RETURNING hands back the generated header id as a scalar. That id is then written as
        ' text into each group insert.
        Dim MPIHeaderId As String = CStr(_DatabaseConnection.Scalar(sql))

        ' SequenceNo starts as a 0 placeholder column so the loop below can number the groups 0,
        ' 1, 2… in alphabetical order.
        Dim data As DataTable = _DatabaseConnection.FillDataTable("SELECT DISTINCT GroupName, 0 AS SequenceNo FROM BOT_Report_Category ORDER BY GroupName ")
        If data.Rows.Count > 0 Then
            'Now update the sequence numbers
            Dim SequenceNo% = 0
            For Each row As DataRow In data.Rows
                row("SequenceNo") = SequenceNo
                SequenceNo += 1
            Next

            Dim sb As New Text.StringBuilder
            For Each row As DataRow In data.Rows
                ' Setting Length to 0 resets the builder so each Execute runs a single INSERT.
                sb.Length = 0
                sb.AppendLine("INSERT INTO BOT_MPI_Group(MPIGroupId, MPIHeaderID, GroupName, SequenceNo) ")
                sb.AppendLine("VALUES (NEXT VALUE FOR BOT_MPI_Group_GEN, ")
                sb.AppendLine("       " & MPIHeaderId.ToString & ", '" & Parameter(CStr(row("GroupName"))) & "', " & row("SequenceNo").ToString & " ); ")
                _DatabaseConnection.Execute(sb.ToString)
            Next

            ' Inserts one point for every legacy category row in a single statement. Each point
            ' takes a new id from the generator.
            sql = "INSERT INTO BOT_MPI_Point (MPIPointID, Description, MonthInterval, MileInterval, CategoryID) " & _
                   " SELECT  NEXT VALUE FOR BOT_MPI_Point_GEN, " & _
                    "        BOT_Report_Category.Description, BOT_Report_Category.MonthInterval, " & _
                    "        BOT_Report_Category.MileInterval, Category.Category " & _
                    "   FROM BOT_Report_Category " & _
                    "   LEFT OUTER JOIN Category ON BOT_Report_Category.Category = Category.Category "
            _DatabaseConnection.Execute(sql)

            ' The new points are matched back to their categories on Description, MonthInterval
            ' and MileInterval, then to a group through GroupName.
            Dim sbg As New Text.StringBuilder
            sbg.AppendLine("SELECT BOT_MPI_Group.MPIGroupID, BOT_MPI_Point.MPIPointID, 0 AS SequenceNo  ")
            sbg.AppendLine("        FROM BOT_MPI_Point ")
            sbg.AppendLine("        INNER JOIN BOT_Report_Category ON BOT_MPI_Point.Description = BOT_Report_Category.Description ")
            sbg.AppendLine("                                      AND BOT_MPI_Point.MonthInterval = BOT_Report_Category.MonthInterval ")
            sbg.AppendLine("                                      AND BOT_MPI_Point.MileInterval = BOT_Report_Category.MileInterval ")
            sbg.AppendLine("        INNER JOIN BOT_MPI_Group ON BOT_Report_Category.GroupName = BOT_MPI_Group.GroupName ")
            ' Sorting by group keeps each group's points together. The loop below depends on this
            ' so it can restart numbering whenever the group id changes.
            sbg.AppendLine("        ORDER BY BOT_MPI_Group.GroupName, BOT_MPI_Point.Description ")
            data = _DatabaseConnection.FillDataTable(sbg.ToString)
            If data.Rows.Count > 0 Then
                Dim MPIGroupID As Integer = CInt(data.Rows(0)("MPIGroupID"))
                Dim PointSequenceNo As Integer = 0

                For Each row As DataRow In data.Rows
                    ' When the group changes, numbering restarts. For groups A with P and Q and B
                    ' with R, the results are P 0, Q 1 and R 0.
                    If MPIGroupID <> row("MPIGroupID") Then
                        PointSequenceNo = 0
                        MPIGroupID = CInt(row("MPIGroupID"))
                    End If
                    row("SequenceNo") = PointSequenceNo
                    PointSequenceNo += 1
                Next

                Dim sbp As New Text.StringBuilder
                For Each row As DataRow In data.Rows
                    sbp.Length = 0
                    sbp.AppendLine("INSERT INTO BOT_MPI_GroupPoint (MPIGroupPointId, MPIGroupID, MPIPointID, SequenceNo) ")
                    sbp.AppendLine("VALUES (NEXT VALUE FOR BOT_MPI_GroupPoint_GEN, ")
                    ' Row values are joined into the SQL text through their default string forms.
                    sbp.AppendLine("     " & row("MPIGroupID") & ", " & row("MPIPointID") & ", " & row("SequenceNo") & ");")
                    _DatabaseConnection.Execute(sbp.ToString)
                Next
            End If
        End If

        'Post-Conditions and Return
    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()

    End Sub

#Region "CloudPrint"
    ''' <summary>
    ''' Returns print jobs newer than LastDate for one computer, newest first. The name is compared
    ''' case-insensitively because both sides are upper-cased.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        'PRE-CONDITION(S)

        'CONDITION(S)
        Dim retVal As New List(Of CloudPrintItem)
        Dim sql As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        ' LastDate is sent as a text literal at second precision, and fractional seconds are left
        ' out.
        sql = String.Format(sql, LastDate.ToString("yyyy-MM-dd HH:mm:ss"), Parameter(ComputerName.ToUpper))
        Dim data As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In data.Rows
            Dim item As New CloudPrintItem
            item.PrintType = CType(row("PrintType"), CloudPrintItem.PrintTypes)
            item.VehicleID = CStr(row("VehicleID"))
            item.CurrentMiles = CInt(row("CurrentMiles"))
            item.SelectedInterval = CInt(row("SelectedInterval"))
            item.ComputerName = CStr(row("ComputerName"))
            ' CStr on the timestamp formats it with the current culture, so the text depends on
            ' the machine's regional settings.
            item.DateTimeStamp = CStr(row("DateTimeStamp"))
            ' A NULL StickerData becomes an empty string.
            item.StickerData = CStr(CheckDbNull(row("StickerData"), String.Empty))
            retVal.Add(item)
        Next

        Return retVal
    End Function

#End Region

#Region "Reviews"
    ''' <summary>
    ''' Loads both review tables whole and nests each source's detail rows under its summary. Detail
    ''' rows whose SourceID has no summary row are not returned.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        'PRE-CONDITION(S)

        'CONDSITION(S)
        Dim retVal As New List(Of ReviewItem)

        Dim sql As String

        sql = "SELECT * FROM  BOT_Text_ReviewSummary"
        Dim summary As DataTable = _DatabaseConnection.FillDataTable(sql)
        sql = "SELECT * FROM  BOT_Text_ReviewDetail"
        Dim details As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each row As DataRow In summary.Rows
            Dim item As New ReviewItem
            item.Source = CType(row("SourceID"), ReviewItem.ReviewSource)
            item.AverageRating = CDec(row("AverageRating"))
            item.TotalRatings = CInt(row("TotalRatings"))
            ' Every summary rescans all detail rows, so the work grows with summaries × details.
            For Each drow As DataRow In details.Rows
                ' The raw column value is compared with the enum through late binding, which
                ' matches on the numeric source id.
                If drow("SourceID") = item.Source Then
                    Dim review As New ReviewItem.ReviewDetailItem(item.Source)
                    review.Person = CStr(drow("Person"))
                    review.RatingValue = CInt(drow("RatingValue"))
                    review.ReviewText = CStr(drow("ReviewText"))
                    review.ReviewDate = CDate(drow("ReviewDate"))
                    item.ReviewDetails.Add(review)
                End If
            Next
            retVal.Add(item)
        Next

        Return retVal
    End Function

#End Region
End Class
