Imports System.Data.SqlClient
Imports Microsoft
Imports Newtonsoft.Json

Partial Public Class ShopManagementROWriter
    Inherits ShopManagement


    Public Overrides Function GetWorkOrders(Parameters As WorkOrderSearchParameters) As List(Of WorkOrderItem)
        Dim WorkOrders As New List(Of WorkOrderItem)
        Dim SearchEstimates As Boolean = False
        Dim SearchRepairs As Boolean = False


        Dim GetRecordString = "
 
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

        Dim whereString As String = String.Empty
        Dim orderString As String = String.Empty


        If Parameters.StartDate <> Nothing Then
            whereString = whereString & String.Format(" AND   wo.Closed >= DATEADD('d', 0, '{0} 0:0') ", Parameters.StartDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO "
            SearchRepairs = True
        End If

        If Parameters.EndDate <> Nothing Then
            whereString = whereString & String.Format(" AND  wo.Closed < DATEADD('d', 1, '{0} 0:0')", Parameters.EndDate.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO "
            SearchRepairs = True
        End If

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            whereString = whereString & String.Format(" AND wo.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.toParam)
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO "
            SearchRepairs = True
            SearchEstimates = True
        End If
        If Parameters.Vehicle IsNot Nothing AndAlso Parameters.Vehicle.VehicleID <> String.Empty Then
            whereString = whereString & String.Format(" AND wo.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.toParam)
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO "
            SearchRepairs = True
            SearchEstimates = True
        End If
        If Parameters.WorkOrder IsNot Nothing AndAlso Parameters.WorkOrder.WorkOrderID <> String.Empty Then
            whereString = whereString & String.Format(" AND wo.RO_NO = '{0}' ", Parameters.WorkOrder.WorkOrderID.toParam)
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO "
            SearchRepairs = True
            SearchEstimates = True
        End If

        If Parameters.WorkInProgress Then
            whereString = whereString & " AND 1 = 1 "
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO DESC "
            SearchEstimates = True
        End If

        If Parameters.SearchText IsNot Nothing AndAlso Parameters.SearchText <> String.Empty Then
            whereString = whereString & String.Format(" AND (wo.RO_NO LIKE '%{0}%' OR wo.BNAME  LIKE '%{0}%' )   ", Parameters.SearchText.toParam)
            If orderString = String.Empty Then orderString = " ORDER BY RO_NO DESC "
            SearchRepairs = True
            SearchEstimates = True
        End If


        If whereString <> String.Empty Then

            GetRecordString = GetRecordString & whereString.Replace("{", "{{").Replace("}", "}}")

            Dim unionStrings As New List(Of String)

            If SearchEstimates Then
                unionStrings.Add(String.Format(GetRecordString, "RO"))
                unionStrings.Add(String.Format(GetRecordString, "ERO"))
            End If
            If SearchRepairs Then
                unionStrings.Add(String.Format(GetRecordString, "HRO"))
            End If

            GetRecordString = Join(unionStrings.ToArray, vbCrLf & "UNION ALL" & vbCrLf) & orderString


            Dim dt As DataTable = ShopManagement._DatabaseConnection.FillDataTable(GetRecordString)

            For Each dr As DataRow In dt.Rows
                Dim Order As New WorkOrderItem
                With Order
                    .WorkOrderID = dr("RO_NO")
                    .WorkOrderNumber = dr("RO_NO")
                    Dim Odometer As String
                    Odometer = Utilities.RemoveNonNumeric(dr("OdometerIn"))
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
                        Case "ERO"
                            .WorkOrderType = WorkOrderItem.OrderType.Estimate
                        Case "RO"
                            .WorkOrderType = WorkOrderItem.OrderType.RepairOrder
                        Case "HRO"
                            .WorkOrderType = WorkOrderItem.OrderType.Invoice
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
                WorkOrders.Add(Order)
            Next
        End If


        Return WorkOrders
    End Function

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim querystring = "SELECT Vehicle.VEH_NO AS VehicleID, 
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

        Dim whereString = String.Empty
        Dim orderString = " ORDER BY IIF(Vehicle.Year Is Null,'',IIf(Len(LTrim(RTrim(Vehicle.Year)))<>4,'',VEHICLE.Year)), IIF(Vehicle.TMake IS NULL, iif(Vehicle.Make IS NULL, '', Vehicle.Make) ,Vehicle.TMake), IIF(Vehicle.TModel IS NULL, iif(Vehicle.Model IS NULL, '', Vehicle.Model), Vehicle.TModel) "

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            whereString = whereString & String.Format(" AND Vehicle.CUST_NO = '{0}' ", Parameters.Customer.CustomerID.toParam)
        End If
        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then whereString = whereString & String.Format(" AND Vehicle.VEH_NO = '{0}' ", Parameters.Vehicle.VehicleID.toParam)
            If Parameters.Vehicle.License <> String.Empty Then whereString = whereString & String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.toParam)
            If Parameters.Vehicle.VIN <> String.Empty Then whereString = whereString & String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.toParam)
        End If

        querystring = querystring & whereString & orderString
        Dim dt As DataTable = ShopManagement._DatabaseConnection.FillDataTable(querystring)

        Dim Vehicles = New List(Of VehicleItem)

        For Each dr As DataRow In dt.Rows
            Dim Vehicle = New VehicleItem
            With Vehicle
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
                .ImageUnique = dr("VehicleImage").ToString.Replace("{", "").Replace("}", "")

            End With
            Vehicles.Add(Vehicle)
        Next


        Return Vehicles
    End Function

    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim sql = String.Empty
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                sql =
                "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "
            Case ImageItem.ImageType.LineItem
                sql =
                "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "
            Case ImageItem.ImageType.Vehicle
                sql =
                "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = {1},
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "
        End Select
        If sql <> String.Empty Then
            sql = String.Format(sql,
                           Image.ImageID,
                           Image.ItemID,
                           Image.ImageUnique.ToUpper.toParam)
            _DatabaseConnection.Execute(sql)
        End If

    End Sub

    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim sql = String.Empty
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                sql = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"
            Case ImageItem.ImageType.LineItem
                sql = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"
            Case ImageItem.ImageType.Vehicle
                sql = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"
        End Select
        If sql <> String.Empty Then
            sql = String.Format(sql,
                               Image.ImageID)
            _DatabaseConnection.Execute(sql)
        End If
    End Sub

    Public Overrides Function InsertCustomer(Customer As CustomerItem) As CustomerItem

        If Customer IsNot Nothing Then
            Dim sql As String = "SELECT TOP 1 CNO AS [id] FROM [Counters]"
            Customer.CustomerID = _DatabaseConnection.Scalar(sql)
            sql = "
                UPDATE [Counters]
                    SET CNO = RIGHT(Space(11) + CSTR(VAL(CNO) + 1), 11)
           "
            _DatabaseConnection.Execute(sql)
            sql = "
                INSERT INTO CUSTOMER (CUST_NO, BNAME, FNAME, LNAME, ADDRESS, CITY, STATE, ZIP, CNOTES, row_GUID)
                VALUES ( '{0}', '{1}', '{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}', '{9}' )
            "
            Dim row_GUID As String
            row_GUID = "{" & Guid.NewGuid.ToString & "}"

            sql = String.Format(sql,
                            Customer.CustomerID,
                            Utilities.Truncate(Customer.ToString.Trim, 61).toParam,
                            Utilities.Truncate(Customer.FirstName.Trim, 40).toParam,
                            Utilities.Truncate(Customer.LastName.Trim, 20).toParam,
                            Utilities.Truncate(Customer.Address.Trim, 29).toParam,
                            Utilities.Truncate(Customer.City.Trim, 24).toParam,
                            Utilities.Truncate(Customer.State.Trim, 2).toParam,
                            Utilities.Truncate(Customer.Zip.Trim, 10).toParam,
                            Utilities.Truncate(Customer.Note.Trim, 2000).toParam,
                            row_GUID
                           )

            _DatabaseConnection.Execute(sql)

            If Customer.CustomerID IsNot Nothing AndAlso Customer.Phones IsNot Nothing AndAlso Customer.Phones.Count > 0 Then
                Dim phoneDescriptions = GetPhoneDescriptions()
                Dim foundOne As Boolean = False

                Dim phoneUpdate As String =
                    "
                        UPDATE CUSTOMER
                            SET  AC{1} = '{2}',
                                    Phone{1} = '{3}'
                        WHERE CUST_NO = '{0}'

                "

                For Each p As PhoneNumberItem In Customer.Phones
                    If p.PhoneType <> String.Empty AndAlso p.IsValidPhone() Then
                        Dim phoneCount As Integer = 0
                        For Each pd As String In phoneDescriptions
                            phoneCount += 1
                            If p.PhoneType = pd Then
                                sql = String.Format(phoneUpdate,
                                                   Customer.CustomerID,
                                                   phoneCount,
                                                   p.GetAreaCode(),
                                                   p.GetLast7(True)
                                                  )
                                _DatabaseConnection.Execute(sql)
                                foundOne = True
                            End If
                        Next
                    End If
                Next

                If Not foundOne AndAlso Customer.Phones.Count = 1 Then
                    Dim phoneCount As Integer = 0
                    'Try to put this one into the cell phone
                    For Each p As String In phoneDescriptions
                        phoneCount += 1
                        If p.ToLower.Contains("cell") Or p = "mobile" Then
                            foundOne = True
                            Exit For
                        End If

                    Next
                    If Not foundOne Then phoneCount = 1

                    sql = String.Format(phoneUpdate,
                                       Customer.CustomerID,
                                       phoneCount,
                                       Customer.Phones(0).GetAreaCode(),
                                       Customer.Phones(0).GetLast7(True)
                                      )
                    _DatabaseConnection.Execute(sql)
                End If

            End If

        End If

        Return Customer

    End Function

    Public Overrides Function InsertVehicle(Vehicle As VehicleItem) As VehicleItem

        If Vehicle IsNot Nothing AndAlso Vehicle.Customer IsNot Nothing AndAlso Vehicle.Customer.CustomerID <> String.Empty Then
            Vehicle.Note = Vehicle.ToString & " " & Vehicle.Note


            Dim sql As String = "SELECT TOP 1 VNO AS [id] FROM [Counters]"
            Vehicle.VehicleID = _DatabaseConnection.Scalar(sql)
            sql = "
                    UPDATE [Counters]
                        SET VNO = RIGHT(Space(7) + CSTR(VAL(VNO) + 1), 7)
           "
            _DatabaseConnection.Execute(sql)

            sql = "
                INSERT INTO [VEHICLE] (VEH_NO, CUST_NO, row_GUID, [STATE], Year, TMAKE, MAKE, TMODEL, VIN, LICENSE, FLEETUNITNO, VNOTES)
                SELECT TOP 1 '{1}', '{2}', '{0}', UCASE([State]), '{3}', '{4}', '{4}', '{5}', '{6}', '{7}', '{8}', '{9}'
                FROM Customer
                WHERE CUST_NO = '{2}'
            "

            Dim year = String.Empty
            If IsNumeric(Vehicle.Year) Then year = Vehicle.Year

            Dim row_GUID As String
            row_GUID = "{" & Guid.NewGuid.ToString & "}"

            sql = String.Format(sql,
                                      row_GUID,
                                      Vehicle.VehicleID,
                                      Vehicle.Customer.CustomerID.toParam,
                                      Utilities.Truncate(year.Trim, 4).toParam,
                                      Utilities.Truncate(Vehicle.Make.Trim, 25).toParam,
                                      Utilities.Truncate(Vehicle.Model.Trim, 25).toParam,
                                      Utilities.Truncate(Vehicle.VIN.Trim, 20).toParam,
                                      Utilities.Truncate(Vehicle.License.Trim, 10).toParam,
                                      Utilities.Truncate(Vehicle.UnitNumber.Trim, 20).toParam,
                                      Utilities.Truncate(Vehicle.Note.Trim, 2000).toParam
                                      )
            _DatabaseConnection.Execute(sql)

        End If

        Return Vehicle

    End Function
    Private Class FeatureSetRoWriter
        Implements IFeatureSet

        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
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
        Public ReadOnly Property CoreSaveSettingsAsync As Boolean Implements IFeatureSet.CoreSaveSettingsAsync
            Get
                Return False
            End Get
        End Property

    End Class

    Public Delegate Function CallBack(hwnd As Integer, lParam As Integer) As Boolean

End Class
