Partial Public Class ShopManagementSoldemexFirebird
    Inherits ShopManagement

#Region "Methods"
    Public Overrides Function GetWorkOrders(parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)

        Dim Results As New List(Of WorkOrderItem)
        Dim SQL As String = "

                SELECT distinct 
                        ROH.ROID AS OrderID, 
                        ROH.RONUM AS OrderNumber,   
                        ROH.ROSTATUS as OrderType, 
                        ROH.CUSTID as CustomerID, 
                        case c.CUSTID WHEN 0 THEN coalesce( c.CUSTNAME,'') ELSE coalesce(c.LASTNAME,'') END AS LASTNAME, 
                        coalesce(c.FIRSTNAME,'') AS FirstName, 
                        coalesce(c.COMPANY,'') AS Company, 
                        ROH.VEHID AS VehicleID, 
                        VEH.MODELYEAR AS VehicleYear, 
                        CASE VEH.VEHID WHEN 0 THEN coalesce(VEH.VEHICLE,'') ELSE coalesce(VEH.MAKE,'') END as VehicleMake, 
                        coalesce(VEH.MODEL,'') AS VehicleModel,  
                        coalesce(ODOMETERIN, 0) AS OdometerIn, 
                        coalesce(ODOMETEROUT, 0) AS OdometerOut, 
                        TOTAL AS OrderTotal, 
                        roh.totaltax AS TaxTotal, 
                        ROH.TOTAL - roh.totaltax AS SubTotal,
                        COALESCE(COMPLETEDATE, CREATEDATE) AS OrderDate
                FROM VEH INNER JOIN (CUSTOMER c INNER JOIN ROH ON c.CUSTID = ROH.CUSTID) ON VEH.VEHID = ROH.VEHID 
                WHERE 1 = 1    
            "

        Dim Where As String = String.Empty
        Dim Order As String = String.Empty

        'Process Parameters


        'COMPLETEDATE

        'StartDate
        If parameters.StartDate <> Nothing Then
            Where &= $" AND  roh.COMPLETEDATE >= '{parameters.StartDate.ToString("yyyy-MM-dd")} 0:0' "
            If Order = String.Empty Then Order = " ORDER BY ROH.COMPLETEDATE "
        End If
        'EndDate
        If parameters.EndDate <> Nothing Then
            Where &= $" AND  roh.COMPLETEDATE < '{parameters.EndDate.Date.AddDays(1).ToString("yyyy-MM-dd")} 0:0' "
            If Order = String.Empty Then Order = " ORDER BY ROH.COMPLETEDATE "
        End If
        'Customer
        If parameters.Customer IsNot Nothing AndAlso parameters.Customer.CustomerID <> String.Empty Then
            Where &= $" AND roh.CustId = {Long.Parse(parameters.Customer.CustomerID, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)} "
            If Order = String.Empty Then Order = " ORDER BY ROH.ROID "
        End If
        'Vehicle
        If parameters.Vehicle IsNot Nothing AndAlso parameters.Vehicle.VehicleID <> String.Empty Then
            Where &= $" AND roh.VEHID = {Long.Parse(parameters.Vehicle.VehicleID, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)} "
            If Order = String.Empty Then Order = " ORDER BY ROH.ROID "
        End If
        'WorkOrder
        If parameters.WorkOrder IsNot Nothing AndAlso parameters.WorkOrder.WorkOrderID <> String.Empty Then
            Where &= $" AND roh.ROID = {Long.Parse(parameters.WorkOrder.WorkOrderID, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)} "
            If Order = String.Empty Then Order = " ORDER BY ROH.ROID "
        End If

        'WorkInProgress
        If parameters.WorkInProgress Then
            Where &= $" AND ROH.CANCELEDDATE IS null AND ROH.INVOICEDATE IS null AND ROH.ROSTATUS <> 'Canceled'  "
            If Order = String.Empty Then Order = " ORDER BY OrderNumber DESC "
        End If

        'SearchText
        If parameters.SearchText IsNot Nothing AndAlso parameters.SearchText <> String.Empty Then
            Where &= $" AND ( CAST(RONUM AS varchar(50)) LIKE '%{parameters.SearchText.toParam()}%' OR COMPANY  LIKE '%{parameters.SearchText.toParam()}%'  OR LASTNAME  LIKE '%{parameters.SearchText.toParam()}%') "
            If Order = String.Empty Then Order = " ORDER BY OrderNumber DESC "
        End If

        If Where <> String.Empty Then
            SQL &= Where & Order

            Dim DT As DataTable = _DatabaseConnection.FillDataTable(SQL)

            For Each DR As DataRow In DT.Rows
                Dim Add As New WorkOrderItem
                With Add
                    .WorkOrderID = DR("OrderID")
                    .WorkOrderNumber = DR("OrderNumber")
                    .OdometerIn = DR("OdometerIn")
                    .OdometerOut = DR("OdometerOut")
                    If DT.Columns.Contains("HatNumber") Then .HatNumber = DR("HatNumber")
                    .OrderDate = DR("OrderDate")
                    If DT.Columns.Contains("HoursTotal") Then .HoursTotal = DR("HoursTotal")
                    If DT.Columns.Contains("Profit") Then .Profit = DR("Profit")
                    If DT.Columns.Contains("Status") Then .Status = DR("Status")
                    If DT.Columns.Contains("IsPosted") Then .IsPosted = DR("IsPosted")
                    .OrderTotal = DR("OrderTotal")
                    .TaxTotal = DR("TaxTotal")
                    If DT.Columns.Contains("LaborTotal") Then .LaborTotal = DR("LaborTotal")
                    If DT.Columns.Contains("PartsTotal") Then .PartsTotal = DR("PartsTotal")
                    If DT.Columns.Contains("SubletTotal") Then .SubletTotal = DR("SubletTotal")

                    If DT.Columns.Contains("DiscountTotal") Then .DiscountTotal = DR("DiscountTotal")

                    If DT.Columns.Contains("CollectedTotal") Then .CollectedTotal = DR("CollectedTotal")

                    If DT.Columns.Contains("MiscTotal") Then .MiscTotal = DR("MiscTotal")
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    If DT.Columns.Contains("PromiseDateTime") AndAlso Not IsDBNull(DR("PromiseDateTime")) Then .PromisedDateTime = DR("PromiseDateTime")
                    If DT.Columns.Contains("WorkflowSequence") Then .WorkflowSequence = DR("WorkflowSequence")

                    Select Case DR("OrderType")
                        Case "Estimate" : .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order" : .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice" : .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select

                    If DR("CustomerID") > 0 Then
                        .Customer = New CustomerItem
                        .Customer.CustomerID = DR("CustomerID")
                        .Customer.Company = DR("Company")
                        .Customer.FirstName = DR("FirstName")
                        .Customer.LastName = DR("LastName")
                    End If

                    If DR("VehicleID") > 0 Then
                        .Vehicle = New VehicleItem
                        .Vehicle.VehicleID = DR("VehicleID")
                        .Vehicle.Year = DR("VehicleYear")
                        .Vehicle.Make = DR("VehicleMake")
                        .Vehicle.Model = DR("VehicleModel")
                    End If

                    If DT.Columns.Contains("ServiceWriterID") AndAlso DR("ServiceWriterID") > 0 Then
                        .ServiceWriterEmployee = New EmployeeItem
                        .ServiceWriterEmployee.EmployeeID = DR("ServiceWriterID")
                        .ServiceWriterEmployee.FirstName = DR("ServiceWriterFirstName")
                        .ServiceWriterEmployee.LastName = DR("ServiceWriterLastName")
                    End If

                    If DT.Columns.Contains("TechnicianID") AndAlso DR("TechnicianID") > 0 Then
                        .TechnicianEmployee = New EmployeeItem
                        .TechnicianEmployee.EmployeeID = DR("TechnicianID")
                        .TechnicianEmployee.FirstName = DR("TechnicianFirstName")
                        .TechnicianEmployee.LastName = DR("TechnicianLastName")
                    End If

                End With

                Results.Add(Add)
            Next

            If parameters.IsStatusTracker Then
                If Results.Count > 0 AndAlso DT.Columns.Contains("PhaseChangeDate") Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(DT.Rows(0).Item("PhaseChangeDate")))
                End If
            End If

        End If


        Return Results

    End Function

    Public Overrides Sub UpdateImage(ByVal Image As ImageItem)

        Dim SQL As String = String.Empty
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail : SQL = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "
            Case ImageItem.ImageType.LineItem : SQL = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "
            Case ImageItem.ImageType.Vehicle : SQL = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = {1},
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "
        End Select

        If SQL <> String.Empty Then
            SQL = String.Format(SQL, Image.ImageID, Image.ItemID, Image.ImageUnique.ToUpper.toParam())
            _DatabaseConnection.Execute(SQL)
        End If

    End Sub

    Public Overrides Sub DeleteImage(ByVal Image As ImageItem)

        Dim SQL As String = String.Empty
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail : SQL = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"
            Case ImageItem.ImageType.LineItem : SQL = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"
            Case ImageItem.ImageType.Vehicle : SQL = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"
        End Select

        If SQL <> String.Empty Then
            SQL = String.Format(SQL, Image.ImageID)
            _DatabaseConnection.Execute(SQL)
        End If

    End Sub
#End Region

#Region "FeatureSet"
    Private Class FeatureSetSoldemex
        Implements IFeatureSet

        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return False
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
                Return False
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
                Return True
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
#End Region

End Class
