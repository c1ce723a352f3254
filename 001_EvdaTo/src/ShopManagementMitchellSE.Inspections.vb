' Reads and writes inspection data in the shop-management database: headers, their detail points
' with any linked recommendation, and attached images. Each read builds a SQL string with the
' inspection ID formatted in, then fills a DataTable through the shared _DatabaseConnection.
' GetInspectionHeader builds its related work order, customer, vehicle and technician through
' further GetWorkOrder, GetCustomer, GetVehicle and GetEmployee calls. The header list instead
' fills lightweight related items straight from joined columns, and the two upload methods return
' raw DataTables without mapping. Writes add a note line item to the linked repair order and
' update status and colour totals on a header.
Imports System.Data.SqlClient
Imports EvdaTo.ShopManagementMitchells
Imports EvdaTo.ShopManagementSE

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "MPI"
    ''' <summary>
    ''' Returns one InspectionPointItem per detail row of the inspection, ordered by SequenceNo, and
    ''' an empty list for an unknown MPIID. The LEFT OUTER JOIN keeps points that have no
    ''' recommendation.
    ''' </summary>
    Public Overrides Function GetInspectionDetails(MPIID As Integer) As List(Of InspectionPointItem)
        Dim items As New List(Of InspectionPointItem)
        Dim sql As String = String.Empty
        sql &= " SELECT        SM.BOT_Mobile_MPI_Detail.MPIPointID, SM.BOT_Mobile_MPI_Detail.MPIDetailID, SM.BOT_Mobile_MPI_Detail.Category, SM.BOT_Mobile_MPI_Detail.GroupName, SM.BOT_Mobile_MPI_Detail.MonthInterval, SM.BOT_Mobile_MPI_Detail.MileInterval, "
        sql &= "                          SM.BOT_Mobile_MPI_Detail.Description, SM.BOT_Mobile_MPI_Detail.RecommendText, SM.BOT_Mobile_MPI_Detail.Note, SM.BOT_Mobile_MPI_Detail.Decision, SM.BOT_Mobile_MPI_Detail.SequenceNo, "
        sql &= "                          SM.Recommendations.RecommendationID, SM.Recommendations.RecommendText AS RecommendationText, SM.Recommendations.RecommendDate, SM.Recommendations.CategoryId "
        sql &= " FROM            SM.BOT_Mobile_MPI_Detail LEFT OUTER JOIN"
        sql &= "                          SM.Recommendations ON SM.BOT_Mobile_MPI_Detail.RecommendationID = SM.Recommendations.RecommendationId"
        sql &= " WHERE BOT_Mobile_MPI_Detail.MPIID = {0} ORDER BY SequenceNo"
        ' The single {0} placeholder in the WHERE clause receives the integer MPIID.
        sql = String.Format(sql, MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim item As New InspectionPointItem
            ' These columns are assigned without a DBNull check, so the mapping relies on them
            ' holding values in every detail row.
            item.MPIDetailID = dr("MPIDetailID")
            item.Category = dr("Category")
            item.GroupName = dr("GroupName")
            item.MonthInterval = dr("MonthInterval")
            item.MileInterval = dr("MileInterval")
            item.Description = dr("Description")
            item.RecommendText = dr("RecommendText")
            item.Note = dr("Note")
            item.Decision = dr("Decision")
            item.Sequence = dr("SequenceNo")
            ' A NULL MPIPointID becomes -1, so -1 marks a detail row with no point id.
            item.MPIPointID = CheckDbNull(dr("MPIPointID"), -1)
            ' A NULL RecommendationID is how the outer join reports no matching recommendation. In
            ' that case Recommendation is left unset rather than holding an empty item.
            If Not IsDBNull(dr("RecommendationID")) Then
                item.Recommendation = New RecommendationItem
                item.Recommendation.RecommendationID = dr("RecommendationID")
                item.Recommendation.RecommendText = CheckDbNull(dr("RecommendationText"), String.Empty)
                ' Unlike the text and category columns, RecommendDate is read directly, so a
                ' matched recommendation is expected to carry a date.
                item.Recommendation.RecommendDate = dr("RecommendDate")
                item.Recommendation.CategoryID = CheckDbNull(dr("CategoryId"), String.Empty)
            End If
            items.Add(item)
        Next
        Return items
    End Function

    ''' <summary>
    ''' Fields are filled only when exactly one header row matches. With zero rows the result is a
    ''' new InspectionItem left at its defaults, including MPIID.
    ''' </summary>
    Public Overrides Function GetInspectionHeader(MPIID As Integer) As InspectionItem
        Dim item As New InspectionItem
        Dim sql As String = String.Format("SELECT * FROM SM.BOT_Mobile_MPI_Header WHERE MPIID = {0}", MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        If dt.Rows.Count = 1 Then
            Dim dr As DataRow = dt.Rows(0)
            item.MPIID = MPIID
            ' Work order and technician are optional and fetched only when their IDs are present.
            ' Customer and vehicle are always fetched, each through its own Get call.
            If Not IsDBNull(dr("RepairOrderID")) Then item.WorkOrder = GetWorkOrder(New WorkOrderItem(dr("RepairOrderID")))
            item.Customer = GetCustomer(New CustomerItem(dr("CustID")))
            item.Vehicle = GetVehicle(New VehicleItem(dr("VehicleID")))
            If Not IsDBNull(dr("TechnicianID")) Then
                item.Technician = GetEmployee(New EmployeeItem(dr("TechnicianID")))
            End If
            ' MPIHeaderID is filled from the MPITypeID column of the header row.
            item.MPIHeaderID = dr("MPITypeID")
            item.Odometer = dr("Odometer")
            ' A NULL timestamp becomes 1900-01-01, the same fallback GetInspectionHeaders uses for
            ' InspectionDate.
            item.DateTimeStamp = CheckDbNull(dr("DateTimeStamp"), CDate("1900-01-01"))
            item.OrderTotalBeforeInspection = dr("OrderTotalBeforeInspection")
            item.Title = dr("ReportTitle")
            item.Status = dr("InspectionStatus")
            item.StartDateTime = CheckDbNull(dr("StartDateTime"), Nothing)
            item.EndDateTime = CheckDbNull(dr("EndDateTime"), Nothing)
            item.OrderRevisionID = CheckDbNull(dr("OrderRevisionID"), String.Empty)
        End If
        Return item
    End Function

    ''' <summary>
    ''' Lists every inspection header with no filter. The inner joins drop any header whose customer
    ''' or vehicle row is missing. Text columns are wrapped in ISNULL in the SQL, so the direct
    ''' assignments below receive empty strings instead of DBNull. Vehicle year is converted to a
    ''' string of up to four characters, giving "" when absent.
    ''' </summary>
    Public Overrides Function GetInspectionHeaders() As List(Of InspectionItem)
        Dim items As New List(Of InspectionItem)
        Dim sql As String = String.Empty
        sql &= "                                           SELECT        SM.BOT_Mobile_MPI_Header.MPIID, SM.BOT_Mobile_MPI_Header.RepairOrderId, SM.BOT_Mobile_MPI_Header.DateTimeStamp AS InspectionDate, SM.BOT_Mobile_MPI_Header.GreenTotal,"
        sql &= "                                                                   SM.BOT_Mobile_MPI_Header.YellowTotal, SM.BOT_Mobile_MPI_Header.RedTotal, SM.BOT_Mobile_MPI_Header.NoneTotal, ISNULL(SM.BOT_Mobile_MPI_Header.Technician, '') AS Technician,"
        sql &= "                                                                   ISNULL(SM.BOT_Mobile_MPI_Header.ReportTitle, '') AS ReportTitle, ISNULL(SM.BOT_Mobile_MPI_Header.InspectionStatus, '') AS InspectionStatus,"
        sql &= "                                                                   ISNULL(CONVERT(nvarchar(4), SM.Vehicle.Year), '') AS VehicleYear, SM.VehicleMakeName(SM.Vehicle.VehicleId) AS VehicleMake,"
        sql &= "                                                                           SM.VehicleModelName(SM.Vehicle.VehicleId) AS VehicleModel, ISNULL(SM.Vehicle.UnitNo, '') AS UnitNo, Vehicle.VehicleID,Customers.CustId,"
        sql &= "                                                                           ISNULL(SM.Customers.FirstName, '') AS FirstName,ISNULL(SM.Customers.LastName, '') AS LastName,  SM.fnGetCompanyNameByCustId(Customers.CustID)  AS Company"
        sql &= "                                          FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        sql &= "                                                                   SM.Customers ON SM.BOT_Mobile_MPI_Header.CustID = SM.Customers.CustId INNER JOIN"
        sql &= "                                                                   SM.Vehicle ON SM.BOT_Mobile_MPI_Header.VehicleID = SM.Vehicle.VehicleId"
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            Dim item As New InspectionItem
            item.MPIID = dr("MPIID")
            item.Title = dr("ReportTitle")
            item.DateTimeStamp = CheckDbNull(dr("InspectionDate"), CDate("1900-01-01"))
            item.Status = dr("InspectionStatus")
            item.GreenTotal = dr("GreenTotal")
            item.YellowTotal = dr("YellowTotal")
            item.RedTotal = dr("RedTotal")
            ' The technician here is only an EmployeeItem carrying the header's Technician text as
            ' its name; no employee lookup is made.
            item.Technician = New EmployeeItem
            item.Technician.Name = dr("Technician")
            item.Customer = New CustomerItem
            item.Customer.CustomerID = dr("CustID")
            item.Customer.FirstName = dr("FirstName")
            item.Customer.LastName = dr("LastName")
            item.Customer.Company = dr("Company")
            item.Vehicle = New VehicleItem
            item.Vehicle.VehicleID = dr("VehicleID")
            item.Vehicle.Year = dr("VehicleYear")
            item.Vehicle.Make = dr("VehicleMake")
            item.Vehicle.Model = dr("VehicleModel")
            item.Vehicle.UnitNumber = dr("UnitNo")
            ' Only the repair order ID is kept. Unlike GetInspectionHeader, no GetWorkOrder call
            ' loads the rest of the order.
            If Not IsDBNull(dr("RepairOrderID")) Then
                item.WorkOrder = New WorkOrderItem(dr("RepairOrderID"))
            End If
            items.Add(item)
        Next

        Return items
    End Function

    ''' <summary>
    ''' Images hang off detail rows, so the join to SM.BOT_Mobile_MPI_Detail is what limits them to
    ''' the inspection. ImageUnique is returned as text up to 40 characters, '' when NULL. A NULL
    ''' IsVideo reads as 0. Every item is tagged ImageType.MPIDetail.
    ''' </summary>
    Public Overrides Function GetInspectionImages(MPIID As Integer) As List(Of ImageItem)
        Dim items As New List(Of ImageItem)
        Dim sql As String = String.Empty
        sql &= " SELECT        SM.BOT_Mobile_MPIImage.MPIImageID, SM.BOT_Mobile_MPIImage.MPIDetailID, ISNULL(IsVideo, 0) AS IsVideo,"
        sql &= "                            MPIID, ISNULL(CONVERT(nvarchar(40), SM.BOT_Mobile_MPIImage.ImageUnique), '') AS ImageUnique"
        sql &= " FROM            SM.BOT_Mobile_MPIImage INNER JOIN"
        sql &= "                          SM.BOT_Mobile_MPI_Detail ON SM.BOT_Mobile_MPIImage.MPIDetailID = SM.BOT_Mobile_MPI_Detail.MPIDetailID"
        sql &= " WHERE MPIID = {0}"
        sql = String.Format(sql, MPIID)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sql)
        For Each dr As DataRow In dt.Rows
            items.Add(New ImageItem(dr("MPIImageID"), dr("MPIDetailID"), dr("ImageUnique"), ImageItem.ImageType.MPIDetail, dr("IsVideo")))
        Next
        Return items
    End Function

    Public Overrides Function GetInspectionDetailsForUpload(MPIID As Integer) As DataTable
        Dim sql As String = String.Empty
        sql &= "         DECLARE @MPIID int"
        sql &= "         SET @MPIID = {0}"
        sql &= "         SELECT     MPIDetailID, MPIID, Category, GroupName, MonthInterval, MileInterval, Description, LastMiles, LastDate, MilesPercent, DatePercent, FinalPercent, RecommendText,"
        sql &= "         Note, Decision, CalculatedDecision, ISNULL(SequenceNo, 0) AS SequenceNo"
        sql &= "         FROM         SM.BOT_Mobile_MPI_Detail"
        sql &= "         WHERE MPIID = @MPIID"
        sql = String.Format(sql, MPIID)
        Return _DatabaseConnection.FillDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns at most one row that flattens header, customer and vehicle fields. ShopPhone comes
    ''' from SM.SharedSettings with parentheses, spaces and hyphens stripped, so "(555) 123-4567"
    ''' becomes "5551234567"; it is NULL when that setting row is absent. Style 120 renders
    ''' DateTimeStamp as "yyyy-mm-dd hh:mi:ss" text.
    ''' </summary>
    Public Overrides Function GetInspectionHeaderForUpload(MPIID As Integer) As DataTable
        Dim sql As String = String.Empty
        sql &= "         DECLARE @MPIID int"
        sql &= "         DECLARE @ShopPhone nvarchar(20)"
        sql &= "         SET @MPIID = {0}"
        sql &= "         SET @ShopPhone = (SELECT REPLACE(REPLACE(REPLACE(REPLACE(CAST([Value] AS nvarchar(20)),'(',''),' ',''),'-',''),')','') FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Phone')"
        sql &= "         SELECT        BOT_Mobile_MPI_Header.MPIID, BOT_Mobile_MPI_Header.MPITypeID, BOT_Mobile_MPI_Header.RepairNumber, BOT_Mobile_MPI_Header.RepairOrderId,"
        sql &= "         BOT_Mobile_MPI_Header.CustID, BOT_Mobile_MPI_Header.VehicleID, Customers.FirstName AS CustomerFirstName, Customers.LastName AS CustomerLastName,"
        sql &= "         SM.fnGetCompanyNameByCustId(BOT_Mobile_MPI_Header.CustID) AS CustomerCompany, ISNULL(CONVERT(nvarchar(4), Vehicle.Year), '') AS VehicleYear,"
        sql &= "         SM.VehicleMakeName(Vehicle.VehicleId) AS VehicleMake, SM.VehicleModelName(Vehicle.VehicleId) AS VehicleModel, BOT_Mobile_MPI_Header.Odometer,"
        sql &= "         BOT_Mobile_MPI_Header.GreenTotal, BOT_Mobile_MPI_Header.YellowTotal, BOT_Mobile_MPI_Header.RedTotal, BOT_Mobile_MPI_Header.NoneTotal,"
        sql &= "         BOT_Mobile_MPI_Header.TechnicianID, BOT_Mobile_MPI_Header.Technician, convert(varchar,BOT_Mobile_MPI_Header.DateTimeStamp,120) AS DateTimeStamp, @ShopPhone AS ShopPhone, ISNULL(ReportTitle, '') AS ReportTitle, ISNULL(Vehicle.VIN, '') AS VIN, ISNULL(Vehicle.License, '') AS License"
        sql &= "         FROM            SM.BOT_Mobile_MPI_Header INNER JOIN"
        sql &= "         SM.Customers ON BOT_Mobile_MPI_Header.CustID = Customers.CustId INNER JOIN"
        sql &= "         SM.Vehicle ON BOT_Mobile_MPI_Header.VehicleID = Vehicle.VehicleId"
        sql &= "         WHERE        (BOT_Mobile_MPI_Header.MPIID = @MPIID)"
        sql = String.Format(sql, MPIID)
        Return _DatabaseConnection.FillDataTable(sql)
    End Function

    ''' <summary>
    ''' Attaches the inspection to its repair order as a note line item. The note text is the
    ''' header's ReportTitle, or a fixed title when that is NULL, followed by ": " and the URL, held
    ''' in nvarchar(255). The order ID is found only when the header's RepairOrderID also exists in
    ''' SM.RepairOrder. Nothing is inserted if SM.Lock has a row for that order whose ComputerName
    ''' contains no colon. Returns true only when the insert ran.
    ''' </summary>
    Public Overrides Function InsertInspectionToWorkOrder(MPIID As Integer, URL As String) As Boolean
        Dim sql As String = String.Empty
        sql &= "                              DECLARE @MPIID int"
        sql &= "                              DECLARE @RepairOrderID int"
        sql &= "                              DECLARE @LineItemID int"
        sql &= "                              DECLARE @NoteText nvarchar(255)"
        sql &= "                              DECLARE @Sequence int"
        sql &= "                              DECLARE @ReportTitle nvarchar(200)"
        sql &= " 							  DECLARE @IsSuccess bit = 0"
        sql &= "                              SET @MPIID = {0}"
        sql &= "                              SET @ReportTitle = (SELECT TOP 1 ReportTitle FROM SM.BOT_Mobile_MPI_Header WHERE MPIID = @MPIID)"
        sql &= "                              SET @ReportTitle = ISNULL(@ReportTitle, 'AutoInsight Inspection')"
        sql &= "                              SET @NoteText = @ReportTitle + ': {1}'"
        sql &= "                              SET @RepairOrderID = (SELECT TOP 1 BOT_Mobile_MPI_Header.RepairOrderID FROM SM.BOT_Mobile_MPI_Header INNER JOIN SM.RepairOrder ON BOT_Mobile_MPI_Header.RepairOrderID = RepairOrder.RepairOrderID  WHERE MPIID = @MPIID)"
        ' For example, existing sequences up to 30 give @Sequence = 40. The sequence row inserted
        ' below is written with -999.
        sql &= "                              SET @Sequence = (SELECT ISNULL(MAX(Sequence),0) + 10 FROM SM.RepairOrderLineItemSequence WHERE RepairOrderID = @RepairOrderID)"
        sql &= "                              IF (@RepairOrderID IS NOT NULL)"
        sql &= "                              BEGIN"
        sql &= " 								IF NOT EXISTS(SELECT TOP 1 LockID FROM SM.Lock WHERE RepairOrderId = @RepairOrderID AND ComputerName NOT LIKE '%:%')"
        sql &= " 									BEGIN"
        sql &= " 										INSERT INTO [SM].[LineItem] ([AcctClassId], [CategoryId], [Description], [Cost], [Sale], [TaxExempt], [NoCommission], [FixedCommission], [CannedJobId], [OrderRevisionId])"
        sql &= " 										VALUES		(NULL, NULL, @Notetext,0,0,0,0,0,NULL,NULL);"
        ' SCOPE_IDENTITY returns the identity from the LineItem insert just above in this batch.
        ' The note and sequence rows link to the new line item through it, so it must follow that
        ' insert.
        sql &= " 										SET @LineItemID = (SELECT SCOPE_IDENTITY())"
        sql &= " 										EXEC [SM].[NoteItemInsert] @LineItemID,@NoteText,1"
        sql &= " 										INSERT INTO SM.RepairOrderLineItemSequence (LineItemId, Sequence, RepairOrderId)"
        sql &= " 										VALUES		(@LineItemID, -999, @RepairOrderId)"
        sql &= " 										SET @IsSuccess = 1"
        sql &= " 									END "
        sql &= "                              END"
        sql &= " 							 SELECT @IsSuccess AS IsSuccess"
        ' {0} takes the MPIID and {1} the URL. A Nothing URL becomes an empty string, and single
        ' quotes are doubled because the value sits inside a T-SQL string literal.
        sql = String.Format(sql, MPIID, If(URL, String.Empty).Replace("'", "''"))
        ' The scalar is the @IsSuccess bit selected at the end of the batch, which the function
        ' returns as its Boolean result.
        Return _DatabaseConnection.Scalar(sql)
    End Function

    ''' <summary>
    ''' Overwrites InspectionStatus and the four colour totals of the header whose MPIID matches;
    ''' other columns are left unchanged, and no row changes when the ID is absent. A Nothing Status
    ''' is written as an empty string, with quotes doubled because it sits inside a literal.
    ''' </summary>
    Public Overrides Sub UpdateInspectionHeader(Inspection As InspectionItem)
        'Update Inspection status values
        _DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_Mobile_MPI_Header 
                                                        SET InspectionStatus = '{1}',
                                                                RedTotal = {2},
                                                                YellowTotal = {3},
                                                                GreenTotal = {4},
                                                                NoneTotal = {5}
                                                    WHERE MPIID = {0}",
                                                 Inspection.MPIID,
                                                 If(Inspection.Status, String.Empty).Replace("'", "''"),
                                                 Inspection.RedTotal,
                                                 Inspection.YellowTotal,
                                                 Inspection.GreenTotal,
                                                 Inspection.NoneTotal))
    End Sub

#End Region

End Class
