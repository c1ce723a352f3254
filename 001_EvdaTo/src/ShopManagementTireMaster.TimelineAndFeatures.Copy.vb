' Reads and updates call-log, vehicle, invoice and schedule data for one customer through the
' shared _DatabaseConnection, and supplies a fixed feature set for this shop type. UpdatePhoneCall
' links a logged call to a customer by writing CustID and CustLocationID. GetCustomerTimeLine
' later reads calls back by those same two columns, so a call only appears in a customer's
' timeline after such an update. GetVehicles, GetCustomerExtendedStats and GetCustomerTimeLine
' each check the customer's IDs first and return an empty result when they do not parse. The
' nested FeatureSetTireMaster answers every IFeatureSet flag with a constant.
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.Data.SqlClient
Imports EvdaTo.Utilities
Imports MessagingToolkit.Barcode
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    ''' <summary>
    ''' ODBC binds "?" markers by position, not by name, so the AddWithValue calls must stay in the
    ''' same order as the markers in the SQL text. The customer columns are added only when
    ''' IsCustomerUpdate is True and PhoneCall.Customer is set. That test appears twice, once for
    ''' the SQL and once for the parameters, and both copies must change together or the marker and
    ''' parameter counts will differ.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)

        ' SetAuthentication runs before any query text is built or executed.
        SetAuthentication()

        Dim SQLQuery As String = String.Empty

        SQLQuery &= " UPDATE BOT_CallerID_Log "
        SQLQuery &= " SET CallDuration = ?, "
        SQLQuery &= "        CallName = ?,  "
        SQLQuery &= "        Rings = ?  "
        If IsCustomerUpdate AndAlso Not PhoneCall.Customer Is Nothing Then SQLQuery &= ", CustID = ? , CustLocationID = ? "
        ' The row is found by call date, line number, phone number and location, not by a single
        ' key, so a PhoneCall whose four values match no row changes nothing in the table.
        SQLQuery &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ? AND LocationID = ? "

        Dim Command As New OdbcCommand(SQLQuery)
        Command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        Command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        Command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)
        If IsCustomerUpdate AndAlso Not PhoneCall.Customer Is Nothing Then
            Command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
            Command.Parameters.AddWithValue("@CustLocationID", PhoneCall.Customer.LocationID)
        End If
        Command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        Command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        Command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' The location comes from GetLocationID() rather than from PhoneCall or its customer, so
        ' only call-log rows of the current location can be updated.
        Command.Parameters.AddWithValue("@LocationID", GetLocationID())

        Try
            _DatabaseConnection.Execute(Command)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty list, never Nothing, when either ID does not parse as an Integer. For
    ''' example, a CustomerID of "A12" yields no query at all. Only the two parsed integers, not the
    ''' raw text, are formatted into the query.
    ''' </summary>
    Public Overrides Function GetVehicles(Customer As CustomerItem) As List(Of VehicleItem)

        Dim Vehicles As New List(Of VehicleItem)

        Dim ID As String = Customer.CustomerID
        Dim Number As New Integer
        Dim LocationNumber As New Integer

        ' A LocationID that is missing or non-numeric fails this parse just as a bad CustomerID
        ' does.
        If Integer.TryParse(ID, Number) AndAlso Integer.TryParse(Convert.ToString(Customer.LocationID), LocationNumber) Then
            Dim SQLQuery As String = String.Empty

            SQLQuery &= " SELECT "
            SQLQuery &= " 		VEHICLE.VHNO AS VehicleID, VEHICLE.SITENO, "
            SQLQuery &= " 		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
            SQLQuery &= " 		ISNULL(VEHICLE.MAKE, '') AS VehicleMake,"
            SQLQuery &= " 		ISNULL(VEHICLE.MODEL, '') AS VehicleModel,"
            SQLQuery &= " 		ISNULL(VEHICLE.VEHICLENO, '') AS UnitNo,"
            SQLQuery &= " 		ISNULL(VEHICLE.LICNO, '') AS License,"
            SQLQuery &= " 		ISNULL(VEHICLE.VIN, '') AS Vin,"
            ' The left outer join keeps vehicles that have no image row, and ISNULL gives them ''
            ' as the image value. A vehicle with several matching image rows yields one
            ' VehicleItem per joined row.
            SQLQuery &= " 		ISNULL(UUIDTOSTR(BOT_Mobile_VehicleImage.ImageUnique), '') AS VehicleImage"
            SQLQuery &= " FROM VEHICLE LEFT OUTER JOIN"
            SQLQuery &= " 		BOT_Mobile_VehicleImage ON Vehicle.VHNO = BOT_Mobile_VehicleImage.VehicleID AND Vehicle.SITENO = BOT_Mobile_VehicleImage.VehicleLocationID"
            SQLQuery &= " WHERE VEHICLE.CUCD = {0} AND VEHICLE.CUCD_S = {1}"
            SQLQuery = String.Format(SQLQuery, Number, LocationNumber)

            Dim vehicleTable As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

            If vehicleTable.Rows.Count > 0 Then
                For Each vehiclerow As DataRow In vehicleTable.Rows
                    Dim Vehicle As New VehicleItem(vehiclerow.Item("VehicleID"), vehiclerow.Item("SITENO"))

                    Vehicle.Year = Utilities.CheckDbNull(vehiclerow.Item("VehicleYear"), String.Empty)
                    Vehicle.Make = Utilities.CheckDbNull(vehiclerow.Item("VehicleMake"), String.Empty)
                    Vehicle.Model = Utilities.CheckDbNull(vehiclerow.Item("VehicleModel"), String.Empty)
                    Vehicle.License = Utilities.CheckDbNull(vehiclerow.Item("License"), String.Empty)
                    Vehicle.VIN = Utilities.CheckDbNull(vehiclerow.Item("Vin"), String.Empty)
                    Vehicle.UnitNumber = Utilities.CheckDbNull(vehiclerow.Item("UnitNo"), String.Empty)
                    ' The image text is read without CheckDbNull because ISNULL above already
                    ' turns a missing image into ''. Upper-casing gives callers one letter case.
                    Vehicle.ImageUnique = vehiclerow.Item("VehicleImage").ToString().ToUpper()

                    Vehicles.Add(Vehicle)
                Next
            End If

        End If

        Return Vehicles

    End Function


    ''' <summary>
    ''' Returns a default CustomerExtendedStatsItem when Customer is Nothing, when CustomerID is not
    ''' numeric, or when LocationID does not parse. CustomerID goes into the query as its original
    ''' text, while the location is the parsed integer.
    ''' </summary>
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem

        Dim newCustomerStats As New CustomerExtendedStatsItem
        Dim LocationNumber As New Integer

        If Customer IsNot Nothing AndAlso IsNumeric(Customer.CustomerID) AndAlso Integer.TryParse(Convert.ToString(Customer.LocationID), LocationNumber) Then

        ' Each inner SELECT aggregates without GROUP BY, so it yields exactly one row, and the
        ' outer aggregate merges the HINVOICE and WINVOICE rows. SpentCount counts only invoices
        ' whose six summed columns are all non-null. AverageSpent is therefore TotalSpent /
        ' SpentCount, with NULLIF turning a zero count into NULL instead of a division error.
        ' Example: two HINVOICE invoices totalling 300 and one WINVOICE invoice of 100 give
        ' TotalSpent 400, SpentCount 3 and AverageSpent 400/3. NextAppointment is the earliest
        ' SCHEDDATE after the database server's current time.
        Dim SQLQuery As String = "

             DECLARE @CustID INT
             DECLARE @CustLocationID INT

             SET @CustID = {0}
             SET @CustLocationID = {1}
                     
             SELECT * 
             FROM
             	(
						
					SELECT MIN(FirstVisited) AS FirstVisited, MAX(LastVisited) AS LastVisited, SUM(TotalSpent) AS TotalSpent, SUM(TotalSpent) / NULLIF(SUM(SpentCount), 0) AS AverageSpent, SUM(TotalVisits) AS TotalVisits
					FROM (
						SELECT MIN(INVDATE) AS FirstVisited, 
							MAX(INVDATE) AS LastVisited, 
							SUM(HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE) AS TotalSpent, 
							COUNT(HINVOICE.TAX+ HINVOICE.NOTAXABLE+ HINVOICE.TAXABLE+ HINVOICE.LABTAX+ HINVOICE.LNOTAXABLE+ HINVOICE.LTAXABLE) AS SpentCount, 
							COUNT(CUCD) AS TotalVisits
						FROM HINVOICE
						WHERE CUCD = @CustID AND CUCD_S = @CustLocationID
						
						UNION ALL
						
						SELECT MIN(INVDATE) AS FirstVisited, 
							MAX(INVDATE) AS LastVisited, 
							SUM(WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE) AS TotalSpent, 
							COUNT(WINVOICE.TAX+ WINVOICE.NOTAXABLE+ WINVOICE.TAXABLE+ WINVOICE.LABTAX+ WINVOICE.LNOTAXABLE+ WINVOICE.LTAXABLE) AS SpentCount, 
							COUNT(CUCD) AS TotalVisits
						FROM WINVOICE
						WHERE CUCD = @CustID AND CUCD_S = @CustLocationID
					) t1
					
             	) t2,
                 (
             		SELECT MIN(SCHEDDATE) AS NextAppointment
                          	FROM SCHEDULE
                          	WHERE CUCD = @CustID AND CUCD_S = @CustLocationID AND SCHEDDATE > getdate()  
                 ) t3
                     

             "

            ' {0} and {1} fill the SET lines, and every other use of the customer inside the SQL
            ' goes through @CustID and @CustLocationID.
            SQLQuery = String.Format(SQLQuery, Customer.CustomerID, LocationNumber)

            Dim dt As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

            ' Both derived tables t2 and t3 are single-row aggregates, so their cross join returns
            ' one row whenever the query runs.
            If dt.Rows.Count = 1 Then
                Dim dr As DataRow = dt.Rows(0)
                ' With no invoices, SUM, MIN and MAX return NULL and CheckDbNull substitutes 0 or
                ' Nothing. COUNT already returns 0 in that case.
                newCustomerStats.TotalVisits = CheckDbNull(dr("TotalVisits"), 0)
                newCustomerStats.TotalSpent = CheckDbNull(dr("TotalSpent"), 0)
                newCustomerStats.AverageSpent = CheckDbNull(dr("AverageSpent"), 0)
                newCustomerStats.LastVisit = CheckDbNull(dr("LastVisited"), Nothing)
                newCustomerStats.FirstVisit = CheckDbNull(dr("FirstVisited"), Nothing)
                ' NextAppointment falls back to the Nothing default when no future schedule row
                ' exists.
                newCustomerStats.NextAppointment = CheckDbNull(dr("NextAppointment"), Nothing)
            End If

        End If


        Return newCustomerStats

    End Function

    ''' <summary>
    ''' Builds the timeline only from call-log rows whose CustID and CustLocationID match. Those
    ''' columns are set by UpdatePhoneCall when IsCustomerUpdate is True. The query has no ORDER BY,
    ''' so the list follows the order the database returns.
    ''' </summary>
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As List(Of TimeLineItem)

        Dim newTimeline As New List(Of TimeLineItem)
        Dim LocationNumber As New Integer

        ' Any failed check returns an empty list rather than Nothing.
        If Not Customer Is Nothing AndAlso Customer.CustomerID <> String.Empty AndAlso IsNumeric(Customer.CustomerID) AndAlso Integer.TryParse(Convert.ToString(Customer.LocationID), LocationNumber) Then


            Dim SQLQuery As String = String.Empty

            ' The title is built in SQL by prefixing 'Phone Call ' to the row's CallType.
            SQLQuery &= "              SELECT BOT_CallerID_Log.CallDate AS DateTimeStamp, 'Phone Call ' + CallType AS Title "
            SQLQuery &= "              FROM BOT_CallerID_Log"
            SQLQuery &= "              WHERE BOT_CallerID_Log.CustID = {0} AND BOT_CallerID_Log.CustLocationID = {1}"
            SQLQuery = String.Format(SQLQuery, Customer.CustomerID, LocationNumber)

            Dim timelineTable As DataTable = _DatabaseConnection.FillDataTable(SQLQuery)

            For Each timelinerow As DataRow In timelineTable.Rows
                ' A row whose assignment throws is skipped by the empty Catch, so the list can
                ' hold fewer items than the table had rows.
                Try

                    Dim newTimelineItem As New TimeLineItem
                    newTimelineItem.TypeID = TimeLineItem.TimeLineType.PhoneCall
                    newTimelineItem.DateTimeStamp = timelinerow.Item("DateTimeStamp")
                    newTimelineItem.Title = timelinerow.Item("Title")
                    newTimeline.Add(newTimelineItem)

                Catch ex As Exception

                End Try
            Next

        End If

        Return newTimeline

    End Function

    ''' <summary>
    ''' Every flag is a constant rather than a value read from settings or the database, so changing
    ''' a feature for this shop type means editing the getter. Of the 22 properties, 9 return True
    ''' and 13 return False.
    ''' </summary>
    Private Class FeatureSetTireMaster
        Implements IFeatureSet

        ''' <summary>
        ''' Advanced lube-sticker scheduling is off, while lube-sticker recommendations are on.
        ''' </summary>
        Public ReadOnly Property LubeStickerAdvancedScheduling As Boolean Implements IFeatureSet.LubeStickerAdvancedScheduling
            Get
                Return False
            End Get
        End Property
        Public ReadOnly Property LubeStickerRecommendations As Boolean Implements IFeatureSet.LubeStickerRecommendations
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Of the message-manager flags, only StatusTracker returns False.
        ''' </summary>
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
        ''' <summary>
        ''' The only ReportPro flags that return True are the three inspection features: publish,
        ''' report card and score card.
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
        ''' <summary>
        ''' WelcomeStation, CloudClient and CoreSaveSettingsAsync all return False, as do the
        ''' remaining ReportPro tools above.
        ''' </summary>
        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property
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
    End Class

End Class
