' Overrides ShopManagement members for the CymeRio database: a filtered vehicle search built as
' SQL text, an empty employee lookup for line items, and a lookup of the database server's machine
' name. Both queries go through the _DatabaseConnection field, and neither method keeps state
' between calls. A nested private class implements IFeatureSet with fixed flags. Every flag value
' is a constant, so each instance reports the same feature set.
Partial Public Class ShopManagementCymeRio
    Inherits ShopManagement

    ''' <summary>
    ''' Returns an empty list without touching the database unless at least one customer or vehicle
    ''' filter is filled in. Filters are joined with AND, so supplying CustomerID and VIN matches
    ''' only vehicles that meet both.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        Dim VehiclesReturn As New List(Of VehicleItem)
        ' ISNULL turns each column to '' so the mapping loop never reads DBNull. LEFT JOINs keep
        ' vehicles that have no image row or no customer, and a vehicle with several image rows
        ' comes back once per row. LicenseState is read from the customer's State, and BodyStyle
        ' is always empty. WHERE 1 = 1 lets every filter begin with AND.
        Dim sqlQuery As String = "SELECT ISNULL(Vehicle.VehicleId, '') AS VehicleID, 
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
        Dim sqlWhere As String = String.Empty
        ' Sorts by the SELECT aliases, so these names must stay in step with the aliases above.
        Dim sqlOrderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        If Parameters.Customer IsNot Nothing Then
            ' VB treats a Nothing string as equal to String.Empty, so a Nothing ID skips the
            ' filter and Replace is never called on it.
            If (Parameters.Customer.CustomerID <> String.Empty) Then
                ' Doubling each single quote keeps the value inside the quoted literal. For
                ' example, O'Neil becomes 'O''Neil'.
                sqlWhere &= String.Format(" AND Vehicle.CustomerID = '{0}' ", Parameters.Customer.CustomerID.Replace("'", "''"))
            End If
        End If

        If Parameters.Vehicle IsNot Nothing Then
            If (Parameters.Vehicle.VehicleID <> String.Empty) Then
                sqlWhere &= String.Format(" AND Vehicle.VehicleID = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If
            If (Parameters.Vehicle.License <> String.Empty) Then
                sqlWhere &= String.Format(" AND Vehicle.License = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If
            If (Parameters.Vehicle.VIN <> String.Empty) Then
                sqlWhere &= String.Format(" AND Vehicle.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        ' With no filter text, no query runs, and the method returns the empty list made at the
        ' start.
        If (sqlWhere <> String.Empty) Then
            sqlQuery &= sqlWhere & sqlOrderBy
            Dim dtResults As DataTable = _DatabaseConnection.FillDataTable(sqlQuery)
            For Each drwResult As DataRow In dtResults.Rows
                Dim VehicleData As New VehicleItem
                With VehicleData
                    ' Each field is assigned straight from the row by its alias. This relies on
                    ' the ISNULL defaults above, because a DBNull here would fail conversion.
                    .VehicleID = drwResult("VehicleID")
                    .Year = drwResult("VehicleYear")
                    .Make = drwResult("VehicleMake")
                    .Model = drwResult("VehicleModel")
                    .License = drwResult("License")
                    .LicenseState = drwResult("LicenseState")
                    .ExteriorColor = drwResult("ExteriorColor")
                    .Transmission = drwResult("Transmission")
                    .Engine = drwResult("Engine")
                    .BodyStyle = drwResult("BodyStyle")
                    .VIN = drwResult("Vin")
                    .UnitNumber = drwResult("UnitNo")

                    ' Holds the image's unique value cast to nvarchar, or '' when the vehicle has
                    ' no image row.
                    .ImageUnique = drwResult("VehicleImage")
                End With

                VehiclesReturn.Add(VehicleData)
            Next

        End If


        Return VehiclesReturn
    End Function
    ''' <summary>
    ''' Does not query anything and always returns a new, empty list, whatever parameters are
    ''' passed.
    ''' </summary>
    Public Overrides Function GetLineItemEmployees(Parameters As LineItemEmployeeSearchParameters) As List(Of LineItemEmployeeItem)
        Return New List(Of LineItemEmployeeItem)
    End Function
    ''' <summary>
    ''' Returns the Windows machine name of the SQL Server host, or an empty string if the query
    ''' fails.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim DatabaseHostComputer As String = String.Empty

        Try
            ' The scalar result is converted to String on assignment.
            DatabaseHostComputer = _DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] ")
        Catch ex As Exception

        End Try

        Return DatabaseHostComputer
    End Function
    ''' <summary>
    ''' Each property returns a literal, so turning a feature on or off for this provider means
    ''' editing that literal. The empty constructor sets no state.
    ''' </summary>
    Private Class FeatureSetCymeRio
        Implements IFeatureSet

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Cloud client support is off here, while the core saves its settings asynchronously.
        ''' </summary>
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

        ''' <summary>
        ''' This is the only message-manager flag that returns False. All the other chat, label and
        ''' phone features return True.
        ''' </summary>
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

        ''' <summary>
        ''' The report flags are mixed. Category tools, inspection publishing and the score card
        ''' return True, while the report card, price list import, query builder, revisions, history
        ''' move and workflow manager return False.
        ''' </summary>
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

        ''' <summary>
        ''' Welcome station returns True.
        ''' </summary>
        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return True
            End Get
        End Property
    End Class
End Class
