Imports System.Web
Imports System.Web.Script.Serialization
Imports EvdaTo.RalroVexModel

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)
        Dim L_Return As New List(Of CouponItem)

        If WorkOrder.Vehicle IsNot Nothing Then
            Dim L_SQL As String = String.Empty

            L_SQL += " SELECT DISTINCT "
            L_SQL += "                          Bot_Report_Coupons.CouponID, Bot_Report_Coupons.CategoryID, Bot_Report_Coupons.CouponTitle, Bot_Report_Coupons.CouponDescription, Bot_Report_Coupons.CouponDisclaimer, "
            L_SQL += "                          QwPackageType.TypeName AS CategoryDescription"
            L_SQL += " FROM            SrHeader INNER JOIN"
            L_SQL += "                          SrPackage ON SrHeader.CompanyId = SrPackage.CompanyId AND SrHeader.LocationId = SrPackage.LocationId AND SrHeader.SrOrderId = SrPackage.SrOrderId INNER JOIN"
            L_SQL += "                          QwPackage ON SrPackage.PackageId = QwPackage.PackageId AND SrPackage.CompanyId = QwPackage.CompanyId INNER JOIN"
            L_SQL += "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId INNER JOIN"
            L_SQL += "                          Bot_Report_Coupons ON QwPackageType.QwPackageTypeId = Bot_Report_Coupons.CategoryID INNER JOIN"
            L_SQL += "                          CustomerVehicle ON SrHeader.CompanyId = CustomerVehicle.CompanyId AND SrHeader.CustomerId = CustomerVehicle.CustomerId AND "
            L_SQL += "                          SrHeader.CustomerVehicleId = CustomerVehicle.CustomerVehicleId"
            L_SQL += " WHERE        (SrPackage.SrPackageStateId = 95) AND CustomerVehicle.UniqueId = '{0}' AND BOT_Report_Coupons.LocationID = {1}"


            L_SQL = String.Format(L_SQL, Utilities.Parameter(WorkOrder.Vehicle.VehicleID), GetLocationID())
            Dim Dt As DataTable = _DatabaseConnection.FillDataTable(L_SQL)

            For Each Dr As DataRow In Dt.Rows
                L_Return.Add(New CouponItem(Dr("CouponID"), Dr("CouponTitle"), Dr("CouponDescription"), Dr("CouponDisclaimer"), Dr("CategoryID"), Dr("CategoryDescription")))
            Next
        End If


        Return L_Return
    End Function

    Public Overrides Function GetCoupons() As System.Collections.Generic.List(Of CouponItem)
        Dim L_Return As New List(Of CouponItem)
        Dim L_SQL As String = String.Empty
        L_SQL += "          SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        L_SQL += "                                   QwPackageType.[TypeName] AS CategoryDescription "
        L_SQL += "          FROM            BOT_Report_Coupons INNER JOIN"
        L_SQL += "                                   QwPackageType ON BOT_Report_Coupons.CategoryID = QwPackageType.QwPackageTypeId"
        L_SQL += "  WHERE LocationID = {0} "
        L_SQL = String.Format(L_SQL, GetLocationID())

        Dim Dt As DataTable = _DatabaseConnection.FillDataTable(L_SQL)

        For Each Dr As DataRow In Dt.Rows
            L_Return.Add(New CouponItem(Dr("CouponID"), Dr("CouponTitle"), Dr("CouponDescription"), Dr("CouponDisclaimer"), Dr("CategoryID"), Dr("CategoryDescription")))
        Next


        Return L_Return
    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)
        _DatabaseConnection.Execute("DELETE FROM  BOT_Report_Coupons WHERE CouponID = '" & Utilities.Parameter(Coupon.CouponID) & "'")
    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim L_SQL As String = String.Empty

        L_SQL += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID, LocationID)"
        L_SQL += "   SELECT '{0}', '{1}', '{2}', {3}, {4}"
        L_SQL = String.Format(L_SQL, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Coupon.CategoryID, GetLocationID())

        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim L_SQL As String = "UPDATE SrHeader SET MileageIn = {2}, MileageOut =  {3}  WHERE LocationID = {0} AND srOrderID = {1}"
        L_SQL = String.Format(L_SQL, GetLocationID(), WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut)
        _DatabaseConnection.Execute(L_SQL)
    End Sub



    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim L_Return As New List(Of InspectionItem)

        Dim L_SQL As String = String.Empty
        L_SQL += "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        L_SQL += "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        L_SQL += "                 				FROM dbo.BOT_MPI_Group"
        L_SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        L_SQL += "                   				) AS TotalGroups,"
        L_SQL += "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        L_SQL += "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        L_SQL += "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        L_SQL += "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        L_SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        L_SQL += "                   				) AS TotalPoints"
        L_SQL += "                       FROM            dbo.BOT_MPI_Header t"
        L_SQL += "                       WHERE        (t.IsDeleted = 0) "
        L_SQL += "                       ORDER BY t.ReportTitle"


        Dim Dt As DataTable = _DatabaseConnection.FillDataTable(L_SQL)

        For Each Dr As DataRow In Dt.Rows
            Dim Temp As New InspectionItem
            Temp.MPIHeaderID = Dr("MPIHeaderID")
            Temp.Title = Dr("ReportTitle")
            Temp.GroupCount = Dr("TotalGroups")
            Temp.PointCount = Dr("TotalPoints")
            L_Return.Add(Temp)
        Next

        Return L_Return

    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim L_SQL As String = String.Empty

        L_SQL += " DECLARE @ShopPhone NVARCHAR(200)"
        L_SQL += " SET @ShopPhone = '{0}'"

        L_SQL += " SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        L_SQL += "                         ISNULL(dbo.QwPackageType.QwPackageTypeId, '') AS Category, "
        L_SQL += "                        	ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, "
        L_SQL += "                        	ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        L_SQL += "                         ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        L_SQL += " FROM            dbo.BOT_MPI_Header INNER JOIN"
        L_SQL += "                         dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        L_SQL += "                         dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        L_SQL += "                         dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        L_SQL += "                         dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        L_SQL += "                         dbo.QwPackageType ON dbo.BOT_MPI_Point.CategoryID = QwPackageType.QwPackageTypeId"
        L_SQL += " WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'"
        L_SQL += " ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        L_SQL = String.Format(L_SQL, Utilities.Parameter(GetShop.Phone), Utilities.Parameter(MPIHeaderID))

        Return _DatabaseConnection.FillDataTable(L_SQL)
    End Function


    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)
        Dim L_SQL As String = String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Utilities.Parameter(MPIHeaderID))
        _DatabaseConnection.Execute(L_SQL)
    End Sub


    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer
        Dim L_SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        L_SQL = String.Format(L_SQL, Utilities.Parameter(ReportTitle))

        Return _DatabaseConnection.Scalar(L_SQL)
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim L_Return As New List(Of InspectionGroupItem)

        Dim L_SQL As String = String.Empty
        L_SQL += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        L_SQL += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        L_SQL += "                  FROM            BOT_MPI_Point INNER JOIN"
        L_SQL += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        L_SQL += "                                           BOT_MPI_Header INNER JOIN"
        L_SQL += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        L_SQL += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        L_SQL += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim Temp As New InspectionGroupItem
        Dim Dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(L_SQL, Utilities.Parameter(MPIHeaderID)))
        For Each Dr As DataRow In Dt.Rows
            If Temp.MPIGroupID <> Dr("MPIGroupID").ToString Then
                Temp = New InspectionGroupItem(Dr("MPIGroupID"), Dr("GroupName"), Dr("GroupSequence"))
                L_Return.Add(Temp)
            End If

            If Dr("Description") <> String.Empty Then
                Temp.Points.Add(New InspectionPointItem(Dr("MPIPointID"), Temp.MPIGroupID, Dr("Description"), Dr("PointSequence")))
            End If

        Next

        Return L_Return

    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim L_SQL As String = String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID)
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim L_SQL As String = String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID)
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim L_SQL As String = String.Empty
        L_SQL += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        L_SQL += " VALUES ({0}, '{1}', {2})"
        L_SQL += " SELECT SCOPE_IDENTITY()"
        L_SQL = String.Format(L_SQL, Group.MPIHeaderID, Utilities.Parameter(Group.GroupName), Group.Sequence)

        Return _DatabaseConnection.Scalar(L_SQL)
    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim L_SQL As String = String.Empty
        L_SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        L_SQL += " VALUES ({0}, {1}, {2} )"
        L_SQL = String.Format(L_SQL, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim L_SQL As String = String.Empty
        L_SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        L_SQL = String.Format(L_SQL, Group.MPIGroupID, Utilities.Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim L_SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"
        L_SQL = String.Format(L_SQL, Utilities.Parameter(OldMPIGroupID), Point.MPIPointID, Point.MPIGroupID, Point.Sequence)
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        Dim L_SQL As String = String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Utilities.Parameter(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title))
        _DatabaseConnection.Execute(L_SQL)
    End Sub


    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim L_Return As New List(Of InspectionPointItem)
        Dim Dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")

        For Each DR As DataRow In Dt.Rows
            L_Return.Add(New InspectionPointItem(DR("MPIPointID"), DR("Description")))
        Next

        Return L_Return

    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub
    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        Dim L_SQL As String = String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Utilities.Parameter(CannedJob.CannedJobID), MPIPointID)
        _DatabaseConnection.Execute(L_SQL)
    End Sub
    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim L_Return As New List(Of InspectionCannedItem)
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))

        For Each DR As DataRow In DT.Rows
            Dim Temp As New InspectionCannedItem

            With Temp
                .MPIPointCannedItemID = DR("MPIPointCannedItemID")
                .MPIPointID = DR("MPIPointID")
                .Title = DR("Title")
                .Description = DR("Description")
                .CannedItemtype = DR("CannedItemtype")
                .IsDefaultRed = DR("IsDefaultRed")
                .IsDefaultYellow = DR("IsDefaultYellow")
            End With

            L_Return.Add(Temp)
        Next

        Return L_Return

    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim L_SQL As String = String.Empty

        L_SQL += " SELECT        QwPackage.UniqueId As CannedJobID, QwPackage.Title AS [Name], QwPackage.Description, "
        L_SQL += " 					QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category"
        L_SQL += " FROM            QwPackageType INNER JOIN"
        L_SQL += "                          QwPackage ON QwPackageType.CompanyId = QwPackage.CompanyId AND QwPackageType.QwPackageTypeId = QwPackage.PackageTypeId INNER JOIN"
        L_SQL += "                          BOT_MPI_PointCannedJob ON QwPackage.UniqueId = BOT_MPI_PointCannedJob.CannedJobId"
        L_SQL += " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0}"


        L_SQL = String.Format(L_SQL, MPIPointID)
        Dim Dt As DataTable = _DatabaseConnection.FillDataTable(L_SQL)

        Return ParseCannedJobsDataTable(Dt)

    End Function
    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim L_Return As New InspectionPointItem

        Dim L_SQL As String = String.Empty

        L_SQL += " SELECT BOT_MPI_Point.*, ISNULL(QwPackageType.TypeName, '') AS Category"
        L_SQL += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        L_SQL += " 			 QwPackageType ON BOT_MPI_Point.CategoryID = QwPackageType.QwPackageTypeId"
        L_SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim DT As DataTable = _DatabaseConnection.FillDataTable(String.Format(L_SQL, MPIPointID))

        For Each DR As DataRow In DT.Rows
            With L_Return
                .MPIPointID = DR("MPIPointID")
                .Description = DR("Description")
                .MonthInterval = DR("MonthInterval")
                .MileInterval = DR("MileInterval")
                .Category = Utilities.CheckDbNull(DR("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(DR("CategoryID"), String.Empty)
            End With
        Next

        Return L_Return

    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim L_SQL As String = String.Empty
        L_SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        L_SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        L_SQL = String.Format(L_SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        Return _DatabaseConnection.Scalar(L_SQL)
    End Function


    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Utilities.Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim L_Return As Boolean = False
        Dim L_UseSQL As String = String.Empty

        L_UseSQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        L_UseSQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        L_UseSQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        L_UseSQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        L_UseSQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(L_UseSQL, MPIPointID))

        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            L_Return = True
        End If

        Return L_Return
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        Dim L_SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        L_SQL = String.Format(L_SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
        _DatabaseConnection.Execute(L_SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim L_SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        L_SQL = String.Format(L_SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
        Return _DatabaseConnection.Scalar(L_SQL)
    End Function

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
    End Sub


    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim L_SQL As String = String.Empty

        L_SQL += "           SELECT QwPackage.UniqueId AS CannedJobID, ISNULL(Title, '') AS Name, ISNULL(Description, '') AS Description,	"
        L_SQL += "          				QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category"
        L_SQL += "           FROM   BOT_Kiosk_Joblist INNER JOIN "
        L_SQL += "          		 QwPackage ON BOT_Kiosk_Joblist.CannedJobID = QwPackage.UniqueId  INNER JOIN"
        L_SQL += "          		QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId"
        L_SQL += "          WHERE QwPackage.IsActive = 1"
        L_SQL += "          ORDER BY Title, Description"

        Dim Dt As DataTable = _DatabaseConnection.FillDataTable(L_SQL)

        Return ParseCannedJobsDataTable(Dt)

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{0}'", Utilities.Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim L_Return As New List(Of UpsellItem)
        Dim Dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")

        For Each DR As DataRow In Dt.Rows
            Dim Temp As New UpsellItem(DR("ID"), DR("Title"), DR("Description"), DR("Key"))
            L_Return.Add(Temp)
        Next

        Return L_Return
    End Function

End Class
