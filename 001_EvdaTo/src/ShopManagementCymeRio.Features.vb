Imports System.Data
Imports System.Data.OleDb
Imports Newtonsoft.Json

Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim l_Vehicles As New List(Of VehicleItem)

        Dim l_SQL As String = "SELECT ISNULL(Vehicle.VehicleId, '') AS VehicleID, 
                    ISNULL(Vehicle.Year, '') AS VehicleYear, 
	                ISNULL(Vehicle.Make, '') AS VehicleMake, 
	                ISNULL(Vehicle.Model, '') AS VehicleModel,
	                ISNULL(Vehicle.UnitNumber, '') AS UnitNo, 
	                ISNULL(Vehicle.License, '') AS License, 
	                ISNULL(Customer.State, '') AS LicenseState,
	                ISNULL(Vehicle.Color, '') AS ExteriorColor,
	                ISNULL(Vehicle.Trans, '') AS Transmission,
	                ISNULL(Vehicle.Engine, '') AS Engine,
                    '' AS BodyStyle,
	                ISNULL(Vehicle.VIN, '') AS Vin,
	                ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage
                FROM Vehicle LEFT OUTER JOIN 
					BOT_Mobile_VehicleImage ON Vehicle.VehicleID = BOT_Mobile_VehicleImage.VehicleID LEFT OUTER JOIN 
					Customer ON Vehicle.CustomerID = Customer.CustomerId
            WHERE 1 = 1
          "
        Dim l_SQLWhere As String = String.Empty
        Dim l_SqlOrderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing Then
            If (Parameters.Customer.CustomerID <> String.Empty) Then
                l_SQLWhere &= String.Format(" AND Vehicle.CustomerID = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
            End If
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If (Parameters.Vehicle.VehicleID <> String.Empty) Then
                l_SQLWhere &= String.Format(" AND Vehicle.VehicleID = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If

            If (Parameters.Vehicle.License <> String.Empty) Then
                l_SQLWhere &= String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If

            If (Parameters.Vehicle.VIN <> String.Empty) Then
                l_SQLWhere &= String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        If l_SQLWhere <> String.Empty Then
            l_SQL &= l_SQLWhere & l_SqlOrderBy

            Dim l_Data As DataTable = _DatabaseConnection.FillDataTable(l_SQL)
            For Each l_Row As DataRow In l_Data.Rows
                Dim l_Vehicle As New VehicleItem()
                With l_Vehicle
                    .VehicleID = CStr(l_Row("VehicleID"))
                    .Year = CStr(l_Row("VehicleYear"))
                    .Make = CStr(l_Row("VehicleMake"))
                    .Model = CStr(l_Row("VehicleModel"))
                    .License = CStr(l_Row("License"))
                    .LicenseState = CStr(l_Row("LicenseState"))
                    .ExteriorColor = CStr(l_Row("ExteriorColor"))
                    .Transmission = CStr(l_Row("Transmission"))
                    .Engine = CStr(l_Row("Engine"))
                    .BodyStyle = CStr(l_Row("BodyStyle"))
                    .VIN = CStr(l_Row("Vin"))
                    .UnitNumber = CStr(l_Row("UnitNo"))
                    .ImageUnique = CStr(l_Row("VehicleImage"))
                End With
                l_Vehicles.Add(l_Vehicle)
            Next
        End If

        Return l_Vehicles
    End Function

    Public Overrides Function GetCustomers(Parameters As CustomerSearchParameters) As List(Of CustomerItem)
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Return New List(Of LineItemEmployeeItem)()
    End Function

    Public Overrides Function GetDatabaseHostComputer() As String
        Dim l_ServerName As String = String.Empty
        Try
            Dim l_SQL As String = " SELECT SERVERPROPERTY('MachineName') AS [ServerName] "
            l_ServerName = CStr(_DatabaseConnection.Scalar(l_SQL))
        Catch ex As Exception
        End Try
        Return l_ServerName
    End Function

    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim l_SQL As String = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                l_SQL = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "
            Case ImageItem.ImageType.LineItem
                l_SQL = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "
            Case ImageItem.ImageType.Vehicle
                l_SQL = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = {1},
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "
        End Select

        If l_SQL <> String.Empty Then
            l_SQL = String.Format(l_SQL,
                               Image.ImageID,
                               Image.ItemID,
                               Image.ImageUnique.ToUpper.Replace("'", "''"))

            _DatabaseConnection.Execute(l_SQL)
        End If
    End Sub

    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim l_SQL As String = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                l_SQL = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"
            Case ImageItem.ImageType.LineItem
                l_SQL = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"
            Case ImageItem.ImageType.Vehicle
                l_SQL = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"
        End Select

        If l_SQL <> String.Empty Then
            l_SQL = String.Format(l_SQL, Image.ImageID)
            _DatabaseConnection.Execute(l_SQL)
        End If
    End Sub

    Private Class FeatureSetCymeRio
        Implements IFeatureSet

        Public ReadOnly Property CloudClient As Boolean Implements IFeatureSet.CloudClient
            Get
                Return False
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
                Return False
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
