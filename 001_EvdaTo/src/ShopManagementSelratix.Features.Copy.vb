Imports System.Drawing.Text
Imports System.Security.Cryptography
Imports System.Web
Imports RalroVexApiModule
Imports EvdaTo.Classes
Imports RalroVexDbModule
Imports RalroVexHttp
Imports DevComponents.DotNetBar
Imports Ionic.BZip2
Imports Newtonsoft.Json

Partial Public Class ShopManagementSelratix
    Inherits ShopManagement

#Region "Classes"
    ''' <summary>
    ''' Supplies the shop-management behaviour built on one shop database: a fixed feature set, a
    ''' vehicle lookup and a query for the database server's host name. The nested feature-set class
    ''' holds no state, and every property returns a constant, so which optional modules are enabled
    ''' is settled when the code is compiled. GetVehicles turns optional customer and vehicle
    ''' filters into a SQL string, runs it through the shared _DatabaseConnection and maps each row
    ''' to a VehicleItem. GetDatabaseHostComputer uses the same connection and reports an empty
    ''' string rather than raising an error.
    ''' </summary>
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

        ''' <summary>
        ''' Unlike the other message manager flags, the status tracker is switched off for this
        ''' feature set.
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
        ''' Most of the ReportPro flags are off here; only the inspection flags and one tools flag
        ''' return True.
        ''' </summary>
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
#End Region

    ''' <summary>
    ''' Filters combine with AND, so a search on both customer and plate returns only that
    ''' customer's vehicles with that plate; with no filters set, every vehicle in the table is
    ''' returned.
    ''' </summary>
    Public Overrides Function GetVehicles(Parameters As VehicleSearchParameters) As List(Of VehicleItem)
        ' Each column is wrapped in ISNULL so no value reaches CStr as DBNull. Transmission and
        ' BodyStyle always come back empty, and Engine falls back to CustomOption when
        ' WcEngineText is NULL. The LEFT joins keep vehicles that have no image or no plate state,
        ' but a vehicle with two image rows appears twice. WHERE 1 = 1 lets each filter below be
        ' appended with a leading AND.
        Dim Sql As String = "SELECT  ISNULL(CAST(v.UniqueId AS nvarchar(50)), '') AS VehicleID, 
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
        Dim WhereClause As String = String.Empty
        ' The aliases from the select list are used here, and VehicleYear is text, so vehicles
        ' with no year (empty string) sort first.
        Dim oOrderBy As String = " ORDER BY VehicleYear, VehicleMake, VehicleModel "

        ' The customer filter matches on the member's UniqueId, which the subquery maps to a
        ' CustomerId; if no member matches, the subquery yields NULL and the comparison removes
        ' every row.
        If Parameters.Customer IsNot Nothing Then
            If Parameters.Customer.CustomerID <> String.Empty Then
                ' Single quotes are doubled so a value such as O'Neil becomes O''Neil inside the
                ' quoted literal.
                WhereClause = WhereClause & String.Format(" AND v.CustomerId = (SELECT TOP 1 CustomerID FROM CustomerMember WHERE UniqueId = '{0}')  ", Parameters.Customer.CustomerID.Replace("'", "''"))
            End If
        End If

        If Parameters.Vehicle IsNot Nothing Then
            ' In Visual Basic a Nothing string compares equal to String.Empty, so a field left as
            ' Nothing is skipped rather than reaching Replace.
            If Parameters.Vehicle.VehicleID <> String.Empty Then
                WhereClause = WhereClause & String.Format(" AND v.UniqueId = '{0}' ", Parameters.Vehicle.VehicleID.Replace("'", "''"))
            End If

            If Parameters.Vehicle.License <> String.Empty Then
                WhereClause = WhereClause & String.Format(" AND v.Plate = '{0}' ", Parameters.Vehicle.License.Replace("'", "''"))
            End If

            If Parameters.Vehicle.VIN <> String.Empty Then
                WhereClause = WhereClause & String.Format(" AND v.VIN = '{0}' ", Parameters.Vehicle.VIN.Replace("'", "''"))
            End If
        End If

        ' The order of appended conditions does not change the result; ORDER BY must come last,
        ' after every filter.
        Sql = Sql & WhereClause & oOrderBy

        Dim oTable As DataTable = _DatabaseConnection.FillDataTable(Sql)

        Dim oReturnList As New List(Of VehicleItem)
        ' Items are added in the query's sort order, one per returned row, and an empty table
        ' gives an empty list rather than Nothing.
        For Each oRow As DataRow In oTable.Rows
            oReturnList.Add(New VehicleItem With {.VehicleID = CStr(oRow("VehicleID")), .Year = CStr(oRow("VehicleYear")), .Make = CStr(oRow("VehicleMake")), .Model = CStr(oRow("VehicleModel")),
                .License = CStr(oRow("License")), .LicenseState = CStr(oRow("LicenseState")), .ExteriorColor = CStr(oRow("ExteriorColor")), .Transmission = CStr(oRow("Transmission")),
                .Engine = CStr(oRow("Engine")), .BodyStyle = CStr(oRow("BodyStyle")), .VIN = CStr(oRow("Vin")), .UnitNumber = CStr(oRow("UnitNo")), .ImageUnique = CStr(oRow("VehicleImage"))})
        Next

        Return oReturnList
    End Function

    ''' <summary>
    ''' SERVERPROPERTY('MachineName') gives the computer name of the SQL Server host, without any
    ''' instance name.
    ''' </summary>
    Public Overrides Function GetDatabaseHostComputer() As String
        Dim DatabaseHostComputer As String = String.Empty
        Try
            ' Any failure, including a DBNull result that CStr cannot convert, is caught, leaving
            ' the empty string as the result.
            DatabaseHostComputer = CStr(_DatabaseConnection.Scalar(" SELECT SERVERPROPERTY('MachineName') AS [ServerName] "))
        Catch ex As Exception

        End Try

        Return DatabaseHostComputer
    End Function

End Class
