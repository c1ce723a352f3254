Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement

#Region "Manage Inspections"

    Public Overrides Function GetInspectionTemplates() As List(Of InspectionItem)
        Dim items As New List(Of InspectionItem)
        '---------------------------------------
        Dim SQL As String = String.Empty
        SQL &= "                  	SELECT     DISTINCT   t.MPIHeaderID, t.ReportTitle,"
        SQL &= "                  				(SELECT COUNT(DISTINCT SM.BOT_MPI_Group.MPIGroupID)"
        SQL &= "                  				FROM SM.BOT_MPI_Group"
        SQL &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0"
        SQL &= "                  				) AS TotalGroups,"
        SQL &= "                  				(SELECT COUNT(DISTINCT SM.BOT_MPI_Point.MPIPointID)"
        SQL &= "                  				FROM SM.BOT_MPI_Group INNER JOIN"
        SQL &= "                  						SM.BOT_MPI_GroupPoint ON BOT_MPI_Group.MPIGroupID = BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                                               SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID "
        SQL &= "                  				WHERE BOT_MPI_Group.MPIHeaderID = t.MPIHeaderID AND BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Point.IsDeleted = 0"
        SQL &= "                  				) AS TotalPoints"
        SQL &= "                      FROM            SM.BOT_MPI_Header t"
        SQL &= "                      WHERE        (t.IsDeleted = 0) "
        SQL &= "                      ORDER BY t.ReportTitle"

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        For Each r As DataRow In dt.Rows
            Dim itm As New InspectionItem()
            itm.MPIHeaderID = r("MPIHeaderID")
            itm.Title = r("ReportTitle")
            itm.GroupCount = r("TotalGroups")
            itm.PointCount = r("TotalPoints")

            items.Add(itm)
        Next
        Return items

    End Function

    Public Overrides Function GetInspectionTemplatePublishData(ByVal MPIHeaderID As String) As DataTable
        Dim SQL As String = String.Empty

        SQL &= "          DECLARE @ShopPhone NVARCHAR(20)"
        SQL &= "          SET @ShopPhone = '{0}'"
        SQL &= "          SELECT        @ShopPhone AS ShopPhone, SM.BOT_MPI_Header.ReportTitle, SM.BOT_MPI_Group.GroupName, SM.BOT_MPI_Point.Description, SM.BOT_MPI_Point.MonthInterval, SM.BOT_MPI_Point.MileInterval, "
        SQL &= "                                   ISNULL(SM.Category.Description, '') AS Category, "
        SQL &= "          						 ISNULL(SM.BOT_MPI_PointCannedItem.CannedItemType, -1) AS CannedItemType, "
        SQL &= " 								CASE WHEN SM.BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE ISNULL(SM.BOT_MPI_PointCannedItem.Title, '') END AS Title, "
        SQL &= "          						 CASE WHEN SM.BOT_MPI_PointCannedItem.IsDeleted = 1 THEN '' ELSE ISNULL(SM.BOT_MPI_PointCannedItem.Description, '') END AS  CannedItemDescription, "
        SQL &= "                                   ISNULL(SM.BOT_MPI_PointCannedItem.IsDefaultYellow, 0) As IsDefaultYellow, "
        SQL &= " 								  ISNULL(SM.BOT_MPI_PointCannedItem.IsDefaultRed, '') As IsDefaultRed"
        SQL &= "          FROM            SM.BOT_MPI_Header INNER JOIN"
        SQL &= "                                   SM.BOT_MPI_Group ON SM.BOT_MPI_Header.MPIHeaderID = SM.BOT_MPI_Group.MPIHeaderID INNER JOIN"
        SQL &= "                                   SM.BOT_MPI_GroupPoint ON SM.BOT_MPI_Group.MPIGroupID = SM.BOT_MPI_GroupPoint.MPIGroupID INNER JOIN"
        SQL &= "                                   SM.BOT_MPI_Point ON SM.BOT_MPI_GroupPoint.MPIPointID = SM.BOT_MPI_Point.MPIPointID LEFT OUTER JOIN"
        SQL &= "                                   SM.BOT_MPI_PointCannedItem ON SM.BOT_MPI_Point.MPIPointID = SM.BOT_MPI_PointCannedItem.MPIPointID LEFT OUTER JOIN"
        SQL &= "                                   SM.Category ON SM.BOT_MPI_Point.CategoryID = SM.Category.CategoryId"
        SQL &= "          WHERE        (SM.BOT_MPI_Group.IsDeleted = 0) AND SM.BOT_MPI_Header.MPIHeaderID = {1}"
        SQL &= "          ORDER BY SM.BOT_MPI_Group.SequenceNo, SM.BOT_MPI_GroupPoint.SequenceNo"

        SQL = String.Format(SQL, GetShop().Phone, MPIHeaderID)
        Return _DatabaseConnection.FillDataTable(SQL)

    End Function

    Public Overrides Sub DeleteInspectionTemplate(ByVal MPIHeaderID As String)
        Dim SQL As String = String.Format("UPDATE SM.BOT_MPI_Header SET IsDeleted = 1 WHERE MPIHeaderID = {0}", MPIHeaderID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionTemplate(ByVal ReportTitle As String) As Integer
        Dim SQL As String = " INSERT INTO SM.BOT_MPI_Header (ReportTitle) VALUES ('{0}') SELECT scope_identity() as MPIHeaderID "
        SQL = String.Format(SQL, Utilities.Parameter(ReportTitle))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Function GetInspectionTemplateDetails(ByVal MPIHeaderID As String) As List(Of InspectionGroupItem)
        Dim items As New List(Of InspectionGroupItem)
        '---------------------------------------
        Dim SQL As String = String.Empty
        SQL &= "                  SELECT        SM.BOT_MPI_Group.MPIGroupID, SM.BOT_MPI_Group.GroupName, SM.BOT_MPI_Point.MPIPointID,ISNULL(SM.BOT_MPI_Point.Description, '') AS Description, SM.BOT_MPI_Point.MonthInterval, "
        SQL &= "                                           SM.BOT_MPI_Point.MileInterval,SM.BOT_MPI_Group.SequenceNo AS GroupSequence, BOT_MPI_GroupPoint.SequenceNo AS PointSequence"
        SQL &= "                  FROM            SM.BOT_MPI_Point INNER JOIN"
        SQL &= "                                           SM.BOT_MPI_GroupPoint ON SM.BOT_MPI_Point.MPIPointID = SM.BOT_MPI_GroupPoint.MPIPointID RIGHT OUTER JOIN"
        SQL &= "                                           SM.BOT_MPI_Header INNER JOIN"
        SQL &= "                                           SM.BOT_MPI_Group ON SM.BOT_MPI_Header.MPIHeaderID = SM.BOT_MPI_Group.MPIHeaderID ON SM.BOT_MPI_GroupPoint.MPIGroupID = SM.BOT_MPI_Group.MPIGroupID"
        SQL &= "                  WHERE        (SM.BOT_MPI_Header.MPIHeaderID = {0}) AND (SM.BOT_MPI_Group.IsDeleted = 0) AND (ISNULL(SM.BOT_MPI_Point.IsDeleted, 0) = 0)"
        SQL &= "                  ORDER BY SM.BOT_MPI_Group.SequenceNo, SM.BOT_MPI_Group.MPIGroupID, BOT_MPI_GroupPoint.SequenceNo"

        SQL = String.Format(SQL, MPIHeaderID)

        Dim currentGroup As New InspectionGroupItem()
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
        For Each r As DataRow In dt.Rows
            If currentGroup.MPIGroupID <> r("MPIGroupID").ToString() Then
                currentGroup = New InspectionGroupItem(r("MPIGroupID"), r("GroupName"), r("GroupSequence"))
                items.Add(currentGroup)
            End If
            If r("Description") <> String.Empty Then
                currentGroup.Points.Add(New InspectionPointItem(r("MPIPointID"), currentGroup.MPIGroupID, r("Description"), r("PointSequence")))
            End If
        Next
        Return items
    End Function

    Public Overrides Sub DeleteInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim SQL As String = String.Format(" UPDATE SM.BOT_MPI_Group SET IsDeleted = 1 WHERE MPIGroupID = {0}", Group.MPIGroupID)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Format("DELETE FROM SM.BOT_MPI_GroupPoint WHERE MPIGroupID = {0} AND MPIPointID = {1}", Point.MPIGroupID, Point.MPIPointID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function InsertInspectionTemplateGroup(Group As InspectionGroupItem) As String
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_MPI_Group (MPIHeaderID, GroupName, SequenceNo)"
        SQL &= " VALUES ({0}, '{1}', {2})"
        SQL &= " SELECT SCOPE_IDENTITY()"

        SQL = String.Format(SQL, Group.MPIHeaderID, Utilities.Parameter(Group.GroupName), Group.Sequence)
        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub InsertInspectionTemplateGroupPoint(Point As InspectionPointItem)
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_MPI_GroupPoint (MPIGroupID, MPIPointID, SequenceNo)"
        SQL &= " VALUES ({0}, {1}, {2} )"
        SQL = String.Format(SQL, Point.MPIGroupID, Point.MPIPointID, Point.Sequence)
        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroup(Group As InspectionGroupItem)
        Dim sql As String = String.Empty
        sql &= " UPDATE SM.BOT_MPI_Group SET GroupName = '{1}', SequenceNo = '{2}' WHERE MPIGroupID = {0}"
        sql = String.Format(sql, Group.MPIGroupID, Utilities.Parameter(Group.GroupName), Group.Sequence)

        Shopmanagement._DatabaseConnection.Execute(sql)
    End Sub

    Public Overrides Sub UpdateInspectionTemplateGroupPoint(Point As InspectionPointItem, OldMPIGroupID As String)
        Dim sql As String = " UPDATE SM.BOT_MPI_GroupPoint SET MPIGroupID = {2}, SequenceNo = {3} WHERE MPIGroupID = {0} AND MPIPointID = {1}"
        sql = String.Format(sql, OldMPIGroupID, Point.MPIPointID, Point.MPIGroupID, Point.Sequence)
        ShopManagement._DatabaseConnection.Execute(sql)
    End Sub

    Public Overrides Sub UpdateInspectionTemplate(ByVal Inspection As InspectionItem)
        Dim SQL As String = String.Format("UPDATE SM.BOT_MPI_Header SET ReportTitle = '{1}' WHERE MPIHeaderID  = {0}", Inspection.MPIHeaderID, Utilities.Parameter(Inspection.Title))

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetInspectionPoints() As List(Of InspectionPointItem)
        Dim items As New List(Of InspectionPointItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_MPI_Point WHERE IsDeleted = 0 ORDER BY [Description]")
        For Each r As DataRow In dt.Rows
            items.Add(New InspectionPointItem(r("MPIPointID"), r("Description")))
        Next
        Return items
    End Function

    Public Overrides Sub DeleteInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem)
        Dim SQL As String = String.Format("UPDATE SM.BOT_MPI_PointCannedItem SET IsDeleted = 1 WHERE MPIPointCannedItemID  = {0}   ", CannedItem.MPIPointCannedItemID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Sub DeleteInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        Dim SQL As String = String.Format("DELETE FROM SM.BOT_MPI_PointCannedJob WHERE CannedJobID = {0} AND MPIPointID = {1}", CannedJob.CannedJobID, MPIPointID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function GetInspectionPointCannedItems(ByVal MPIPointID As Integer) As List(Of InspectionCannedItem)
        Dim items As New List(Of InspectionCannedItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format("SELECT * FROM SM.BOT_MPI_PointCannedItem WHERE MPIPointID = {0} AND IsDeleted <> 1 ", MPIPointID))
        For Each r As DataRow In dt.Rows
            Dim itm As New InspectionCannedItem()
            With itm
                .MPIPointCannedItemID = r("MPIPointCannedItemID")
                .MPIPointID = r("MPIPointID")
                .Title = r("Title")
                .Description = r("Description")
                .CannedItemtype = r("CannedItemtype")
                .IsDefaultRed = r("IsDefaultRed")
                .IsDefaultYellow = r("IsDefaultYellow")
            End With
            items.Add(itm)
        Next

        Return items
    End Function

    Public Overrides Function GetInspectionPointCannedJobs(ByVal MPIPointID As Integer) As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
        SQL &= "          FROM            SM.CannedJob LEFT OUTER JOIN"
        SQL &= "                                   SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId INNER JOIN"
        SQL &= " 								  SM.BOT_MPI_PointCannedJob ON SM.CannedJob.CannedJobId = BOT_MPI_PointCannedJob.CannedJobId "
        SQL &= "          WHERE ISNULL(SM.CannedJob.Description, '') <> ''   AND BOT_MPI_PointCannedJob.MPIPointID = {0}"
        SQL &= "          ORDER BY CannedJob.Name, CannedJob.Description "
        SQL = String.Format(SQL, MPIPointID)
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))

    End Function

    Public Overrides Function GetInspectionPointDetails(ByVal MPIPointID As Integer) As InspectionPointItem
        Dim item As New InspectionPointItem()
        Dim SQL As String = String.Empty
        SQL &= " SELECT BOT_MPI_Point.*, ISNULL(Category.Description, '') AS Category"
        SQL &= " FROM SM.BOT_MPI_Point LEFT OUTER JOIN"
        SQL &= " 			SM.Category ON BOT_MPI_Point.CategoryID = Category.CategoryId"
        SQL &= " WHERE MPIPointID = {0} AND IsDeleted <> 1 "
        Dim dt As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, MPIPointID))
        For Each r As DataRow In dt.Rows
            With item
                .MPIPointID = r("MPIPointID")
                .Description = r("Description")
                .MonthInterval = r("MonthInterval")
                .MileInterval = r("MileInterval")
                .Category = Utilities.CheckDbNull(r("Category"), String.Empty)
                .CategoryID = Utilities.CheckDbNull(r("CategoryID"), String.Empty)
            End With
        Next
        Return item

    End Function

    Public Overrides Function InsertInspectionPointCannedItem(ByVal CannedItem As InspectionCannedItem) As Integer
        Dim SQL As String = String.Empty
        SQL &= " INSERT INTO SM.BOT_MPI_PointCannedItem (MPIPointID, CannedItemType, Title, Description, IsDefaultRed, IsDefaultYellow, IsDeleted, DateTimeStamp)"
        SQL &= " VALUES ({0}, {1}, '{2}', '{3}', {4}, {5}, 0, getdate())   SELECT SCOPE_IDENTITY()"
        SQL = String.Format(SQL, CannedItem.MPIPointID, CInt(CannedItem.CannedItemtype), Utilities.Parameter(CannedItem.Title), Utilities.Parameter(CannedItem.Description), CInt(CannedItem.IsDefaultRed), CInt(CannedItem.IsDefaultYellow))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub InsertInspectionPointCannedJob(ByVal MPIPointID As Integer, ByVal CannedJob As CannedJobItem)
        Dim SQL As String = String.Format("INSERT INTO SM.BOT_MPI_PointCannedJob(MPIPointID, CannedJobID) VALUES ({0}, {1})", MPIPointID, CannedJob.CannedJobID)

        _DatabaseConnection.Execute(SQL)
    End Sub

    Public Overrides Function DeleteInspectionPoint(ByVal MPIPointID As Integer) As Boolean
        Dim r As Boolean = False
        Dim SQL As String = String.Empty
        SQL = " SELECT        COUNT(SM.BOT_MPI_GroupPoint.MPIGroupPointID) AS UseCount"
        SQL &= " FROM            SM.BOT_MPI_GroupPoint INNER JOIN"
        SQL &= "                          SM.BOT_MPI_Group ON SM.BOT_MPI_GroupPoint.MPIGroupID = SM.BOT_MPI_Group.MPIGroupID INNER JOIN"
        SQL &= "                          SM.BOT_MPI_Header ON SM.BOT_MPI_Group.MPIHeaderID = SM.BOT_MPI_Header.MPIHeaderID"
        SQL &= " WHERE        BOT_MPI_Group.IsDeleted = 0 AND BOT_MPI_Header.IsDeleted = 0 AND SM.BOT_MPI_GroupPoint.MPIPointID = {0}"
        Dim UseCount As Integer = _DatabaseConnection.Scalar(String.Format(SQL, MPIPointID))
        If UseCount = 0 Then
            _DatabaseConnection.Execute(String.Format("UPDATE SM.BOT_MPI_Point SET IsDeleted = 1 WHERE MPIPointID = {0} ", MPIPointID))
            r = True
        End If
        Return r
    End Function

    Public Overrides Sub UpdateInspectionPoint(ByVal Point As InspectionPointItem)
        Dim sql As String = "UPDATE SM.BOT_MPI_POINT SET [Description] = '{1}', [MileInterval] = {2}, [MonthInterval] = {3}, CategoryID = {4}   WHERE MPIPointID = {0}"
        sql = String.Format(sql, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
        ShopManagement._DatabaseConnection.Execute(sql)
    End Sub

    Public Overrides Function InsertInspectionPoint(ByVal Point As InspectionPointItem) As Integer
        Dim sql As String = "INSERT INTO SM.BOT_MPI_POINT  ([Description], [MileInterval], [MonthInterval], CategoryID ) VALUES ('{1}',{2}, {3},{4} ) SELECT SCOPE_IDENTITY() "
        sql = String.Format(sql, Point.MPIPointID, Utilities.Parameter(Point.Description), Point.MileInterval, Point.MonthInterval, Utilities.ReplaceIf(Point.CategoryID, String.Empty, "NULL"))
        Return Shopmanagement._DatabaseConnection.Scalar(sql)
    End Function

#End Region

#Region "Manage Customers"

    Public Overrides Sub UpdateCustomer(ByVal Customer As CustomerItem)
        If Customer Is Nothing Then Exit Sub
        If Not IsNumeric(Customer.CustomerID) Then Exit Sub

        Dim SQL As String = String.Empty
        SQL &= "         DECLARE @CustID int"
        SQL &= "         DECLARE @AddressID int"
        SQL &= "         SET @CustID = {0} "
        SQL &= "         UPDATE SM.Customers "
        SQL &= " 			SET FirstName = '{1}', LastName = '{2}', EmailAddress = '{3}'"
        SQL &= " 		WHERE CustID = @CustID "
        SQL &= "         SET @AddressID = ("
        SQL &= "         			SELECT TOP 1 CustomerAddresses.AddressID FROM SM.CustomerAddresses INNER JOIN"
        SQL &= " 				    SM.Addresses ON CustomerAddresses.AddressId = Addresses.AddressId"
        SQL &= " 					WHERE CustID = @CustID AND AddressTypeID = 1"
        SQL &= "         )"
        SQL &= "         if ISNULL(@AddressID, 0) = 0"
        SQL &= "             begin"
        SQL &= "                 EXEC SM.[AddressInsert] @CustID, '{4}', '{5}', '{6}', '{7}', '{8}', 'Primary'"
        SQL &= "             end"
        SQL &= "         else"
        SQL &= "             begin"
        SQL &= "                 UPDATE SM.Addresses"
        SQL &= "                    SET Company = '{4}', Address = '{5}', City = '{6}', State = '{7}', ZipCode = '{8}'"
        SQL &= "                 Where AddressID = @AddressID"
        SQL &= "             end"

        SQL = String.Format(SQL, Customer.CustomerID, Utilities.Parameter(Customer.FirstName), Utilities.Parameter(Customer.LastName), Utilities.Parameter(Customer.Email),
                            Utilities.Parameter(Customer.Company), Utilities.Parameter(Customer.Address), Utilities.Parameter(Customer.City), Utilities.Parameter(Customer.State), Utilities.Parameter(Customer.Zip))
        _DatabaseConnection.Execute(SQL)

    End Sub
#End Region

#Region "Welcome Station"

    Public Overrides Function GetWelcomeStationPopularJobs() As System.Collections.Generic.List(Of CannedJobItem)
        Dim SQL As String = String.Empty
        SQL &= "          SELECT        SM.CannedJob.CannedJobId, SM.CannedJob.Name, SM.CannedJob.Description, SM.Category.CategoryId, SM.Category.Description AS Category"
        SQL &= "          FROM            SM.BOT_Kiosk_Joblist INNER JOIN "
        SQL &= "                      SM.CannedJob  ON BOT_Kiosk_Joblist.CannedJobId = CannedJob.CannedJobId LEFT OUTER JOIN"
        SQL &= "                                   SM.Category ON SM.CannedJob.CategoryId = SM.Category.CategoryId"
        SQL &= "          WHERE ISNULL(SM.CannedJob.Description, '') <> ''"
        SQL &= "          ORDER BY CannedJob.Name, CannedJob.Description "
        Return ParseCannedJobsDataTable(_DatabaseConnection.FillDataTable(SQL))
    End Function

    Public Overrides Sub DeleteWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_Kiosk_Joblist WHERE CannedJobID = {0}", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub DeleteWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        _DatabaseConnection.Execute(String.Format("DELETE FROM SM.BOT_Kiosk_Upsell_Jobs WHERE ID = {0}", Upsell.ID))
    End Sub

    Public Overrides Function GetWelcomeStationUpsells() As System.Collections.Generic.List(Of UpsellItem)
        Dim items As New List(Of UpsellItem)
        Dim dt As DataTable = _DatabaseConnection.FillDataTable("SELECT * FROM SM.BOT_Kiosk_Upsell_Jobs ORDER BY Title")
        For Each r As DataRow In dt.Rows
            Dim itm As New UpsellItem(r("ID"), r("Title"), r("Description"), r("Key"))
            items.Add(itm)
        Next

        Return items
    End Function

    Public Overrides Sub InsertWelcomeStationPopularJob(ByVal CannedJob As CannedJobItem)
        _DatabaseConnection.Execute(String.Format("INSERT INTO SM.BOT_Kiosk_Joblist (CannedJobID) VALUES ({0})", CannedJob.CannedJobID))
    End Sub

    Public Overrides Sub InsertWelcomeStationUpsell(ByVal Upsell As UpsellItem)
        Dim SQL As String = String.Empty
        SQL &= "INSERT INTO SM.BOT_Kiosk_Upsell_Jobs ([Title], [Description], [key])"
        SQL &= " VALUES ('{0}', '{1}', '{2}')"
        SQL = String.Format(SQL, Utilities.Parameter(Upsell.Title), Utilities.Parameter(Upsell.Description), Utilities.Parameter(Upsell.Key))
        _DatabaseConnection.Execute(SQL)
    End Sub

#End Region

End Class
