Imports Newtonsoft.Json
Imports System.Web
Imports EvdaTo.BOSSlinkDMS
Imports EvdaTo.MobileData
Imports EvdaTo.ReportProSpecific

Partial Public Class ShopManagementMaxxTraxx
    Inherits ShopManagement


    Public Overrides Function GetAppointmentsCountByDate(ByVal StartDate As Date) As List(Of KeyValuePair(Of Date, Integer))

        Dim result As New List(Of KeyValuePair(Of Date, Integer))

        Dim sb As String = String.Empty
        sb &= " SELECT			CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) AS AppointmentDate, "
        sb &= " 				COUNT(dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime)) AS AppointmentCount"
        sb &= " FROM            Schedule"
        sb &= " WHERE			Schedule.IsClosed = 0"
        sb &= " 				AND Schedule.IsVoided = 0"
        sb &= " 				AND CAST(CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) AS DATETIME) >= '{0}'"
        sb &= " GROUP BY		CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126)"
        sb &= " ORDER BY		CONVERT(char(10), dbo.MaxxTraxxToSQLDateTime(Schedule.AppointmentDate, Schedule.AppointmentTime),126) ASC"

        sb = String.Format(sb, StartDate.ToString("yyyy-MM-dd"))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sb)

        For Each dr As DataRow In dt.Rows
            result.Add(New KeyValuePair(Of Date, Integer)(dr("AppointmentDate"), dr("AppointmentCount")))
        Next

        Return result

    End Function

    Public Overrides Function GetCalendars() As List(Of KeyValuePair(Of String, String))
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Overrides Sub UpdateAppointmentToConfirmed(Appointment As AppointmentItem)

        Dim sb As String = String.Empty

        sb &= "          DECLARE @RepairOrderID int = '{0}'"
        sb &= "          DECLARE @StatusID int"
        sb &= " 		 DECLARE @ShortDesc nvarchar(10)"
        sb &= " 		 DECLARE @Description nvarchar(30)"
        sb &= " 		SELECT			@StatusID = ID, @ShortDesc = ShortDesc, @Description = Description"
        sb &= " 		FROM            Status"
        sb &= " 		WHERE			Status.ShortDesc = 'Confirmed' "
        sb &= " 					AND Status.IsActive = 1"
        sb &= "          If @StatusID IS NOT NULL"
        sb &= "              BEGIN"
        sb &= "                  UPDATE Schedule "
        sb &= "                  SET Schedule.StaID = @StatusID,"
        sb &= " 						Schedule.Status = @Description,"
        sb &= " 						Schedule.ShortStatus = @ShortDesc"
        sb &= "                  WHERE Schedule.ID = @RepairOrderID"

        sb &= "          		UPDATE       InvoiceHeader"
        sb &= "          		SET                InvoiceHeader.StaID = @StatusID,"
        sb &= " 									InvoiceHeader.Status = @Description,"
        sb &= " 									InvoiceHeader.ShortStatus = @ShortDesc"
        sb &= "          		FROM            Schedule INNER JOIN"
        sb &= "          								 InvoiceHeader ON Schedule.InhID = InvoiceHeader.ID"
        sb &= "          		WHERE        (Schedule.ID = @RepairOrderID)"
        sb &= "              END"

        sb = String.Format(sb, Parameter(Appointment.AppointmentID))

        _DatabaseConnection.Execute(sb)

    End Sub
    Public Overrides Function GetReportProFileNames() As ReportProFileNameItem

        Dim result As New ReportProFileNameItem

        With result
            .Data = "DATAMT.BOT"
            .Est = "ESTMT.BOT"
            .Options = "OPTIONSMT.BOT"
            .Reports = "REPORTSMT.XML"
        End With

        Return result

    End Function

    Public Overrides Function GetDatabaseConnectionSettings() As DatabaseConnectionSettings

        If _DatabaseConnectionSettings IsNot Nothing Then Return _DatabaseConnectionSettings

        Dim cc As New ConnectionConfig

        Dim cm As DatabaseConnectionManager = Nothing

        Dim credList As New List(Of DatabaseConnectionSettings)

        credList.Add(New DatabaseConnectionSettings("sa", "<SA_PASSWORD>", cc.DSN))
        credList.Add(New DatabaseConnectionSettings("MaxxTraxx", "<MAXXTRAXX_PASSWORD>", cc.DSN))

        For Each dcs As DatabaseConnectionSettings In credList

            cm = New DatabaseConnectionManager(dcs)

            If cm.IsValidConnection = True Then
                _DatabaseConnectionSettings = dcs
                Return dcs
            End If

        Next

        Return New DatabaseConnectionSettings

    End Function

    Public Overrides Function GetWorkOrderSignature(WorkOrder As WorkOrderItem) As SignatureItem

        Dim result As New SignatureItem

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT TOP 1 SignatureImage, DateTimeStamp FROM  BOT_Mobile_SignatureImage WHERE RepairOrderID =  '" & Parameter(WorkOrder.WorkOrderID) & "'")

        If dt.Rows.Count = 1 Then
            result.Signature = dt.Rows(0)("SignatureImage")
            result.DateTimeStamp = dt.Rows(0)("DateTimeStamp")
        End If

        Return result

    End Function

    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim result As New List(Of CouponItem)

        Dim sb As String = String.Empty

        sb &= "                   SELECT    DISTINCT    BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        sb &= "                                           CatalogCategory.Description AS CategoryDescription"
        sb &= "          		FROM            InvoiceHeader INNER JOIN"
        sb &= "          						JobSolds ON InvoiceHeader.VehID = JobSolds.VehID INNER JOIN"
        sb &= "          						Jobs ON JobSolds.JobID = Jobs.ID INNER JOIN"
        sb &= "          								 CatalogCategory ON Jobs.CacID = CatalogCategory.ID INNER JOIN"
        sb &= "          								 BOT_Report_Coupons ON CatalogCategory.ID = BOT_Report_Coupons.CategoryID"
        sb &= "                   WHERE    InvoiceHeader.ID =  '{0}' AND"
        sb &= " 							  JobSolds.IsRecommend = 1  AND JobSolds.ItemID = 0 "

        sb = String.Format(sb, Parameter(WorkOrder.WorkOrderID))

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sb)

        For Each dr As DataRow In dt.Rows
            result.Add(New CouponItem(dr("CouponID"), dr("CouponTitle"), dr("CouponDescription"), dr("CouponDisclaimer"), dr("CategoryID"), dr("CategoryDescription")))
        Next

        Return result

    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim result As New List(Of CouponItem)

        Dim sb As String = String.Empty

        sb &= " SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        sb &= "                          [CatalogCategory].Description AS CategoryDescription"
        sb &= " FROM            BOT_Report_Coupons INNER JOIN"
        sb &= "                          [CatalogCategory] ON BOT_Report_Coupons.CategoryId = [CatalogCategory].ID"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sb)

        For Each dr As DataRow In dt.Rows
            result.Add(New CouponItem(dr("CouponID"), dr("CouponTitle"), dr("CouponDescription"), dr("CouponDisclaimer"), dr("CategoryID"), dr("CategoryDescription")))
        Next

        Return result

    End Function
    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        _DatabaseConnection.Execute("DELETE FROM BOT_Report_Coupons WHERE CouponID = '" & Parameter(Coupon.CouponID) & "'")
    End Sub
    Public Overrides Sub InsertCoupon(Coupon As CouponItem)

        Dim sb As String = String.Empty

        sb &= "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID)"
        sb &= "   SELECT '{0}', '{1}', '{2}', '{3}'"
        sb = String.Format(sb, Parameter(Coupon.Title), Parameter(Coupon.Description), Parameter(Coupon.Disclaimer), Parameter(Coupon.CategoryID))

        _DatabaseConnection.Execute(sb)

    End Sub
    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE InvoiceHeader Set [Mileage] = '{1}', [MileageOut] = '{2}' WHERE ID = '{0}' ", Parameter(WorkOrder.WorkOrderID), Parameter(WorkOrder.OdometerIn), Parameter(WorkOrder.OdometerOut)))
    End Sub
    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)

        Dim result As New List(Of InspectionItem)

        Dim sb As String = String.Empty

        sb &= "                  	Select     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        sb &= "                  				(Select COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        sb &= "                 				FROM dbo.BOT_MPI_Group"
        sb &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID And BOT_MPI_Group.IsDeleted = 0"
        sb &= "                   				) As TotalGroups,"
        sb &= "                   				(Select COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        sb &= "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        sb &= "                   						dbo.BOT_MPI_GroupPoint On BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        sb &= "                                                dbo.BOT_MPI_Point On dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        sb &= "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID And BOT_MPI_Group.IsDeleted = 0 And BOT_MPI_Point.IsDeleted = 0"
        sb &= "                   				) As TotalPoints"
        sb &= "                       FROM            dbo.BOT_MPI_Header t"
        sb &= "                       WHERE        (t.IsDeleted = 0) "
        sb &= "                       ORDER BY t.ReportTitle"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(sb)

        For Each dr As DataRow In dt.Rows

            Dim item As New InspectionItem

            item.MPIHeaderID = dr("MPIHeaderID")
            item.Title = dr("ReportTitle")
            item.GroupCount = dr("TotalGroups")
            item.PointCount = dr("TotalPoints")

            result.Add(item)

        Next

        Return result

    End Function
    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable

        Dim sb As String = " Declare @ShopPhone NVARCHAR(20) Set @ShopPhone = '{0}' SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval," &
            "                           ISNULL(dbo.CatalogCategory.Description, '') AS Category, " &
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, " &
            " 						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription," &
            "                           ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed" &
            " FROM            dbo.BOT_MPI_Header INNER JOIN" &
            "                          dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN" &
            "                          dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN" &
            "                          dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN" &
            "                          dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN" &
            "                          dbo.CatalogCategory ON dbo.BOT_MPI_Point.CategoryID = dbo.CatalogCategory.ID" &
            " WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'" &
            " ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        Return _DatabaseConnection.FillDataTable(String.Format(sb, Parameter(GetShop.Phone), Parameter(MPIHeaderID)))

    End Function
    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Parameter(MPIHeaderID)))
    End Sub
    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer

        Dim sb As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "

        Return _DatabaseConnection.Scalar(String.Format(sb, Parameter(ReportTitle)))

    End Function
    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim result As New List(Of InspectionGroupItem)

        Dim sb As String = String.Empty

        sb &= "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        sb &= "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        sb &= "                  FROM            BOT_MPI_Point INNER JOIN"
        sb &= "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        sb &= "                                           BOT_MPI_Header INNER JOIN"
        sb &= "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        sb &= "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        sb &= "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim ig As New InspectionGroupItem

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sb, Parameter(MPIHeaderID)))

        For Each dr As DataRow In dt.Rows

            If ig.MPIGroupID <> dr("MPIGroupID").ToString Then

                ig = New InspectionGroupItem(dr("MPIGroupID"), dr("GroupName"), dr("GroupSequence"))
                result.Add(ig)

            End If

            If dr("Description") <> String.Empty Then
                ig.Points.Add(New InspectionPointItem(dr("MPIPointID"), ig.MPIGroupID, dr("Description"), dr("PointSequence")))
            End If

        Next

        Return result

    End Function
    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = '{0}'", Parameter(Group.MPIGroupID)))
    End Sub
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'", Parameter(Point.MPIGroupID), Parameter(Point.MPIPointID)))
    End Sub
    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String

        Dim sb As String = String.Empty

        sb &= " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        sb &= " VALUES ('{0}', '{1}', '{2}')"
        sb &= " SELECT SCOPE_IDENTITY()"

        sb = String.Format(sb, Parameter(Group.MPIHeaderID), Parameter(Group.GroupName), Parameter(Group.Sequence))

        Return _DatabaseConnection.Scalar(sb)

    End Function
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)

        Dim sb As String = String.Empty

        sb &= " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        sb &= " VALUES ('{0}', '{1}', '{2}' )"

        sb = String.Format(sb, Parameter(Point.MPIGroupID), Parameter(Point.MPIPointID), Parameter(Point.Sequence))

        _DatabaseConnection.Execute(sb)

    End Sub
    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)

        Dim sb As String = String.Empty

        sb &= " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = '{0}'"

        sb = String.Format(sb, Parameter(Group.MPIGroupID), Parameter(Group.GroupName), Parameter(Group.Sequence))

        _DatabaseConnection.Execute(sb)

    End Sub
    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)

        Dim sb As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = '{2}', SequenceNo = '{3}' WHERE MPIGroupID = '{0}' AND MPIPointID = '{1}'"

        sb = String.Format(sb, Parameter(OldMPIGroupID), Parameter(Point.MPIPointID), Parameter(Point.MPIGroupID), Parameter(Point.Sequence))

        _DatabaseConnection.Execute(sb)

    End Sub
    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Parameter(Inspection.MPIHeaderID), Parameter(Inspection.Title)))
    End Sub
    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)

        Dim result As New List(Of InspectionPointItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")

        For Each dr As DataRow In dt.Rows
            result.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
        Next

        Return result

    End Function
    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = '{0}'   ", Parameter(CannedItem.MPIPointCannedItemID)))
    End Sub
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub


    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

        Dim result As New List(Of InspectionCannedItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))

        For Each dr As DataRow In dt.Rows

            Dim cannedItem As New InspectionCannedItem

            With cannedItem

                .MPIPointCannedItemID = dr("MPIPointCannedItemID")
                .MPIPointID = dr("MPIPointID")
                .Title = dr("Title")
                .Description = dr("Description")
                .CannedItemtype = dr("CannedItemtype")
                .IsDefaultRed = dr("IsDefaultRed")
                .IsDefaultYellow = dr("IsDefaultYellow")

            End With

            result.Add(cannedItem)

        Next

        Return result


    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim sb As String = String.Empty

        sb &= " SELECT			Jobs.ID AS ShopJobID, "
        sb &= " 				Jobs.ShortDescription AS Name, "
        sb &= " 				Jobs.Description AS Description, "
        sb &= " 				CatalogCategory.ID AS CategoryID, "
        sb &= " 				CatalogCategory.Description AS Category"
        sb &= " FROM           Jobs LEFT OUTER JOIN"
        sb &= "                CatalogCategory ON Jobs.CacID = CatalogCategory.ID INNER JOIN"
        sb &= "                BOT_MPI_PointCannedJob ON Jobs.ID = BOT_MPI_PointCannedJob.CannedJobId "
        sb &= " WHERE			DATALENGTH(Jobs.Description) <> 0"
        sb &= " 				AND Jobs.IsActive = 1 AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        sb &= " ORDER BY		Jobs.ShortDescription"

        sb = String.Format(sb, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(sb))

    End Function


    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem

        Dim result As New InspectionPointItem

        Dim sb As String = String.Empty

        sb &= " SELECT BOT_MPI_Point.*, ISNULL(CatalogCategory.Description, '') AS Category"
        sb &= " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        sb &= " 			 CatalogCategory ON BOT_MPI_Point.CategoryID = CatalogCategory.ID"
        sb &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(sb, MPIPointID))

        For Each dr As DataRow In dt.Rows

            With result

                .MPIPointID = dr("MPIPointID")
                .Description = dr("Description")
                .MonthInterval = dr("MonthInterval")
                .MileInterval = dr("MileInterval")
                .Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)

            End With

        Next

        Return result

    End Function



End Class
