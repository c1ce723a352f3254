Imports System.Data.SqlClient
Partial Public Class ShopManagementMaxxTraxx

    Inherits ShopManagement

    ''' <summary>
    ''' Builds one SELECT over InvoiceHeader rows that are not voided. It then adds one AND
    ''' condition for each search parameter that is set. The first condition added decides the ORDER
    ''' BY. LEFT joins keep an order even when it has no customer, vehicle, phase record or service
    ''' writer. In that case the ISNULL defaults return ID 0 and blank text, and the mapping loop
    ''' then skips building those child items.
    ''' </summary>
    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim workOrders As New List(Of WorkOrderItem)
        ' OrderType comes from InvType: 'Q' becomes Estimate, 'S' becomes Repair Order, and any
        ' other value becomes Invoice. OrderDate uses InvoiceDate when it is above zero and
        ' otherwise uses CreateDate. CollectedTotal adds five payment columns and treats nulls as
        ' 0, so 40 cash plus 60 card gives 100. SubletTotal, Profit, LaborTotal and PartsTotal are
        ' returned as the constant 0. The closing WHERE clause lets every filter below start with
        ' AND.
        Dim sql As String = "

             SELECT  
				WO.ID AS OrderID, 
	            ISNULL(WO.InvNum, WO.ID) AS OrderNumber, 
	            ISNULL(Customers.ID, 0) AS CustomerID, 
	            ISNULL(Vehicles.ID, 0) AS VehicleID, 
	            ISNULL(Customers.CompanyName, '') AS Company, 
	            ISNULL(Customers.FirstName, '') AS FirstName,  
	            ISNULL(Customers.LastName, '') AS LastName,
	            ISNULL(Vehicles.Year, '') AS VehicleYear, 
	            ISNULL(Vehicles.Make, '') AS VehicleMake, 
	            ISNULL(Vehicles.Model, '') AS VehicleModel,
	            CASE WHEN WO.InvType = 'Q' THEN 'Estimate' WHEN WO.InvType = 'S' THEN 'Repair Order' ELSE 'Invoice' End AS OrderType,
	            CASE WHEN WO.InvoiceDate > 0 THEN dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) ELSE  dbo.MaxxTraxxToSQLDateTime(WO.CreateDate, 0) END AS OrderDate,
	            ISNULL(WO.Mileage, 0) AS OdometerIn, 
	            ISNULL(WO.MileageOut, 0) AS OdometerOut, 
	            ISNULL(WO.Notes, '') AS Notes,
                ISNULL(WO.HatNumber, '') AS HatNumber,
	            ISNULL(WO.ARPayment,0) + ISNULL(WO.CashPayment,0) + ISNULL(WO.CheckPayment,0) + ISNULL(WO.CreditCardPayment,0) + ISNULL(WO.CreditUsedPayment,0) as CollectedTotal,
	            ISNULL(WO.MiscLaborCharge, 0) as MiscTotal,
	            ISNULL(WO.GrandTotal, 0) AS OrderTotal,
                BOT_RepairOrderPhase.DateTimeStamp AS PhaseChangeDate,
                0 AS SubletTotal,   
                0 AS Profit,
                ISNULL(OriginalHoursEstimate, 0) AS [HoursTotal],
				--ISNULL(Labor.LaborTotal, 0) AS LaborTotal,
				--ISNULL(Parts.PartsTotal, 0) AS PartsTotal,
                0 AS LaborTotal,   
                0 AS PartsTotal,
                ISNULL(wo.TaxTotal, 0) AS TaxTotal,
                ISNULL(wo.PartsDiscountTotal, 0) + ISNULL(wo.LaborDiscountTotal, 0) AS DiscountTotal,
				ISNULL(wo.[Status], '') AS [Status],
                CASE WHEN wo.StaID = -2 THEN 1 ELSE 0 END AS IsPosted,
		        ISNULL(Employees.ID, 0) AS ServiceWriterID,
		        ISNULL(serviceWriter.FirstName, '') AS ServiceWriterFirstName,
		        ISNULL(serviceWriter.LastName, '') AS ServiceWriterLastName
            FROM InvoiceHeader AS WO LEFT OUTER JOIN
	             Customers ON WO.CuID = Customers.ID LEFT OUTER JOIN
	             Vehicles ON WO.VehID = Vehicles.ID LEFT OUTER JOIN
				 BOT_RepairOrderPhase ON WO.ID = BOT_RepairOrderPhase.RepairOrderID AND WO.InvType = [BOT_RepairOrderPhase].InvType   LEFT OUTER JOIN
		            Employees ON wo.WriterEmpID = Employees.ID   LEFT OUTER JOIN
		            Customers serviceWriter ON Employees.CusID = serviceWriter.ID
               WHERE WO.IsVoided = 0  
            "
        ' whereClause collects the filters. orderBy is set only while it is still empty, so the
        ' earliest matching block below wins.
        Dim whereClause As String = String.Empty
        Dim orderBy As String = String.Empty
        Dim lastStatusDate As DateTime

        If Parameters.IsStatusTracker Then
            lastStatusDate = CDate(Settings("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate"))
            ' The saved cutoff is written with seconds precision and then moved forward one
            ' second. A saved value of 10:15:30 becomes a cutoff of 10:15:31, so a phase stamped
            ' exactly 10:15:31 is not returned again.
            whereClause &= String.Format(" AND WO.InvType = 'S' And BOT_RepairOrderPhase.DateTimeStamp > DateAdd(Second, 1, '{0}') ", lastStatusDate.ToString("yyyy-MM-dd HH:mm:ss"))
            If orderBy = String.Empty Then orderBy = " ORDER BY BOT_RepairOrderPhase.DateTimeStamp DESC "
        End If

        ' DateTime.MinValue means the start date is not set. Only the date part is used, compared
        ' from midnight. The filter tests the converted InvoiceDate, even when the OrderDate
        ' column shown came from CreateDate.
        If Parameters.StartDate <> DateTime.MinValue Then
            whereClause &= String.Format(" AND  dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) >=  '{0} 0:0'  ", Parameters.StartDate.ToString("yyyy-MM-dd"))
            If orderBy = String.Empty Then orderBy = " ORDER BY OrderDate "
        End If

        ' The end bound is written as 23:59 on the end date, whatever time of day
        ' Parameters.EndDate carries.
        If Parameters.EndDate <> DateTime.MinValue Then
            whereClause &= String.Format(" AND  dbo.MaxxTraxxToSQLDateTime(WO.InvoiceDate, 0) <= '{0} 23:59'  ", Parameters.EndDate.ToString("yyyy-MM-dd"))
            If orderBy = String.Empty Then orderBy = " ORDER BY OrderDate "
        End If

        ' An empty CustomerID adds no filter. The value is quoted through SqlLiteral, which
        ' doubles its single quotes.
        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            whereClause &= String.Format(" AND wo.CuID = '{0}' ", SqlLiteral(Parameters.Customer.CustomerID))
            If orderBy = String.Empty Then orderBy = " ORDER BY WO.ID "
        End If

        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            whereClause &= String.Format(" AND wo.VehID = '{0}' ", SqlLiteral(Parameters.Vehicle.VehicleID))
            If orderBy = String.Empty Then orderBy = " ORDER BY WO.ID "
        End If

        ' The customer, vehicle and work order filters combine with AND. Giving all three narrows
        ' the result to rows that match every one.
        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            whereClause &= String.Format(" AND wo.ID = '{0}' ", SqlLiteral(Parameters.WorkOrder.WorkOrderID))
            If orderBy = String.Empty Then orderBy = " ORDER BY WO.ID "
        End If

        ' Work in progress keeps only open orders (IsClosed = 0). Estimates must also have a
        ' converted InvoiceDate no lower than today's converted value minus one. Other order types
        ' are compared against the converted 1900-01-01 value instead.
        If Parameters.WorkInProgress Then
            whereClause &= " AND WO.IsClosed = 0 AND   WO.InvoiceDate >= CASE WHEN  WO.InvType = 'Q' THEN dbo.BOT_SQLToMaxxTraxxDate(getdate()) - 1 ELSE dbo.BOT_SQLToMaxxTraxxDate('1900-01-01') END "
            If orderBy = String.Empty Then orderBy = " ORDER BY OrderNumber DESC "
        End If

        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            ' The same converted text fills both placeholders. It matches either the exact order
            ' number (InvNum, falling back to ID, as text) or any part of the customer SortName.
            whereClause &= String.Format(" AND (CAST(ISNULL(WO.InvNum, WO.ID) AS nvarchar(50)) = '{0}' OR ISNULL(Customers.SortName, '') LIKE '%{0}%'   ) ", Parameters.SearchText.toParam())
            If orderBy = String.Empty Then orderBy = " ORDER BY OrderNumber DESC "
        End If

        Dim table As DataTable

        ' When no parameter added a filter, the query is not run and an empty list is returned.
        ' Calling with default parameters therefore never loads the whole table.
        If whereClause <> String.Empty Then
            sql = String.Concat(sql, whereClause, orderBy)
            table = _DatabaseConnection.FillDataTable(sql)

            ' The CInt, CDbl and CStr conversions rely on the ISNULL defaults in the SELECT, so
            ' these columns arrive without DBNull.
            For Each row As DataRow In table.Rows
                Dim workOrder As New WorkOrderItem
                With workOrder
                    .WorkOrderID = CStr(row("OrderID"))
                    .WorkOrderNumber = CStr(row("OrderNumber"))
                    .OdometerIn = CInt(row("OdometerIn"))
                    .OdometerOut = CInt(row("OdometerOut"))
                    .HatNumber = CStr(row("HatNumber"))
                    .OrderDate = CDate(row("OrderDate"))
                    .HoursTotal = CDbl(row("HoursTotal"))
                    .Profit = CDbl(row("Profit"))
                    .Status = CStr(row("Status"))
                    .IsPosted = CBool(row("IsPosted"))
                    .OrderTotal = CDbl(row("OrderTotal"))
                    .TaxTotal = CDbl(row("TaxTotal"))
                    .LaborTotal = CDbl(row("LaborTotal"))
                    .PartsTotal = CDbl(row("PartsTotal"))
                    .SubletTotal = CDbl(row("SubletTotal"))
                    .DiscountTotal = CDbl(row("DiscountTotal"))
                    .CollectedTotal = CDbl(row("CollectedTotal"))
                    .MiscTotal = CDbl(row("MiscTotal"))
                    ' BalanceDue is worked out here, not read from the database. For example, a
                    ' 250 total with 100 collected leaves 150. Overpayment gives a negative
                    ' balance.
                    .BalanceDue = .OrderTotal - .CollectedTotal

                    ' These strings must match the SQL CASE text exactly. A value that matches
                    ' none of them leaves WorkOrderType unassigned.
                    Select Case row("OrderType")
                        Case "Estimate"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "Repair Order"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "Invoice"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
                    End Select

                    ' An ID of 0 is the ISNULL default for a missing join, so no CustomerItem,
                    ' VehicleItem or EmployeeItem is built for that order.
                    If row("CustomerID") > 0 Then .Customer = New CustomerItem With {.CustomerID = CStr(row("CustomerID")), .Company = CStr(row("Company")), .FirstName = CStr(row("FirstName")), .LastName = CStr(row("LastName"))}
                    If row("VehicleID") > 0 Then .Vehicle = New VehicleItem With {.VehicleID = CStr(row("VehicleID")), .Year = CStr(row("VehicleYear")), .Make = CStr(row("VehicleMake")), .Model = CStr(row("VehicleModel"))}
                    If row("ServiceWriterID") > 0 Then .ServiceWriterEmployee = New EmployeeItem With {.EmployeeID = CStr(row("ServiceWriterID")), .FirstName = CStr(row("ServiceWriterFirstName")), .LastName = CStr(row("ServiceWriterLastName"))}
                End With
                workOrders.Add(workOrder)
            Next

            ' In tracker mode rows are sorted newest phase first, so row 0 holds the latest
            ' PhaseChangeDate and becomes the next cutoff. An empty result leaves the saved cutoff
            ' unchanged.
            If Parameters.IsStatusTracker Then
                If workOrders.Count > 0 Then
                    Settings.SetSettingAndSave("BOT.MessageManager.StatusTrackerLastWorkOrderStatusDate", CDate(table.Rows(0)("PhaseChangeDate")))
                End If
            End If
        End If

        Return workOrders
    End Function

    ''' <summary>
    ''' Unlike GetWorkOrders, this query always runs. With no filters it returns every vehicle,
    ''' sorted by year, make and model. WHERE 1 = 1 lets each optional filter start with AND.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim sql As String = "SELECT ISNULL(Vehicles.ID,'') AS VehicleID, 
	            ISNULL(Vehicles.Year, '') AS VehicleYear,
	            ISNULL(Vehicles.Make, '') AS VehicleMake,
	            ISNULL(Vehicles.Model, '') AS VehicleModel,
	            ISNULL(Vehicles.License, '') AS License, 
	            '' AS UnitNo,
	            ISNULL(Vehicles.VIN, '') AS Vin,
	            Vehicles.[State] as LicenseState,
	            Vehicles.Color as ExteriorColor,
	            Vehicles.Transmission as Transmission,
	            Vehicles.Engine as Engine,
	            Vehicles.Chasis as BodyStyle,
	            ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage
            FROM Vehicles 
            LEFT OUTER JOIN BOT_Mobile_VehicleImage ON Vehicles.ID = BOT_Mobile_VehicleImage.VehicleID
            WHERE 1 = 1
          "
        Dim whereClause As String = String.Empty
        Dim orderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then whereClause &= String.Format(" AND Vehicles.CuID = '{0}' ", SqlLiteral(Parameters.Customer.CustomerID))

        ' Each non-empty vehicle field adds its own AND condition, so a vehicle must match every
        ' field supplied. License and VIN double their single quotes inline, the same way
        ' SqlLiteral does.
        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then whereClause &= String.Format(" AND Vehicles.ID = '{0}' ", SqlLiteral(Parameters.Vehicle.VehicleID))
            If Parameters.Vehicle.License <> String.Empty Then whereClause &= String.Format(" AND Vehicles.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            If Parameters.Vehicle.VIN <> String.Empty Then whereClause &= String.Format(" AND Vehicles.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
        End If

        sql = sql & whereClause & orderBy

        Dim table As DataTable = _DatabaseConnection.FillDataTable(sql)
        Dim vehicles As New List(Of VehicleItem)

        ' Several columns (State, Color, Transmission, Engine, Chasis) are not wrapped in ISNULL
        ' in the SELECT. Every field is therefore passed through CheckDbNull with an empty-string
        ' fallback.
        For Each row As DataRow In table.Rows
            Dim vehicle As New VehicleItem
            With vehicle
                .VehicleID = CStr(row("VehicleID"))
                .Year = CStr(Utilities.CheckDbNull(row("VehicleYear"), ""))
                .Make = CStr(Utilities.CheckDbNull(row("VehicleMake"), ""))
                .Model = CStr(Utilities.CheckDbNull(row("VehicleModel"), ""))
                .License = CStr(Utilities.CheckDbNull(row("License"), ""))
                .LicenseState = CStr(Utilities.CheckDbNull(row("LicenseState"), ""))
                .ExteriorColor = CStr(Utilities.CheckDbNull(row("ExteriorColor"), ""))
                .Transmission = CStr(Utilities.CheckDbNull(row("Transmission"), ""))
                .Engine = CStr(Utilities.CheckDbNull(row("Engine"), ""))
                .BodyStyle = CStr(Utilities.CheckDbNull(row("BodyStyle"), ""))
                .VIN = CStr(Utilities.CheckDbNull(row("Vin"), ""))
                ' UnitNo is the constant empty string in the SELECT, so UnitNumber is always
                ' blank.
                .UnitNumber = CStr(Utilities.CheckDbNull(row("UnitNo"), ""))
                .ImageUnique = CStr(Utilities.CheckDbNull(row("VehicleImage"), ""))
            End With
            vehicles.Add(vehicle)
        Next

        Return vehicles
    End Function

    ''' <summary>
    ''' Asks the connected SQL Server for its own machine name through
    ''' SERVERPROPERTY('MachineName'). Any exception, including a failed CStr conversion, is
    ''' swallowed and an empty string is returned.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim hostName As String = String.Empty
        Try
            hostName = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception
        End Try
        Return hostName
    End Function

    ''' <summary>
    ''' Picks the image table from Image.Type. All three templates share the same placeholders: {0}
    ''' is the image row ID, {1} is the owning item ID and {2} is the unique value.
    ''' </summary>
    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim sql As String = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                sql = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = '{1}',
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = '{0}'
                "
            Case ImageItem.ImageType.LineItem
                sql = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = '{1}',
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = '{0}'
                "
            Case ImageItem.ImageType.Vehicle
                sql = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = '{1}',
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = '{0}'
                "
        End Select

        ' A type not listed above leaves sql empty, so nothing is executed.
        If sql <> String.Empty Then
            ' ImageUnique is upper-cased before its quotes are doubled. ImageID and ItemID go
            ' through SqlLiteral, which also turns Nothing into empty text.
            sql = String.Format(sql, SqlLiteral(Image.ImageID), SqlLiteral(Image.ItemID), Image.ImageUnique.ToUpper().Replace("'", "''"))
            _DatabaseConnection.Execute(sql)
        End If
    End Sub

    ''' <summary>
    ''' Deletes one image row, picked by type and image ID. As in UpdateImage, an unlisted type runs
    ''' no statement.
    ''' </summary>
    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim sql As String = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                sql = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = '{0}'"
            Case ImageItem.ImageType.LineItem
                sql = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = '{0}'"
            Case ImageItem.ImageType.Vehicle
                sql = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = '{0}'"
        End Select

        If sql <> String.Empty Then
            sql = String.Format(sql, SqlLiteral(Image.ImageID))
            _DatabaseConnection.Execute(sql)
        End If
    End Sub

    ''' <summary>
    ''' Convert.ToString returns an empty string for Nothing. Doubling quotes turns O'Brien into
    ''' O''Brien, which suits values placed inside single-quoted SQL literals.
    ''' </summary>
    Private Shared Function SqlLiteral(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Fixed feature answers for this shop system. Every property returns a constant. The
    ''' CloudClient, CoreSaveSettingsAsync, LubeSticker and MessageManager features are on. Among
    ''' the ReportPro features, only the three Inspection ones are on.
    ''' </summary>
    Private Class FeatureSetMaxxTraxx
        Implements IFeatureSet


        ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return True
            End Get
        End Property

        ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return True
            End Get
        End Property

        ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return True
            End Get
        End Property

        ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return True
            End Get
        End Property

        ReadOnly Property MessageManagerDisplayPhoneLabels As Boolean Implements IFeatureSet.MessageManagerDisplayPhoneLabels
            Get
                Return True
            End Get
        End Property

        ReadOnly Property MessageManagerIndividualChat As Boolean Implements IFeatureSet.MessageManagerIndividualChat
            Get
                Return True
            End Get
        End Property

        ReadOnly Property MessageManagerQuickMessage As Boolean Implements IFeatureSet.MessageManagerQuickMessage
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Reports the status tracker as available, which matches the tracker mode supported by
        ''' GetWorkOrders.
        ''' </summary>
        ReadOnly Property MessageManagerStatusTracker As Boolean Implements IFeatureSet.MessageManagerStatusTracker
            Get
                Return True
            End Get
        End Property

        ReadOnly Property MessageManagerSwitchPhoneNumber As Boolean Implements IFeatureSet.MessageManagerSwitchPhoneNumber
            Get
                Return True
            End Get
        End Property

        ReadOnly Property MessageManagerTeamChat As Boolean Implements IFeatureSet.MessageManagerTeamChat
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ReportProCategoryTools As Boolean Implements IFeatureSet.ReportProCategoryTools
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProCustomCommisionReport As Boolean Implements IFeatureSet.ReportProCustomCommisionReport
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProGoodyearTools As Boolean Implements IFeatureSet.ReportProGoodyearTools
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The three Inspection properties (Publish, ReportCard, ScoreCard) are the only ReportPro
        ''' features that return True.
        ''' </summary>
        ReadOnly Property ReportProInspectionPublish As Boolean Implements IFeatureSet.ReportProInspectionPublish
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ReportProInspectionReportCard As Boolean Implements IFeatureSet.ReportProInspectionReportCard
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ReportProInspectionScoreCard As Boolean Implements IFeatureSet.ReportProInspectionScoreCard
            Get
                Return True
            End Get
        End Property

        ReadOnly Property ReportProPriceListImport As Boolean Implements IFeatureSet.ReportProPriceListImport
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProQueryBuilder As Boolean Implements IFeatureSet.ReportProQueryBuilder
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProRevisions As Boolean Implements IFeatureSet.ReportProRevisions
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProVehicleHistoryMove As Boolean Implements IFeatureSet.ReportProVehicleHistoryMove
            Get
                Return False
            End Get
        End Property

        ReadOnly Property ReportProWorkFlowManager As Boolean Implements IFeatureSet.ReportProWorkFlowManager
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' WelcomeStation is off for this feature set.
        ''' </summary>
        ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property
    End Class
End Class
