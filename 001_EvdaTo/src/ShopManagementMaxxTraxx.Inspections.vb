' Implements the inspection, auto-print, review and setup operations of the shop-management base
' class against the shop system's SQL Server tables. Each data method builds a T-SQL string, runs
' it through the shared _DatabaseConnection, and then either maps the rows onto item objects or
' hands the raw DataTable back for upload. Inspection headers, detail points and images are tied
' together by MPIID and MPIDetailID, so callers list headers first and then ask for details,
' images or a scorecard for one MPIID. The setup methods work outside the inspection tables: one
' locates the server address and port that mobile clients should use, and the other reads the
' install folder's INI file or asks the user before creating an ODBC data source.
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports AngleSharp.Parser.Html
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Web
Imports AngleSharp.Extensions

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement

#Region "Inspections"

    ''' <summary>
    ''' Lists every inspection header together with its customer and vehicle. The INNER JOINs drop
    ''' any header whose customer or vehicle row is missing. Nullable text columns are ISNULL'd to
    ''' empty strings in SQL so the direct assignments below receive strings. MPIID, the colour
    ''' totals and the IDs are assigned as read.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim list As New List(Of InspectionItem)()
        Dim sql As String = String.Empty
        ' CONVERT style 101 turns the timestamp into mm/dd/yyyy text, so DateTimeStamp is filled
        ' from a string rather than a datetime. The vehicle year is cast to nvarchar(4) so it can
        ' fall back to an empty string like the other text columns.
        sql += " SELECT        BOT_Mobile_MPI_Header.MPIID , BOT_Mobile_MPI_Header.RepairOrderId, CONVERT(varchar, BOT_Mobile_MPI_Header.DateTimeStamp, 101) AS InspectionDate, BOT_Mobile_MPI_Header.GreenTotal,"
        sql += "                     BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal, ISNULL(BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        sql += "                     ISNULL(BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        sql += "                     ISNULL(CONVERT(nvarchar(4), Vehicles.Year), '') AS VehicleYear, ISNULL(Vehicles.Make, '') AS VehicleMake,"
        sql += "                             ISNULL(Vehicles.Model, '') AS VehicleModel, Vehicles.ID AS VehicleID, Customers.ID AS CustID,"
        sql += "                             ISNULL(Customers.FirstName, '') AS FirstName,ISNULL(Customers.LastName, '') AS LastName,  ISNULL(Customers.CompanyName, '')  AS Company"
        sql += " FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sql += "                     Customers ON BOT_Mobile_MPI_Header.CustID = Customers.ID INNER JOIN"
        sql += "                     Vehicles ON BOT_Mobile_MPI_Header.VehicleID = Vehicles.ID "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIID = dr("MPIID")
            Inspection.Title = dr("ReportTitle")
            Inspection.DateTimeStamp = dr("InspectionDate")
            Inspection.Status = dr("InspectionStatus")
            Inspection.GreenTotal = dr("GreenTotal")
            Inspection.YellowTotal = dr("YellowTotal")
            Inspection.RedTotal = dr("RedTotal")
            Inspection.Technician = New EmployeeItem
            Inspection.Technician.Name = dr("Technician")
            Inspection.Customer = New CustomerItem
            Inspection.Customer.CustomerID = dr("CustID")
            Inspection.Customer.FirstName = dr("FirstName")
            Inspection.Customer.LastName = dr("LastName")
            Inspection.Customer.Company = dr("Company")
            Inspection.Vehicle = New VehicleItem
            Inspection.Vehicle.VehicleID = dr("VehicleID")
            Inspection.Vehicle.Year = dr("VehicleYear")
            Inspection.Vehicle.Make = dr("VehicleMake")
            Inspection.Vehicle.Model = dr("VehicleModel")
            ' RepairOrderId is the only column checked for DBNull, so a header with no repair
            ' order leaves WorkOrder unset instead of failing the CStr conversion. The lookup name
            ' differs in case from the selected column, which DataRow resolves through its
            ' case-insensitive fallback.
            If Not IsDBNull(dr("RepairOrderID")) Then
                Inspection.WorkOrder = New WorkOrderItem(CStr(dr("RepairOrderID")))
            End If
            list.Add(Inspection)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Returns the images attached to the detail points of one inspection. The image table is
    ''' joined to the detail rows so that the MPIID filter can select them. Each row becomes an
    ''' ImageItem of type MPIDetail, built from the image ID, the detail ID and the ImageUnique key,
    ''' all as strings. An image with no ImageUnique value gets an empty key.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim list As New List(Of ImageItem)()
        Dim sql As String = String.Empty
        sql += " SELECT        BOT_Mobile_MPIImage.MPIImageID, BOT_Mobile_MPIImage.MPIDetailID, "
        sql += "                            MPIID, ISNULL(CONVERT(nvarchar(40), BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        sql += " FROM            BOT_Mobile_MPIImage INNER JOIN"
        sql += "                          BOT_Mobile_MPI_Detail ON BOT_Mobile_MPIImage.MPIDetailID = BOT_Mobile_MPI_Detail.MPIDetailID"
        sql += " WHERE MPIID = {0}"
        sql = String.Format(sql, MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            list.Add(New ImageItem(CStr(dr("MPIImageID")), CStr(dr("MPIDetailID")), CStr(dr("ImageUnique")), ImageItem.ImageType.MPIDetail))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Returns the raw detail rows of one inspection with no mapping, so the column names in this
    ''' SELECT are the ones the caller reads. SequenceNo is coalesced so that a point without a
    ''' sequence reads as 0 rather than NULL.
    ''' </summary>
    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL = "SELECT  MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval,         Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent,         RecommendText, Note, Decision, CalculatedDecision, coalesce(SequenceNo, 0) AS SequenceNo   FROM dbo.BOT_Mobile_MPI_Detail WHERE MPIID = {0} "
        SQL = String.Format(SQL, MPIID)
        Return _DatabaseConnection.FillDataTable(SQL)
    End Function

    ''' <summary>
    ''' Returns the single header row used for upload. MPIID is formatted into a T-SQL variable, and
    ''' the WHERE clause then compares against that variable. The shop phone comes from the first
    ''' Setup row with parentheses, spaces and hyphens stripped; for example, "(555) 123-4567"
    ''' becomes "5551234567".
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim SQL As String = String.Empty
        SQL += "  DECLARE @MPIID int  "
        SQL += " DECLARE @ShopPhone nvarchar(20)  "
        SQL += " SET @MPIID = {0}  "
        SQL += " SET @ShopPhone = (SELECT TOP 1 REPLACE(REPLACE(REPLACE(REPLACE([Phone1],'(',''),' ',''),'-',''),')','') FROM dbo.Setup )  "
        ' RepairOrderId is selected twice, once under the alias RepairNumber, so both column names
        ' are present in the returned table.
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
    ''' Appends the URL as a new line to the notes of the work order linked to this inspection, and
    ''' sets PrintRONotes to 1. Notes is cast to nvarchar(max) and coalesced so that a NULL or
    ''' legacy text note can still be concatenated. CHAR(13)+CHAR(10) puts the URL on its own line.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim sql As String = String.Empty
        sql += " UPDATE InvoiceHeader"
        sql += " SET Notes = COALESCE(CAST(Notes AS nvarchar(max)), '') + CHAR(13) + CHAR(10) + '{1}',"
        sql += " 	PrintRONotes = 1"
        sql += " FROM InvoiceHeader INNER JOIN"
        sql += " 	BOT_Mobile_MPI_Header ON InvoiceHeader.ID = BOT_Mobile_MPI_Header.RepairOrderId"
        sql += " WHERE MPIID = {0}"
        ' Single quotes in the URL are doubled so it stays inside the '{1}' literal. The True
        ' returned below does not reflect whether any row matched.
        sql = String.Format(sql, MPIID, URL.Replace("'", "''"))
        _DatabaseConnection.Execute(sql)
        Return True
    End Function

    ''' <summary>
    ''' Writes the status and the four colour totals back to the header row. Only the status passes
    ''' through Utilities.Parameter before being quoted; the numeric totals are formatted in
    ''' directly. Placeholder {0} is the MPIID even though it appears last in the statement.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}", Inspection.MPIID, Utilities.Parameter(Inspection.Status), Inspection.RedTotal, Inspection.YellowTotal, Inspection.GreenTotal, Inspection.NoneTotal))
    End Sub

    ''' <summary>
    ''' Builds a scorecard from a single aggregate query. When a rule key is missing from
    ''' SharedSettings, these defaults apply: the passed-rule check is off; red and yellow notes and
    ''' recommendations are required; a vehicle picture is required; and required pictures per point
    ''' are 1.5 for red, 0.5 for yellow and 0.1 for green.
    ''' </summary>
    Public Overrides Function GetInspectionScoreCard(MPIID As Integer) As ScoreCardItem
        Dim scoreCard As ScoreCardItem = Nothing
        Dim sql As String = String.Empty
        sql += "             DECLARE @MPIID int = {0}"
        sql += "             DECLARE @IsPassedRuleCheckRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.Required'), 0)"
        sql += "             DECLARE @IsRedNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedNote'), 1)"
        sql += "             DECLARE @IsRedRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedRecommendation'), 1)"
        sql += "             DECLARE @RedPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.RedPictures'), 1.5)"
        sql += "             DECLARE @IsYellowNoteRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowNote'), 1)"
        sql += "             DECLARE @IsYellowRecRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowRecommendation'), 1)"
        sql += "             DECLARE @YellowPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.YellowPictures'), 0.5)"
        sql += "             DECLARE @GreenPicturesRequired decimal(9,2) = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.GreenPictures'), 0.1)"
        sql += "             DECLARE @IsVehicleImageRequired bit = ISNULL((SELECT TOP 1 [Value] FROM SharedSettings WHERE [Key] = 'BOT.Mobile.MPI.Rule.VehiclePicture'), 1)"
        ' IsVehicleImage becomes 1 when any image exists for the vehicle on this header. It is
        ' matched by VehicleID, not by this inspection, so pictures taken on earlier visits also
        ' count.
        sql += "             DECLARE @IsVehicleImage bit = ISNULL((SELECT     TOP 1   1"
        sql += "                                                         FROM            BOT_Mobile_MPI_Header INNER JOIN"
        sql += "                                                                                  BOT_Mobile_VehicleImage ON BOT_Mobile_MPI_Header.VehicleID = BOT_Mobile_VehicleImage.VehicleID"
        sql += "                                                         WHERE MPIID = @MPIID), 0)"
        sql += "               DECLARE @Technician nvarchar(200) = ISNULL(("
        sql += "                                                   SELECT TOP 1 Technician"
        sql += "                                                   FROM  BOT_Mobile_MPI_Header"
        sql += "                                                   WHERE MPIID = @MPIID"
        sql += "                                               ), '')"
        ' An aggregate SELECT with no GROUP BY returns one row even when the inspection has no
        ' detail points. In that case the sums come back NULL, and the CheckDbNull calls below
        ' turn them into 0.
        sql += "             SELECT"
        sql += "                     @IsPassedRuleCheckRequired AS IsPassedRuleCheckRequired,"
        ' The aliases tie Decision 3 to red, 2 to yellow and 1 to green; any other value is
        ' counted in none of the totals. A note or recommendation counts only when LEN > 0, so
        ' NULL text and text made only of spaces count as missing.
        sql += "                     SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END) AS TotalRed,"
        sql += "                     SUM(CASE WHEN Decision = 3 AND LEN(RecommendText) > 0 THEN 1 ELSE 0 END) AS TotalRedWithRecs,"
        sql += "                     SUM(CASE WHEN Decision = 3 AND LEN(Note) > 0  THEN 1 ELSE 0 END) AS TotalRedWithNote,"
        sql += "                     SUM(CASE WHEN Decision = 3 THEN ImageCount ELSE 0 END) AS TotalRedPictures,"
        sql += "                     @IsRedNoteRequired AS IsRedNoteRequired,"
        sql += "                     @IsRedRecRequired AS IsRedRecRequired,"
        ' Required pictures are the configured ratio times the point count, rounded up. For
        ' example, 3 red points at 1.5 give CEILING(4.5) = 5, and 7 green points at 0.1 give
        ' CEILING(0.7) = 1.
        sql += "                     CAST(CEILING(@RedPicturesRequired *  SUM(CASE WHEN Decision = 3 THEN 1 ELSE 0 END)) AS int)  AS RedPicturesRequired,"
        sql += "                     SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END) AS TotalYellow,"
        sql += "                     SUM(CASE WHEN Decision = 2 AND LEN(RecommendText) > 0  THEN 1 ELSE 0 END) AS TotalYellowWithRecs,"
        sql += "                     SUM(CASE WHEN Decision = 2 AND LEN(Note) > 0 THEN 1 ELSE 0 END) AS TotalYellowWithNote,"
        sql += "                     SUM(CASE WHEN Decision = 2 THEN ImageCount ELSE 0 END) AS TotalYellowPictures,"
        sql += "                     @IsYellowNoteRequired AS IsYellowNoteRequired,"
        sql += "                     @IsYellowRecRequired AS IsYellowRecRequired,"
        sql += "                     CAST(CEILING(@YellowPicturesRequired * SUM(CASE WHEN Decision = 2 THEN 1 ELSE 0 END)) AS int) AS YellowPicturesRequired,"
        sql += "                     SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END) AS TotalGreen,"
        sql += "                     SUM(CASE WHEN Decision = 1 THEN ImageCount ELSE 0 END) AS TotalGreenPictures,"
        sql += "                     CAST(CEILING(@GreenPicturesRequired * SUM(CASE WHEN Decision = 1 THEN 1 ELSE 0 END)) AS int) AS GreenPicturesRequired,"
        sql += "                     @IsVehicleImage AS IsVehicleImage,"
        sql += "                     @IsVehicleImageRequired AS IsVehicleImageRequired,"
        sql += " 					@Technician As Technician"
        sql += "              FROM ("
        ' The inner query reduces each detail point to one row carrying its picture count. The
        ' LEFT OUTER JOIN keeps points that have no images, and counting MPIImageID rather than
        ' rows gives those points 0 instead of 1.
        sql += "                     SELECT BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText, COUNT(BOT_Mobile_MPIImage.MPIImageID) AS ImageCount"
        sql += "                     FROM BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        sql += "                             BOT_Mobile_MPIImage ON BOT_Mobile_MPI_Detail.MPIDetailID = BOT_Mobile_MPIImage.MPIDetailID"
        sql += "                     WHERE MPIID = @MPIID"
        sql += "                     GROUP BY BOT_Mobile_MPI_Detail.MPIDetailID, Decision, Note, RecommendText"
        sql += "              ) t"
        sql = String.Format(sql, MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        ' Any row count other than one leaves scoreCard as Nothing, so callers must handle a
        ' Nothing result.
        If dt.Rows.Count = 1 Then
            scoreCard = New ScoreCardItem()
            Dim dr As DataRow = dt.Rows(0)
            ' The flags and Technician are read without CheckDbNull because the ISNULL defaults in
            ' the query make them non-null; only the sums can be NULL.
            scoreCard.isPassedRuleCheckRequired = dr("IsPassedRuleCheckRequired")
            scoreCard.totalRed = CheckDbNull(dr("TotalRed"), 0)
            scoreCard.totalRedWithRecs = CheckDbNull(dr("TotalRedWithRecs"), 0)
            scoreCard.totalRedWithNotes = CheckDbNull(dr("TotalRedWithNote"), 0)
            scoreCard.totalRedPictures = CheckDbNull(dr("TotalRedPictures"), 0)
            scoreCard.totalYellow = CheckDbNull(dr("TotalYellow"), 0)
            scoreCard.totalYellowWithRecs = CheckDbNull(dr("TotalYellowWithRecs"), 0)
            scoreCard.totalYellowWithNotes = CheckDbNull(dr("TotalYellowWithNote"), 0)
            scoreCard.totalYellowPictures = CheckDbNull(dr("TotalYellowPictures"), 0)
            scoreCard.totalGreen = CheckDbNull(dr("TotalGreen"), 0)
            scoreCard.totalGreenPictures = CheckDbNull(dr("TotalGreenPictures"), 0)
            scoreCard.ruleRedNote = dr("IsRedNoteRequired")
            scoreCard.ruleRedRec = dr("IsRedRecRequired")
            scoreCard.ruleYellowNote = dr("IsYellowNoteRequired")
            scoreCard.ruleYellowRec = dr("IsYellowRecRequired")
            scoreCard.ruleRedPicturesRequired = CheckDbNull(dr("RedPicturesRequired"), 0)
            scoreCard.ruleYellowPicturesRequired = CheckDbNull(dr("YellowPicturesRequired"), 0)
            scoreCard.ruleGreenPicturesRequired = CheckDbNull(dr("GreenPicturesRequired"), 0)
            scoreCard.isVehicleImageRequired = dr("IsVehicleImageRequired")
            scoreCard.isVehicleImage = dr("IsVehicleImage")
            scoreCard.Technician = dr("Technician")
        End If
        Return scoreCard
    End Function

    ''' <summary>
    ''' Saves a point's decision, recommendation and note. The decision enum is written as its
    ''' integer, which is the same 1/2/3 code the scorecard counts. The statement is handed to
    ''' ExecuteAsync, and its result is neither awaited nor checked here.
    ''' </summary>
    Public Overrides Sub UpdateInspectionDetail(Point As InspectionPointItem)
        Dim sql As String = String.Empty
        sql += " 			 UPDATE BOT_Mobile_MPI_Detail"
        sql += " 						SET Decision = {1},"
        sql += " 							RecommendText = '{2}',"
        sql += " 							Note = '{3}'"
        sql += " 			WHERE MPIDetailID = {0}"
        sql = String.Format(sql, Point.MPIDetailID, CInt(Point.Decision), Utilities.Parameter(Point.RecommendText), Utilities.Parameter(Point.Note))
        _DatabaseConnection.ExecuteAsync(sql)
    End Sub

    ''' <summary>
    ''' Removes the job row behind a point's recommendation from JobSolds. The ID comes from the
    ''' attached Recommendation object when there is one; otherwise RecommendationID is looked up on
    ''' the detail row.
    ''' </summary>
    Public Overrides Sub DeleteInspectionDetailRecommendation(Point As InspectionPointItem)
        Dim RecID As String = String.Empty
        If Point.Recommendation Is Nothing Then
            RecID = CheckDbNull(_DatabaseConnection.Scalar("SELECT TOP 1 RecommendationID FROM BOT_Mobile_MPI_Detail WHERE MPIDetailID = " & Point.MPIDetailID), String.Empty)
        Else
            RecID = Point.Recommendation.RecommendationID
        End If
        ' A NULL or missing RecommendationID becomes an empty string through CheckDbNull, and in
        ' that case nothing is deleted.
        If RecID <> String.Empty Then
            _DatabaseConnection.Execute("DELETE FROM JobSolds WHERE ID = '" & Utilities.Parameter(RecID) & "'")
        End If
    End Sub

    Public Overrides Function InsertInspectionDetailRecommendation(Point As InspectionPointItem, Recommendation As RecommendationItem) As RecommendationItem
        Return Nothing
    End Function

    Public Overrides Function IsFeatureAvailable() As IFeatureSet
        Return New FeatureSetMaxxTraxx()
    End Function

    ''' <summary>
    ''' Finds the address and port that mobile clients should connect to, and never marks a
    ''' connection as required. The first attempt asks SQL Server for the local addresses and ports
    ''' of its current connections. Link-local addresses are excluded, and results are ordered by
    ''' address text.
    ''' </summary>
    Public Overrides Function GetMobileConfigInfo() As MobileConfigItem
        Dim result As New MobileConfigItem
        result.IsConnectRequired = False
        Dim sql As String = "select distinct local_net_address, local_tcp_port from sys.dm_exec_connections where local_net_address is not null   AND local_net_address NOT LIKE '169.254.%' order by local_net_address"
        Dim dr As DataRow = Nothing
        ' A failed query is swallowed and treated like an empty result. One cause is missing
        ' permission to view server state.
        Try
            dr = _DatabaseConnection.FillDataRow(sql)
        Catch ex As Exception
        End Try
        If dr IsNot Nothing Then

            result.IPAddress = dr("local_net_address")
            result.Port = dr("local_tcp_port")
        Else
            ' The fallback reads the TCP port from the registry and the address from this machine,
            ' and flags that configuration must happen on the database host. If the registry key
            ' is absent, the exception skips the IP lookup as well, leaving both Port and
            ' IPAddress unset.
            result.IsConfigOnDatabaseHostRequired = True
            Try
                Using registrykey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Microsoft SQL Server\SS\MSSQLServer\SuperSocketNetLib\Tcp")
                    result.Port = registrykey.GetValue("TcpPort")
                End Using
                result.IPAddress = NetworkComputerHelper.GetLocalIPAddress()
            Catch ex As Exception

            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Creates the ODBC data source and returns its fixed name, or an empty string when no server
    ''' and database could be found. The steps run in order: a folder picker, then a typed path if
    ''' the picker gave nothing, then the INI's DataPaths section, and then a connection dialog if
    ''' either value is still missing.
    ''' </summary>
    Public Overrides Function CreateDatabaseConnection() As String
        Dim ODBCName As String = String.Empty
        Dim Server As String = String.Empty
        Dim Database As String = String.Empty
        Dim MaxxTraxxInstallFolder As String = String.Empty
        Dim ConfigurationFileName As String = "mxtrxpro.ini"
        Dim _DefaultMaxxTraxxPath As String = "c:\Scott Systems\MaxxTraxx"
        'find the mxtrxpro.ini in the default location
        'eg \Scott Systems\MaxxTraxx
        Using dialog = New FolderBrowserDialog()
            ' The default folder is preselected only when it exists, so the picker does not open
            ' on a missing path.
            If Directory.Exists(_DefaultMaxxTraxxPath) Then
                dialog.SelectedPath = _DefaultMaxxTraxxPath
            End If
            dialog.Description = String.Format("Select the MaxxTraxx program directory to auto-find the connection settings (usually {0})", _DefaultMaxxTraxxPath)
            If dialog.ShowDialog() = DialogResult.OK Then
                MaxxTraxxInstallFolder = dialog.SelectedPath
            End If
        End Using

        'if we didn't find the config, give them a chance to enter a custom path
        If MaxxTraxxInstallFolder = String.Empty Then
            MaxxTraxxInstallFolder = Dialogs.ShowInputBox("Copy and paste the path of the MaxxTraxx program folder", "Enter Path", _DefaultMaxxTraxxPath, False)
        End If

        If Directory.Exists(MaxxTraxxInstallFolder) Then
            ' The INI file name is appended directly to the FormatPath result, so that result has
            ' to end with a path separator.
            MaxxTraxxInstallFolder = Utilities.FormatPath(MaxxTraxxInstallFolder)
            If File.Exists(MaxxTraxxInstallFolder & ConfigurationFileName) Then
                ' If reading the INI fails, Server and Database stay empty, and control falls
                ' through to the connection dialog.
                Try
                    Server = INIHelper.Read(MaxxTraxxInstallFolder & ConfigurationFileName, "DataPaths", "ServerName")
                    Database = INIHelper.Read(MaxxTraxxInstallFolder & ConfigurationFileName, "DataPaths", "DatabaseName")
                Catch ex As Exception

                End Try
            End If

        End If

        If Server = String.Empty OrElse Database = String.Empty Then
            ' The dialog is seeded with whatever was read, so a partial result, such as a server
            ' with no database, can be completed. Cancelling leaves the values empty, and no DSN
            ' is created.
            Dim dlg As New SQLServerConnectionDialog(GetDatabaseConnectionSettings(), Server, Database)
            dlg.ShowDialog()
            If Not dlg.IsCancelled Then
                Server = dlg.ServerName
                Database = dlg.Database
            End If
        End If

        If Server <> String.Empty AndAlso Database <> String.Empty Then
            ODBCName = "BOT_MAXXTRAXX"
            ' The DSN takes its credentials from GetDatabaseConnectionSettings, not from the INI
            ' file or the dialog.
            OdbcHelper.CreateSQLServerODBC(ODBCName, Server, Database, GetDatabaseConnectionSettings.UserName, GetDatabaseConnectionSettings.Password)
        End If
        Return ODBCName
    End Function

    Public Overrides Sub PerformPostInstallSteps(InstallationInfo As InstallationInfoItem)
    End Sub

    Friend Overrides Sub PerformPhoneHomeWeekly()
    End Sub

    ''' <summary>
    ''' Returns the auto-print jobs for one computer that are newer than LastDate, newest first.
    ''' </summary>
    Public Overrides Function GetCloudPrint(LastDate As Date, ComputerName As String) As List(Of CloudPrintItem)
        Dim list As New List(Of CloudPrintItem)
        Dim sql As String = "SELECT * FROM BOT_LSP_AutoPrint WHERE DateTimeStamp > '{0}' AND UPPER(ComputerName) = '{1}' ORDER BY DateTimeStamp DESC"
        ' The time is sent to the millisecond and the filter uses strictly greater.
        ' Computer names are compared in upper case on both sides.
        sql = String.Format(sql, LastDate.ToString("yyyy-MM-dd HH:mm:ss.fff"), Utilities.Parameter(ComputerName.ToUpper))
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim item As New CloudPrintItem()
            ' PrintType is stored as an integer and cast to the enum. StickerData is the only
            ' column checked for DBNull, so the other columns must be non-null in every row.
            item.PrintType = CType(dr("PrintType"), CloudPrintItem.PrintTypes)
            item.VehicleID = dr("VehicleID")
            item.CurrentMiles = dr("CurrentMiles")
            item.SelectedInterval = dr("SelectedInterval")
            item.ComputerName = dr("ComputerName")
            item.DateTimeStamp = dr("DateTimeStamp")
            item.StickerData = CheckDbNull(dr("StickerData"), String.Empty)
            list.Add(item)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Returns one ReviewItem per summary row, each carrying the detail rows with the same
    ''' SourceID. Both tables are loaded in full once, and every summary then scans all detail rows.
    ''' A detail whose SourceID matches no summary is dropped. If two summaries share a SourceID,
    ''' both receive the same details.
    ''' </summary>
    Public Overrides Function GetReviews() As List(Of ReviewItem)
        Dim list As New List(Of ReviewItem)
        Dim dtsummary As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewSummary")
        Dim dtDetail As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM dbo.BOT_Text_ReviewDetail")
        For Each dr As DataRow In dtsummary.Rows
            Dim summary As New ReviewItem()
            summary.Source = dr("SourceID")
            summary.AverageRating = dr("AverageRating")
            summary.TotalRatings = dr("TotalRatings")

            For Each drDetail As DataRow In dtDetail.Rows
                If drDetail("SourceID") = summary.Source Then
                    Dim detail As New ReviewItem.ReviewDetailItem(summary.Source)
                    detail.Person = drDetail("Person")
                    detail.RatingValue = drDetail("RatingValue")
                    detail.ReviewText = drDetail("ReviewText")
                    detail.ReviewDate = drDetail("ReviewDate")
                    summary.ReviewDetails.Add(detail)
                End If
            Next
            list.Add(summary)
        Next
        Return list
    End Function

#End Region

End Class
