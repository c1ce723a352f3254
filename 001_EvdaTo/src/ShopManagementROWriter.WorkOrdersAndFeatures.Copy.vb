Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.SqlServer.Management.Smo
Imports EvdaTo.Utilities
Imports Newtonsoft.Json

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement


    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim RetVal As New List(Of WorkOrderItem)


        Dim incRepairOrder As Boolean = False
        Dim incInvoice As Boolean = False


        Dim SQL As String = "
 
             SELECT WO.RO_NO, 
                iif( WO.MILAGE IS NULL OR WO.MILAGE = '' , 0,  WO.MILAGE ) AS OdometerOut, 
                iif( WO.MileageIn IS NULL OR WO.MileageIn = '', 0 , WO.MileageIn ) AS OdometerIn,
                '' AS HatNumber,
                RODATE AS OrderDate,
                Hours AS HoursTotal,
                IIF(WO.CUST_NO IS NULL, '', WO.CUST_NO) AS CustomerID, 
                IIF(WO.VEH_NO IS NULL, '', WO.VEH_NO) AS VehicleID, 
                Customer.BNAME AS Company,
                Customer.FNAME aS FirstName, 
                Customer.LNAME AS LastName, 
                RTRIM(LTRIM(IIF( VEHICLE.Year IS NULL, '', VEHICLE.Year))) AS VehicleYear,
                Vehicle.Make AS VehicleMake, 
                Vehicle.Model AS VehicleModel,
                '{0}' as [OrderType], 
                Total AS OrderTotal,
                Tax AS TaxTotal,
                DISCOUNTS AS DiscountTotal,
                SUPPLIES AS MiscTotal,
                NTX_PARTS + TAX_PARTS AS PartsTotal,
                NTX_LABOR + TAX_LABOR AS LaborTotal,
                NTX_SUBLET + TAX_SUBLET AS SubletTotal,
                CRD_CRG + CASH + CHECK + CREDIT_CRD + CHARGE + ADVANCE AS CollectedTotal,
                COMMENTS AS Notes
                FROM ({0} as WO
                LEFT OUTER JOIN	 Customer ON WO.CUST_NO = Customer.CUST_NO)
                LEFT OUTER JOIN Vehicle ON WO.VEH_NO = Vehicle.VEH_NO 
            WHERE Status  <> 'V'

            "


        Dim sqlFilter As String = String.Empty
        Dim sqlSort As String = String.Empty

        If Parameters.StartDate <> Nothing Then
            sqlFilter &= String.Format(" AND   wo.Closed >= DATEADD('d', 0, '{0} 0:0') ", Parameters.StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO "
            incInvoice = True
        End If

        If Parameters.EndDate <> Nothing Then
            sqlFilter &= String.Format(" AND  wo.Closed < DATEADD('d', 1, '{0} 0:0')", Parameters.EndDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO "
            incInvoice = True
        End If

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            sqlFilter &= String.Format(" AND wo.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO "
            incInvoice = True
            incRepairOrder = True
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            sqlFilter &= String.Format(" AND wo.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO "
            incInvoice = True
            incRepairOrder = True
        End If

        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            sqlFilter &= String.Format(" AND wo.RO_NO = '{0}' ", Parameters.WorkOrder.WorkOrderID.Replace("'", "''"))
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO "
            incInvoice = True
            incRepairOrder = True
        End If

        If Parameters.WorkInProgress Then
            sqlFilter &= " AND 1 = 1 "
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO DESC "
            incRepairOrder = True
        End If

        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            sqlFilter &= String.Format(" AND (wo.RO_NO LIKE '%{0}%' OR wo.BNAME  LIKE '%{0}%' )   ", Parameters.SearchText.toParam)
            If sqlSort = String.Empty Then sqlSort = " ORDER BY RO_NO DESC "
            incInvoice = True
            incRepairOrder = True

        End If

        If sqlFilter <> String.Empty Then
            Dim sqlType As New List(Of String)
            If incRepairOrder Then
                sqlType.Add(String.Format(SQL, "RO") & sqlFilter)
                sqlType.Add(String.Format(SQL, "ERO") & sqlFilter)
            End If
            If incInvoice Then
                'use the history inovice because it has all the info we need.
                sqlType.Add(String.Format(SQL, "HRO") & sqlFilter)

            End If
            SQL = Join(sqlType.ToArray, vbCrLf & "UNION ALL" & vbCrLf)
            SQL &= sqlSort
            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)
            For Each dr As DataRow In dt.Rows
                Dim woi As New WorkOrderItem
                With woi
                    .WorkOrderID = dr("RO_NO")
                    .WorkOrderNumber = dr("RO_NO")
                    Dim Odometer As String = Utilities.RemoveNonNumeric(dr("OdometerIn"))
                    .OdometerIn = If(IsNumeric(Odometer), Odometer, 0)
                    Odometer = Utilities.RemoveNonNumeric(dr("OdometerOut"))
                    .OdometerOut = If(IsNumeric(Odometer), Odometer, 0)
                    .Notes = Utilities.CheckDbNull(dr("Notes"), "")
                    .HatNumber = dr("HatNumber")
                    If Not IsDBNull(dr("OrderDate")) Then .OrderDate = dr("OrderDate")
                    .HoursTotal = Utilities.CheckDbNull(dr("HoursTotal"), 0)


                    .OrderTotal = Utilities.CheckDbNull(dr("OrderTotal"), 0)
                    .TaxTotal = Utilities.CheckDbNull(dr("TaxTotal"), 0)
                    .LaborTotal = Utilities.CheckDbNull(dr("LaborTotal"), 0)
                    .PartsTotal = Utilities.CheckDbNull(dr("PartsTotal"), 0)
                    .SubletTotal = Utilities.CheckDbNull(dr("SubletTotal"), 0)
                    .DiscountTotal = Utilities.CheckDbNull(dr("DiscountTotal"), 0)
                    .CollectedTotal = Utilities.CheckDbNull(dr("CollectedTotal"), 0)
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    Select Case dr("OrderType")
                        Case "ERO" : .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "RO" : .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "HRO" : .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select

                    If .WorkOrderType = WorkOrderItem.OrderType.Invoice Then
                        .IsPosted = True
                    End If

                    If dr("CustomerID") <> "" Then
                        .Customer = New CustomerItem With {
                            .CustomerID = dr("CustomerID"),
                            .Company = Utilities.CheckDbNull(dr("Company"), ""),
                            .FirstName = Utilities.CheckDbNull(dr("FirstName"), ""),
                            .LastName = Utilities.CheckDbNull(dr("LastName"), "")
                        }
                    End If

                    If dr("VehicleID") <> "" Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = dr("VehicleID"),
                            .Year = Utilities.CheckDbNull(dr("VehicleYear"), ""),
                            .Make = Utilities.CheckDbNull(dr("VehicleMake"), ""),
                            .Model = Utilities.CheckDbNull(dr("VehicleModel"), "")
                        }
                    End If

                End With
                RetVal.Add(woi)
            Next
        End If
        Return RetVal

    End Function


    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim SQL As String = "SELECT Vehicle.VEH_NO AS VehicleID, 
                    IIF(Vehicle.Year Is Null,'',IIf(Len(LTrim(RTrim(Vehicle.Year)))<>4,'',VEHICLE.Year)) AS VehicleYear, 
                    IIF(Vehicle.TMake IS NULL, iif(Vehicle.Make IS NULL, '', Vehicle.Make) ,Vehicle.TMake) AS VehicleMake, 
                    IIF(Vehicle.TModel IS NULL, iif(Vehicle.Model IS NULL, '', Vehicle.Model), Vehicle.TModel) AS VehicleModel,
                    IIF(Vehicle.FLEETUNITNO is NULL, '', Vehicle.FLEETUNITNO) As UnitNo,
                    IIF(Vehicle.License is NULL, '', Vehicle.License) As License,
                    IIF(Vehicle.[STATE] is NULL, '', Vehicle.[STATE])  AS LicenseState,
                    '' as ExteriorColor,
                    IIF(Vehicle.TRANS IS NULL,'',Vehicle.TRANS) as Transmission,
                    IIF(Vehicle.ENGINE IS NULL,'',Vehicle.ENGINE) as Engine,
                    '' as BodyStyle,
                    IIF(Vehicle.VIN IS NULL,'', Vehicle.VIN) as VIN, 
                    CSTR(IIF(BOT_Mobile_VehicleImage.ImageUnique IS NULL,'', BOT_Mobile_VehicleImage.ImageUnique)) AS VehicleImage
                    FROM Vehicle
                    LEFT OUTER JOIN BOT_Mobile_VehicleImage ON Vehicle.VEH_NO = BOT_Mobile_VehicleImage.VehicleID
            WHERE 1 = 1
          "


        Dim Filter As String = String.Empty
        Dim Sort As String = " ORDER BY IIF(Vehicle.Year Is Null,'',IIf(Len(LTrim(RTrim(Vehicle.Year)))<>4,'',VEHICLE.Year)), IIF(Vehicle.TMake IS NULL, iif(Vehicle.Make IS NULL, '', Vehicle.Make) ,Vehicle.TMake), IIF(Vehicle.TModel IS NULL, iif(Vehicle.Model IS NULL, '', Vehicle.Model), Vehicle.TModel) "

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            Filter &= String.Format(" AND Vehicle.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
        End If


        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                Filter &= String.Format(" AND Vehicle.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If

            If Parameters.Vehicle.License <> String.Empty Then
                Filter &= String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If

            If Parameters.Vehicle.VIN <> String.Empty Then
                Filter &= String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        SQL &= Filter
        SQL &= Sort

        Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQL)

        Dim Vehicles As New List(Of VehicleItem)

        For Each dr As DataRow In dt.Rows
            Dim vi As New VehicleItem
            With vi
                .VehicleID = dr("VehicleID")
                .Year = dr("VehicleYear")
                .Make = dr("VehicleMake")
                .Model = dr("VehicleModel")
                .License = dr("License")
                .LicenseState = dr("LicenseState")
                .ExteriorColor = dr("ExteriorColor")
                .Transmission = dr("Transmission")
                .Engine = dr("Engine")
                .BodyStyle = dr("BodyStyle")
                .VIN = dr("Vin")
                .UnitNumber = dr("UnitNo")
                .ImageUnique = dr("VehicleImage").ToString().Replace("{", "").Replace("}", "")
            End With
            Vehicles.Add(vi)
        Next

        Return Vehicles

    End Function

    Public Delegate Function CallBack(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    Private Class FeatureSetRoWriter
        Implements IFeatureSet


        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property ReportProPriceListImport As Boolean Implements IFeatureSet.ReportProPriceListImport
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProQueryBuilder As Boolean Implements IFeatureSet.ReportProQueryBuilder
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProRevisions As Boolean Implements IFeatureSet.ReportProRevisions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProVehicleHistoryMove As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ReportProWorkFlowManager As Boolean Implements IFeatureSet.ReportProWorkFlowManager
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return True
            End Get
        End Property
    End Class

End Class
