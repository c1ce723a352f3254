Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports DevComponents.DotNetBar

Partial Public Class ShopManagementROWriterSQL
    Inherits ShopManagement


    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)

        Dim UseROTables As Boolean = False
        Dim UseWOTables As Boolean = False

        Dim commandText As String = "
 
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
                COALESCE(CRD_CRG, 0) + COALESCE(CASH, 0) + COALESCE([CHECK], 0) + COALESCE(CREDIT_CRD, 0) + COALESCE(CHARGE, 0) + COALESCE(ADVANCE, 0) AS CollectedTotal,
                COMMENTS AS Notes
                FROM ({0} as WO
                LEFT OUTER JOIN	 Customer ON WO.CUST_NO = Customer.CUST_NO)
                LEFT OUTER JOIN Vehicle ON WO.VEH_NO = Vehicle.VEH_NO 
            WHERE Status  <> 'V'

            "

        Dim WhereBase As String = String.Empty
        Dim OrderByBase As String = String.Empty

        If Not Parameters.StartDate = Nothing Then
            WhereBase += String.Format(" AND   wo.Closed >=  '{0} 0:0'  ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO "
            UseWOTables = True
        End If

        If Not Parameters.EndDate = Nothing Then
            WhereBase += String.Format(" AND  wo.Closed < '{0} 0:0'  ", Parameters.EndDate.AddDays(1).ToString("yyyy-MM-dd"))
            If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO "
            UseWOTables = True
        End If

        If Not Parameters.Customer Is Nothing Then
            If Not Parameters.Customer.CustomerID = String.Empty Then
                WhereBase += String.Format(" AND wo.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
                If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO "
                UseWOTables = True
                UseROTables = True
            End If
        End If

        If Not Parameters.Vehicle Is Nothing Then

            If Not Parameters.Vehicle.VehicleID = String.Empty Then
                WhereBase += String.Format(" AND wo.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
                If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO "
                UseWOTables = True
                UseROTables = True
            End If

        End If

        If Not Parameters.WorkOrder Is Nothing Then
            If Not Parameters.WorkOrder.WorkOrderID = String.Empty Then
                WhereBase += String.Format(" AND wo.RO_NO = '{0}' ", Parameters.WorkOrder.WorkOrderID.Replace("'", "''"))

                If OrderByBase = String.Empty Then OrderByBase = " ORDER BY IsPosted DESC, OrderType DESC"
                UseWOTables = True
                UseROTables = True
            End If

        End If

        If Parameters.WorkInProgress Then
            WhereBase += " AND 1 = 1 "
            If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO DESC "
            UseROTables = True
        End If

        If Not Parameters.SearchText Is Nothing Then

            If Not Parameters.SearchText = String.Empty Then
                WhereBase += String.Format(" AND (wo.RO_NO LIKE '%{0}%' OR wo.BNAME  LIKE '%{0}%' )   ", Parameters.SearchText.toParam)

                If OrderByBase = String.Empty Then OrderByBase = " ORDER BY RO_NO DESC "
                UseWOTables = True
                UseROTables = True
            End If

        End If
        If Not WhereBase = String.Empty Then
            Dim selects As New List(Of String)

            If UseROTables Then
                If UseWOTables Then
                    selects.Add(String.Format(commandText, "RO") & WhereBase) 'Use ALL Tables
                    selects.Add(String.Format(commandText, "ERO") & WhereBase)
                Else
                    WhereBase += " AND REC_Status = 1 "
                    selects.Add(String.Format(commandText, "RO") & WhereBase)  'Use ONLY RO Tables
                    selects.Add(String.Format(commandText, "ERO") & WhereBase)  'Use ONLY RO Tables
                End If
            Else
                If UseWOTables Then
                    WhereBase += " AND REC_Status = 0 "
                    selects.Add(String.Format(commandText, "RO") & WhereBase)  'Use Posted WO Tables
                End If
            End If
            commandText = Join(selects.ToArray, vbNewLine & "UNION ALL" & vbNewLine)

            commandText += OrderByBase
            DebugHelper.WriteLog(commandText)
            Dim data As DataTable = _DatabaseConnection.FillDataTable(commandText)
            For Each Row As DataRow In data.Rows
                Dim WorkOrder As New WorkOrderItem
                With WorkOrder
                    .WorkOrderID = Row("RO_NO")
                    .WorkOrderNumber = Row("RO_NO")

                    Dim tempValue As String = Utilities.RemoveNonNumeric(Row("OdometerIn"))
                    .OdometerIn = If(IsNumeric(tempValue), tempValue, 0)

                    tempValue = Utilities.RemoveNonNumeric(Row("OdometerOut"))
                    .OdometerOut = If(IsNumeric(tempValue), tempValue, 0)
                    .Notes = Utilities.CheckDbNull(Row("Notes"), "")
                    .HatNumber = Row("HatNumber")

                    If Not IsDBNull(Row("OrderDate")) Then .OrderDate = Row("OrderDate")

                    .HoursTotal = Utilities.CheckDbNull(Row("HoursTotal"), 0)
                    .OrderTotal = Utilities.CheckDbNull(Row("OrderTotal"), 0)

                    .TaxTotal = Utilities.CheckDbNull(Row("TaxTotal"), 0)
                    .LaborTotal = Utilities.CheckDbNull(Row("LaborTotal"), 0)
                    .PartsTotal = Utilities.CheckDbNull(Row("PartsTotal"), 0)
                    .SubletTotal = Utilities.CheckDbNull(Row("SubletTotal"), 0)
                    .DiscountTotal = Utilities.CheckDbNull(Row("DiscountTotal"), 0)
                    .CollectedTotal = Utilities.CheckDbNull(Row("CollectedTotal"), 0)
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    .IsPosted = Row("IsPosted") = 0

                    Select Case Row("OrderType")
                        Case "ERO"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate

                        Case "RO"
                            If .IsPosted Then
                                .WorkOrderType = WorkOrderItem.OrderType.Invoice
                            Else
                                .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                            End If

                    End Select


                    If Not Row("CustomerID") = "" Then
                        .Customer = New CustomerItem With {
                            .CustomerID = Row("CustomerID"),
                            .Company = Utilities.CheckDbNull(Row("Company"), ""),
                            .FirstName = Utilities.CheckDbNull(Row("FirstName"), ""),
                            .LastName = Utilities.CheckDbNull(Row("LastName"), "")
                        }
                    End If

                    If Not Row("VehicleID") = "" Then
                        .Vehicle = New VehicleItem With {
                            .VehicleID = Row("VehicleID"),
                            .Year = Utilities.CheckDbNull(Row("VehicleYear"), ""),
                            .Make = Utilities.CheckDbNull(Row("VehicleMake"), ""),
                            .Model = Utilities.CheckDbNull(Row("VehicleModel"), "")
                        }
                    End If

                End With
                WorkOrders.Add(WorkOrder)
            Next
        End If
        Return WorkOrders
    End Function

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim commandText As String = "SELECT Vehicle.VEH_NO AS VehicleID, 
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

        Dim commandTextRestriction As String = String.Empty
        Dim commandTextOrderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Not Parameters.Customer Is Nothing Then
            If Not Parameters.Customer.CustomerID = String.Empty Then
                commandTextRestriction += String.Format(" AND Vehicle.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
            End If
        End If

        If Not Parameters.Vehicle Is Nothing Then
            If Not Parameters.Vehicle.VehicleID = String.Empty Then
                commandTextRestriction += String.Format(" AND Vehicle.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If
            If Not Parameters.Vehicle.License = String.Empty Then
                commandTextRestriction += String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If
            If Not Parameters.Vehicle.VIN = String.Empty Then
                commandTextRestriction += String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        commandText += commandTextRestriction + commandTextOrderBy

        Dim data As DataTable = _DatabaseConnection.FillDataTable(commandText)

        Dim Items As New List(Of VehicleItem)
        For Each Row As DataRow In data.Rows
            Dim Item As New VehicleItem
            With Item
                .VehicleID = Row("VehicleID")
                .Year = Row("VehicleYear")
                .Make = Row("VehicleMake")
                .Model = Row("VehicleModel")
                .License = Row("License")
                .LicenseState = Row("LicenseState")
                .ExteriorColor = Row("ExteriorColor")
                .Transmission = Row("Transmission")
                .Engine = Row("Engine")
                .BodyStyle = Row("BodyStyle")
                .VIN = Row("Vin")
                .UnitNumber = Row("UnitNo")
                .ImageUnique = Row("VehicleImage").ToString().Replace("{", "").Replace("}", "")
            End With
            Items.Add(Item)
        Next

        Return Items
    End Function

    Public Overrides Function GetDatabaseHostComputer() As String
        Dim HostComputerName As String = String.Empty
        Try

            HostComputerName = _
                _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception
            'do nothing
        End Try
        Return HostComputerName

    End Function

    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim command As String = String.Empty
        Select Case Image.Type

            Case ImageItem.ImageType.MPIDetail
                command = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "

            Case ImageItem.ImageType.LineItem
                command = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "

            Case ImageItem.ImageType.Vehicle
                command = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = {1},
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "
        End Select
        If Not command = String.Empty Then
            command = String.Format(command, Image.ImageID, Image.ItemID, Image.ImageUnique.ToUpper.Replace("'", "''"))
            _DatabaseConnection.Execute(command)
        End If
    End Sub

    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim command As String = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                command = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"
            Case ImageItem.ImageType.LineItem
                command = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"
            Case ImageItem.ImageType.Vehicle
                command = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"
        End Select

        If Not command = String.Empty Then
            command = String.Format(command, Image.ImageID)
            _DatabaseConnection.Execute(command)
        End If
    End Sub

    Private Class FeatureSetROWriterSQL
        Implements IFeatureSet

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

    Public Delegate Function CallBack(hwnd As Integer, lParam As Integer) As Boolean

End Class
