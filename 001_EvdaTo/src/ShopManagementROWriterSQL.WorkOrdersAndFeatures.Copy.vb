Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement

    Public Delegate Function CallBack(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
    Private Class FeatureSetROWriterSQL

        Implements IFeatureSet


        Public Sub New()

        End Sub
        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return True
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
                Return True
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
                Return False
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
                Return False
            End Get
        End Property
    End Class

    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim workOrders As New List(Of WorkOrderItem)


        Dim CustomerSearch As Boolean = False
        Dim RecentSearch As Boolean = False


        Dim sql = "
 
             SELECT WO.RO_NO, 
                iif( WO.MILAGE IS NULL OR WO.MILAGE = '' , '0',  WO.MILAGE ) AS OdometerOut, 
                iif( WO.MileageIn IS NULL OR WO.MileageIn = '', '0' , WO.MileageIn ) AS OdometerIn,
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
                REC_Status AS IsPosted,
                Total AS OrderTotal,
                Tax AS TaxTotal,
                DISCOUNTS AS DiscountTotal,
                SUPPLIES AS MiscTotal,
                NTX_PARTS + TAX_PARTS AS PartsTotal,
                NTX_LABOR + TAX_LABOR AS LaborTotal,
                NTX_SUBLET + TAX_SUBLET AS SubletTotal,
                CRD_CRG + CASH + [CHECK] + CREDIT_CRD + CHARGE + ADVANCE AS CollectedTotal,
                COMMENTS AS Notes
                FROM ({0} as WO
                LEFT OUTER JOIN	 Customer ON WO.CUST_NO = Customer.CUST_NO)
                LEFT OUTER JOIN Vehicle ON WO.VEH_NO = Vehicle.VEH_NO 
            WHERE Status  <> 'V'

            "

        'Build Where Clause

        Dim WhereSQL As String = String.Empty

        Dim sqlOrder As String = String.Empty

        If Parameters.StartDate <> Nothing Then
            WhereSQL = WhereSQL & String.Format(" AND   wo.Closed >=  '{0} 0:0'  ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO "
            End If
            RecentSearch = True
        End If

        If Parameters.EndDate <> Nothing Then
            WhereSQL = WhereSQL & String.Format(" AND  wo.Closed < '{0} 0:0'  ", Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd"))
            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO "
            End If
            RecentSearch = True
        End If

        If (Parameters.Customer IsNot Nothing) AndAlso (Parameters.Customer.CustomerID <> String.Empty) Then
            WhereSQL = WhereSQL & String.Format(" AND wo.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO "
            End If
            RecentSearch = True
            CustomerSearch = True
        End If

        If (Parameters.Vehicle IsNot Nothing) AndAlso (Parameters.Vehicle.VehicleID <> String.Empty) Then
            WhereSQL = WhereSQL & String.Format(" AND wo.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO "
            End If
            RecentSearch = True
            CustomerSearch = True
        End If

        If (Parameters.WorkOrder IsNot Nothing) AndAlso (Parameters.WorkOrder.WorkOrderID <> String.Empty) Then
            WhereSQL = WhereSQL & String.Format(" AND wo.RO_NO = '{0}' ", Parameters.WorkOrder.WorkOrderID.Replace("'", "''"))
            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY IsPosted DESC, OrderType DESC"
            End If
            RecentSearch = True
            CustomerSearch = True
        End If

        If Parameters.WorkInProgress = True Then
            WhereSQL = WhereSQL & " AND 1 = 1 "

            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO DESC "
            End If
            CustomerSearch = True
        End If

        If (Parameters.SearchText IsNot Nothing) AndAlso (Parameters.SearchText <> String.Empty) Then
            WhereSQL = WhereSQL & String.Format(" AND (wo.RO_NO LIKE '%{0}%' OR wo.BNAME  LIKE '%{0}%' )   ", Parameters.SearchText.toParam())

            If sqlOrder = String.Empty Then
                sqlOrder = " ORDER BY RO_NO DESC "
            End If
            RecentSearch = True
            CustomerSearch = True
        End If

        If WhereSQL <> String.Empty Then

            Dim SqlList As New List(Of String)
            If CustomerSearch = True And RecentSearch = True Then
                SqlList.Add(String.Format(sql, "RO") & WhereSQL)
                SqlList.Add(String.Format(sql, "ERO") & WhereSQL)
            ElseIf CustomerSearch = True Then
                WhereSQL = WhereSQL & " AND REC_Status = 1 "
                SqlList.Add(String.Format(sql, "RO") & WhereSQL)
                SqlList.Add(String.Format(sql, "ERO") & WhereSQL)
            ElseIf RecentSearch = True Then
                WhereSQL = WhereSQL & " AND REC_Status = 0 "
                SqlList.Add(String.Format(sql, "RO") & WhereSQL)
            End If

            sql = Join(SqlList.ToArray, vbNewLine & "UNION ALL" & vbNewLine)


            sql = sql & sqlOrder

            WriteLog(sql)

            Dim tbl As DataTable = _DatabaseConnection.FillDataTable(sql)

            For Each r As DataRow In tbl.Rows

                Dim workOrder As New WorkOrderItem
                With workOrder
                    .WorkOrderID = CStr(r("RO_NO"))
                    .WorkOrderNumber = CStr(r("RO_NO"))
                    Dim Odometer As String
                    Odometer = RemoveNonNumeric(CStr(r("OdometerIn")))
                    .OdometerIn = CInt(If(IsNumeric(Odometer), Odometer, 0))
                    Odometer = RemoveNonNumeric(CStr(r("OdometerOut")))
                    .OdometerOut = CInt(If(IsNumeric(Odometer), Odometer, 0))
                    .Notes = CStr(CheckDbNull(r("Notes"), ""))
                    .HatNumber = CStr(r("HatNumber"))
                    If Not IsDBNull(r("OrderDate")) Then .OrderDate = CDate(r("OrderDate"))

                    .HoursTotal = CDbl(CheckDbNull(r("HoursTotal"), 0))
                    .OrderTotal = CDbl(CheckDbNull(r("OrderTotal"), 0))
                    .TaxTotal = CDbl(CheckDbNull(r("TaxTotal"), 0))
                    .LaborTotal = CDbl(CheckDbNull(r("LaborTotal"), 0))
                    .PartsTotal = CDbl(CheckDbNull(r("PartsTotal"), 0))
                    .SubletTotal = CDbl(CheckDbNull(r("SubletTotal"), 0))
                    .DiscountTotal = CDbl(CheckDbNull(r("DiscountTotal"), 0))
                    .CollectedTotal = CDbl(CheckDbNull(r("CollectedTotal"), 0))
                    .BalanceDue = workOrder.OrderTotal - workOrder.CollectedTotal

                    .IsPosted = CBool(If(r("IsPosted") = 0, 1, 0))

                    Select Case r("OrderType")
                        Case "ERO"
                            .WorkOrderType = EvdaTo.WorkOrderItem.OrderType.Estimate
                        Case "RO"
                            If .IsPosted Then
                                .WorkOrderType = EvdaTo.WorkOrderItem.OrderType.Invoice
                            Else
                                .WorkOrderType = EvdaTo.WorkOrderItem.OrderType.RepairOrder
                            End If
                    End Select

                    If r("CustomerID") <> "" Then
                        .Customer = New CustomerItem With {
                            .CustomerID = CStr(r("CustomerID")),
                            .Company = CStr(CheckDbNull(r("Company"), "")),
                            .FirstName = CStr(CheckDbNull(r("FirstName"), "")),
                            .LastName = CStr(CheckDbNull(r("LastName"), ""))
                        }
                    End If

                    If r("VehicleID") <> "" Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = CStr(r("VehicleID")),
                            .Year = CStr(CheckDbNull(r("VehicleYear"), "")),
                            .Make = CStr(CheckDbNull(r("VehicleMake"), "")),
                            .Model = CStr(CheckDbNull(r("VehicleModel"), ""))
                        }
                    End If


                End With

                workOrders.Add(workOrder)

            Next


        End If


        Return workOrders

    End Function

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)

        Dim sql As String = "SELECT Vehicle.VEH_NO AS VehicleID, 
                    COALESCE(RTRIM(LTRIM(VEHICLE.Year)), '') AS VehicleYear, 
 	                COALESCE(Vehicle.TMake, Vehicle.Make, '') AS VehicleMake, 
 	                COALESCE(Vehicle.TModel, Vehicle.Model, '') AS VehicleModel, 
	                ISNULL(Vehicle.FLEETUNITNO,'') As UnitNo,
                    ISNULL(Vehicle.License,'') as License, 
	                ISNULL(Vehicle.[STATE],'') AS LicenseState,
					'' as ExteriorColor,
					ISNULL(Vehicle.TRANS,'') as Transmission,
					ISNULL(Vehicle.ENGINE,'') as Engine,
					'' as BodyStyle,
	                ISNULL(Vehicle.VIN,'') as Vin, 
                    ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage
                FROM Vehicle
                LEFT OUTER JOIN BOT_Mobile_VehicleImage ON Vehicle.VEH_NO = BOT_Mobile_VehicleImage.VehicleID
            WHERE 1 = 1
          "
        Dim sqlWhere As String = String.Empty

        Dim sqlOrder As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If (Parameters.Customer IsNot Nothing) AndAlso (Parameters.Customer.CustomerID <> String.Empty) Then
            sqlWhere = sqlWhere & String.Format(" AND Vehicle.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
        End If

        If (Parameters.Vehicle IsNot Nothing) Then
            If (Parameters.Vehicle.VehicleID <> String.Empty) Then
                sqlWhere = sqlWhere & String.Format(" AND Vehicle.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If
            If (Parameters.Vehicle.License <> String.Empty) Then
                sqlWhere = sqlWhere & String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If
            If (Parameters.Vehicle.VIN <> String.Empty) Then
                sqlWhere = sqlWhere & String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If


        sql = sql & sqlWhere & sqlOrder

        Dim tbl As DataTable = _DatabaseConnection.FillDataTable(sql)

        Dim list As New List(Of VehicleItem)
        For Each r As DataRow In tbl.Rows
            Dim vItem As New VehicleItem With {
                .VehicleID = CStr(r("VehicleID")),
                .Year = CStr(r("VehicleYear")),
                .Make = CStr(r("VehicleMake")),
                .Model = CStr(r("VehicleModel")),
                .License = CStr(r("License")),
                .LicenseState = CStr(r("LicenseState")),
                .ExteriorColor = CStr(r("ExteriorColor")),
                .Transmission = CStr(r("Transmission")),
                .Engine = CStr(r("Engine")),
                .BodyStyle = CStr(r("BodyStyle")),
                .VIN = CStr(r("Vin")),
                .UnitNumber = CStr(r("UnitNo")),
                .ImageUnique = r("VehicleImage").ToString.Replace("{", "").Replace("}", "")
            }
            list.Add(vItem)
        Next

        Return list

    End Function

    Public Overrides Function GetDatabaseHostComputer() As String
        Dim serverName As String = String.Empty
        Try
            serverName = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception

        End Try
        Return serverName
    End Function
End Class
