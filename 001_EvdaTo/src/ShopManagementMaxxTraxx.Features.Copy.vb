Imports Newtonsoft.Json
Imports EvdaTo.Enumerations

Partial Public Class ShopManagementMaxxTraxx : Inherits ShopManagement

#Region " Overrides - Online "

    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)


        Dim Sql As String =
                "SELECT ISNULL(Vehicles.ID,'') AS VehicleID, 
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

        Dim WhereClause As String = String.Empty
        Dim OrderClause As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing AndAlso Parameters.Customer.CustomerID <> String.Empty Then
            WhereClause &= String.Format(" AND Vehicles.CustID = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                WhereClause &= String.Format(" AND Vehicles.ID = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If
            If Parameters.Vehicle.License <> String.Empty Then
                WhereClause &= String.Format(" AND Vehicles.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If
            If Parameters.Vehicle.VIN <> String.Empty Then
                WhereClause &= String.Format(" AND Vehicles.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        Sql &= WhereClause & OrderClause

        Dim VehiclesDT As DataTable = _DatabaseConnection.FillDataTable(Sql)

        Dim ResponseItems As New List(Of VehicleItem)

        For Each row As DataRow In VehiclesDT.Rows
            Dim item As New VehicleItem
            With item
                .VehicleID = CStr(row("VehicleID"))
                .Year = CheckDbNull(row("VehicleYear"), "")
                .Make = CheckDbNull(row("VehicleMake"), "")
                .Model = CheckDbNull(row("VehicleModel"), "")
                .License = CheckDbNull(row("License"), "")
                .LicenseState = CheckDbNull(row("LicenseState"), "")
                .ExteriorColor = CheckDbNull(row("ExteriorColor"), "")
                .Transmission = CheckDbNull(row("Transmission"), "")
                .Engine = CheckDbNull(row("Engine"), "")
                .BodyStyle = CheckDbNull(row("BodyStyle"), "")
                .VIN = CheckDbNull(row("Vin"), "")
                .UnitNumber = CheckDbNull(row("UnitNo"), "")
                .ImageUnique = CheckDbNull(row("VehicleImage"), "")
            End With
            ResponseItems.Add(item)
        Next

        Return ResponseItems

    End Function

    Public Overrides Function GetDatabaseHostComputer() As String

        Dim DatabaseHost As String = String.Empty

        Try
            DatabaseHost = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception

        End Try

        Return DatabaseHost

    End Function

#End Region

#Region " Enum "

    Private Class FeatureSetMaxxTraxx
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
                Return True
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

#End Region

End Class
