' Reads and updates shop records for one backend through the inherited _DatabaseConnection, and
' supplies a fixed feature set. The write methods (phone-call and image updates, image deletes)
' call SetAuthentication first and send OdbcCommand objects with positional ? markers through
' Execute. The read methods (vehicles, extended stats, timeline) first parse the customer and
' location IDs as integers, format those integers into the SQL text, run it with FillDataTable and
' map the rows to items. Invalid input makes the read methods return an empty list or a default
' item rather than throw. ImageUnique is upper-cased both when written and when read, so the two
' sides agree on case.
Imports System.Data.Odbc
Imports System.Web.Script.Serialization
Imports EvdaTo.Extensions

Partial Public Class ShopManagementTireMaster
    Inherits ShopManagement

    ''' <summary>
    ''' Writes the caller-ID fields for one logged call, and also its customer link when
    ''' IsCustomerUpdate is set and a customer is attached. An exception from Execute reaches the
    ''' caller.
    ''' </summary>
    Public Overrides Sub UpdatePhoneCall(PhoneCall As PhoneCallItem, IsCustomerUpdate As Boolean)
        'Make sure use string is set up
        SetAuthentication()

        ' The SQL text is built in pieces because the customer columns are optional. The row is
        ' matched by call date, line, phone number and location. If nothing matches, the UPDATE
        ' changes no rows.
        Dim sql As String = String.Empty

        sql &= " UPDATE BOT_CallerID_Log "
        sql &= " SET CallDuration = ?, "
        sql &= "        CallName = ?,  "
        sql &= "        Rings = ?  "
        ' This test must stay identical to the one guarding the CustID and CustLocationID
        ' parameters below. Otherwise the number of ? markers and the number of parameters differ.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            sql &= ", CustID = ? , CustLocationID = ? "
        End If
        sql &= " WHERE CallDate = ? AND LineNumber = ? AND PhoneNum = ? AND LocationID = ? "

        Dim command As New OdbcCommand(sql)
        ' ODBC binds ? markers by position, not by the "@" names. The AddWithValue calls must
        ' therefore follow the order of the markers in the SQL: the three SET values, the optional
        ' customer pair, then the four WHERE values.
        command.Parameters.AddWithValue("@CallDuration", PhoneCall.CallDuration)
        command.Parameters.AddWithValue("@CallName", PhoneCall.CallName)
        command.Parameters.AddWithValue("@Rings", PhoneCall.Rings)

        ' Adds the customer pair between Rings and CallDate, matching where ", CustID = ? ,
        ' CustLocationID = ?" sits in the text.
        If IsCustomerUpdate AndAlso PhoneCall.Customer IsNot Nothing Then
            command.Parameters.AddWithValue("@CustID", PhoneCall.Customer.CustomerID)
            command.Parameters.AddWithValue("@CustLocationID", PhoneCall.Customer.LocationID)
        End If

        command.Parameters.AddWithValue("@CallDate", PhoneCall.CallDate)
        command.Parameters.AddWithValue("@LineNumber", PhoneCall.LineNumber)
        command.Parameters.AddWithValue("@PhoneNum", PhoneCall.PhoneNum)
        ' The location comes from this instance's GetLocationID, not from PhoneCall. Only a log
        ' row for the current location can match.
        command.Parameters.AddWithValue("@LocationID", GetLocationID())

        Try
            _DatabaseConnection.Execute(command)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Overrides Function GetVehicles(Customer As CustomerItem) As System.Collections.Generic.List(Of VehicleItem)
        Dim ReturnValue As New List(Of VehicleItem)
        Dim CleanID As Integer
        Dim CleanLocationID As Integer
        ' Both IDs must parse as integers before any query runs. For example, a CustomerID of
        ' "A12" returns an empty list. Only the parsed integers are placed into the SQL text.
        If Integer.TryParse(Customer.CustomerID, CleanID) AndAlso Integer.TryParse(Customer.LocationID, CleanLocationID) Then
            Dim sql As String = String.Empty
            sql &= " SELECT "
            sql &= " 		VEHICLE.VHNO AS VehicleID, VEHICLE.SITENO, "
            sql &= " 		ISNULL(VEHICLE.YEAR, '')  AS VehicleYear,"
            sql &= " 		ISNULL(VEHICLE.MAKE, '') AS VehicleMake,"
            sql &= " 		ISNULL(VEHICLE.MODEL, '') AS VehicleModel,"
            sql &= " 		ISNULL(VEHICLE.VEHICLENO, '') AS UnitNo,"
            sql &= " 		ISNULL(VEHICLE.LICNO, '') AS License,"
            sql &= " 		ISNULL(VEHICLE.VIN, '') AS Vin,"
            ' The LEFT OUTER JOIN keeps vehicles with no image row; for them UUIDTOSTR yields NULL
            ' and ISNULL turns it into an empty string. A vehicle with several matching image rows
            ' appears once per image.
            sql &= " 		ISNULL(UUIDTOSTR(BOT_Mobile_VehicleImage.ImageUnique), '') AS VehicleImage"
            sql &= " FROM VEHICLE LEFT OUTER JOIN"
            sql &= " 		BOT_Mobile_VehicleImage ON Vehicle.VHNO = BOT_Mobile_VehicleImage.VehicleID AND Vehicle.SITENO = BOT_Mobile_VehicleImage.VehicleLocationID"
            sql &= " WHERE VEHICLE.CUCD = {0} AND VEHICLE.CUCD_S = {1}"
            sql = String.Format(sql, CleanID, CleanLocationID)

            Dim Vehicles As DataTable = _DatabaseConnection.FillDataTable(sql)

            If Vehicles.Rows.Count > 0 Then
                For Each row As DataRow In Vehicles.Rows
                    Dim Vehicle As New VehicleItem(CStr(row("VehicleID")), CStr(row("SITENO")))
                    Vehicle.Year = CStr(Utilities.CheckDbNull(row("VehicleYear"), String.Empty))
                    Vehicle.Make = CStr(Utilities.CheckDbNull(row("VehicleMake"), String.Empty))
                    Vehicle.Model = CStr(Utilities.CheckDbNull(row("VehicleModel"), String.Empty))
                    Vehicle.License = CStr(Utilities.CheckDbNull(row("License"), String.Empty))
                    Vehicle.VIN = CStr(Utilities.CheckDbNull(row("Vin"), String.Empty))
                    Vehicle.UnitNumber = CStr(Utilities.CheckDbNull(row("UnitNo"), String.Empty))
                    ' Upper-cased to match UpdateImage, which stores ImageUnique in upper case.
                    Vehicle.ImageUnique = row("VehicleImage").ToString.ToUpper

                    ReturnValue.Add(Vehicle)

                Next
            End If
        End If

        Return ReturnValue

    End Function
    Public Overrides Function GetCustomerExtendedStats(Customer As CustomerItem) As CustomerExtendedStatsItem
        Dim ReturnItem As New CustomerExtendedStatsItem
        Dim CleanID As Integer
        Dim CleanLocationID As Integer
        ' When Customer is Nothing or either ID is not an integer, a new CustomerExtendedStatsItem
        ' with default values is returned and no query runs.
        If Customer Is Nothing = False AndAlso Integer.TryParse(Customer.CustomerID, CleanID) AndAlso Integer.TryParse(Customer.LocationID, CleanLocationID) Then
            ' Literal braces must not be added to this text, because String.Format would treat
            ' them as placeholders. Each invoice table is aggregated without GROUP BY, so each
            ' yields exactly one row, all NULL when there are no invoices. The outer query folds
            ' those two rows together, and the cross join with the appointment subquery keeps the
            ' result at one row. If any amount column is NULL in an invoice, the sum for that
            ' invoice is NULL, and SUM and COUNT skip it. AverageSpent is the total spent divided by
            ' the number of invoices with a non-NULL sum across both tables. For example, with one
            ' H invoice of 100 and three W invoices of 20, it gives 160 / 4 = 40.
            Dim sql As String = "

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

            ' {0} and {1} fill the SET statements for the T-SQL variables, so every subquery
            ' reuses the same two integers.
            sql = String.Format(sql, CleanID, CleanLocationID)

            Dim StatsResult As DataTable = _DatabaseConnection.FillDataTable(sql)

            ' The query is built to return one row. Any other row count leaves every field of
            ' ReturnItem at its default.
            If StatsResult.Rows.Count = 1 Then
                Dim row As DataRow = StatsResult.Rows(0)
                ' TotalVisits counts invoices in both tables. For example, one H invoice and three
                ' W invoices give 4. With no invoices, SUM gives NULL and the value becomes 0.
                ReturnItem.TotalVisits = CInt(Utilities.CheckDbNull(row("TotalVisits"), 0))
                ReturnItem.TotalSpent = CDec(Utilities.CheckDbNull(row("TotalSpent"), 0))
                ReturnItem.AverageSpent = CDec(Utilities.CheckDbNull(row("AverageSpent"), 0))
                ' CheckDbNull falls back to Nothing, and CDate(Nothing) yields the default Date. A
                ' customer with no invoices therefore gets the minimum date for FirstVisit and
                ' LastVisit, not an exception.
                ReturnItem.LastVisit = CDate(Utilities.CheckDbNull(row("LastVisited"), Nothing))
                ReturnItem.FirstVisit = CDate(Utilities.CheckDbNull(row("FirstVisited"), Nothing))
                ' Only appointments strictly later than the database server's current time count.
                ' Without one, NextAppointment is the default Date.
                ReturnItem.NextAppointment = CDate(Utilities.CheckDbNull(row("NextAppointment"), Nothing))
            End If
        End If

        Return ReturnItem
    End Function
    Public Overrides Function GetCustomerTimeLine(Customer As CustomerItem) As System.Collections.Generic.List(Of TimeLineItem)
        Dim ReturnList As New List(Of TimeLineItem)
        Dim CleanID As Integer
        Dim CleanLocationID As Integer
        ' Same validation as the other readers, with an explicit empty-ID check placed before the
        ' parse.
        If Customer Is Nothing = False AndAlso Customer.CustomerID <> String.Empty AndAlso Integer.TryParse(Customer.CustomerID, CleanID) AndAlso Integer.TryParse(Customer.LocationID, CleanLocationID) Then
            Dim sql As String = String.Empty

            ' Only caller-ID log rows linked to this customer appear; these are the links
            ' UpdatePhoneCall writes when IsCustomerUpdate is set. There is no ORDER BY, so the
            ' list keeps whatever row order the database returns.
            sql &= "              SELECT BOT_CallerID_Log.CallDate AS DateTimeStamp, 'Phone Call ' + CallType AS Title "
            sql &= "              FROM BOT_CallerID_Log"
            sql &= "              WHERE BOT_CallerID_Log.CustID = {0} AND BOT_CallerID_Log.CustLocationID = {1}"
            sql = String.Format(sql, CleanID, CleanLocationID)

            Dim Timeline As DataTable = _DatabaseConnection.FillDataTable(sql)

            For Each row As DataRow In Timeline.Rows
                ' CDate or CStr throws on a DBNull or unconvertible value. The empty Catch then
                ' drops just that row, so the list can be shorter than the number of rows read.
                Try
                    Dim TimeLineItem As New TimeLineItem
                    TimeLineItem.TypeID = TimeLineItem.TimeLineType.PhoneCall
                    TimeLineItem.DateTimeStamp = CDate(row("DateTimeStamp"))
                    TimeLineItem.Title = CStr(row("Title"))
                    ReturnList.Add(TimeLineItem)
                Catch ex As Exception

                End Try

            Next
        End If

        Return ReturnList

    End Function
    Public Overrides Sub UpdateImage(Image As ImageItem)
        'Make sure use string is set up
        SetAuthentication()

        Dim sql As String = String.Empty
        ' Each image type has its own table. A Type outside these three cases leaves sql empty,
        ' and nothing is executed.
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                ' All three UPDATE statements list their markers in the same order: item ID,
                ' ImageUnique, image ID. One parameter sequence below serves every case.
                sql = "
                    UPDATE BOT_Mobile_MPIImage
	                    SET MPIDetailID = ?,
			                    ImageUnique = ?
                    WHERE MPIImageID = ?
                "
            Case ImageItem.ImageType.LineItem
                sql = "
                    UPDATE  BOT_Mobile_LineItemImage
                    SET  LineItemID = ?,
		                    ImageUnique = ?
                    WHERE LineItemImageID = ?
                "

            Case ImageItem.ImageType.Vehicle
                sql = "
                    UPDATE  BOT_Mobile_VehicleImage
                    SET  VehicleID = ?,
		                    ImageUnique = ?
                    WHERE VehicleImageID = ?
                "

        End Select

        If sql <> String.Empty Then
            Dim command As New OdbcCommand(sql)
            ' The values are bound by position to the three ? markers, so this order must match
            ' every statement above.
            command.Parameters.AddWithValue("@ItemID", Image.ItemID)
            ' Stored upper-cased so that GetVehicles, which also upper-cases the value it reads,
            ' sees the same form.
            command.Parameters.AddWithValue("@ImageUnique", Image.ImageUnique.ToUpper)
            command.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(command)
        End If

    End Sub
    Public Overrides Sub DeleteImage(Image As ImageItem)
        'Make sure use string is set up
        SetAuthentication()

        Dim sql As String = String.Empty
        ' Uses the same type-to-table mapping as UpdateImage. An unmatched Type leaves sql empty
        ' and deletes nothing.
        Select Case Image.Type
            Case ImageItem.ImageType.MPIDetail
                sql = " DELETE FROM BOT_Mobile_MPIImage WHERE MPIImageID = ?"
            Case ImageItem.ImageType.LineItem
                sql = " DELETE FROM BOT_Mobile_LineItemImage WHERE LineItemImageID = ?"
            Case ImageItem.ImageType.Vehicle
                sql = " DELETE FROM BOT_Mobile_VehicleImage WHERE VehicleImageID = ?"
        End Select

        If sql <> String.Empty Then
            Dim command As New OdbcCommand(sql)
            ' Only the row with this ImageID is removed from the image table.
            command.Parameters.AddWithValue("@ImageID", Image.ImageID)
            _DatabaseConnection.Execute(command)
        End If
    End Sub

    ''' <summary>
    ''' Supplies the IFeatureSet flags as constants. Each getter returns a literal, so turning a
    ''' feature on or off for this backend means editing that literal. Being private and nested, it
    ''' can only be created inside ShopManagementTireMaster.
    ''' </summary>
    Private Class FeatureSetTireMaster
        Implements IFeatureSet

        ''' <summary>
        ''' CloudClient and CoreSaveSettingsAsync are both reported as off.
        ''' </summary>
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

        ''' <summary>
        ''' Of the two lube-sticker flags, only recommendations are on.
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
        ''' Of the six message-manager flags, only the status tracker is off.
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
        ''' Of the eleven report flags, only the three inspection ones (publish, report card, score
        ''' card) are on.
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
        ''' The welcome station is reported as off.
        ''' </summary>
        Public ReadOnly Property WelcomeStation As Boolean Implements IFeatureSet.WelcomeStation
            Get
                Return False
            End Get
        End Property
    End Class

End Class
