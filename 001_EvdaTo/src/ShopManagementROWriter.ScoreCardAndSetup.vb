' Implements the shop-management operations against an Access database reached through ODBC, using
' Access SQL such as IIF, CBOOL, VAL, NOW() and #date# literals. Each database method builds SQL
' text with String.Format, runs it through the inherited _DatabaseConnection and maps the returned
' rows onto item objects. The operations cover an inspection score card, inspection point updates,
' report table and disclaimer substitutions, installation (registry lookups, file dialogs that
' create ODBC data sources, toolbar registry values, store details), a weekly statistics upload
' and polling of queued print jobs. PerformPostInstallSteps ends by calling UpdateShop, which
' writes through _DatabaseConnection, so that connection must already work when installation
' reaches that step.
Imports System.Net
Imports System.Web
Imports Microsoft.Win32

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement

#Region "RalroVex Specific"

    ''' <summary>
    ''' Builds the whole score card in one aggregate query. The inner derived table yields one row
    ''' per inspection point with its image count, and the outer SELECT sums those rows by Decision:
    ''' 3 is counted as red, 2 as yellow and 1 as green. Rule flags and picture ratios come from
    ''' SharedSettings subqueries, and each has a default for when its key is missing.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim result As ScoreCardItem = New ScoreCardItem()

        Dim query As String = String.Empty
        query += "   SELECT"
        ' A missing setting gives False here. The red and yellow note and recommendation rules
        ' below default to True instead, so those rules apply unless a setting turns them off.
        query += " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required') IS NULL, False, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'))) AS IsPassedRuleCheckRequired,"
        query += " 		   SUM(IIF(Decision = 3, 1, 0)) AS TotalRed,"
        query += " 		   SUM(IIF(Decision = 3 AND LEN(RecommendText) > 0, 1, 0)) AS TotalRedWithRecs,"
        query += " 		   SUM(IIF(Decision = 3 AND LEN(Note) > 0, 1, 0)) AS TotalRedWithNote,"
        query += " 		   SUM(IIF(Decision = 3, ImageCount, 0)) AS TotalRedPictures,"
        query += " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'))) AS IsRedNoteRequired,"
        query += " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'))) AS IsRedRecRequired,"
        ' The required picture count is INT(ratio × number of red points), and Access INT rounds
        ' down. With the default ratio 1.5 and 3 red points, INT(4.5) = 4. The yellow default 0.5
        ' with 3 points gives INT(1.5) = 1. The green default 0.1 with 5 points gives 0.
        query += " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures') IS NULL, 1.5, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'))) *  SUM(IIF(Decision = 3, 1, 0)))   AS RedPicturesRequired,"
        query += " 		   SUM(IIF(Decision = 2, 1, 0)) AS TotalYellow,"
        query += " 		   SUM(IIF(Decision = 2 AND LEN(RecommendText) > 0, 1, 0)) AS TotalYellowWithRecs,"
        query += " 		   SUM(IIF(Decision = 2 AND LEN(Note) > 0, 1, 0)) AS TotalYellowWithNote,"
        query += " 		   SUM(IIF(Decision = 2, ImageCount, 0)) AS TotalYellowPictures,"
        query += " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote')))  AS IsYellowNoteRequired,"
        query += " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'))) AS IsYellowRecRequired,"
        query += " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures') IS NULL, 0.5, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'))) *  SUM(IIF(Decision = 2, 1, 0)))  AS YellowPicturesRequired,"
        query += " 		   SUM(IIF(Decision = 1, 1, 0)) AS TotalGreen,"
        query += " 		   SUM(IIF(Decision = 1, ImageCount, 0)) AS TotalGreenPictures,"
        query += " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures') IS NULL, 0.1, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'))) *  SUM(IIF(Decision = 1, 1, 0)))  AS GreenPicturesRequired,"
        ' This value is returned raw with no SQL default. A missing key comes back as NULL and
        ' becomes True at the CheckDbNull call further down.
        query += " 		   (SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture')  AS IsVehicleImageRequired,"
        ' Yields 1 when any vehicle image exists for the header's vehicle and NULL otherwise. The
        ' NULL is read as False when the row is mapped.
        query += " 		   (SELECT     TOP 1   1"
        query += " 											   FROM            BOT_Mobile_MPI_Header INNER JOIN"
        query += " 																BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        query += " 											   WHERE MPIID = {0}) AS IsVehicleImage,"
        query += " 		   (SELECT     TOP 1   Technician"
        query += " 											   FROM            BOT_Mobile_MPI_Header  "
        query += " 											   WHERE MPIID = {0}) AS Technician"
        query += " 	FROM ("
        ' The LEFT OUTER JOIN keeps points that have no images, and COUNT of the image ID gives 0
        ' for them. Grouping on Note and RecommendText as well as MPIDetailID still gives one row
        ' per point, because those columns belong to the point.
        query += " 		   SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        query += " 		   FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        query += " 				   BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        query += " 		   WHERE MPIID = {0}"
        query += " 		   GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        query += " 	) t"
        ' The same {0} fills all three MPIID filters: the image subquery, the technician subquery
        ' and the detail rows.
        query = String.Format(query, MPIID)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        ' An aggregate with no GROUP BY returns one row even when the inspection has no details.
        ' In that case the SUM columns are NULL and CheckDbNull turns them into 0. If the row
        ' count is anything else, the empty item created at the top is returned.
        If (dt.Rows.Count = 1) Then
            result = New ScoreCardItem()
            Dim dr As DataRow = dt.Rows(0)
            ' This and the four rule flags below are read without CheckDbNull. That works because
            ' each IIF always produces either its default or the converted setting.
            result.isPassedRuleCheckRequired = dr("IsPassedRuleCheckRequired")
            result.totalRed = Utilities.CheckDbNull(dr("TotalRed"), 0)
            result.totalRedWithRecs = Utilities.CheckDbNull(dr("TotalRedWithRecs"), 0)
            result.totalRedWithNotes = Utilities.CheckDbNull(dr("TotalRedWithNote"), 0)
            result.totalRedPictures = Utilities.CheckDbNull(dr("TotalRedPictures"), 0)
            result.totalYellow = Utilities.CheckDbNull(dr("TotalYellow"), 0)
            result.totalYellowWithRecs = Utilities.CheckDbNull(dr("TotalYellowWithRecs"), 0)
            result.totalYellowWithNotes = Utilities.CheckDbNull(dr("TotalYellowWithNote"), 0)
            result.totalYellowPictures = Utilities.CheckDbNull(dr("TotalYellowPictures"), 0)
            result.totalGreen = Utilities.CheckDbNull(dr("TotalGreen"), 0)
            result.totalGreenPictures = Utilities.CheckDbNull(dr("TotalGreenPictures"), 0)

            result.ruleRedNote = dr("IsRedNoteRequired")
            result.ruleRedRec = dr("IsRedRecRequired")

            result.ruleYellowNote = dr("IsYellowNoteRequired")
            result.ruleYellowRec = dr("IsYellowRecRequired")

            ' These are NULL when the inspection has no detail rows, because the SUM is NULL and
            ' so is the product. They then fall back to 0.
            result.ruleRedPicturesRequired = Utilities.CheckDbNull(dr("RedPicturesRequired"), 0)
            result.ruleYellowPicturesRequired = Utilities.CheckDbNull(dr("YellowPicturesRequired"), 0)
            result.ruleGreenPicturesRequired = Utilities.CheckDbNull(dr("GreenPicturesRequired"), 0)

            result.isVehicleImageRequired = CBool(Utilities.CheckDbNull(dr("IsVehicleImageRequired"), True))
            result.isVehicleImage = CBool(Utilities.CheckDbNull(dr("IsVehicleImage"), False))
            result.Technician = CStr(Utilities.CheckDbNull(dr("Technician"), String.Empty))
        End If
        Return result
    End Function
    ''' <summary>
    ''' Writes the point's decision as its integer enum value and puts the recommendation and note
    ''' text inside quoted SQL literals after passing them through Utilities.Parameter. The update
    ''' goes through ExecuteAsync, and this Sub returns nothing about its outcome.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim query As String = String.Empty

        query += " 			 UPDATE BOT_Mobile_MPI_Detail"
        query += " 						SET Decision = {1},"
        query += " 							RecommendText = '{2}',"
        query += " 							[Note] = '{3}'"
        query += " 			WHERE MPIDetailID = {0}"

        query = String.Format(query,
                              Point.MPIDetailID,
                              CInt(Point.Decision),
                              Utilities.Parameter(Point.RecommendText),
                              Utilities.Parameter(Point.Note))

        _DatabaseConnection.ExecuteAsync(query)
    End Sub
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
    End Sub
    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns placeholder-to-table substitutions and the disclaimer text for a report. The lookup
    ''' depends on whether the work order number occurs in the current or the history tables. If
    ''' WorkOrder is Nothing or the query returns no row, the list comes back empty.
    ''' </summary>
    Public Overrides Function GetReportProReportAdditionalParameters(WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
        Dim result As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))

        If (WorkOrder IsNot Nothing) Then
            Dim query As String = String.Empty

            '{0} is IO_NO in eRO, RO_NO in RO file
            query += " SELECT (SELECT COUNT(RO_NO) FROM RO WHERE RO_NO = '{0}') AS ROCount, "
            query += "        (SELECT Count(RO_NO) FROM hRO WHERE RO_NO = '{0}') AS hROCount, "
            query += "        (SELECT COUNT(RO_NO) FROM eRO WHERE RO_NO = '{0}') AS eROCount, "
            query += "        (SELECT COUNT(RO_NO) FROM ehRO WHERE RO_NO = '{0}') AS ehROCount, "
            ' Each disclaimer line that is NULL becomes an empty string before the concatenation,
            ' so one missing line does not make the whole result NULL. The joined text is then cut
            ' to 3000 characters.
            query += "  LEFT(Iif(L1 IS NULL, '', L1) + ' ' "
            query += " 		+ Iif(L2 IS NULL, '', L2) + ' ' "
            query += " 		+ Iif(L3 IS NULL, '', L3) + ' ' "
            query += " 		+ Iif(L4 IS NULL, '', L4) + ' ' "
            query += " 		+ Iif(L5 IS NULL, '', L5) + ' ' "
            query += " 		+ Iif(L6 IS NULL, '', L6) + ' ' "
            query += " 		+ Iif(L7 IS NULL, '', L7) + ' ' "
            query += " 		+ Iif(L8 IS NULL, '', L8) + ' ' "
            query += " 		+ Iif(L9 IS NULL, '', L9) + ' ' "
            query += " 		+ Iif(L11 IS NULL, '', L11) + ' ' "
            query += " 		+ Iif(L12 IS NULL, '', L12),3000) "
            query += "   AS RODisclaimer, "

            query += " LEFT(Iif(eL1 IS NULL, '', eL1) + ' ' "
            query += " 		+ Iif(eL2 IS NULL, '', eL2) + ' ' "
            query += " 		+ Iif(eL3 IS NULL, '', eL3) + ' ' "
            query += " 		+ Iif(eL4 IS NULL, '', eL4) + ' ' "
            query += " 		+ Iif(eL5 IS NULL, '', eL5) + ' ' "
            query += " 		+ Iif(eL6 IS NULL, '', eL6) + ' ' "
            query += " 		+ Iif(eL7 IS NULL, '', eL7) + ' ' "
            query += " 		+ Iif(eL8 IS NULL, '', eL8) + ' ' "
            query += " 		+ Iif(eL9 IS NULL, '', eL9) + ' ' "
            query += " 		+ Iif(eL11 IS NULL, '', eL11) + ' ' "
            query += " 		+ Iif(eL12 IS NULL, '', eL12),3000) "
            query += "   AS EstDisclaimer, "

            'Checkbox and thus a boolean
            query += "   Iif(SepDisclaimer IS NULL, 0 ,SepDisclaimer) AS SepDisclaimFlag "
            query += "    FROM System "

            query = String.Format(query, Utilities.Parameter(WorkOrder.WorkOrderID))

            ' The disclaimer columns come from the System table, and the counts are added to the
            ' same row by the scalar subqueries.
            Dim dr As DataRow = _DatabaseConnection.FillDataRow(query)
            If (dr IsNot Nothing) Then
                ' The code reads EROCount and HROCount although the aliases are eROCount and
                ' hROCount. This works because DataRow column lookup by name is case-insensitive.
                If (WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate) Then
                    Dim iEROCount As Integer = dr("EROCount")
                    Dim iehROCount As Integer = dr("EHROCount")
                    ' A tie, including 0 in both tables, picks the current estimate tables. The
                    ' history tables are used only when the number appears there more often, for
                    ' example eROCount 0 and ehROCount 1.
                    If (iEROCount >= iehROCount) Then
                        result.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "ERO"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "ELabor"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EParts"))
                    Else
                        result.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "EHRO"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "EHLabor"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EHParts"))
                    End If
                    ' An estimate uses its own disclaimer unless that text is blank after Trim. In
                    ' that case the repair order disclaimer is used instead.
                    result.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@",
                                                                    If(Trim(dr("EstDisclaimer")) = String.Empty, dr("RODisclaimer"), dr("EstDisclaimer"))))
                Else
                    Dim iROCount As Integer = dr("ROCount")
                    Dim ihROCount As Integer = dr("HROCount")
                    ' Same rule as for estimates: ties go to the current RO, Labor and Parts
                    ' tables, and more history matches switch to HRO, HLabor and HParts.
                    If (iROCount >= ihROCount) Then
                        result.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "RO"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "Labor"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "Parts"))
                    Else
                        result.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "HRO"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "HLabor"))
                        result.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "HParts"))
                    End If
                    result.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", dr("RODisclaimer")))
                End If
            End If
        End If
        Return result
    End Function
#End Region

#Region "Important"
    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        ' A new feature-set object is created on every call, and callers get the set for this
        ' backend.
        Return New FeatureSetRoWriter()
    End Function
#End Region

#Region "Install"
    ''' <summary>
    ''' The mobile configuration uses this machine's local IP address with the fixed port 10199. It
    ''' also marks both a connection and configuration on the database host as required.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim result As MobileConfigItem = New MobileConfigItem()
        result.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
        result.Port = "10199"
        result.IsConnectRequired = True
        result.IsConfigOnDatabaseHostRequired = True
        Return result
    End Function
    ''' <summary>
    ''' Finds the database folder and file, asks the user to confirm them, and registers ODBC data
    ''' sources. It returns the data source name "BOT_ROW", or an empty string when the first dialog
    ''' is cancelled or returns no file name.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim result As String = String.Empty

        Dim initPath As String = "c:\ROWriterData\"
        Dim initFile As String = "ROWriter.mdb"
        Dim regkey As Microsoft.Win32.RegistryKey = Nothing
        ' If any key in the chain is missing, OpenSubKey returns Nothing and the next OpenSubKey
        ' call throws. The empty Catch then keeps the hard-coded default path and file.
        Try
            ' The Using block disposes only the two parent keys. regkey is opened from vendor but
            ' stays alive until the Finally block closes it.
            Using software As RegistryKey = Registry.CurrentUser.OpenSubKey("Software"), vendor As RegistryKey = software.OpenSubKey("Progressive Automotive Systems")
                regkey = vendor.OpenSubKey("R.O. Writer")
            End Using
            If (regkey IsNot Nothing) Then
                initPath = Utilities.FormatPath(CStr(regkey.GetValue("DataPath")))
                initFile = CStr(regkey.GetValue("DataFile"))
            End If
        Catch ex As Exception
        Finally
            If (regkey IsNot Nothing) Then regkey.Close()
        End Try

        Dim dialog = New OpenFileDialog
        dialog.Title = "Select your RO Writer database"
        dialog.Filter = "RO Writer Database files|*.mdb"
        dialog.InitialDirectory = initPath
        dialog.FileName = initFile
        ' The second database dialog is shown only after the first one returns OK. Cancelling the
        ' first therefore skips both data sources.
        If (dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            If (Not String.IsNullOrEmpty(dialog.FileName)) Then
                result = "BOT_ROW"
                OdbcHelper.CreateAccessODBC(result, dialog.FileName)
            End If

            dialog = New OpenFileDialog
            dialog.Title = "Select your IShop database"
            dialog.Filter = "RO Writer Database files|*.mdb"
            dialog.FileName = "IShop.mdb"
            If (dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
                If (Not String.IsNullOrEmpty(dialog.FileName)) Then
                    ' This second data source gets a fixed name and an extra third argument,
                    ' unlike the first. Its result is not part of the return value.
                    OdbcHelper.CreateAccessODBC("IShop", dialog.FileName, "rowishop")
                End If
            End If
        End If
        Return result
    End Function
    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
        '***********************************************************************
        'This area should configure the toolbar button
        Dim key As Microsoft.Win32.RegistryKey = Nothing
        ' The Toolbar key is opened writable (True). Any failure along the registry path leaves
        ' key as Nothing, so the toolbar values are skipped silently.
        Try
            Using software As RegistryKey = Registry.CurrentUser.OpenSubKey("Software"), vendor As RegistryKey = software.OpenSubKey("Progressive Automotive Systems"), product As RegistryKey = vendor.OpenSubKey("R.O. Writer")
                key = product.OpenSubKey("Toolbar", True)
            End Using
        Catch ex As Exception
        End Try
        If (key IsNot Nothing) Then
            ' All values go into toolbar slot 1, and the button runs the launcher found in the
            ' application path.
            key.SetValue("AppWindowTitle1", "Pro Pack", RegistryValueKind.String)
            key.SetValue("ButtonCaption1", "Pro Pack", RegistryValueKind.String)
            key.SetValue("ButtonTooltip1", "Pro Pack", RegistryValueKind.String)
            key.SetValue("ImageFile1", "", RegistryValueKind.String)
            key.SetValue("ProgToRun1", String.Concat(Utilities.AppPath(), "bot_launcher.exe"), RegistryValueKind.String)
            key.SetValue("ShowButton1", "1", RegistryValueKind.String)
            key.Close()
        End If

        'Update Shop Info
        '***********************************************************************
        UpdateShop(InstallationInfo.Shop)

    End Sub

    ''' <summary>
    ''' Writes the shop's phone, name and address into StoreInfo, inserting a row when the table is
    ''' empty and otherwise updating it. Nothing is written unless the phone has exactly 10 digits.
    ''' </summary>
    Private Sub UpdateShop(ByVal Shop As ShopItem)
        Dim query As String = String.Empty

        Dim phone As String = Utilities.RemoveNonNumeric(Shop.Phone)
        ' For example, "(555) 123-4567" becomes "5551234567". It is then split into the area code
        ' "555" and the number "123-4567".
        If (phone.Length = 10) Then
            Dim areaCode As String = phone.Substring(0, 3)
            Dim routerPhone As String = phone.Substring(3, 3) + "-" + phone.Substring(6, 4)

            Dim existingShopNo As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM StoreInfo")
            If (existingShopNo.Rows.Count = 0) Then
                query = " INSERT INTO StoreInfo (AC1, Phone, StoreName, Street, City, State, Zip) "
                query += " SELECT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}' "
            Else
                ' The UPDATE has no WHERE clause, so every existing StoreInfo row gets the same
                ' values.
                query = " UPDATE StoreInfo  "
                query += " SET AC1 =  '{0}', Phone =  '{1}', StoreName = '{2}', Street = '{3}', City = '{4}', State = '{5}', Zip = '{6}'"
            End If

            query = String.Format(query,
                Utilities.Parameter(areaCode),
                Utilities.Parameter(routerPhone),
                Utilities.Parameter(Shop.Name),
                Utilities.Parameter(Shop.Address),
                Utilities.Parameter(Shop.City),
                Utilities.Parameter(Shop.State),
                Utilities.Parameter(Shop.Zip))
            _DatabaseConnection.Execute(query)
        End If
    End Sub

    ''' <summary>
    ''' Copies the report category tables into the inspection tables in four steps: one header, then
    ''' the points, then one group per distinct group name, then the group-point links. Each later
    ''' step relies on rows written by the earlier ones.
    ''' </summary>
    Private Sub UpgradeLegacyInspection()
        Dim query As String = String.Empty

        query += " INSERT INTO BOT_MPI_Header(ReportTitle, IsDeleted, DateTimeStamp)"
        query += " SELECT TOP 1 ReportTitle, 0, NOW()"
        query += " FROM BOT_Report_CategoryInterval"
        _DatabaseConnection.Execute(query)

        ' The new header's ID is found by taking the newest DateTimeStamp, so it relies on the
        ' header insert above having the latest timestamp.
        Dim mpiheaderid As String = CStr(_DatabaseConnection.Scalar("SELECT TOP 1 MPIHeaderID FROM BOT_MPI_Header ORDER BY DateTimeStamp DESC"))

        'BOT_MPI_Group
        query = " SELECT DISTINCT GroupName"
        query += " FROM BOT_Report_Category"
        query += " ORDER BY GroupName"
        Dim groups As DataTable = _DatabaseConnection.FillDataTable(query)
        If (groups.Rows.Count > 0) Then
            'BOT_MPI_Point
            query = " INSERT INTO BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID, IsDeleted, DateTimeStamp)"
            query += " SELECT DISTINCT BOT_Report_Category.Description, BOT_Report_Category.MonthInterval, BOT_Report_Category.MileInterval, NULL, 0, Now()"
            query += " FROM BOT_Report_Category"
            query += " ORDER BY BOT_Report_Category.Description"
            _DatabaseConnection.Execute(query)


            ' Each group's SequenceNo is its position in the alphabetical GroupName order,
            ' starting at 0.
            For i As Integer = 0 To groups.Rows.Count - 1
                query = "INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo, IsDeleted, DateTimeStamp) "
                query += String.Format(" SELECT {0}, '{1}', {2}, 0, NOW()",
                                       mpiheaderid,
                                       groups.Rows(i)("GroupName").ToString().Replace("'", "''"), i.ToString())
                _DatabaseConnection.Execute(query)
            Next

            ' Groups and points are matched back to categories by name and description text, not
            ' by ID. The ordering keeps each group's rows next to each other.
            query = "  SELECT DISTINCT BOT_MPI_Group.MPIGroupID, BOT_MPI_Point.MPIPointID, BOT_Report_Category.GroupName, BOT_Report_Category.Description"
            query += "  FROM BOT_MPI_Point INNER JOIN (BOT_MPI_Group INNER JOIN BOT_Report_Category ON BOT_MPI_Group.GroupName = BOT_Report_Category.GroupName) ON BOT_MPI_Point.Description = BOT_Report_Category.Description"
            query += "  ORDER BY BOT_Report_Category.GroupName, BOT_Report_Category.Description"
            Dim categories As DataTable = _DatabaseConnection.FillDataTable(query)
            If (categories.Rows.Count > 0) Then
                ' The "<NONE>" value never equals a real ID, so the first row always starts a new
                ' group at sequence 0.
                Dim currentID As String = "<NONE>"
                Dim sequence As Integer = 0
                For Each category As DataRow In categories.Rows
                    ' The sequence restarts whenever the group ID changes. For example, rows
                    ' A/Brakes, A/Tires, B/Lights get sequences 0, 1, 0.
                    If (currentID <> category("MPIGroupID").ToString()) Then
                        currentID = CStr(category("MPIGroupID"))
                        sequence = 0
                    End If

                    'BOT_MPI_GroupPoint
                    query = "INSERT INTO BOT_MPI_GroupPoint( MPIGroupID, MPIPointID, SequenceNo) VALUES ({0}, {1}, {2}) "
                    query = String.Format(query, category("MPIGroupId"), category("MPIPointID"), sequence)
                    _DatabaseConnection.Execute(query)

                    sequence += 1
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compiles repair-order totals before and after inspection and sends them, with the shop
    ''' phone, as query parameters to a statistics endpoint. Only headers with a recorded
    ''' before-inspection total that match a history order are counted.
    ''' </summary>
    Friend Overrides Sub PerformPhoneHomeWeekly()
        Dim query As String = String.Empty
        query += " SELECT        SUM(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM(HRO.[Total]) AS TotalAfterInspection,  "
        query += "                     SUM(HRO.[Total] - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalDifference, AVG(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageBeforeInspection,  "
        query += "                     AVG(HRO.[Total]) AS AverageAfterInspection, AVG(HRO.[Total] - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference, "
        query += "                     COUNT(HRO.RO_NO) AS TotalCount,  (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header) AS StartDate,  "
        ' StartDate is the earliest inspection header. The average before the start covers the two
        ' years up to it, and the average after the start covers later orders. Both averages
        ' include only orders with a positive total.
        query += " (SELECT AVG([Total]) FROM HRO WHERE [Total] > 0 AND RODATE BETWEEN DATEADD('yyyy', -2, (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AND (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AS AverageBeforeStart, "
        query += " (SELECT AVG([Total]) FROM HRO WHERE [Total] > 0 AND RODATE > (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AS AverageAfterStart "
        query += " FROM            BOT_Mobile_MPI_Header INNER JOIN "
        query += "                     HRO ON BOT_Mobile_MPI_Header.RepairOrderID = HRO.RO_NO "
        query += " WHERE        (BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL) "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)

        If (dt.Rows.Count = 1) Then
            Dim dr As DataRow = dt.Rows(0)
            ' Values go straight into the query string through String.Format. A NULL column is a
            ' DBNull, which formats as an empty string.
            Dim relativeUri As String = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}",
            GetShop.Phone, dr("TotalBeforeInspection"), dr("TotalAfterInspection"), dr("TotalDifference"), dr("AverageBeforeInspection"), dr("AverageAfterInspection"), dr("AverageDifference"), dr("TotalCount"), dr("StartDate"), dr("AverageBeforeStart"), dr("AverageAfterStart"))
            Dim url = "https://stats.example/bot/web/inbound/reportmpistats.asp" + relativeUri
            HttpHelper.ExecuteUrlAsync(url)
        End If
    End Sub
#End Region

#Region "Print Tunnel"
    ''' <summary>
    ''' Returns queued print jobs for one computer that were stamped after LastDate, newest first.
    ''' The computer name is compared case-insensitively by upper-casing both the column and the
    ''' argument.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim result As List(Of CloudPrintItem) = New List(Of CloudPrintItem)

        Dim query As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > #{0}# AND UCASE(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        ' The date is formatted with the invariant culture inside Access # delimiters, so the
        ' machine's regional settings do not change how the filter is read.
        query = String.Format(query, LastDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), Utilities.Parameter(ComputerName.ToUpper()))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(query)
        For Each dr As DataRow In dt.Rows
            Dim item As CloudPrintItem = New CloudPrintItem()
            ' Only StickerData has a NULL default. A NULL in any other column makes its CInt or
            ' CStr conversion throw, and the whole call fails.
            item.PrintType = CInt(dr("PrintType"))
            item.VehicleID = CStr(dr("VehicleID"))
            item.CurrentMiles = CInt(dr("CurrentMiles"))
            item.SelectedInterval = CInt(dr("SelectedInterval"))
            item.ComputerName = CStr(dr("ComputerName"))
            ' The timestamp is converted to text with CStr, which uses the current culture's date
            ' format.
            item.DateTimeStamp = CStr(dr("DateTimeStamp"))
            item.StickerData = CStr(Utilities.CheckDbNull(dr("StickerData"), String.Empty))
            result.Add(item)
        Next

        Return result
    End Function
#End Region
End Class
