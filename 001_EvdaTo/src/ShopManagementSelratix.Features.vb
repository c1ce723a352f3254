Imports System.Data.SqlClient
Imports EvdaTo.BOBLEWebService
Imports EvdaTo.BOBLEWebService.BOBSoapClient
Imports DevComponents
Imports Newtonsoft.Json

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement


    Private Class FeatureSetSelratix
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

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim vehicleSQL = "SELECT  ISNULL(CAST(v.UniqueId AS nvarchar(50)), '') AS VehicleID, 
            	ISNULL(CAST(v.WcYear AS NVARCHAR(10)), '') AS VehicleYear, 
	            ISNULL(v.WcMakeText, '') AS VehicleMake,
	            ISNULL(v.WcModelText, '') AS VehicleModel, 
	            ISNULL(v.Plate, '') AS License,  
	            ISNULL(v.Vin, '') AS Vin, 
	            ISNULL(v.UnitId, '') AS UnitNo,
	            ISNULL(s.StateAbbr, '') as LicenseState,
	            ISNULL(v.Color, '') as ExteriorColor, 
	            '' as Transmission,
	            ISNULL(v.WcEngineText, ISNULL(v.CustomOption, '')) as Engine,
	            '' as BodyStyle,
	            ISNULL(CAST(BOT_Mobile_VehicleImage.ImageUnique AS nvarchar(50)),'') AS VehicleImage
            FROM            CustomerVehicle AS v LEFT OUTER JOIN
                         BOT_Mobile_VehicleImage ON v.UniqueId = BOT_Mobile_VehicleImage.VehicleID LEFT OUTER JOIN
                         State AS s WITH (nolock) ON s.StateId = v.LicensePlateStateId
            WHERE 1 = 1
          "

        Dim whereSQL As String = String.Empty
        Dim orderSQL = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing AndAlso
                Parameters.Customer.CustomerID <> String.Empty Then
            whereSQL &= String.Format(" AND v.CustomerId = (SELECT TOP 1 CustomerID FROM CustomerMember WHERE UniqueId = '{0}')  ", Parameters.Customer.CustomerID.Replace("'", "''"))
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                whereSQL &= String.Format(" AND v.UniqueId = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If
            If Parameters.Vehicle.License <> String.Empty Then
                whereSQL &= String.Format(" AND v.Plate = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If
            If Parameters.Vehicle.VIN <> String.Empty Then
                whereSQL &= String.Format(" AND v.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        vehicleSQL &= whereSQL
        vehicleSQL &= orderSQL

        Dim vehicleTbl = _DatabaseConnection.FillDataTable(vehicleSQL)

        Dim Result As New List(Of VehicleItem)

        For Each r As DataRow In vehicleTbl.Rows
            Dim newItem = New VehicleItem With {.VehicleID = r("VehicleID"),
                                                .Year = r("VehicleYear"),
                                                .Make = r("VehicleMake"),
                                                .Model = r("VehicleModel"),
                                                .License = r("License"),
                                                .LicenseState = r("LicenseState"),
                                                .ExteriorColor = r("ExteriorColor"),
                                                .Transmission = r("Transmission"),
                                                .Engine = r("Engine"),
                                                .BodyStyle = r("BodyStyle"),
                                                .VIN = r("Vin"),
                                                .UnitNumber = r("UnitNo"),
                                                .ImageUnique = r("VehicleImage")}

            Result.Add(newItem)
        Next

        Return Result

    End Function


    Public Overrides Sub UpdateImage(Image As ImageItem)
        Dim updateSQL = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                updateSQL = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = {1},
			                    ImageUnique = '{2}'
                    WHERE MPIImageID = {0}
                "
            Case ImageItem.ImageType.LineItem
                updateSQL = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = {1},
		                    ImageUnique = '{2}'
                    WHERE LineItemImageID = {0}
                "
            Case ImageItem.ImageType.Vehicle
                updateSQL = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = '{1}',
		                    ImageUnique = '{2}'
                    WHERE VehicleImageID = {0}
                "
        End Select

        If updateSQL <> String.Empty Then
            updateSQL = String.Format(updateSQL, Image.ImageID, Image.ItemID, Image.ImageUnique.ToUpper.Replace("'", "''"))

            _DatabaseConnection.Execute(updateSQL)
        End If

    End Sub

    Public Overrides Sub DeleteImage(Image As ImageItem)
        Dim updateSQL = String.Empty

        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                updateSQL = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = {0}"
            Case ImageItem.ImageType.LineItem
                updateSQL = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = {0}"
            Case ImageItem.ImageType.Vehicle
                updateSQL = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = {0}"
        End Select

        If updateSQL <> String.Empty Then
            updateSQL = String.Format(updateSQL, Image.ImageID)

            _DatabaseConnection.Execute(updateSQL)
        End If

    End Sub

    Public Overrides Function GetDatabaseHostComputer() As String
        Dim result As String = String.Empty

        Try
            Dim hostName As String = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
            result = hostName
        Catch ex As Exception

        End Try

        Return result
    End Function


End Class
