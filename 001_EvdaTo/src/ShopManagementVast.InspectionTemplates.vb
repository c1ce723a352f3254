Imports AngleSharp.Parser.Html
Imports MessagingToolkit.Barcode
Imports MessagingToolkit.Barcode.Helper


Partial Public Class ShopManagementVast
    Inherits ShopManagement

#Region "Work Orders"

    Public Overrides Function GetWorkOrders(ByVal StartDate As Date, ByVal EndDate As Date) As List(Of WorkOrderItem)

        Dim Query As String = String.Empty
        Query += "                            SELECT        HISTHDR.ESTIMATE_NUMBER AS OrderID, HISTHDR.INVOICE_NUMBER AS OrderNumber, ISNULL([CUSTOMER_NUMBER], 0) AS CustomerID, "
        Query += "                            				ISNULL(CAR_NUMBER, 0) AS VehicleID, INVOICE_DATE AS OrderDate, "
        Query += "                            					CASE WHEN HISTHDR.INVOICE_NUMBER = 0 THEN 'Repair Order' ELSE 'Invoice' END AS OrderType,"
        Query += "                            					ISNULL(CAR_YEAR, '') AS VehicleYear, ISNULL(MAKE, '') AS VehicleMake, ISNULL(MODEL, '') AS VehicleModel,"
        Query += "                            					ISNULL(FIRST_NAME, '') AS FirstName, ISNULL(LAST_NAME, '') AS LastName, '' AS Company,"
        Query += "                            				ISNULL(MILEAGE_IN, 0)  AS OdometerIn, ISNULL(MILEAGE_OUT, 0) As OdometerOut"
        Query += "                            FROM            HISTHDR  "
        Query += "                            WHERE Company = '{0}' AND HISTHDR.INVOICE_NUMBER > 0   AND ("
        Query += "                                    HISTHDR.DatePosted >= '{1} 0:0' AND HISTHDR.DatePosted < DATEADD(day, 1, '{2}') "
        Query += " 						   )"
        Query = String.Format(Query, Utilities.Parameter(GetLocationID), StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))
        Dim Results As DataTable = _DatabaseConnection.FillDataTable(Query)
        Return ParseWorkOrdersDataTable(Results)
    End Function

    Private Function ParseWorkOrdersDataTable(ByVal Results As DataTable) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)
        For Each row As DataRow In Results.Rows
            Dim WorkOrder As New WorkOrderItem
            WorkOrder.WorkOrderID = row("OrderID")
            WorkOrder.WorkOrderNumber = row("OrderNumber")
            WorkOrder.OdometerIn = row("OdometerIn")
            WorkOrder.OdometerOut = row("OdometerOut")
            WorkOrder.OrderDate = row("OrderDate")
            Select Case row("OrderType")
                Case "Estimate"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Estimate
                Case "Repair Order"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                Case "Invoice"
                    WorkOrder.WorkOrderType = WorkOrderItem.OrderType.Invoice
            End Select
            If Not String.IsNullOrEmpty(row("CustomerID")) AndAlso row("CustomerID") <> "0" Then
                Dim Customer As New CustomerItem
                Customer.CustomerID = row("CustomerID")
                Customer.Company = row("Company")
                Customer.FirstName = row("FirstName")
                Customer.LastName = row("LastName")
                WorkOrder.Customer = Customer
            End If
            If Not String.IsNullOrEmpty(row("VehicleID")) AndAlso row("VehicleID") <> "0" Then
                Dim Vehicle As New VehicleItem
                Vehicle.VehicleID = row("VehicleID")
                Vehicle.Year = row("VehicleYear")
                Vehicle.Make = row("VehicleMake")
                Vehicle.Model = row("VehicleModel")
                WorkOrder.Vehicle = Vehicle
            End If
            WorkOrders.Add(WorkOrder)
        Next
        Return WorkOrders
    End Function

    Public Overrides Sub UpdateWorkOrderOdometer(ByVal WorkOrder As WorkOrderItem)
        Dim Query As String = String.Empty
        Query += " DECLARE @EstimateNumber int"
        Query += " SET @EstimateNumber = {0}"
        Query += "  IF EXISTS (SELECT TOP 1 ESTIMATE_NUMBER FROM HISTHDR WHERE ESTIMATE_NUMBER = @EstimateNumber)"
        Query += " 	BEGIN"
        Query += " 	  UPDATE HISTHDR SET MILEAGE_IN = {1}, MILEAGE_OUT = {2} WHERE ESTIMATE_NUMBER = @EstimateNumber"
        Query += " 	END"
        Query += "  ELSE IF EXISTS (SELECT TOP 1 ESTIMATE_NUMBER FROM ESTMTEHDR WHERE ESTIMATE_NUMBER = @EstimateNumber)"
        Query += " 	BEGIN"
        Query += " 		UPDATE ESTMTEHDR SET MILEAGE_IN = {1}, MILEAGE_OUT = {2} WHERE ESTIMATE_NUMBER = @EstimateNumber"
        Query += " 	END"
        Query = String.Format(Query, WorkOrder.WorkOrderID, WorkOrder.OdometerIn, WorkOrder.OdometerOut)
        _DatabaseConnection.Execute(Query)
    End Sub

#End Region

#Region "Inspection Templates"

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim Inspections As New List(Of InspectionItem)
        Dim Query As String = String.Empty
        Query += "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        Query += "                  				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Group.MPIGroupID)"
        Query += "                 				FROM dbo.BOT_MPI_Group"
        Query += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        Query += "                   				) AS TotalGroups,"
        Query += "                   				(SELECT COUNT(DISTINCT dbo.BOT_MPI_Point.MPIPointID)"
        Query += "                   				FROM dbo.BOT_MPI_Group INNER JOIN"
        Query += "                   						dbo.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        Query += "                                                dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID "
        Query += "                   				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        Query += "                   				) AS TotalPoints"
        Query += "                       FROM            dbo.BOT_MPI_Header t"
        Query += "                       WHERE        (t.IsDeleted = 0) "
        Query += "                       ORDER BY t.ReportTitle"

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Query)
        For Each row As DataRow In Data.Rows
            Dim Inspection As New InspectionItem
            Inspection.MPIHeaderID = row("MPIHeaderID")
            Inspection.Title = row("ReportTitle")
            Inspection.GroupCount = row("TotalGroups")
            Inspection.PointCount = row("TotalPoints")
            Inspections.Add(Inspection)
        Next
        Return Inspections
    End Function

    Public Overrides Function GetInspectionTemplatePublishData(MPIHeaderID As String) As DataTable
        Dim Query As String = String.Empty
        Query += "  DECLARE @ShopPhone NVARCHAR(200)"
        Query += "               SET @ShopPhone = '{0}'"
        Query += "               SELECT        @ShopPhone AS ShopPhone, dbo.BOT_MPI_Header.ReportTitle, dbo.BOT_MPI_Group.GroupName, dbo.BOT_MPI_Point.Description, dbo.BOT_MPI_Point.MonthInterval, dbo.BOT_MPI_Point.MileInterval, "
        Query += "                                        ISNULL(dbo.Class.DESCRIPTION, '') AS Category, "
        Query += "               						 ISNULL(dbo.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, ISNULL(dbo.BOT_MPI_PointCannedItem.Title, '') AS Title, "
        Query += "               						 ISNULL(dbo.BOT_MPI_PointCannedItem.Description, '') AS CannedItemDescription, "
        Query += "                                        ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, ISNULL(dbo.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        Query += "               FROM            dbo.BOT_MPI_Header INNER JOIN"
        Query += "                                        dbo.BOT_MPI_Group ON dbo.BOT_MPI_Header.MPIHeaderID = dbo.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        Query += "                                        dbo.BOT_MPI_GroupPoint ON dbo.BOT_MPI_Group.MPIGroupID = dbo.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        Query += "                                        dbo.BOT_MPI_Point ON dbo.BOT_MPI_GroupPoint.MPIPointID = dbo.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        Query += "                                        dbo.BOT_MPI_PointCannedItem ON dbo.BOT_MPI_Point.MPIPointID = dbo.BOT_MPI_PointCannedItem.MPIPointID AND ISNULL(dbo.BOT_MPI_PointCannedItem.IsDeleted, 0) = 0 LEFT OUTER JOIN"
        Query += "                                        dbo.Class ON dbo.BOT_MPI_Point.CategoryID = Class.Class"
        Query += "               WHERE        (dbo.BOT_MPI_Group.IsDeleted = 0) AND dbo.BOT_MPI_Header.MPIHeaderID = '{1}'"
        Query += "               ORDER BY dbo.BOT_MPI_Group.SequenceNo, dbo.BOT_MPI_GroupPoint.SequenceNo "
        Query = String.Format(Query, Utilities.Parameter(GetShop.Phone), Utilities.Parameter(MPIHeaderID))
        Return _DatabaseConnection.FillDataTable(Query)
    End Function

    Public Overrides Sub DeleteInspectionTemplate(ByVal MPIHeaderID As String)
        Dim Query As String = String.Empty
        Query = String.Format("UPDATE BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = '{0}'", Utilities.Parameter(MPIHeaderID))
        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Function InsertInspectionTemplate(ByVal ReportTitle As String) As Integer
        Dim Query As String = " INSERT INTO BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        Query = String.Format(Query, Utilities.Parameter(ReportTitle))
        Return _DatabaseConnection.Scalar(Query)
    End Function

#Region "Template Details"

    Public Overrides Function GetInspectionTemplateDetails(ByVal MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim Groups As New List(Of InspectionGroupItem)

        Dim Query As String = String.Empty
        Query += "                  SELECT        BOT_MPI_Group.MPIGroupID, BOT_MPI_Group.GroupName, BOT_MPI_Point.MPIPointID,ISNULL(BOT_MPI_Point.Description, '') AS Description, BOT_MPI_Point.MonthInterval, "
        Query += "                                           BOT_MPI_Point.MileInterval,BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        Query += "                  FROM            BOT_MPI_Point INNER JOIN"
        Query += "                                           BOT_MPI_GroupPoint ON BOT_MPI_Point.MPIPointID = BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        Query += "                                           BOT_MPI_Header INNER JOIN"
        Query += "                                           BOT_MPI_Group ON BOT_MPI_Header.MPIHeaderID = BOT_MPI_Group.MPIHeaderID ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID"
        Query += "                  WHERE        (BOT_MPI_Header.MPIHeaderID = '{0}') AND (BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(BOT_MPI_Point.IsDeleted, 0) = 0)"
        Query += "                  ORDER BY BOT_MPI_Group.SequenceNo, BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        Dim CurrentGroup As InspectionGroupItem = New InspectionGroupItem
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, Utilities.Parameter(MPIHeaderID)))
        For Each dr As DataRow In Data.Rows
            If Not CurrentGroup.MPIGroupID = CDbl(dr("MPIGroupID").ToString) Then
                CurrentGroup = New InspectionGroupItem(dr("MPIGroupID"), dr("GroupName"), dr("GroupSequence"))
                Groups.Add(CurrentGroup)
            End If
            If dr("Description") <> String.Empty Then
                CurrentGroup.Points.Add(New InspectionPointItem(dr("MPIPointID"), CurrentGroup.MPIGroupID, dr("Description"), dr("PointSequence")))
            End If
        Next
        Return Groups

    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        _DatabaseConnection.Execute(String.Format(" UPDATE BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID))
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID))
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(ByVal Group As InspectionGroupItem) As String
        Dim Query As String = String.Empty
        Query += " INSERT INTO BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        Query += " VALUES ({0}, '{1}', {2})"
        Query += " SELECT SCOPE_IDENTITY()"
        Query = String.Format(Query, Group.MPIHeaderID, Utilities.Parameter(Group.GroupName), Group.Sequence)

        Return _DatabaseConnection.Scalar(Query)
    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem)
        Dim Query As String = String.Empty
        Query += " INSERT INTO BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        Query += " VALUES ({0}, {1}, {2} )"
        Query = String.Format(Query, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(ByVal Group As InspectionGroupItem)
        Dim Query As String = String.Empty
        Query += " UPDATE BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        Query = String.Format(Query, Group.MPIGroupID, Utilities.Parameter(Group.GroupName), Group.Sequence)
        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(ByVal Point As InspectionPointItem, ByVal OldMPIGroupID As String)
        Dim Query As String = " UPDATE BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = '{0}' AND MPIPointID = {1}"
        Query = String.Format(Query, Utilities.Parameter(OldMPIGroupID), Point.MPIPointID, Point.MPIGroupID, Point.Sequence)
        _DatabaseConnection.Execute(Query)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(Inspection As InspectionItem)
        Dim Query As String = String.Empty
        Query = String.Format("UPDATE BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", Inspection.MPIHeaderID, Utilities.Parameter(Inspection.Title))
        _DatabaseConnection.Execute(Query)
    End Sub

#End Region 'End Template Details

#Region "Inspection Points"

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim Points As New List(Of InspectionPointItem)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each dr As DataRow In Data.Rows
            Points.Add(New InspectionPointItem(dr("MPIPointID"), dr("Description")))
        Next
        Return Points
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(CannedItem As InspectionCannedItem)
        _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID))
    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM BOT_MPI_PointCannedJob WHERE CannedJobID = '{0}' AND MPIPointID = {1}", Utilities.Parameter(CannedJob.CannedJobID), MPIPointID))
    End Sub

    Public Overrides Function GetInspectionPointCannedItems(MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim CannedItems As New List(Of InspectionCannedItem)
        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each dr As DataRow In Data.Rows
            Dim CannedItem As New InspectionCannedItem
            With CannedItem
                .MPIPointCannedItemID = dr("MPIPointCannedItemID")
                .MPIPointID = dr("MPIPointID")
                .Title = dr("Title")
                .Description = dr("Description")
                .CannedItemtype = dr("CannedItemtype")
                .IsDefaultRed = dr("IsDefaultRed")
                .IsDefaultYellow = dr("IsDefaultYellow")
            End With
            CannedItems.Add(CannedItem)
        Next
        Return CannedItems
    End Function

    Public Overrides Function GetInspectionPointCannedJobs(MPIPointID As Integer) As List(Of CannedJobItem)
        Dim Query As String = String.Empty
        Query += "          	SELECT PACK_NAME AS CannedJobID, PACK_DESC AS [Name], PACK_NOTES AS [Description],"
        Query += "          			CLASS.CLASS AS CategoryID, CLASS.DESCRIPTION AS Category"
        Query += "          	FROM	BOT_MPI_PointCannedJob INNER JOIN"
        Query += " 					CATPACKHD ON BOT_MPI_PointCannedJob.CannedJobID = CATPACKHD.PACK_NAME LEFT OUTER JOIN"
        Query += "          			CLASS ON CATPACKHD.PACK_CLASS = CLASS.DESC2CHAR"
        Query += "          	WHERE CATPACKHD.DELETED = 0  AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        Query += " 			ORDER BY PACK_DESC, PACK_NOTES"
        Query = String.Format(Query, MPIPointID)

        Dim Data As DataTable = _DatabaseConnection.FillDataTable(Query)
        Return ParseCannedJobsDataTable(Data)
    End Function

    Public Overrides Function GetInspectionPointDetails(MPIPointID As Integer) As InspectionPointItem
        Dim Point As New InspectionPointItem
        Dim Query As String = String.Empty
        Query += " SELECT BOT_MPI_Point.*, ISNULL(Class.DESCRIPTION, '') AS Category"
        Query += " FROM  BOT_MPI_Point LEFT OUTER JOIN"
        Query += " 			 Class ON BOT_MPI_Point.CategoryID = Class.Class"
        Query += " WHERE MPIPointID = {0} AND IsDeleted <> 1 "


        Dim Data As DataTable = _DatabaseConnection.FillDataTable(String.Format(Query, MPIPointID))
        For Each dr As DataRow In Data.Rows
            With Point
                .MPIPointID = dr("MPIPointID")
                .Description = dr("Description")
                .MonthInterval = dr("MonthInterval")
                .MileInterval = dr("MileInterval")
                .Category = Utilities.CheckDbNull(dr("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(dr("CategoryID"), String.Empty)
            End With
        Next

        Return Point
    End Function

    Public Overrides Function InsertInspectionPointCannedItem(CannedItem As InspectionCannedItem) As Integer
        Dim Query As String = String.Empty
        Query += " INSERT INTO BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        Query += " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        Query = String.Format(Query, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))
        Return _DatabaseConnection.Scalar(Query)
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(MPIPointID As Integer, CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, '{1}')", MPIPointID, Utilities.Parameter(CannedJob.CannedJobID)))
    End Sub

    Public Overrides Function DeleteInspectionPoint(MPIPointID As Integer) As Boolean
        Dim Deleted As Boolean = False
        Dim Query As String = String.Empty
        Query = " SELECT        COUNT(BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        Query += " FROM            BOT_MPI_GroupPoint INNER JOIN"
        Query += "                          BOT_MPI_Group ON BOT_MPI_GroupPoint.MPIGroupID = BOT_MPI_Group.MPIGroupID INNER JOIN"
        Query += "                          BOT_MPI_Header ON BOT_MPI_Group.MPIHeaderID = BOT_MPI_Header.MPIHeaderID"
        Query += " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(Query, MPIPointID))
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            Deleted = True
        End If
        Return Deleted
    End Function

    Public Overrides Sub UpdateInspectionPoint(Point As InspectionPointItem)
        Dim Query As String = "UPDATE BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        Query = String.Format(Query, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryValue(Point.CategoryID))
        _DatabaseConnection.Execute(Query)
    End Sub

    Private Function CategoryValue(ByVal CategoryID As String) As String
        If String.IsNullOrEmpty(CategoryID) Then Return "NULL"
        Return "'" & Utilities.Parameter(CategoryID) & "'"
    End Function

    Public Overrides Function InsertInspectionPoint(Point As InspectionPointItem) As Integer
        Dim Query As String = "INSERT INTO BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        Query = String.Format(Query, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, CategoryValue(Point.CategoryID))
        Return _DatabaseConnection.Scalar(Query)
    End Function
#End Region

#End Region

    Public Overrides Sub UpdateCustomer(Customer As CustomerItem)
        If Customer IsNot Nothing Then
            Dim Query As String = String.Empty
            Query += " UPDATE Customer "
            Query += " SET FIRST_NAME = '{1}', LAST_NAME = '{2}', EMAILADDRESS = '{3}', SORT = LEFT('{2}', 6), [ADDRESS] = '{4}', "
            Query += " 		City = '{5}', State = '{6}', ZipCode = '{7}'   "
            Query += " WHERE CUSTOMER_NUMBER = '{0}' "
            Query = String.Format(Query, Utilities.Parameter(Customer.CustomerID), Utilities.Parameter(Customer.FirstName), Utilities.Parameter(Customer.LastName), Utilities.Parameter(Customer.Email),
                                  Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))
            _DatabaseConnection.Execute(Query)
        End If
    End Sub

End Class
