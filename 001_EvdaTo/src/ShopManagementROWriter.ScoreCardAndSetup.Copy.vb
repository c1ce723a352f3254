' Implements the shop-management operations against an Access database, which is reached through
' the inherited _DatabaseConnection. Most methods build a Jet SQL string, fill in values with
' String.Format (text passed through Utilities.Parameter), run it, and map the returned rows onto
' item objects. Setup goes in order: CreateDatabaseConnection asks for the database files and
' registers ODBC data sources. PerformPostInstallSteps then writes toolbar registry values and
' stores the shop's contact details. The other methods cover the inspection scorecard, detail
' updates, choosing report tables, mobile settings, a legacy inspection upgrade, weekly statistics
' and cloud print records.
Imports System.Linq
Imports Newtonsoft.Json
Imports System.Data.Odbc
Imports FileOps = Ionic.Zip
Imports System.ServiceProcess
Imports Microsoft.Win32

Partial Public Class ShopManagementROWriter
	Inherits ShopManagement

#Region "ScoreCard"
	''' <summary>
	''' Builds the rule-check summary for one inspection in a single query. The inner query t gives
	''' one row per detail with its image count; the LEFT JOIN keeps details that have no images,
	''' and COUNT of the image id then gives 0. The outer query tallies Decision 3, 2 and 1 under
	''' the red, yellow and green aliases, and reads each rule from SharedSettings. A missing
	''' setting falls back to an inline default.
	''' </summary>
	Public Overrides Function GetInspectionScoreCard(ByVal MPIID As Integer) As ScoreCardItem
		Dim result As New ScoreCardItem()

		Dim szSQL As String = String.Empty

		szSQL &= "   SELECT"
		' A missing Required setting means False, so the passed-rule check is off by default,
		' while the note and recommendation rules below default to True.
		szSQL &= " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required') IS NULL, False, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'))) AS IsPassedRuleCheckRequired,"
		szSQL &= " 		   SUM(IIF(Decision = 3, 1, 0)) AS TotalRed,"
		szSQL &= " 		   SUM(IIF(Decision = 3 AND LEN(RecommendText) > 0, 1, 0)) AS TotalRedWithRecs,"
		szSQL &= " 		   SUM(IIF(Decision = 3 AND LEN(Note) > 0, 1, 0)) AS TotalRedWithNote,"
		szSQL &= " 		   SUM(IIF(Decision = 3, ImageCount, 0)) AS TotalRedPictures,"
		szSQL &= " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'))) AS IsRedNoteRequired,"
		szSQL &= " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'))) AS IsRedRecRequired,"
		' Required pictures are the ratio times the item count, rounded down by INT. With no
		' setting and 3 red items this is INT(1.5 * 3) = 4; yellow uses 0.5 (3 items gives 1) and
		' green 0.1 (9 items gives 0).
		szSQL &= " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures') IS NULL, 1.5, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'))) *  SUM(IIF(Decision = 3, 1, 0)))   AS RedPicturesRequired,"
		szSQL &= " 		   SUM(IIF(Decision = 2, 1, 0)) AS TotalYellow,"
		szSQL &= " 		   SUM(IIF(Decision = 2 AND LEN(RecommendText) > 0, 1, 0)) AS TotalYellowWithRecs,"
		szSQL &= " 		   SUM(IIF(Decision = 2 AND LEN(Note) > 0, 1, 0)) AS TotalYellowWithNote,"
		szSQL &= " 		   SUM(IIF(Decision = 2, ImageCount, 0)) AS TotalYellowPictures,"
		szSQL &= " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote')))  AS IsYellowNoteRequired,"
		szSQL &= " 		   IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation') IS NULL, True, CBOOL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'))) AS IsYellowRecRequired,"
		szSQL &= " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures') IS NULL, 0.5, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'))) *  SUM(IIF(Decision = 2, 1, 0)))  AS YellowPicturesRequired,"
		szSQL &= " 		   SUM(IIF(Decision = 1, 1, 0)) AS TotalGreen,"
		szSQL &= " 		   SUM(IIF(Decision = 1, ImageCount, 0)) AS TotalGreenPictures,"
		szSQL &= " 		   INT(IIF((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures') IS NULL, 0.1, VAL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'))) *  SUM(IIF(Decision = 1, 1, 0)))  AS GreenPicturesRequired,"
		' Returned raw; a missing setting comes back as Null and is read as True further down.
		szSQL &= " 		   (SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture')  AS IsVehicleImageRequired,"
		szSQL &= " 		   (SELECT     TOP 1   1"
		szSQL &= " 											   FROM            BOT_Mobile_MPI_Header INNER JOIN"
		szSQL &= " 																		BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
		' Yields 1 when any image exists for the vehicle on this inspection's header, otherwise
		' Null, which is read as False.
		szSQL &= " 											   WHERE MPIID = {0}) AS IsVehicleImage,"
		szSQL &= " 		   (SELECT     TOP 1   Technician"
		szSQL &= " 											   FROM            BOT_Mobile_MPI_Header  "
		szSQL &= " 											   WHERE MPIID = {0}) AS Technician"
		szSQL &= " 	FROM ("
		szSQL &= " 		   SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
		szSQL &= " 		   FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
		szSQL &= " 				   BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
		szSQL &= " 		   WHERE MPIID = {0}"
		szSQL &= " 		   GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
		szSQL &= " 	) t"
		' Every {0} placeholder, in the subqueries and in the inner query, receives the same
		' MPIID.
		szSQL = String.Format(szSQL, MPIID)

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(szSQL)

		' An aggregate query without GROUP BY returns a single row even when the inspection has no
		' details. The SUMs are then Null and CheckDbNull turns them into 0. If the row count is
		' not 1, the empty ScoreCardItem created at the top is returned.
		If dt.Rows.Count = 1 Then
			result = New ScoreCardItem()

			Dim dr As DataRow = dt.Rows(0)

			' No Null check is needed here because the IIF in the query already supplies False.
			result.isPassedRuleCheckRequired = CBool(dr("IsPassedRuleCheckRequired"))
			result.totalRed = CInt(Utilities.CheckDbNull(dr("TotalRed"), 0))
			result.totalRedWithRecs = CInt(Utilities.CheckDbNull(dr("TotalRedWithRecs"), 0))
			result.totalRedWithNotes = CInt(Utilities.CheckDbNull(dr("TotalRedWithNote"), 0))
			result.totalRedPictures = CInt(Utilities.CheckDbNull(dr("TotalRedPictures"), 0))
			result.totalYellow = CInt(Utilities.CheckDbNull(dr("TotalYellow"), 0))
			result.totalYellowWithRecs = CInt(Utilities.CheckDbNull(dr("TotalYellowWithRecs"), 0))
			result.totalYellowWithNotes = CInt(Utilities.CheckDbNull(dr("TotalYellowWithNote"), 0))
			result.totalYellowPictures = CInt(Utilities.CheckDbNull(dr("TotalYellowPictures"), 0))
			result.totalGreen = CInt(Utilities.CheckDbNull(dr("TotalGreen"), 0))
			result.totalGreenPictures = CInt(Utilities.CheckDbNull(dr("TotalGreenPictures"), 0))

			result.ruleRedNote = CBool(dr("IsRedNoteRequired"))
			result.ruleRedRec = CBool(dr("IsRedRecRequired"))
			result.ruleYellowNote = CBool(dr("IsYellowNoteRequired"))
			result.ruleYellowRec = CBool(dr("IsYellowRecRequired"))
			result.ruleRedPicturesRequired = CInt(Utilities.CheckDbNull(dr("RedPicturesRequired"), 0))
			result.ruleYellowPicturesRequired = CInt(Utilities.CheckDbNull(dr("YellowPicturesRequired"), 0))
			result.ruleGreenPicturesRequired = CInt(Utilities.CheckDbNull(dr("GreenPicturesRequired"), 0))
			' A missing vehicle-picture setting counts as required.
			result.isVehicleImageRequired = CBool(Utilities.CheckDbNull(dr("IsVehicleImageRequired"), True))
			result.isVehicleImage = CBool(Utilities.CheckDbNull(dr("IsVehicleImage"), False))
			result.Technician = CStr(Utilities.CheckDbNull(dr("Technician"), String.Empty))
		End If

		Return result
	End Function
#End Region

	''' <summary>
	''' Overwrites the decision, recommendation and note of one detail row, identified by
	''' MPIDetailID. The decision enum is written as its integer value, and both text fields are run
	''' through Utilities.Parameter before being placed inside quotes.
	''' </summary>
	Public Overrides Sub UpdateInspectionDetail(ByVal Point As InspectionPointItem)

		Dim szSQL As String = String.Empty

		szSQL &= " 			 UPDATE BOT_Mobile_MPI_Detail"
		szSQL &= " 						SET Decision = {1},"
		szSQL &= " 							RecommendText = '{2}',"
		szSQL &= " 							[Note] = '{3}'"
		szSQL &= " 			WHERE MPIDetailID = {0}"
		szSQL = String.Format(szSQL, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))

		' Handed to ExecuteAsync rather than Execute, and no result is read back.
		_DatabaseConnection.ExecuteAsync(szSQL)

	End Sub

	Public Overrides Sub DeleteInspectionDetailRecommendation(ByVal Point As InspectionPointItem)
		' don't need to do anything in the rowriter yet, since the recommendation is already one large string
	End Sub

	''' <summary>
	''' Callers always receive Nothing from this implementation.
	''' </summary>
	Public Overrides Function InsertInspectionDetailRecommendation(ByVal Point As InspectionPointItem, ByVal Recommendation As RecommendationItem) As RecommendationItem
		' don't need to do anything in the rowriter yet, since the recommendation is already one large string
		Return Nothing
	End Function

#Region "Report Pro Stuff"
	Public Overrides Function GetReportProReportAdditionalParameters(ByVal WorkOrder As WorkOrderItem) As List(Of KeyValuePair(Of String, String))
		' get the kvp of additional parameters
		Dim kvpReturn As New List(Of KeyValuePair(Of String, String))

		' determine the repair order versus history repair order and estimate version versus history estimate version
		If WorkOrder IsNot Nothing Then
			Dim szSQL As String = String.Empty

			' The four counts show whether the order number is present in the current or history
			' tables, for both repair orders and estimates.
			szSQL &= " SELECT (SELECT COUNT(RO_NO) FROM RO WHERE RO_NO = '{0}') AS ROCount, "
			szSQL &= "        (SELECT Count(RO_NO) FROM hRO WHERE RO_NO = '{0}') AS hROCount, "
			szSQL &= "        (SELECT COUNT(RO_NO) FROM eRO WHERE RO_NO = '{0}') AS eROCount, "
			szSQL &= "        (SELECT COUNT(RO_NO) FROM ehRO WHERE RO_NO = '{0}') AS ehROCount, "
			' Joins disclaimer columns L1 to L9, L11 and L12 from the System row with spaces,
			' treating Null as empty, and keeps the first 3000 characters. The EstDisclaimer
			' column below does the same with the e-prefixed columns.
			szSQL &= "  LEFT(Iif(L1 IS NULL, '', L1) + ' ' "
			szSQL &= " 		+ Iif(L2 IS NULL, '', L2) + ' ' "
			szSQL &= " 		+ Iif(L3 IS NULL, '', L3) + ' ' "
			szSQL &= " 		+ Iif(L4 IS NULL, '', L4) + ' ' "
			szSQL &= " 		+ Iif(L5 IS NULL, '', L5) + ' ' "
			szSQL &= " 		+ Iif(L6 IS NULL, '', L6) + ' ' "
			szSQL &= " 		+ Iif(L7 IS NULL, '', L7) + ' ' "
			szSQL &= " 		+ Iif(L8 IS NULL, '', L8) + ' ' "
			szSQL &= " 		+ Iif(L9 IS NULL, '', L9) + ' ' "
			szSQL &= " 		+ Iif(L11 IS NULL, '', L11) + ' ' "
			szSQL &= " 		+ Iif(L12 IS NULL, '', L12),3000) "
			szSQL &= "   AS RODisclaimer, "
			szSQL &= " LEFT(Iif(eL1 IS NULL, '', eL1) + ' ' "
			szSQL &= " 		+ Iif(eL2 IS NULL, '', eL2) + ' ' "
			szSQL &= " 		+ Iif(eL3 IS NULL, '', eL3) + ' ' "
			szSQL &= " 		+ Iif(eL4 IS NULL, '', eL4) + ' ' "
			szSQL &= " 		+ Iif(eL5 IS NULL, '', eL5) + ' ' "
			szSQL &= " 		+ Iif(eL6 IS NULL, '', eL6) + ' ' "
			szSQL &= " 		+ Iif(eL7 IS NULL, '', eL7) + ' ' "
			szSQL &= " 		+ Iif(eL8 IS NULL, '', eL8) + ' ' "
			szSQL &= " 		+ Iif(eL9 IS NULL, '', eL9) + ' ' "
			szSQL &= " 		+ Iif(eL11 IS NULL, '', eL11) + ' ' "
			szSQL &= " 		+ Iif(eL12 IS NULL, '', eL12),3000) "
			szSQL &= "   AS EstDisclaimer, "
			szSQL &= "   Iif(SepDisclaimer IS NULL, 0 ,SepDisclaimer) AS SepDisclaimFlag "
			szSQL &= "    FROM System "

			' The order id is quoted text, so one value fills all four counts.
			szSQL = String.Format(szSQL, Utilities.Parameter(WorkOrder.WorkOrderID))


			Dim drTemp As DataRow = _DatabaseConnection.FillDataRow(szSQL)

			If drTemp IsNot Nothing Then
				If WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate Then
					' determine base on version 12, 13'
					Dim iROCount As Integer = CInt(drTemp("EROCount"))
					' DataRow column lookup ignores case when the name is unambiguous, so
					' "EHROCount" finds the ehROCount alias.
					Dim iHROCount As Integer = CInt(drTemp("EHROCount"))

					' A tie picks the current tables. An order found in neither table (0 >= 0)
					' therefore maps to ERO, while counts of 0 and 1 map to the history tables.
					If iROCount >= iHROCount Then
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "ERO"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "ELabor"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EParts"))
					Else
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "EHRO"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "EHLabor"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "EHParts"))
					End If

					' When the estimate disclaimer is blank after trimming, the repair-order
					' disclaimer is used instead.
					kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", CStr(If(Trim(CStr(drTemp("EstDisclaimer"))) = String.Empty, drTemp("RODisclaimer"), drTemp("EstDisclaimer")))))
				Else
					' determine base on verion 12, 13
					Dim iROCount As Integer = CInt(drTemp("ROCount"))
					Dim iHROCount As Integer = CInt(drTemp("HROCount"))

					If iROCount >= iHROCount Then
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "RO"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "Labor"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "Parts"))
					Else
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@RO@@@", "HRO"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Labor@@@", "HLabor"))
						kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Parts@@@", "HParts"))
					End If
					' Repair orders always use the repair-order disclaimer.
					kvpReturn.Add(New KeyValuePair(Of String, String)("@@@Disclaim@@@", CStr(drTemp("RODisclaimer"))))
				End If

			End If

		End If

		Return kvpReturn
	End Function

#End Region

#Region "Mobile Support"

	Public Overrides Function IsFeatureAvailable() As IFeatureSet
		' Returns a new feature-set object on every call.
		Return New FeatureSetRoWriter()
	End Function

	''' <summary>
	''' Only the IP address is looked up; the port and both flags are fixed values.
	''' </summary>
	Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
		Dim result As New MobileConfigItem()

		' store the IPAddress here
		result.IPAddress = NetworkComputerHelper.GetLocalIPAddress()

		' the port in this implementation is not necessary
		result.Port = "10199"

		' there is an explicit connect required on this platform
		result.IsConnectRequired = True

		' there is a database connection icon on this platform
		result.IsConfigOnDatabaseHostRequired = True

		Return result
	End Function

#End Region


	''' <summary>
	''' Lets the user pick the main database file and registers it as the ODBC data source
	''' "BOT_ROW", whose name is returned. The function returns an empty string if the first dialog
	''' is cancelled or gives no file name. The IShop dialog appears only after the first dialog
	''' returns OK. It registers a second source with an extra argument and does not change the
	''' return value.
	''' </summary>
	Public Overrides Function CreateDatabaseConnection() As String
		Dim Name As String = String.Empty

		' These defaults are used whenever the registry lookup below fails or finds no key.
		Dim DataPath As String = "c:\ROWriterData\"
		Dim DataFile As String = "ROWriter.mdb"

		Dim regKey As RegistryKey = Nothing

		Try
			' OpenSubKey returns Nothing for a missing key, so the next call throws. The catch
			' then keeps the default path and file.
			Using swKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software"), pasKey As RegistryKey = swKey.OpenSubKey("Progressive Automotive Systems")
				regKey = pasKey.OpenSubKey("R.O. Writer")
			End Using
			If regKey IsNot Nothing Then
				' Both values replace the defaults together once the key is found.
				DataPath = Utilities.FormatPath(CStr(regKey.GetValue("DataPath")))
				DataFile = CStr(regKey.GetValue("DataFile"))
			End If
		Catch ex As Exception
		Finally
			' The Using block disposes only the two parent keys, so the opened subkey is closed
			' here.
			If regKey IsNot Nothing Then regKey.Close()
		End Try

		Dim ofdSelectFile As New OpenFileDialog()
		ofdSelectFile.Title = "Select your RO Writer database"
		ofdSelectFile.Filter = "RO Writer Database files|*.mdb"

		' Opens the dialog in the configured data folder with the configured file name
		' preselected.
		ofdSelectFile.InitialDirectory = DataPath
		ofdSelectFile.FileName = DataFile

		If ofdSelectFile.ShowDialog() = DialogResult.OK Then

			If Not String.IsNullOrEmpty(ofdSelectFile.FileName) Then

				Name = "BOT_ROW"

				OdbcHelper.CreateAccessODBC(Name, ofdSelectFile.FileName)

			End If

			' added ishop connection as well
			ofdSelectFile = New OpenFileDialog()
			ofdSelectFile.Title = "Select your IShop database"
			ofdSelectFile.Filter = "RO Writer Database files|*.mdb"

			ofdSelectFile.FileName = "IShop.mdb"

			If ofdSelectFile.ShowDialog() = DialogResult.OK Then

				If Not String.IsNullOrEmpty(ofdSelectFile.FileName) Then

					OdbcHelper.CreateAccessODBC("IShop", ofdSelectFile.FileName, "rowishop")

				End If
			End If

		End If

		Return Name

	End Function

	''' <summary>
	''' Writes toolbar slot 1 so that it launches bot_launcher.exe from the application path, then
	''' stores the shop details. If any key along the path is missing or cannot be opened for
	''' writing, the toolbar step is skipped and UpdateShop still runs.
	''' </summary>
	Public Overrides Sub PerformPostInstallSteps(ByVal InstallationInfo As InstallationInfoItem)

		Dim regKey As RegistryKey = Nothing

		' update the registry with the new shortcut here
		Try
			Using swKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software"), pasKey As RegistryKey = swKey.OpenSubKey("Progressive Automotive Systems"), rowKey As RegistryKey = pasKey.OpenSubKey("R.O. Writer")
				' Opened writable (True) so that SetValue can change the values.
				regKey = rowKey.OpenSubKey("Toolbar", True)
			End Using
		Catch ex As Exception
			'some reason the tool bar info is not there we ignore this
		End Try
		If regKey IsNot Nothing Then

			' Try/Finally with no Catch closes the key, but an error from SetValue still
			' propagates, and UpdateShop is then not reached.
			Try
				' set the long values here
				regKey.SetValue("AppWindowTitle1", "Pro Pack", RegistryValueKind.String)
				regKey.SetValue("ButtonCaption1", "Pro Pack", RegistryValueKind.String)
				regKey.SetValue("ButtonTooltip1", "Pro Pack", RegistryValueKind.String)
				regKey.SetValue("ImageFile1", "", RegistryValueKind.String)
				regKey.SetValue("ProgToRun1", Utilities.AppPath() & "bot_launcher.exe", RegistryValueKind.String)
				' mark as visible
				regKey.SetValue("ShowButton1", "1", RegistryValueKind.String)
			Finally
				regKey.Close()
			End Try

		End If

		UpdateShop(InstallationInfo.Shop)

	End Sub

	''' <summary>
	''' Copies the shop's name, address and phone into StoreInfo. The phone must have exactly 10
	''' digits once non-numerics are removed, otherwise nothing is written. For example, "(555)
	''' 123-4567" becomes "5551234567", giving area code "555" and number "123-4567".
	''' </summary>
	Private Sub UpdateShop(ByVal Shop As ShopItem)
		' we want to make sure the shop settings in the rowdata are updated
		Dim phone As String = Utilities.RemoveNonNumeric(Shop.Phone)
		If phone.Length = 10 Then

			Dim areaCode As String = phone.Substring(0, 3)
			Dim number As String = phone.Substring(3, 3) & "-" & phone.Substring(6, 4)

			Dim szSQL As String = String.Empty

			Dim exists As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM StoreInfo")
			' The table is treated as holding a single shop: a row is inserted when it is empty,
			' and otherwise the UPDATE, which has no WHERE clause, overwrites every row.
			If exists.Rows.Count = 0 Then
				szSQL = " INSERT INTO StoreInfo (AC1, Phone, StoreName, Street, City, State, Zip) "
				szSQL &= " SELECT '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}' "
			Else
				szSQL = " UPDATE StoreInfo  "
				szSQL &= " SET AC1 =  '{0}', Phone =  '{1}', StoreName = '{2}', Street = '{3}', City = '{4}', State = '{5}', Zip = '{6}'"
			End If

			szSQL = String.Format(szSQL,
				Utilities.Parameter(areaCode),
				Utilities.Parameter(number),
				Utilities.Parameter(Shop.Name),
				Utilities.Parameter(Shop.Address),
				Utilities.Parameter(Shop.City),
				Utilities.Parameter(Shop.State),
				Utilities.Parameter(Shop.Zip)
			)

			_DatabaseConnection.Execute(szSQL)
		End If
	End Sub

	''' <summary>
	''' Converts the category tables into the header, group, point and group-point tables. The
	''' header is inserted first, and its id is then read back. Groups are numbered 0, 1, 2 in
	''' alphabetical order. Points are inserted once per distinct description and interval pair.
	''' Each group-point row then links a group to the points whose description matches a category
	''' in that group.
	''' </summary>
	Private Sub UpgradeLegacyInspection()
		Dim szSQL As String = String.Empty

		' generate the proper header

		szSQL &= " INSERT INTO BOT_MPI_Header(ReportTitle, IsDeleted, DateTimeStamp)"
		' Only the first category-interval row supplies the report title.
		szSQL &= " SELECT TOP 1 ReportTitle, 0, NOW()"
		szSQL &= " FROM BOT_Report_CategoryInterval"

		_DatabaseConnection.Execute(szSQL)

		' Reads back the header with the newest DateTimeStamp, taken to be the row just inserted.
		Dim headerId As String = CStr(_DatabaseConnection.Scalar("SELECT TOP 1 MPIHeaderID FROM BOT_MPI_Header ORDER BY DateTimeStamp DESC"))

		' generate the groups

		szSQL = " SELECT DISTINCT GroupName"
		szSQL &= " FROM BOT_Report_Category"
		szSQL &= " ORDER BY GroupName"

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(szSQL)

		' With no categories the header still exists, but no points, groups or links are created.
		If dt.Rows.Count > 0 Then

			' generate the points

			szSQL = " INSERT INTO BOT_MPI_Point (Description, MonthInterval, MileInterval, CategoryID, IsDeleted, DateTimeStamp)"
			szSQL &= " SELECT DISTINCT BOT_Report_Category.Description, BOT_Report_Category.MonthInterval, BOT_Report_Category.MileInterval, NULL, 0, Now()"
			szSQL &= " FROM BOT_Report_Category"
			szSQL &= " ORDER BY BOT_Report_Category.Description"

			_DatabaseConnection.Execute(szSQL)

			For index As Integer = 0 To dt.Rows.Count - 1
				szSQL = "INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo, IsDeleted, DateTimeStamp) "
				' Apostrophes in group names are doubled so they fit inside the quoted literal;
				' index becomes the SequenceNo.
				szSQL &= String.Format(" SELECT {0}, '{1}', {2}, 0, NOW()", headerId, dt.Rows(index)("GroupName").ToString().Replace("'", "''"), index.ToString())

				_DatabaseConnection.Execute(szSQL)
			Next

			' generate the group-point lines
			szSQL = "  SELECT DISTINCT BOT_MPI_Group.MPIGroupID, BOT_MPI_Point.MPIPointID, BOT_Report_Category.GroupName, BOT_Report_Category.Description"
			szSQL &= "  FROM BOT_MPI_Point INNER JOIN (BOT_MPI_Group INNER JOIN BOT_Report_Category ON BOT_MPI_Group.GroupName = BOT_Report_Category.GroupName) ON BOT_MPI_Point.Description = BOT_Report_Category.Description"
			szSQL &= "  ORDER BY BOT_Report_Category.GroupName, BOT_Report_Category.Description"

			Dim dtPoint As DataTable = _DatabaseConnection.FillDataTable(szSQL)
			If dtPoint.Rows.Count > 0 Then
				' sequence no
				Dim groupId As String = "<NONE>"
				Dim sequenceNo As Integer = 0

				For Each dr As DataRow In dtPoint.Rows
					' Rows are sorted by group name, so each group's rows are contiguous. Its
					' points get 0, 1, 2 in description order: for rows G1/A, G1/B, G2/A the
					' sequences are 0, 1, 0.
					If Not groupId = dr("MPIGroupID").ToString() Then
						groupId = CStr(dr("MPIGroupID"))
						sequenceNo = 0
					End If

					szSQL = "INSERT INTO BOT_MPI_GroupPoint( MPIGroupID, MPIPointID, SequenceNo) VALUES ({0}, {1}, {2}) "
					szSQL = String.Format(szSQL, dr("MPIGroupId"), dr("MPIPointID"), sequenceNo)

					_DatabaseConnection.Execute(szSQL)
					sequenceNo = sequenceNo + 1
				Next
			End If
		End If
	End Sub


#Region "Phone Home"
	''' <summary>
	''' Collects inspection revenue statistics and sends them as a query string through
	''' HttpHelper.ExecuteUrlAsync. Only headers with a recorded pre-inspection total that match a
	''' history order count. StartDate is the earliest header timestamp. The two extra averages
	''' compare positive history totals in the two years before that date with those after it.
	''' </summary>
	Friend Overrides Sub PerformPhoneHomeWeekly()
		' get the stats from the shop
		Dim szSQL As String = String.Empty

		szSQL &= " SELECT        SUM(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalBeforeInspection, SUM(HRO.[Total]) AS TotalAfterInspection,  "
		szSQL &= "                     SUM(HRO.[Total] - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS TotalDifference, AVG(BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageBeforeInspection,  "
		szSQL &= "                     AVG(HRO.[Total]) AS AverageAfterInspection, AVG(HRO.[Total] - BOT_Mobile_MPI_Header.OrderTotalBeforeInspection) AS AverageDifference, "
		szSQL &= "                     COUNT(HRO.RO_NO) AS TotalCount,  (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header) AS StartDate,  "
		szSQL &= " (SELECT AVG([Total]) FROM HRO WHERE [Total] > 0 AND RODATE BETWEEN DATEADD('yyyy', -2, (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AND (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AS AverageBeforeStart, "
		szSQL &= " (SELECT AVG([Total]) FROM HRO WHERE [Total] > 0 AND RODATE > (SELECT MIN(DateTimeStamp) FROM BOT_Mobile_MPI_Header)) AS AverageAfterStart "
		szSQL &= " FROM            BOT_Mobile_MPI_Header INNER JOIN "
		szSQL &= "                     HRO ON BOT_Mobile_MPI_Header.RepairOrderID = HRO.RO_NO "
		szSQL &= " WHERE        (BOT_Mobile_MPI_Header.OrderTotalBeforeInspection IS NOT NULL) "

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(szSQL)
		' The aggregate always yields one row. Null values format as empty strings in the query
		' string, and other values use String.Format's current-culture formatting.
		If dt.Rows.Count = 1 Then
			Dim dr As DataRow = dt.Rows(0)
			Dim args As String = String.Format("?ShopPhone={0}&TotalBeforeInspection={1}&TotalAfterInspection={2}&TotalDifference={3}&AverageBeforeInspection={4}&AverageAfterInspection={5}&AverageDifference={6}&TotalCount={7}&StartDate={8}&AverageBeforeStart={9}&AverageAfterStart={10}", GetShop().Phone, dr("TotalBeforeInspection"), dr("TotalAfterInspection"), dr("TotalDifference"), dr("AverageBeforeInspection"), dr("AverageAfterInspection"), dr("AverageDifference"), dr("TotalCount"), dr("StartDate"), dr("AverageBeforeStart"), dr("AverageAfterStart"))

			HttpHelper.ExecuteUrlAsync("https://stats.example/bot/web/inbound/reportmpistats.asp" & args)
		End If
	End Sub
#End Region

#Region "BOT_LSP_AutoPrint AKA Cloud Print"
	''' <summary>
	''' Returns print records for one computer newer than LastDate, newest first. The computer name
	''' is matched without regard to case by upper-casing both sides. The date goes inside Jet #
	''' delimiters in invariant yyyy-MM-dd HH:mm:ss form, so the client culture does not change how
	''' it is parsed.
	''' </summary>
	Public Overrides Function GetCloudPrint(ByVal LastDate As Date, ByVal ComputerName As String) As List(Of CloudPrintItem)
		Dim result As New List(Of CloudPrintItem)

		' we'll want to check the database for any cloud print stuff, then construct them from that
		Dim szSQL As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > #{0}# AND UCASE(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
		szSQL = String.Format(szSQL, LastDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), Utilities.Parameter(ComputerName.ToUpper()))

		Dim dt As DataTable = _DatabaseConnection.FillDataTable(szSQL)
		For Each dr As DataRow In dt.Rows
			Dim cpiNew As New CloudPrintItem()

			' The stored integer is cast straight to the PrintTypes enum.
			cpiNew.PrintType = CType(CInt(dr("PrintType")), CloudPrintItem.PrintTypes)
			cpiNew.VehicleID = CStr(dr("VehicleID"))
			cpiNew.CurrentMiles = CInt(dr("CurrentMiles"))
			cpiNew.SelectedInterval = CInt(dr("SelectedInterval"))
			cpiNew.ComputerName = CStr(dr("ComputerName"))
			' The timestamp is kept as text converted with the current culture.
			cpiNew.DateTimeStamp = CStr(dr("DateTimeStamp"))
			' StickerData is the only column where Null is mapped, here to an empty string.
			cpiNew.StickerData = CStr(Utilities.CheckDbNull(dr("StickerData"), String.Empty))

			result.Add(cpiNew)
		Next

		Return result
	End Function
#End Region

End Class
