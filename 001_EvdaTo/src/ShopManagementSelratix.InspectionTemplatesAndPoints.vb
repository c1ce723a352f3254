Imports System.Data.SqlClient
Imports System.Collections.Generic

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


    Public Overrides Function GetCoupons(WorkOrder As WorkOrderItem) As List(Of CouponItem)

        Dim Result As New List(Of CouponItem)

        If WorkOrder.Vehicle IsNot Nothing Then
            Dim SQL As String = String.Empty
            SQL += " SELECT DISTINCT "
            SQL += "                          Bot_Report_Coupons.CouponID, Bot_Report_Coupons.CategoryID, Bot_Report_Coupons.CouponTitle, Bot_Report_Coupons.CouponDescription, Bot_Report_Coupons.CouponDisclaimer, "
            SQL += "                          QwPackageType.TypeName AS CategoryDescription"
            SQL += " FROM            SrHeader INNER JOIN"
            SQL += "                          SrPackage ON SrHeader.CompanyId = SrPackage.CompanyId AND SrHeader.LocationId = SrPackage.LocationId AND SrHeader.SrOrderId = SrPackage.SrOrderId INNER JOIN"
            SQL += "                          QwPackage ON SrPackage.PackageId = QwPackage.PackageId AND SrPackage.CompanyId = QwPackage.CompanyId INNER JOIN"
            SQL += "                          QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId INNER JOIN"
            SQL += "                          Bot_Report_Coupons ON QwPackageType.QwPackageTypeId = Bot_Report_Coupons.CategoryID INNER JOIN"
            SQL += "                          CustomerVehicle ON SrHeader.CompanyId = CustomerVehicle.CompanyId AND SrHeader.CustomerId = CustomerVehicle.CustomerId AND "
            SQL += "                          SrHeader.CustomerVehicleId = CustomerVehicle.CustomerVehicleId"
            SQL += " WHERE        (SrPackage.SrPackageStateId = 95) AND CustomerVehicle.UniqueId = '{0}' AND BOT_Report_Coupons.LocationID = {1}"

            SQL = String.Format(SQL, Utilities.Parameter(WorkOrder.Vehicle.VehicleID), GetLocationID)

            Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

            For Each Row As DataRow In Data.Rows

                Result.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
            Next

        End If

        Return Result

    End Function

    Public Overrides Function GetCoupons() As List(Of CouponItem)

        Dim Result As New List(Of CouponItem)

        Dim SQL As String = String.Empty

        SQL += "          SELECT        BOT_Report_Coupons.CouponID, BOT_Report_Coupons.CategoryID, BOT_Report_Coupons.CouponTitle, BOT_Report_Coupons.CouponDescription, BOT_Report_Coupons.CouponDisclaimer, "
        SQL += "                                   QwPackageType.[TypeName] AS CategoryDescription "
        SQL += "          FROM            BOT_Report_Coupons INNER JOIN"
        SQL += "                                   QwPackageType ON BOT_Report_Coupons.CategoryID = QwPackageType.QwPackageTypeId"
        SQL += "  WHERE LocationID = {0} "

        SQL = String.Format(SQL, GetLocationID)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Data.Rows

            Result.Add(New CouponItem(CStr(Row("CouponID")), CStr(Row("CouponTitle")), CStr(Row("CouponDescription")), CStr(Row("CouponDisclaimer")), CStr(Row("CategoryID")), CStr(Row("CategoryDescription"))))
        Next


        Return Result


    End Function

    Public Overrides Sub DeleteCoupon(Coupon As CouponItem)

        _DatabaseConnection.Execute("DELETE FROM  BOT_Report_Coupons WHERE CouponID = '" & Utilities.Parameter(Coupon.CouponID) & "'")

    End Sub

    Public Overrides Sub InsertCoupon(Coupon As CouponItem)
        Dim SQL As String = String.Empty
        SQL += "   INSERT INTO BOT_Report_Coupons (CouponTitle, CouponDescription, CouponDisclaimer, CategoryID, LocationID)"
        SQL += "   SELECT '{0}', '{1}', '{2}', '{3}', {4}"

        SQL = String.Format(SQL, Utilities.Parameter(Coupon.Title), Utilities.Parameter(Coupon.Description), Utilities.Parameter(Coupon.Disclaimer), Utilities.Parameter(Coupon.CategoryID), GetLocationID)
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateWorkOrderOdometer(WorkOrder As WorkOrderItem)
        Dim SQL As String = "UPDATE SrHeader SET MileageIn = {2}, MileageOut =  {3}  WHERE LocationID = {0} AND srOrderID = {1}"
        _DatabaseConnection.Execute(String.Format(SQL, {GetLocationID, WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut}))
    End Sub

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Result As New List(Of InspectionItem)

        Dim SQL As String = String.Empty
        SQL += "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL += "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        SQL += "                 				FROM dbo.BOT_MPI_Group"
        SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL += "                   				) AS TotalGroups,"
        SQL += "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        SQL += "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        SQL += "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL += "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        SQL += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL += "                   				) AS TotalPoints"
        SQL += "                       FROM            dbo.BOT_MPI_Header t"
        SQL += "                       WHERE        (t.IsDeleted = 0) "
        SQL += "                       ORDER BY t.ReportTitle"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each Row As DataRow In Data.Rows
            Dim oInspectionItem As New InspectionItem

            oInspectionItem.MPIHeaderID = CStr(Row("MPIHeaderID"))
            oInspectionItem.Title = CStr(Row("ReportTitle"))
            oInspectionItem.GroupCount = CInt(Row("TotalGroups"))
            oInspectionItem.PointCount = CInt(Row("TotalPoints"))
            Result.Add(oInspectionItem)
        Next


        Return Result
    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty
        SQL += " DECLARE @ShopPhone NVARCHAR(200)"
        SQL += " SET @ShopPhone = '{0}'"
        SQL += " SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        SQL += "                         ISNULL(dbo.QwPackageType.QwPackageTypeId, '') AS Category, "
        SQL += "                        	ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, "
        SQL += "                        	ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        SQL += "                         ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        SQL += " FROM            dbo.BOT_MPI_Header INNER JOIN"
        SQL += "                         dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL += "                         dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL += "                         dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        SQL += "                         dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        SQL += "                         dbo.QwPackageType ON dbo.BOT_MPI_Point.CategoryID = QwPackageType.QwPackageTypeId"
        SQL += " WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'"
        SQL += " ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "

        Return _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(GetShop.Phone), Utilities.Parameter(MPIHeaderID)))
    End Function

    Public Overrides Sub DeleteInspectionTemplate(MPIHeaderID As String)

        Dim SQL As String = String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Utilities.Parameter(MPIHeaderID))
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Function InsertInspectionTemplate(ReportTitle As String) As Integer

        Dim SQL As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "


        Return CInt(_DatabaseConnection.Scalar(String.Format(SQL, Utilities.Parameter(ReportTitle))))
    End Function

    Public Overrides Function GetInspectionTemplateDetails(MPIHeaderID As String) As List(Of InspectionGroupItem)

        Dim Result As New List(Of InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        SQL += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL += "                  FROM            BOT_MPI_Point INNER JOIN"
        SQL += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL += "                                           BOT_MPI_Header INNER JOIN"
        SQL += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        SQL += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim Group As New InspectionGroupItem
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, Utilities.Parameter(MPIHeaderID)))
        For Each oRow As DataRow In dt.Rows
            If Group.MPIGroupID <> CType(oRow("MPIGroupID").ToString(), Double) Then
                Group = New InspectionGroupItem(CInt(oRow("MPIGroupID")), CStr(oRow("GroupName")), CInt(oRow("GroupSequence")))
                Result.Add(Group)
            End If
            If oRow("Description") <> String.Empty Then
                Group.Points.Add(New InspectionPointItem(CInt(oRow("MPIPointID")), Group.MPIGroupID, CStr(oRow("Description")), CInt(oRow("PointSequence"))))
            End If
        Next

        Return Result


    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)

        Dim SQL As String = String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID)

        _DatabaseConnection.Execute(SQL)

    End Sub
    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)

        Dim SQL As String = String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID)

        _DatabaseConnection.Execute(SQL)

    End Sub


    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String

        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL += " VALUES ('{0}', '{1}', {2})"
        SQL += " SELECT SCOPE_IDENTITY()"
        SQL = String.Format(SQL, Utilities.Parameter(Group.MPIHeaderID), Utilities.Parameter(Group.GroupName), Group.Sequence)

        Return CStr(_DatabaseConnection.Scalar(SQL))

    End Function
    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)

        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL += " VALUES ({0}, {1}, {2} )"
        SQL = String.Format(SQL, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)

        Dim SQL As String = String.Empty
        SQL += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        SQL = String.Format(SQL, Group.MPIGroupID, Utilities.Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(SQL)

    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)

        Dim SQL As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"

        SQL = String.Format(SQL, Utilities.Parameter(OldMPIGroupID), Point.MPIPointID, Point.MPIGroupID, Point.Sequence)

        _DatabaseConnection.Execute(SQL)
    End Sub
    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = '{0}'", Utilities.Parameter(Inspection.MPIHeaderID), Utilities.Parameter(Inspection.Title)))

    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Result As New List(Of InspectionPointItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")

        For Each oRow As DataRow In dt.Rows
            Result.Add(New InspectionPointItem(CInt(oRow("MPIPointID")), CStr(oRow("Description"))))
        Next

        Return Result
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)

        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))

    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)

        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Utilities.Parameter(CannedJob.CannedJobID), MPIPointID))

    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)

        Dim CannedItems As New List(Of InspectionCannedItem)

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))

        For Each oRow As DataRow In dt.Rows

            Dim NewRecord As New InspectionCannedItem

            With NewRecord
                .MPIPointCannedItemID = CInt(oRow("MPIPointCannedItemID"))
                .MPIPointID = CInt(oRow("MPIPointID"))
                .Title = CStr(oRow("Title"))
                .Description = CStr(oRow("Description"))
                .CannedItemtype = CType(CInt(oRow("CannedItemtype")), InspectionCannedItem.ItemType)
                .IsDefaultRed = CBool(oRow("IsDefaultRed"))
                .IsDefaultYellow = CBool(oRow("IsDefaultYellow"))
            End With

            CannedItems.Add(NewRecord)

        Next

        Return CannedItems

    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)

        Dim SQL As String = String.Empty
        SQL += " SELECT        QwPackage.UniqueId As CannedJobID, QwPackage.Title AS [Name], QwPackage.Description, "
        SQL += " 					QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category"
        SQL += " FROM            QwPackageType INNER JOIN"
        SQL += "                          QwPackage ON QwPackageType.CompanyId = QwPackage.CompanyId AND QwPackageType.QwPackageTypeId = QwPackage.PackageTypeId INNER JOIN"
        SQL += "                          BOT_MPI_PointCannedJob ON QwPackage.UniqueId = BOT_MPI_PointCannedJob.CannedJobId"
        SQL += " WHERE BOT_MPI_PointCannedJob.MPIPointID = {0}"

        SQL = String.Format(SQL, MPIPointID)

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem

        Dim Result As New InspectionPointItem

        Dim SQL As String = String.Empty
        SQL += " SELECT BOT_MPI_Point.*, ISNULL(QwPackageType.TypeName, '') AS Category"
        SQL += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        SQL += " 			 QwPackageType ON BOT_MPI_Point.CategoryID = QwPackageType.QwPackageTypeId"
        SQL += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))

        For Each oRow As DataRow In dt.Rows
            With Result
                .MPIPointID = CInt(oRow("MPIPointID"))
                .Description = CStr(oRow("Description"))
                .MonthInterval = CInt(oRow("MonthInterval"))
                .MileInterval = CInt(oRow("MileInterval"))
                .Category = CStr(Utilities.CheckDbNull(oRow("Category"), String.Empty))
                .CategoryID = CStr(Utilities.CheckDbNull(oRow("CategoryID"), String.Empty))
            End With
        Next

        Return Result

    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer

        Dim SQL As String = String.Empty
        SQL += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"

        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        Return CInt(_DatabaseConnection.Scalar(SQL))

    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)

        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Utilities.Parameter(CannedJob.CannedJobID)))

    End Sub

    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean

        Dim Result As Boolean = False

        Dim SQL As String = String.Empty
        ' see if there are groups using this point
        SQL = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        SQL += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        SQL += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"

        Dim GroupCount As Integer = CInt(_DatabaseConnection.Scalar(String.Format(SQL, MPIPointID)))

        If GroupCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Result = True
        End If

        Return Result


    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)

        Dim SQL As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"

        SQL = String.Format(SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryValue(Point.CategoryID))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer

        Dim SQL As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "

        SQL = String.Format(SQL, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryValue(Point.CategoryID))

        Return CInt(_DatabaseConnection.Scalar(SQL))

    End Function

    Private Function CategoryValue(CategoryID As String) As String
        If CategoryID = String.Empty Then
            Return "NULL"
        End If
        Return "'" & Utilities.Parameter(CategoryID) & "'"
    End Function

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
    End Sub

    Public Overrides Function GetWelcomeStationPopularJobs() As List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL += "           SELECT QwPackage.UniqueId AS CannedJobID, ISNULL(Title, '') AS Name, ISNULL(Description, '') AS Description,	"
        SQL += "          				QwPackageType.QwPackageTypeId AS CategoryID, QwPackageType.TypeName AS Category"
        SQL += "           FROM   BOT_Kiosk_Joblist INNER JOIN "
        SQL += "          		 QwPackage ON BOT_Kiosk_Joblist.CannedJobID = QwPackage.UniqueId  INNER JOIN"
        SQL += "          		QwPackageType ON QwPackage.PackageTypeId = QwPackageType.QwPackageTypeId"
        SQL += "          WHERE QwPackage.IsActive = 1"
        SQL += "          ORDER BY Title, Description"

        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(CannedJob As CannedJobItem)

        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Joblist WHERE CannedJobID = '{0}'", Utilities.Parameter(CannedJob.CannedJobID)))

    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(Upsell As UpsellItem)

        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_Kiosk_Upsell_Jobs WHERE ID = '{0}'", Utilities.Parameter(Upsell.ID)))

    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As List(Of UpsellItem)
        Dim result As List(Of UpsellItem) = New List(Of UpsellItem)()
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_Kiosk_Upsell_Jobs ORDER BY Title")

        For Each oRow As DataRow In dt.Rows
            Dim o As UpsellItem = New UpsellItem(CStr(oRow("ID")), CStr(oRow("Title")), CStr(oRow("Description")), CStr(oRow("Key")))
            result.Add(o)
        Next

        Return result
    End Function
End Class
