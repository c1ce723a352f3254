' Reads and writes appointments, recommendations, shared settings, shop data, customer phones,
' text-message records and text templates by building SQL strings and running them through
' _DatabaseConnection. Queries return DataTables, and private parse helpers turn each row into
' item objects. Two instance flags change the SQL: _IsEnhancedScheduler switches appointment reads
' and updates between the Schedule and RepairOrder tables, and _IsPhoneNumberNote adds an extra
' phone column. Text values are embedded as quoted literals through QuoteSqlValue or
' Utilities.Parameter. Dates are formatted as invariant-pattern strings before being placed into
' the SQL.
Imports System.Drawing.Printing
Imports Microsoft.SqlServer.Management.Smo
Imports System.Web.UI.WebControls
Imports System
Imports System.Data
Imports Ionic
Imports System.Data.SqlClient
Imports System.Drawing.Image
Imports Microsoft.Win32
Imports System.ComponentModel

Partial Public Class ShopManagementMitchellSE
    Inherits ShopManagement
    ''' <summary>
    ''' Selects the appointment source for both reads and updates: True uses SM.Schedule rows with
    ''' start and end times, and False uses SM.RepairOrder rows with a ScheduleDate and a
    ''' ScheduledHours column.
    ''' </summary>
    Private _IsEnhancedScheduler As Boolean
    ''' <summary>
    ''' When True, GetCustomerPhones adds a Note column to its SELECT and reads it back, so the
    ''' query and the row read must stay in step.
    ''' </summary>
    Private _IsPhoneNumberNote As Boolean

    ''' <summary>
    ''' Wraps the value in single quotes and doubles any embedded quote, so ab'c becomes 'ab''c'.
    ''' Ids are passed through this even when the column is numeric, and SQL Server then converts
    ''' the quoted literal.
    ''' </summary>
    Private Shared Function QuoteSqlValue(Value As Object) As String
        Return "'" & Convert.ToString(Value).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Expects the column aliases that both GetAppointments queries produce. A nested customer or
    ''' vehicle is attached only when its id is positive, so the ISNULL fallback for a missing id
    ''' leaves Customer or Vehicle unset.
    ''' </summary>
    Private Function ParseAppointmentsDataTable(Results As DataTable) As List(Of AppointmentItem)
        Dim AppointmentList As New List(Of AppointmentItem)

        For Each row As DataRow In Results.Rows
            Dim Appointment As New AppointmentItem

            Appointment.AppointmentID = row("AppointmentID")
            Appointment.AppointmentDate = CDate(row("AppointmentDate"))
            ' CDec throws if ScheduledHours is DBNull, and neither query wraps that column in
            ' ISNULL.
            Appointment.Hours = CDec(row("ScheduledHours"))
            Appointment.Note = row("Note")
            Appointment.Category = row("Category")

            If row("CustomerID") > 0 Then
                Dim Customer As New CustomerItem

                Customer.CustomerID = row("CustomerID")
                Customer.Company = row("Company")
                Customer.FirstName = row("FirstName")
                Customer.LastName = row("LastName")
                Appointment.Customer = Customer
            End If

            If row("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem

                Vehicle.VehicleID = row("VehicleID")
                Vehicle.Year = row("VehicleYear")
                Vehicle.Make = row("VehicleMake")
                Vehicle.Model = row("VehicleModel")
                Appointment.Vehicle = Vehicle
            End If

            AppointmentList.Add(Appointment)
        Next

        Return AppointmentList
    End Function

    ''' <summary>
    ''' Both query variants return the same aliases, so ParseAppointmentsDataTable works with
    ''' either. The date range covers whole days from the start day at 0:0:0 through the end day at
    ''' 23:59:59, and the time parts of the arguments are dropped.
    ''' </summary>
    Public Overrides Function GetAppointments(StartDate As Date, EndDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty

        ' Hours come from the gap between StartDate and EndDate. For example, a 9:00 to 10:30 slot
        ' gives 90 minutes, which is cast to decimal and divided by 60 to give 1.5.
        If (_IsEnhancedScheduler) Then
            SQL &= " SELECT        SM.Schedule.ScheduleId AS AppointmentID, ISNULL(SM.Schedule.CustId, '') AS CustomerID, ISNULL(SM.Schedule.VehicleId, '') AS VehicleID, ISNULL(SM.fnGetCompanyNameByCustId(SM.Schedule.CustId), '') AS Company, "
            SQL &= "                          ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, ISNULL(SM.VehicleYear(SM.Schedule.VehicleId), '') AS VehicleYear, "
            SQL &= "                          ISNULL(SM.VehicleMakeName(SM.Schedule.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.Schedule.VehicleId), '') AS VehicleModel, SM.Schedule.StartDate AS AppointmentDate, "
            SQL &= "                          CAST(DATEDIFF(minute, SM.Schedule.StartDate, SM.Schedule.EndDate) AS decimal(9,2)) / 60 AS ScheduledHours, ISNULL(SM.Schedule.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category "
            SQL &= " FROM            SM.Schedule LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.Schedule.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.Schedule.CustId = SM.Customers.CustId"
            ' Schedule rows with StatusId 4 are excluded. This branch has no ORDER BY, so the
            ' server chooses the row order.
            SQL &= " WHERE SM.Schedule.StatusId NOT IN (4) AND SM.Schedule.StartDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
        Else
            SQL &= " SELECT        SM.RepairOrder.RepairOrderId AS AppointmentID, ISNULL(SM.RepairOrder.CustId, '') AS CustomerID, ISNULL(SM.RepairOrder.VehicleId, '') AS VehicleID, "
            SQL &= "                          ISNULL(SM.fnGetCompanyNameByCustId(SM.RepairOrder.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
            SQL &= "                          ISNULL(SM.VehicleYear(SM.RepairOrder.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(SM.RepairOrder.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.RepairOrder.VehicleId), '') "
            SQL &= "                          AS VehicleModel, SM.RepairOrder.ScheduleDate AS AppointmentDate, SM.RepairOrder.ScheduledHours, ISNULL(SM.RepairOrder.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.RepairOrder LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.RepairOrder.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.RepairOrder.CustId = SM.Customers.CustId"
            ' Repair orders in phase 8 are excluded, and the rows are sorted by ScheduleDate.
            SQL &= " WHERE        (SM.RepairOrder.RepairOrderPhaseId <> 8) AND SM.RepairOrder.ScheduleDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'"
            SQL &= " ORDER BY ScheduleDate"
        End If

        ' The yyyy-MM-dd format keeps the literal independent of the current culture's date
        ' format.
        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Supplies a fixed early start date, so the result is effectively every qualifying appointment
    ''' for the customer.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem) As List(Of AppointmentItem)
        Return GetAppointments(Customer, New DateTime(1970, 1, 1))
    End Function

    ''' <summary>
    ''' The placeholder order is reversed here compared with the range query: {0} is the quoted
    ''' customer id and {1} is the start day. The comparison is strictly greater than midnight of
    ''' that day.
    ''' </summary>
    Public Overrides Function GetAppointments(Customer As CustomerItem, StartDate As Date) As List(Of AppointmentItem)
        Dim SQL As String = String.Empty

        If (_IsEnhancedScheduler) Then
            SQL &= " SELECT        SM.Schedule.ScheduleId AS AppointmentID, ISNULL(SM.Schedule.CustId, '') AS CustomerID, ISNULL(SM.Schedule.VehicleId, '') AS VehicleID, ISNULL(SM.fnGetCompanyNameByCustId(SM.Schedule.CustId), '') AS Company, "
            SQL &= "                          ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, ISNULL(SM.VehicleYear(SM.Schedule.VehicleId), '') AS VehicleYear, "
            SQL &= "                          ISNULL(SM.VehicleMakeName(SM.Schedule.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.Schedule.VehicleId), '') AS VehicleModel, SM.Schedule.StartDate AS AppointmentDate, "
            SQL &= "                          CAST(DATEDIFF(minute, SM.Schedule.StartDate, SM.Schedule.EndDate) AS decimal(9,2)) / 60 AS ScheduledHours, ISNULL(SM.Schedule.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.Schedule LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.Schedule.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.Schedule.CustId = SM.Customers.CustId"
            ' The enhanced path uses the same status exclusion as the range query.
            SQL &= " WHERE SM.Schedule.StatusId NOT IN (4) AND SM.Schedule.StartDate > '{1}' AND SM.Schedule.CustId = {0} "
            SQL &= " ORDER BY StartDate "
        Else
            SQL &= " SELECT        SM.RepairOrder.RepairOrderId AS AppointmentID, ISNULL(SM.RepairOrder.CustId, '') AS CustomerID, ISNULL(SM.RepairOrder.VehicleId, '') AS VehicleID, "
            SQL &= "                          ISNULL(SM.fnGetCompanyNameByCustId(SM.RepairOrder.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
            SQL &= "                          ISNULL(SM.VehicleYear(SM.RepairOrder.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(SM.RepairOrder.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(SM.RepairOrder.VehicleId), '') "
            SQL &= "                          AS VehicleModel, SM.RepairOrder.ScheduleDate AS AppointmentDate, SM.RepairOrder.ScheduledHours, ISNULL(SM.RepairOrder.Notes, '') AS Note, ISNULL(SM.Category.Description, '') AS Category"
            SQL &= " FROM            SM.RepairOrder LEFT OUTER JOIN"
            SQL &= "                          SM.Category ON SM.RepairOrder.CategoryId = SM.Category.CategoryId LEFT OUTER JOIN"
            SQL &= "                          SM.Customers ON SM.RepairOrder.CustId = SM.Customers.CustId"
            ' Unlike the range query, this branch keeps only repair orders in phase 9, not every
            ' order outside phase 8.
            SQL &= " WHERE        (ScheduleDate > '{1}') AND (SM.RepairOrder.RepairOrderPhaseId = 9) AND SM.RepairOrder.CustID = {0} "
            SQL &= " ORDER BY ScheduleDate"
        End If

        Return ParseAppointmentsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, QuoteSqlValue(Customer.CustomerID), StartDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Reads the customer id from a CustID column and the vehicle from VehicleID. As with
    ''' appointments, nested objects are built only for positive ids.
    ''' </summary>
    Private Function ParseRecommendationsDataTable(Results As DataTable) As List(Of RecommendationItem)
        Dim RecommendationList As New List(Of RecommendationItem)

        For Each row As DataRow In Results.Rows
            Dim Recommendation As New RecommendationItem

            Recommendation.RecommendationID = row("RecommendationID")
            Recommendation.RecommendText = row("RecommendText")
            Recommendation.RecommendDate = row("RecommendDate")
            Recommendation.CategoryID = row("CategoryID")
            Recommendation.Category = row("Category")

            If row("CustID") > 0 Then
                Dim Customer As New CustomerItem

                Customer.CustomerID = row("CustID")
                Customer.Company = row("Company")
                Customer.FirstName = row("FirstName")
                Customer.LastName = row("LastName")
                Recommendation.Customer = Customer
            End If

            If row("VehicleID") > 0 Then
                Dim Vehicle As New VehicleItem

                Vehicle.VehicleID = row("VehicleID")
                Vehicle.Year = row("VehicleYear")
                Vehicle.Make = row("VehicleMake")
                Vehicle.Model = row("VehicleModel")
                Recommendation.Vehicle = Vehicle
            End If

            RecommendationList.Add(Recommendation)
        Next

        Return RecommendationList
    End Function

    ''' <summary>
    ''' INNER JOINs drop any recommendation whose category, vehicle or owning customer has no match.
    ''' The customer is reached through the vehicle's CustId, not stored on the recommendation.
    ''' </summary>
    Public Overrides Function GetRecommendations(Vehicle As VehicleItem) As List(Of RecommendationItem)
        Dim SQL As String

        SQL = String.Empty
        SQL &= " SELECT SM.Recommendations.RecommendationId, SM.Customers.CustId, SM.Recommendations.VehicleId, "
        SQL &= " 		ISNULL(SM.Recommendations.CategoryId, '') AS CategoryID, ISNULL(SM.Category.Description, '') AS Category, "
        SQL &= "         SM.Recommendations.RecommendText, SM.Recommendations.RecommendDate,"
        SQL &= " 		ISNULL(SM.fnGetCompanyNameByCustId(Customers.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
        SQL &= "         ISNULL(SM.VehicleYear(Recommendations.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(Recommendations.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(Recommendations.VehicleId), '') AS VehicleModel"
        SQL &= " 	FROM	SM.Recommendations INNER JOIN"
        SQL &= "             SM.Category ON SM.Recommendations.CategoryId = SM.Category.CategoryId INNER JOIN"
        SQL &= "             SM.Vehicle ON SM.Recommendations.VehicleId = SM.Vehicle.VehicleId INNER JOIN"
        SQL &= "             SM.Customers ON SM.Vehicle.CustId = SM.Customers.CustId"
        SQL &= " WHERE SM.Recommendations.VehicleID = {0}  ORDER BY RecommendDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, QuoteSqlValue(Vehicle.VehicleID))))
    End Function

    ''' <summary>
    ''' Uses the same joins and columns as the vehicle overload but filters on whole days of
    ''' RecommendDate, from 0:0:0 on the start day to 23:59:59 on the end day.
    ''' </summary>
    Public Overrides Function GetRecommendations(StartDate As Date, EndDate As Date) As List(Of RecommendationItem)
        Dim SQL As String

        SQL = String.Empty
        SQL &= " SELECT SM.Recommendations.RecommendationId, SM.Customers.CustId, SM.Recommendations.VehicleId, "
        SQL &= " 		ISNULL(SM.Recommendations.CategoryId, '') AS CategoryID, ISNULL(SM.Category.Description, '') AS Category, "
        SQL &= "         SM.Recommendations.RecommendText, SM.Recommendations.RecommendDate,"
        SQL &= " 		ISNULL(SM.fnGetCompanyNameByCustId(Customers.CustId), '') AS Company, ISNULL(SM.Customers.FirstName, '') AS FirstName, ISNULL(SM.Customers.LastName, '') AS LastName, "
        SQL &= "         ISNULL(SM.VehicleYear(Recommendations.VehicleId), '') AS VehicleYear, ISNULL(SM.VehicleMakeName(Recommendations.VehicleId), '') AS VehicleMake, ISNULL(SM.VehicleModelName(Recommendations.VehicleId), '') AS VehicleModel"
        SQL &= " 	FROM	SM.Recommendations INNER JOIN"
        SQL &= "             SM.Category ON SM.Recommendations.CategoryId = SM.Category.CategoryId INNER JOIN"
        SQL &= "             SM.Vehicle ON SM.Recommendations.VehicleId = SM.Vehicle.VehicleId INNER JOIN"
        SQL &= "             SM.Customers ON SM.Vehicle.CustId = SM.Customers.CustId"
        SQL &= " 	WHERE RecommendDate BETWEEN '{0} 0:0:0' AND '{1} 23:59:59'  ORDER BY RecommendDate"

        Return ParseRecommendationsDataTable(_DatabaseConnection.FillDataTable(String.Format(SQL, StartDate.ToString("yyyy-MM-dd"), EndDate.ToString("yyyy-MM-dd"))))
    End Function

    ''' <summary>
    ''' Only keys starting with BOT. are read. A value overwrites an entry only when the caller's
    ''' dictionary already has that key, so unknown keys are ignored. The same dictionary instance
    ''' is changed and returned.
    ''' </summary>
    Protected Overrides Function GetSettings(SettingsDictionary As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim Results As DataRowCollection
        Dim sSQL As String

        sSQL = "SELECT [key], [VALUE] FROM SM.SharedSettings WHERE [Key] LIKE 'BOT.%'"

        Results = _DatabaseConnection.FillDataTable(sSQL).Rows

        For Each row As DataRow In Results
            If (SettingsDictionary.ContainsKey(row("Key"))) Then
                SettingsDictionary(row("Key")) = row("Value")
            End If
        Next
        Return SettingsDictionary
    End Function

    ''' <summary>
    ''' Runs an upsert in one batch. Inside the transaction, the updlock and serializable hints on
    ''' the existence check hold a key-range lock, so two concurrent calls cannot both see the key
    ''' as missing and both insert it.
    ''' </summary>
    Protected Overrides Sub InsertOrUpdateSetting(ByVal Key As String, ByVal Value As Object)
        Dim sSQL As String = String.Empty

        sSQL = "begin tran "
        sSQL &= " if exists (select * from sm.SharedSettings with (updlock,serializable) where [KEY] = '{0}') "
        sSQL &= " begin "
        sSQL &= "    update sm.SharedSettings set [value] = '{1}'"
        sSQL &= "    where [key] = '{0}'"
        sSQL &= " end "
        sSQL &= " else "
        sSQL &= " begin "
        sSQL &= "    insert into sm.SharedSettings ([key], [value]) "
        sSQL &= "    values ('{0}', '{1}') "
        sSQL &= " end "
        sSQL &= " commit tran "

        Dim sValue As String
        ' DateTime values are stored in a fixed sortable pattern so they do not depend on culture.
        ' Every other type is stored through its ToString.
        If (TypeOf Value Is DateTime) Then
            sValue = CDate(Value).ToString("yyyy-MM-dd HH:mm:ss")
        Else
            sValue = Value.ToString()
        End If

        ' A Nothing key becomes an empty string. Quotes in both key and value are doubled before
        ' being placed inside the quoted literals.
        _DatabaseConnection.Execute(String.Format(sSQL, If(Key, String.Empty).Replace("'", "''"), sValue.Replace("'", "''")))
    End Sub

    ''' <summary>
    ''' This shop data always describes one location, which is consistent with GetShops returning a
    ''' single-item list.
    ''' </summary>
    Public Overrides Function IsMultiLocation() As Boolean
        Return False
    End Function

    Public Overrides Function GetCategories() As List(Of KeyValuePair(Of String, String))
        Dim SQL As String = "SELECT CategoryID, Description FROM SM.Category WHERE Display = 1"
        Return _DatabaseConnection.FillKeyValuePairList(SQL)
    End Function

    ''' <summary>
    ''' Each column is a scalar subquery over SharedSettings, and a SELECT without FROM yields
    ''' exactly one row. A missing key therefore gives NULL in that column, not a missing row. TOP 1
    ''' picks one value if a key appears more than once.
    ''' </summary>
    Public Overrides Function GetShop() As ShopItem
        Dim Shop As New ShopItem
        Dim sSQL As String
        sSQL = "     SELECT (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.ShopName') AS ShopName,"
        sSQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Address') AS [Address],"
        sSQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.City') AS City,"
        sSQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.State') AS State,"
        sSQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Zip') AS ZipCode,"
        sSQL &= " 		   (SELECT TOP 1 [VALUE] FROM SM.SharedSettings WHERE [KEY] = 'Common.ShopData.Phone') AS Phone"

        Dim oShopData As DataTable = _DatabaseConnection.FillDataTable(sSQL)
        Dim row As DataRow


        If oShopData.Rows.Count = 1 Then
            row = oShopData.Rows(0)
            ' Null columns become empty strings, so every ShopItem field is a string even for
            ' settings that were never stored.
            Shop.Name = Utilities.CheckDbNull(row("ShopName"), String.Empty)
            Shop.Address = Utilities.CheckDbNull(row("Address"), String.Empty)
            Shop.City = Utilities.CheckDbNull(row("City"), String.Empty)
            Shop.State = Utilities.CheckDbNull(row("State"), String.Empty)
            Shop.Zip = Utilities.CheckDbNull(row("ZipCode"), String.Empty)
            Shop.Phone = Utilities.CheckDbNull(row("Phone"), String.Empty)

            ' The phone is stripped to digits only, matching how GetCustomerPhones normalises
            ' customer numbers.
            Shop.Phone = Utilities.RemoveNonNumeric(Utilities.CheckDbNull(Shop.Phone, String.Empty))
        End If
        Return Shop

    End Function

    Public Overrides Function GetShops() As List(Of ShopItem)
        Dim GotList As New List(Of ShopItem)


        ' Wraps the single shop from GetShop so callers that expect several locations still
        ' receive a list.
        Dim Singleshop As ShopItem = GetShop()

        GotList.Add(Singleshop)

        Return GotList
    End Function
    ''' <summary>
    ''' Returns only the Description column of each row, in the order the server returns them.
    ''' </summary>
    Public Overrides Function GetPhoneDescriptions() As List(Of String)
        Dim GotList As New List(Of String)

        Dim sSQL As String = "SELECT * FROM SM.PhoneDesc"

        Dim oPhoneDesc As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each row As DataRow In oPhoneDesc.Rows
            GotList.Add(row("Description"))
        Next
        Return GotList

    End Function

    ''' <summary>
    ''' Each phone comes from joining PhoneNum to the CustomerPhones link table for this customer
    ''' and to PhoneDesc for its type name.
    ''' </summary>
    Public Overrides Function GetCustomerPhones(Customer As CustomerItem) As List(Of PhoneNumberItem)
        Dim CustomerPhones As New List(Of PhoneNumberItem)
        Dim SQL As String = String.Empty

        SQL = " SELECT        SM.PhoneNum.PhoneId, SM.PhoneNum.PhoneDescId AS PhoneTypeID, SM.CustomerPhones.CustID AS CustomerID, "
        SQL &= " 			SM.PhoneNum.PhoneNum AS PhoneNumber, ISNULL(SM.PhoneNum.Ext, '') As Extension, SM.PhoneDesc.Description AS PhoneType"
        If (_IsPhoneNumberNote) Then
            SQL &= " 			,ISNULL(SM.PhoneNum.Note, '') AS [Note]"
        End If
        SQL &= " FROM            SM.PhoneNum INNER JOIN"
        SQL &= "                         SM.CustomerPhones ON SM.PhoneNum.PhoneId = SM.CustomerPhones.PhoneId INNER JOIN"
        SQL &= "                         SM.PhoneDesc ON SM.PhoneNum.PhoneDescId = SM.PhoneDesc.PhoneDescId"
        SQL &= " WHERE SM.CustomerPhones.CustID = {0}"
        Dim oCustomerPhones As DataTable = _DatabaseConnection.FillDataTable(String.Format(SQL, QuoteSqlValue(Customer.CustomerID)))
        For Each row As DataRow In oCustomerPhones.Rows
            Dim phone As PhoneNumberItem = New PhoneNumberItem
            phone.PhoneID = row("PhoneID")
            phone.PhoneType = row("PhoneType")
            phone.Extension = row("Extension")

            If (_IsPhoneNumberNote) Then
                phone.Note = row("Note")
            End If

            ' Non-digit characters are removed, so stored formatting such as spaces or dashes does
            ' not reach callers.
            phone.PhoneNumber = Utilities.RemoveNonNumeric(row("PhoneNumber"))

            ' The phone's type name is compared with two configured titles. The first title takes
            ' precedence, so a phone can never be flagged as both primary and secondary SMS.
            If (phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle1")) Then
                phone.IsPrimarySMS = True
            ElseIf (phone.PhoneType = Settings("BOT.MessageManager.sMobileTitle2")) Then
                phone.IsSecondarySMS = True
            End If
            CustomerPhones.Add(phone)
        Next

        Return CustomerPhones
    End Function

    ''' <summary>
    ''' A missing customer or empty id is replaced with a CustomerItem whose id is the text NULL.
    ''' This changes the caller's TextMessage object.
    ''' </summary>
    Public Overrides Function InsertTextMessageTransaction(TextMessage As TextMessageItem) As Boolean
        Dim SQL As String = String.Empty

        If (TextMessage.Customer Is Nothing OrElse TextMessage.Customer.CustomerID = String.Empty) Then
            TextMessage.Customer = New CustomerItem("NULL")
        End If

        ' Placeholder {4} is the only one written without surrounding quotes, so the id can be
        ' either a quoted value or a bare SQL NULL.
        SQL &= " INSERT INTO SM.BOT_Text_Transaction (PhoneNum, TextMessage, TimeSent, Direction, CustID, msgGUID, CustName, MediaUrl)"
        SQL &= " VALUES('{0}','{1}','{2}','{3}',{4},'{5}','{6}','{7}')"

        ' The NULL sentinel is emitted as the SQL keyword, which stores a database null for
        ' CustID. Any real id goes through QuoteSqlValue. TimeSent uses the sortable s pattern,
        ' and the message GUID has its quotes doubled directly.
        SQL = String.Format(SQL, Utilities.Parameter(TextMessage.Phone), Utilities.Parameter(TextMessage.Message), TextMessage.TimeSent.ToString("s"), TextMessageItem.DirectionToString(TextMessage.Direction), If(TextMessage.Customer.CustomerID = "NULL", "NULL", QuoteSqlValue(TextMessage.Customer.CustomerID)), Convert.ToString(TextMessage.MessageGuid).Replace("'", "''"), Utilities.Parameter(TextMessage.ContactName), Utilities.Parameter(TextMessage.MediaUrl))
        _DatabaseConnection.Execute(SQL)

        ' Returned unconditionally once Execute returns, so this method never returns False.
        Return True
    End Function

    ''' <summary>
    ''' The non-enhanced branch writes only Notes and ScheduleDate, so changes to Hours or
    ''' CannedJobs are not saved for repair orders.
    ''' </summary>
    Public Overrides Sub UpdateAppointment(Appointment As AppointmentItem)
        Dim SQL As String

        If (_IsEnhancedScheduler) Then
            SQL = "UPDATE SM.Schedule SET [Notes] = '{1}', StartDate = '{2}', EndDate = '{3}' WHERE ScheduleID = {0}"
            ' EndDate is the start plus Hours converted to minutes. For example, Hours 1.5 adds 90
            ' minutes, so a 9:00 start gets a 10:30 end.
            SQL = String.Format(SQL, QuoteSqlValue(Appointment.AppointmentID), Utilities.Parameter(Appointment.Note), Appointment.AppointmentDate.ToString("s"), DateAdd(DateInterval.Minute, Appointment.Hours * 60, Appointment.AppointmentDate).ToString("s"))
            _DatabaseConnection.Execute(SQL)

            ' Canned jobs are only inserted, never compared with existing rows, so each call adds
            ' another set of rows for the same schedule.
            If (Appointment.CannedJobs IsNot Nothing) AndAlso (Appointment.CannedJobs.Count > 0) Then
                For Each CannedJob As CannedJobItem In Appointment.CannedJobs
                    ' ODBC binds ? markers by position and ignores parameter names. The
                    ' AddWithValue calls below must therefore stay in the same order as the column
                    ' list, and Time is fixed at 0.
                    SQL = "INSERT INTO SM.ScheduleCannedJob (ScheduleID, CannedJobID, CategoryId, [Name], [Description], [Time]) VALUES (?, ?, ?, ?, ?, 0)"

                    Dim cmd As New Odbc.OdbcCommand(SQL)
                    cmd.Parameters.AddWithValue("@ScheduleID", Appointment.AppointmentID)
                    cmd.Parameters.AddWithValue("@CannedJobID", CannedJob.CannedJobID)
                    ' The category id passes through Utilities.MakeDbNull with an empty-string
                    ' argument before binding.
                    cmd.Parameters.AddWithValue("@CategoryId", Utilities.MakeDbNull(CannedJob.CategoryID, String.Empty))
                    cmd.Parameters.AddWithValue("@Name", CannedJob.Name)
                    cmd.Parameters.AddWithValue("@Description", CannedJob.Description)
                    _DatabaseConnection.Execute(cmd)
                Next
            End If
        Else
            SQL = "UPDATE SM.RepairOrder SET [Notes] = '{1}', ScheduleDate = '{2}' WHERE RepairOrderId = {0}"
            SQL = String.Format(SQL, QuoteSqlValue(Appointment.AppointmentID), Utilities.Parameter(Appointment.Note), Appointment.AppointmentDate.ToString("s"))
            _DatabaseConnection.Execute(SQL)
        End If
    End Sub

    ''' <summary>
    ''' Template ids are converted to strings for the TitleDescriptionItem. Name and message are
    ''' passed through as stored.
    ''' </summary>
    Public Overrides Function GetTextMessageTemplates() As List(Of TitleDescriptionItem)

        Dim GotList As New List(Of TitleDescriptionItem)

        Dim sSQL As String = "SELECT * FROM SM.BOT_Text_Template  "

        Dim oTextTemplateData As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        For Each row As DataRow In oTextTemplateData.Rows
            Dim ATemplate As New TitleDescriptionItem(row("TemplateID").ToString, row("TemplateName"), row("TemplateMessage"))
            GotList.Add(ATemplate)
        Next
        Return GotList
    End Function

    ''' <summary>
    ''' Returns Nothing when no template matches. TemplateID is declared ByRef but is only read
    ''' here.
    ''' </summary>
    Public Overrides Function GetTextMessageTempate(ByRef TemplateID As String) As TitleDescriptionItem
        Dim Tmessage As TitleDescriptionItem = Nothing
        Dim sSQL As String = "select * from SM.BOT_Text_Template where templateid = " & QuoteSqlValue(TemplateID)
        Dim oTextData As DataTable = _DatabaseConnection.FillDataTable(sSQL)

        If oTextData.Rows.Count > 0 Then

            Tmessage = New TitleDescriptionItem(oTextData.Rows(0)("TemplateID"), oTextData.Rows(0)("TemplateName"), oTextData.Rows(0)("TemplateMessage"))
        End If
        Return Tmessage
    End Function

    ''' <summary>
    ''' SCOPE_IDENTITY in the same batch returns the identity created by this INSERT, not one
    ''' produced by triggers or other sessions. Scalar's result becomes the Integer return value.
    ''' </summary>
    Public Overrides Function InsertTextMessageTemplate(TextTemplate As TitleDescriptionItem) As Integer
        Dim SQL As String = String.Empty

        SQL &= " INSERT INTO SM.BOT_Text_Template(TemplateName, TemplateMessage) "
        SQL &= " VALUES('{0}', '{1}') "
        SQL &= " SELECT SCOPE_IDENTITY(); "

        SQL = String.Format(SQL, Utilities.Parameter(TextTemplate.Title),
                                 Utilities.Parameter(TextTemplate.Description))

        Return _DatabaseConnection.Scalar(SQL)
    End Function

    Public Overrides Sub UpdateTextMessageTemplate(TextTemplate As TitleDescriptionItem)
        Dim SQL As String = String.Empty

        SQL &= " UPDATE [SM].[BOT_Text_Template]"
        SQL &= "    SET [TemplateName] = '{1}' "
        SQL &= "       ,[TemplateMessage] = '{2}' "
        ' In the format call below, {0} is the quoted template id, {1} the title and {2} the
        ' description.
        SQL &= "  WHERE [TemplateID] = {0}"

        SQL = String.Format(SQL, QuoteSqlValue(TextTemplate.ID),
                            Utilities.Parameter(TextTemplate.Title),
                            Utilities.Parameter(TextTemplate.Description))

        _DatabaseConnection.Execute(SQL)
    End Sub
End Class
